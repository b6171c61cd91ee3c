Partial Class frmConfigApp
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label115 As System.Windows.Forms.Label
    Friend WithEvents rtConfigEngineSharepointCriteria As System.Windows.Forms.RichTextBox
    Friend WithEvents btnConfigEngineSharepointCheckSite As System.Windows.Forms.Button
    Friend WithEvents rbConfigEngineSharepointLoginCredentials As System.Windows.Forms.RadioButton
    Friend WithEvents rbConfigEngineSharepointLoginForms As System.Windows.Forms.RadioButton
    Friend WithEvents rbConfigEngineSharepointLoginIntegrated As System.Windows.Forms.RadioButton
    Friend WithEvents Label110 As System.Windows.Forms.Label
    Friend WithEvents Label111 As System.Windows.Forms.Label
    Friend WithEvents txtConfigEngineSharepointLoginPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtConfigEngineSharepointLoginUser As System.Windows.Forms.TextBox
    Friend WithEvents btnSharepointInputDefaultCriteria As System.Windows.Forms.Button
    Friend WithEvents btnSharepointInputQuery As System.Windows.Forms.Button
    Friend WithEvents Label112 As System.Windows.Forms.Label
    Friend WithEvents txtConfigEngineSharepointLibrary As System.Windows.Forms.TextBox
    Friend WithEvents Label113 As System.Windows.Forms.Label
    Friend WithEvents Label114 As System.Windows.Forms.Label
    Friend WithEvents lvConfigEngineSharepointLists As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader21 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader22 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader23 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnConfigEngineSharepointCheckLibrary As System.Windows.Forms.Button
    Friend WithEvents txtConfigEngineSharepointSiteURL As System.Windows.Forms.TextBox
    Friend WithEvents btnConfigEngineSharepointQuery As System.Windows.Forms.Button
    Friend WithEvents btnConfigEngineSharepointSave As System.Windows.Forms.Button
    Friend WithEvents Label77 As System.Windows.Forms.Label
    Friend WithEvents txtConfigEngineSharepointItemName As System.Windows.Forms.TextBox
    Friend WithEvents lvConfigEngineSharepointFields As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader24 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnConfigEngineSharepointCheckFields As System.Windows.Forms.Button
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents chkConfigEngineDelPreviousConfigs As System.Windows.Forms.CheckBox
    Friend WithEvents chkConfigEngineDelPreviousTemplates As System.Windows.Forms.CheckBox
    Friend WithEvents chkConfigEngineDelPreviousWorkbenches As System.Windows.Forms.CheckBox
    Friend WithEvents chkConfigEngineDelPreviousBatch As System.Windows.Forms.CheckBox
    Friend WithEvents lblOCRDictionaries As System.Windows.Forms.Label
    Friend WithEvents cmbOCRLibrary As System.Windows.Forms.ComboBox
    Friend WithEvents lblOCREngine As System.Windows.Forms.Label
    Friend WithEvents cmbOCREngine As System.Windows.Forms.ComboBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents btnConfigEngineFSMasterPath As System.Windows.Forms.Button
    Friend WithEvents btnConfigEngineSharepointCriteriaCreate As System.Windows.Forms.Button
    Friend WithEvents btnWorkbenchReset As System.Windows.Forms.Button
    Friend WithEvents rbConfigEngineCMIS As System.Windows.Forms.RadioButton
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents Label43 As System.Windows.Forms.Label

End Class
