Partial Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblTestNavigateDocs As ToolStripLabel
    Friend WithEvents btnTestNavigateDocRight As ToolStripButton
    Friend WithEvents Button1 As Button
    Friend WithEvents btnFixIndexValueLabel As Button
    Friend WithEvents btnFieldOCRCleanUpEditAsText As ToolStripButton
    Friend WithEvents rtFieldOCRCleanUp As RichTextBox
    Friend WithEvents btn_ConfigOCRShowLines As ToolStripButton
    Friend WithEvents rtRuleDefinition As RichTextBox
    Friend WithEvents TabOCRScripting As TabPage
    Friend WithEvents ts_RuleEditNavigate As ToolStrip
    Friend WithEvents btnRuleFirst As ToolStripButton
    Friend WithEvents btnRulePrev As ToolStripButton
    Friend WithEvents lblRuleNo As ToolStripLabel
    Friend WithEvents btnRuleNext As ToolStripButton
    Friend WithEvents btnRuleLast As ToolStripButton
    Friend WithEvents ToolStripSeparator18 As ToolStripSeparator
    Friend WithEvents btnRuleDelete As ToolStripButton
    Friend WithEvents ToolStripSeparator19 As ToolStripSeparator
    Friend WithEvents btnRulePlay As ToolStripButton
    Friend WithEvents ts_RuleEditCreate As ToolStrip
    Friend WithEvents btnRuleReplace As ToolStripButton
    Friend WithEvents btnRuleInsert2 As ToolStripButton
    Friend WithEvents btnRuleDown As ToolStripButton
    Friend WithEvents btnRuleUp As ToolStripButton
    Friend WithEvents ToolStripSeparator20 As ToolStripSeparator
    Friend WithEvents btnConfigClone As ToolStripButton
    Friend WithEvents txtMatchingBarcodeValues As ComboBox
End Class
