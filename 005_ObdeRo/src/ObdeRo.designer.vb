Imports DraviVo

Partial Class ObdeRo
    Inherits System.Windows.Forms.Form

    Friend WithEvents ThThumbs As ThThumbs
    Friend WithEvents StatusStrip As StatusStrip
    Friend WithEvents cmbWorkSet As ToolStripComboBox
    Friend WithEvents SeparatorDocs As ToolStripSeparator
    Friend WithEvents btnScanBatch As ToolStripButton
    Friend WithEvents btnDocPrev As ToolStripButton
    Friend WithEvents txtDocsTotal As ToolStripTextBox
    Friend WithEvents btnDocNext As ToolStripButton
    Friend WithEvents tsScanDocuments As ToolStrip
    Friend WithEvents SeparatorBatch As ToolStripSeparator
    Friend WithEvents cmbBatches As ToolStripComboBox
    Friend WithEvents SeparatorViewPanes As ToolStripSeparator
    Friend WithEvents btnBatchRelease As ToolStripButton
    Friend WithEvents btnScannerShowGUI As ToolStripButton
    Friend WithEvents btnBatchDelete As ToolStripButton
    Friend WithEvents ThThumbs1 As ThThumbs
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents btnBatchNew As ToolStripButton
    Friend WithEvents btnDocumentDelete As ToolStripButton
    Friend WithEvents btnDocFirst As ToolStripButton
    Friend WithEvents btnDocLast As ToolStripButton
    Friend WithEvents txtDocCurrent As ToolStripTextBox
    Friend WithEvents lblPageDash As ToolStripLabel
    Friend WithEvents btnBatchImportFromFs As ToolStripButton
    Friend WithEvents TabConfigWorksetConfig As TabControl
    Friend WithEvents WorkSetInput As TabPage
    Friend WithEvents txt_DeleteBlankPagesCriteria As NumericUpDown
    Friend WithEvents chk_DeleteBlankPages As CheckBox
    Friend WithEvents chk_SeparatePerPages As CheckBox
    Friend WithEvents WorkSetFields As TabPage
    Friend WithEvents btn_ConfigCapture As Button
    Friend WithEvents txt_FieldMaxSize As NumericUpDown
    Friend WithEvents txt_FieldMinSize As NumericUpDown
    Friend WithEvents txt_FieldValueList As TextBox
    Friend WithEvents cmb_FieldType As ComboBox
    Friend WithEvents lv_DataFields As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents ColumnHeader5 As ColumnHeader
    Friend WithEvents ColumnHeader6 As ColumnHeader
    Friend WithEvents ColumnHeader7 As ColumnHeader
    Friend WithEvents ColumnHeader9 As ColumnHeader
    Friend WithEvents ColumnHeader10 As ColumnHeader
    Friend WithEvents ColumnHeader11 As ColumnHeader
    Friend WithEvents txt_FieldDesc As TextBox
    Friend WithEvents txt_FieldName As TextBox
    Friend WithEvents cmb_FieldDefault As ComboBox
    Friend WithEvents WorksetSQLValidation As TabPage
End Class
