Partial Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    Friend WithEvents btn_ConfigOCRReadTest As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsRuleScripting As System.Windows.Forms.ToolStrip
    Friend WithEvents lblRuleScripting As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnFieldOCRCleanUpScriptingVB As System.Windows.Forms.ToolStripButton
    Friend WithEvents btn_ConfigOCRReadTemplate As System.Windows.Forms.ToolStripButton
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents rtTextSimilarityBase As System.Windows.Forms.RichTextBox
    Friend WithEvents PanelSimilarityText As System.Windows.Forms.Panel
    Friend WithEvents ToolStripTextSimilarityExtract As System.Windows.Forms.ToolStrip
    Friend WithEvents cmbTestSimilarityExtractMode As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents cmbTestSimilarityExtractLang As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents PanelCleanUpRuleListToolbar As System.Windows.Forms.Panel
    Friend WithEvents PanelCleanUpRuleList As System.Windows.Forms.Panel
    Friend WithEvents btnFieldOCRTestSelected As System.Windows.Forms.ToolStripButton
    Friend WithEvents oPictureBoxTemplateImageTh As DraviVo.ThPageViewer
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ThPageViewer1 As DraviVo.ThPageViewer
    Friend WithEvents btnConfigRename As System.Windows.Forms.ToolStripButton
    Friend WithEvents PanelRecognitionConfig As System.Windows.Forms.Panel
    Friend WithEvents cmbFieldOCRCleanUpRule As DraviVo.ThCombobox
    Friend WithEvents txtMatchingFieldValues As System.Windows.Forms.ComboBox
    Friend WithEvents btnRecognizePerScriptingC As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRecognizePerScriptingDll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnFieldOCRCleanUpScriptingC As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnFieldOCRCleanUpScriptingDll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnFieldOCRCleanUpInsert As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnTemplateNew As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnTemplateNewFromFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnTemplateNewFromTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnTemplateNewFromTemplate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnTemplateChangeImage As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnTemplateChangeImageFromFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnTemplateChangeImageFromTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnTemplateImageCompare As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnTemplateImageCompareDatabase As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnTemplateChangeName As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnTestNavigatePageLeft As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnTestNavigatePageRight As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblTestNavigatePages As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnTestNavigateDocLeft As System.Windows.Forms.ToolStripButton
End Class
