Partial Class ObdeRo
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkSharepointInput As System.Windows.Forms.CheckBox
    Friend WithEvents Label115 As System.Windows.Forms.Label
    Friend WithEvents rtSharepointInputCriteria As System.Windows.Forms.RichTextBox
    Friend WithEvents btnSharepointInputDefaultCriteria As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader24 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnBatchImportFromSp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ColumnHeader25 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader26 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmbInputScanDevice As System.Windows.Forms.ComboBox
    Friend WithEvents chkInputScanForceScanDevice As System.Windows.Forms.CheckBox
    Friend WithEvents WorkSetOutputWebservice As System.Windows.Forms.TabPage
    Friend WithEvents btnReleaseWebServiceShowMsg As System.Windows.Forms.Button

    Friend WithEvents btnReleaseWebServiceUseCurrentDoc As System.Windows.Forms.Button
    Friend WithEvents cbReleaseWebService As System.Windows.Forms.CheckBox
    Friend WithEvents btnReleaseWebServiceConsume As System.Windows.Forms.Button
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents txtOutputRestJson As System.Windows.Forms.TextBox

    Friend WithEvents WorkSetOutputGdrive As System.Windows.Forms.TabPage
    Friend WithEvents btnOutputGdriveTest As System.Windows.Forms.Button
    Friend WithEvents cbReleaseGDrive As System.Windows.Forms.CheckBox
    Friend WithEvents WorkSetService As System.Windows.Forms.TabPage
    Friend WithEvents WorksetDescription As System.Windows.Forms.TabPage

    Friend WithEvents Label120 As System.Windows.Forms.Label
    Friend WithEvents Label85 As System.Windows.Forms.Label
    Friend WithEvents rtWorkstepChangeLog As System.Windows.Forms.RichTextBox
    Friend WithEvents rtWorkstepDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents lvServiceSchedule As System.Windows.Forms.ListView
    Friend WithEvents txtServiceSchedule As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtWorkstepVersion As System.Windows.Forms.TextBox
    Friend WithEvents chkWorkstepVersioning As System.Windows.Forms.CheckBox
    Friend WithEvents rbServiceScheduleOn As System.Windows.Forms.RadioButton
    Friend WithEvents rbServiceScheduleAlways As System.Windows.Forms.RadioButton
    Friend WithEvents Label122 As System.Windows.Forms.Label
    Friend WithEvents Label125 As System.Windows.Forms.Label
    Friend WithEvents cmbServiceScheduleNoItems As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbServiceScheduleEachMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbServiceScheduleTo As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbServiceScheduleFrom As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label121 As System.Windows.Forms.Label
    Friend WithEvents Label127 As System.Windows.Forms.Label
    Friend WithEvents cmbServiceScheduleDay As System.Windows.Forms.ComboBox
    Friend WithEvents Label126 As System.Windows.Forms.Label
    Friend WithEvents chkService As System.Windows.Forms.CheckBox
    Friend WithEvents lblServiceSchedule As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader27 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader28 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader29 As System.Windows.Forms.ColumnHeader
    Friend WithEvents txt_SQLDataValidation As System.Windows.Forms.RichTextBox
    Friend WithEvents chkInputEnableNested As System.Windows.Forms.CheckBox
    Friend WithEvents cmbInputFieldPath As System.Windows.Forms.ComboBox
    Friend WithEvents Label124 As System.Windows.Forms.Label
    Friend WithEvents Label129 As System.Windows.Forms.Label
    Friend WithEvents cmbInputPDFRenderizationFormat As System.Windows.Forms.ComboBox
    Friend WithEvents chkViewPagesInNativeViewer As System.Windows.Forms.CheckBox
    Friend WithEvents chk_OutputAllowDocsWithoutPages As System.Windows.Forms.CheckBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chk_ReleaseBatchComplete As System.Windows.Forms.CheckBox
    Friend WithEvents Label143 As Label
    Friend WithEvents btnReleaseBatchCompletePath As Button
    Friend WithEvents txtReleaseBatchCompletePath As TextBox
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents btnWorkbenchManager As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusDailyStatics As ToolStripStatusLabel
End Class
