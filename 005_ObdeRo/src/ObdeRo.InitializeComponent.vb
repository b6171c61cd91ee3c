' The main window's controls in their plainest working form: every control the ObdeRo designer files declare,
' with the names, items and containers the code reads, laid out in plain rows (FlowAdd).
Partial Public Class ObdeRo

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.Label190 = New Label() With {.Name = "Label190", .Text = "Configure Data Extraction Exec Time:", .AutoSize = True}
        Me.cmbConfigureDataExtractionExecTime = New ComboBox() With {.Name = "cmbConfigureDataExtractionExecTime", .Width = 260}
        Me.Label191 = New Label() With {.Name = "Label191", .Text = "", .AutoSize = True}
        Me.ColumnHeader31 = New ColumnHeader() With {.Text = "Order", .Width = 100}
        Me.ColumnHeader32 = New ColumnHeader() With {.Text = "Time", .Width = 100}
        Me.Label192 = New Label() With {.Name = "Label192", .Text = "Configure Data Extraction On Off:", .AutoSize = True}
        Me.cmbConfigureDataExtractionOnOff = New ComboBox() With {.Name = "cmbConfigureDataExtractionOnOff", .Width = 260}
        Me.cmbConfigureDataExtractionOnOff.Items.AddRange(New Object() {"True", "False"})
        Me.Panel_Fields = New Panel() With {.Name = "Panel_Fields"}
        Me.chkThubanHttpOnlyFields = New CheckBox() With {.Name = "chkThubanHttpOnlyFields", .Text = "Thuban Http Only Fields", .AutoSize = True}
        Me.Label166 = New Label() With {.Name = "Label166", .Text = "Release Index File Format:", .AutoSize = True}
        Me.nupOutputCompressionTolerance = New NumericUpDown() With {.Name = "nupOutputCompressionTolerance", .Maximum = 1000000, .Width = 80}
        Me.Label193 = New Label() With {.Name = "Label193", .Text = "Output Compression Tolerance:", .AutoSize = True}
        Me.cmbSaveAsPDFEngines = New ComboBox() With {.Name = "cmbSaveAsPDFEngines", .Width = 260}
        Me.lblSaveAsPDFEngines = New Label() With {.Name = "lblSaveAsPDFEngines", .Text = "Save As PDF Engines", .AutoSize = True}
        Me.Label194 = New Label() With {.Name = "Label194", .Text = "Input FTP File Count Limit:", .AutoSize = True}
        Me.nupInputFTPFileCountLimit = New NumericUpDown() With {.Name = "nupInputFTPFileCountLimit", .Maximum = 1000000, .Width = 80}
        Me.btnBatchImportFromFTP = New ToolStripButton() With {.Name = "btnBatchImportFromFTP", .Text = "Import FTP"}
        Me.cmbSharepointInputSecFile = New ComboBox() With {.Name = "cmbSharepointInputSecFile", .Width = 260}
        Me.Label196 = New Label() With {.Name = "Label196", .Text = "Sharepoint Input Sec File:", .AutoSize = True}
        Me.Label195 = New Label() With {.Name = "Label195", .Text = "Input FTP Source Path:", .AutoSize = True}
        Me.btnFieldNew = New Button() With {.Name = "btnFieldNew", .Text = "Field New", .Size = New Size(79, 25)}
        Me.btnFieldDelete = New Button() With {.Name = "btnFieldDelete", .Text = "Field Delete", .Size = New Size(100, 25)}
        Me.btnFieldAdd = New Button() With {.Name = "btnFieldAdd", .Text = "Field Add", .Size = New Size(79, 25)}
        Me.cmbEmailInputSecFile = New ComboBox() With {.Name = "cmbEmailInputSecFile", .Width = 260}
        Me.lblEmailInputSecFile = New Label() With {.Name = "lblEmailInputSecFile", .Text = "Email Input Sec File", .AutoSize = True}
        Me.cmbEmailInputFolderName = New ComboBox() With {.Name = "cmbEmailInputFolderName", .Width = 260}
        Me.lblEmailInputFolderName = New Label() With {.Name = "lblEmailInputFolderName", .Text = "Email Input Folder Name", .AutoSize = True}
        Me.lblEmailIInputDownloadPath = New Label() With {.Name = "lblEmailIInputDownloadPath", .Text = "Email I Input Download Path", .AutoSize = True}
        Me.txtEmailIInputDownloadPath = New TextBox() With {.Name = "txtEmailIInputDownloadPath", .Width = 260}
        Me.lblEmailInputCount = New Label() With {.Name = "lblEmailInputCount", .Text = "Email Input Count", .AutoSize = True}
        Me.lblEmailInputAcceptedFormats = New Label() With {.Name = "lblEmailInputAcceptedFormats", .Text = "Email Input Accepted Formats", .AutoSize = True}
        Me.rtEmailInputAcceptedFormats = New RichTextBox() With {.Name = "rtEmailInputAcceptedFormats", .Size = New Size(520, 100)}
        Me.nupEmailInputCount = New NumericUpDown() With {.Name = "nupEmailInputCount", .Maximum = 1000000, .Width = 80}
        Me.cmbEmailInputAction = New ComboBox() With {.Name = "cmbEmailInputAction", .Width = 260}
        Me.lblEmailInputAction = New Label() With {.Name = "lblEmailInputAction", .Text = "Email Input Action", .AutoSize = True}
        Me.btnEmailInputFields = New Button() With {.Name = "btnEmailInputFields", .Text = "Email Input Fields", .Size = New Size(142, 25)}
        Me.NumericUpDown2 = New NumericUpDown() With {.Name = "NumericUpDown2", .Maximum = 1000000, .Width = 80}
        Me.ToolStrip4 = New ToolStrip() With {.Name = "ToolStrip4", .Dock = DockStyle.None, .GripStyle = ToolStripGripStyle.Hidden}
        Me.ToolStripLabel7 = New ToolStripLabel() With {.Name = "ToolStripLabel7", .Text = "Script:"}
        Me.btnScriptingNewVB = New ToolStripButton() With {.Name = "btnScriptingNewVB", .Text = "Scripting New VB"}
        Me.btnScriptingNewC = New ToolStripButton() With {.Name = "btnScriptingNewC", .Text = "Scripting New C"}
        Me.btnScriptingDLL = New ToolStripButton() With {.Name = "btnScriptingDLL", .Text = "Scripting DLL"}
        Me.btnInputFSErrorDir = New Button() With {.Name = "btnInputFSErrorDir", .Text = "Input FS Error Dir", .Size = New Size(142, 25)}
        Me.btnEmailIInputDownloadPath = New Button() With {.Name = "btnEmailIInputDownloadPath", .Text = "Email I Input Download Path", .Size = New Size(205, 25)}
        Me.Panel1 = New Panel() With {.Name = "Panel1"}
        Me.Panel2 = New Panel() With {.Name = "Panel2"}
        Me.btnThubanWorkflowAddSelected = New Button() With {.Name = "btnThubanWorkflowAddSelected", .Text = "Thuban Workflow Add Selected", .Size = New Size(212, 25)}
        Me.cmbServiceRunRestrictions = New ComboBox() With {.Name = "cmbServiceRunRestrictions", .Width = 260}
        Me.Label28 = New Label() With {.Name = "Label28", .Text = "Service Run Restrictions:", .AutoSize = True}
        Me.btnConfigureDataExtractionAddFields = New ToolStripDropDownButton() With {.Name = "btnConfigureDataExtractionAddFields", .Text = "Add fields"}
        Me.DocumentToolStripMenuItem = New ToolStripMenuItem() With {.Name = "DocumentToolStripMenuItem", .Text = "Document"}
        Me.PageTempToolStripMenuItem = New ToolStripMenuItem() With {.Name = "PageTempToolStripMenuItem", .Text = "Page"}
        Me.BatchToolStripMenuItem = New ToolStripMenuItem() With {.Name = "BatchToolStripMenuItem", .Text = "Batch"}
        Me.btnFieldDeleteSelection = New Button() With {.Name = "btnFieldDeleteSelection", .Text = "Field Delete Selection", .Size = New Size(170, 25)}
        Me.btnAllowCustomDeleteBlankPagesCriteria = New Button() With {.Name = "btnAllowCustomDeleteBlankPagesCriteria", .Text = "Allow Custom Delete Blank Pages Criteria", .Size = New Size(296, 25)}
        Me.Label29 = New Label() With {.Name = "Label29", .Text = "Service Reprocess Timer:", .AutoSize = True}
        Me.nupServiceReprocessTimer = New NumericUpDown() With {.Name = "nupServiceReprocessTimer", .Maximum = 1000000, .Width = 80}
        Me.WorksetOutputEmail = New TabPage() With {.Name = "WorksetOutputEmail", .Text = "Output Email", .AutoScroll = True}
        Me.cmbExportToFTPSecFile = New ComboBox() With {.Name = "cmbExportToFTPSecFile", .Width = 260}
        Me.cmbOutputEmailSecFile = New ComboBox() With {.Name = "cmbOutputEmailSecFile", .Width = 260}
        Me.lblOutputEmailSecFile = New Label() With {.Name = "lblOutputEmailSecFile", .Text = "Output Email Sec File", .AutoSize = True}
        Me.btnOutputEmailCheck = New Button() With {.Name = "btnOutputEmailCheck", .Text = "Output Email Check", .Size = New Size(142, 25)}
        Me.cbReleaseEmail = New CheckBox() With {.Name = "cbReleaseEmail", .Text = "Release Email", .AutoSize = True}
        Me.lblOutputEmailMailbox = New Label() With {.Name = "lblOutputEmailMailbox", .Text = "Output Email Mailbox", .AutoSize = True}
        Me.txtOutputEmailMailbox = New TextBox() With {.Name = "txtOutputEmailMailbox", .Width = 260}
        Me.rtOutputEmailBody = New RichTextBox() With {.Name = "rtOutputEmailBody", .Size = New Size(520, 100)}
        Me.lblOutputEmailBody = New Label() With {.Name = "lblOutputEmailBody", .Text = "Output Email Body", .AutoSize = True}
        Me.lblOutputEmailSubject = New Label() With {.Name = "lblOutputEmailSubject", .Text = "Output Email Subject", .AutoSize = True}
        Me.txtOutputEmailSubject = New TextBox() With {.Name = "txtOutputEmailSubject", .Width = 260}
        Me.lblOutputEmailBcc = New Label() With {.Name = "lblOutputEmailBcc", .Text = "Output Email Bcc", .AutoSize = True}
        Me.txtOutputEmailBcc = New TextBox() With {.Name = "txtOutputEmailBcc", .Width = 260}
        Me.lblOutputEmailCc = New Label() With {.Name = "lblOutputEmailCc", .Text = "Output Email Cc", .AutoSize = True}
        Me.txtOutputEmailCc = New TextBox() With {.Name = "txtOutputEmailCc", .Width = 260}
        Me.lblOutputEmailTo = New Label() With {.Name = "lblOutputEmailTo", .Text = "Output Email To", .AutoSize = True}
        Me.txtOutputEmailTo = New TextBox() With {.Name = "txtOutputEmailTo", .Width = 260}
        Me.chkOutputEmailAddFile = New CheckBox() With {.Name = "chkOutputEmailAddFile", .Text = "Output Email Add File", .AutoSize = True}
        Me.cmbOutputEmailHtmlFormat = New ComboBox() With {.Name = "cmbOutputEmailHtmlFormat", .Width = 260}
        Me.Label30 = New Label() With {.Name = "Label30", .Text = "FTP File Name:", .AutoSize = True}
        Me.btnShowKeyHelp = New ToolStripButton() With {.Name = "btnShowKeyHelp", .Text = "Shortcuts"}
        Me.Label22 = New Label() With {.Name = "Label22", .Text = "Thuban Input Mode:", .AutoSize = True}
        Me.btnThubanInputMode = New Button() With {.Name = "btnThubanInputMode", .Text = "Thuban Input Mode", .Size = New Size(135, 25)}
        Me.btnSharepointInputSecFile = New Button() With {.Name = "btnSharepointInputSecFile", .Text = "Sharepoint Input Sec File", .Size = New Size(191, 25)}
        Me.btnInputFtpSecFile = New Button() With {.Name = "btnInputFtpSecFile", .Text = "Input Ftp Sec File", .Size = New Size(142, 25)}
        Me.cmbInputFtpSecFile = New ComboBox() With {.Name = "cmbInputFtpSecFile", .Width = 260}
        Me.Label31 = New Label() With {.Name = "Label31", .Text = "Input Ftp Sec File:", .AutoSize = True}
        Me.btnEmailInputSecFile = New Button() With {.Name = "btnEmailInputSecFile", .Text = "Email Input Sec File", .Size = New Size(156, 25)}
        Me.Label20 = New Label() With {.Name = "Label20", .Text = "SQL Sever Type:", .AutoSize = True}
        Me.btn_SQLSeverType = New Button() With {.Name = "btn_SQLSeverType", .Text = "SQL Sever Type", .Size = New Size(114, 25)}
        Me.btnExportToFTPSecFile = New Button() With {.Name = "btnExportToFTPSecFile", .Text = "Export To FTP Sec File", .Size = New Size(170, 25)}
        Me.Label21 = New Label() With {.Name = "Label21", .Text = "SQL Data Validation:", .AutoSize = True}
        Me.btnThubanPublishMode = New Button() With {.Name = "btnThubanPublishMode", .Text = "Thuban Publish Mode", .Size = New Size(149, 25)}
        Me.Label23 = New Label() With {.Name = "Label23", .Text = "SQL Custom Msg:", .AutoSize = True}
        Me.cmbOutputSharepointSecFile = New ComboBox() With {.Name = "cmbOutputSharepointSecFile", .Width = 260}
        Me.Button3 = New Button() With {.Name = "Button3", .Text = "Button3", .Size = New Size(75, 25)}
        Me.Button4 = New Button() With {.Name = "Button4", .Text = "Button4", .Size = New Size(75, 25)}
        Me.btnOutputEmailSecFile = New Button() With {.Name = "btnOutputEmailSecFile", .Text = "Output Email Sec File", .Size = New Size(163, 25)}
        Me.btnOutputSQLCommand = New Button() With {.Name = "btnOutputSQLCommand", .Text = "Output SQL Command", .Size = New Size(142, 25)}
        Me.Label24 = New Label() With {.Name = "Label24", .Text = "Export To FTP Sec File:", .AutoSize = True}
        Me.btnOutputRestSecFile = New Button() With {.Name = "btnOutputRestSecFile", .Text = "Output Rest Sec File", .Size = New Size(156, 25)}
        Me.cmbOutputRestSecFile = New ComboBox() With {.Name = "cmbOutputRestSecFile", .Width = 260}
        Me.btnOutputRestSecFileTest = New Button() With {.Name = "btnOutputRestSecFileTest", .Text = "Output Rest Sec File Test", .Size = New Size(191, 25)}
        Me.Label35 = New Label() With {.Name = "Label35", .Text = "Thuban Publish Mode:", .AutoSize = True}
        Me.btnOutputSharepointSecFile = New Button() With {.Name = "btnOutputSharepointSecFile", .Text = "Output Sharepoint Sec File", .Size = New Size(198, 25)}
        Me.lblUpgradeDralanex = New ToolStripLabel() With {.Name = "lblUpgradeDralanex", .Text = "Upgrade"}
        Me.btnConfigApp = New ToolStripButton() With {.Name = "btnConfigApp", .Text = "Settings"}
        Me.txt_SQL_CustomMsg = New TextBox() With {.Name = "txt_SQL_CustomMsg", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.WorksetOutputFormat = New TabPage() With {.Name = "WorksetOutputFormat", .Text = "Output Format", .AutoScroll = True}
        Me.rb_SaveAsTIF = New RadioButton() With {.Name = "rb_SaveAsTIF", .Text = "TIF", .AutoSize = True}
        Me.rb_SaveAsPDF = New RadioButton() With {.Name = "rb_SaveAsPDF", .Text = "PDF", .AutoSize = True}
        Me.WorksetOutputFileSystem = New TabPage() With {.Name = "WorksetOutputFileSystem", .Text = "Output File System", .AutoScroll = True}
        Me.PanelWorkSetConfig = New Panel() With {.Name = "PanelWorkSetConfig", .Visible = False, .AutoScroll = True, .Size = New Size(560, 600)}
        Me.btnHelp = New ToolStripButton() With {.Name = "btnHelp", .Text = "Help"}
        Me.cb_ReleaseFileSystem = New CheckBox() With {.Name = "cb_ReleaseFileSystem", .Text = "Release File System", .AutoSize = True}
        Me.btn_ReleasePathSelect = New Button() With {.Name = "btn_ReleasePathSelect", .Text = "Release Path Select", .Size = New Size(149, 25)}
        Me.txt_RealeasePath = New TextBox() With {.Name = "txt_RealeasePath", .Width = 260}
        Me.txt_ReleaseName = New TextBox() With {.Name = "txt_ReleaseName", .Width = 260}
        Me.btn_SQL_Connect = New Button() With {.Name = "btn_SQL_Connect", .Text = "SQL Connect", .Size = New Size(93, 25)}
        Me.btnSQLExecute = New Button() With {.Name = "btnSQLExecute", .Text = "SQL Execute", .Size = New Size(93, 25)}
        Me.WorksetBarcode = New TabPage() With {.Name = "WorksetBarcode", .Text = "Barcode", .AutoScroll = True}
        Me.WorkSetOutputThuban = New TabPage() With {.Name = "WorkSetOutputThuban", .Text = "Output Thuban", .AutoScroll = True}
        Me.lblDownloadThuban = New Label() With {.Name = "lblDownloadThuban", .Text = "Download Thuban", .AutoSize = True}
        Me.cb_ReleaseThuban = New CheckBox() With {.Name = "cb_ReleaseThuban", .Text = "Release Thuban", .AutoSize = True}
        Me.ColumnHeader12 = New ColumnHeader() With {.Text = "Barcodes", .Width = 100, .Tag = "clb_FieldBarcode"}
        Me.WorksetOutputFTP = New TabPage() With {.Name = "WorksetOutputFTP", .Text = "Output FTP", .AutoScroll = True}
        Me.chk_ReleaseIndexFile = New CheckBox() With {.Name = "chk_ReleaseIndexFile", .Text = "Release Index File", .AutoSize = True}
        Me.txt_ReleaseIndexFile = New TextBox() With {.Name = "txt_ReleaseIndexFile", .Width = 260}
        Me.chk_FTPIndexFile = New CheckBox() With {.Name = "chk_FTPIndexFile", .Text = "FTP Index File", .AutoSize = True}
        Me.txt_FTPIndexFile = New TextBox() With {.Name = "txt_FTPIndexFile", .Width = 260}
        Me.btnxportToFTPSecFileTest = New Button() With {.Name = "btnxportToFTPSecFileTest", .Text = "btnxport To FTP Sec File Test", .Size = New Size(219, 25)}
        Me.txt_FTPFileName = New TextBox() With {.Name = "txt_FTPFileName", .Width = 260}
        Me.chk_FTPSerializeNames = New CheckBox() With {.Name = "chk_FTPSerializeNames", .Text = "FTP Serialize Names", .AutoSize = True}
        Me.Label1 = New Label() With {.Name = "Label1", .Text = "Ftp Timeout:", .AutoSize = True}
        Me.nud_FtpTimeout = New NumericUpDown() With {.Name = "nud_FtpTimeout", .Maximum = 1000000, .Width = 80}
        Me.cb_ReleaseFTPServer = New CheckBox() With {.Name = "cb_ReleaseFTPServer", .Text = "Release FTP Server", .AutoSize = True}
        Me.txt_SQLSeverType = New ComboBox() With {.Name = "txt_SQLSeverType", .Width = 260}
        Me.lblWorkset = New ToolStripLabel() With {.Name = "lblWorkset", .Text = "Workset:"}
        Me.lblBatch = New ToolStripLabel() With {.Name = "lblBatch", .Text = "Batch:"}
        Me.lblDocuments = New ToolStripLabel() With {.Name = "lblDocuments", .Text = "Documents:"}
        Me.Label3 = New Label() With {.Name = "Label3", .Text = "", .AutoSize = True}
        Me.Label2 = New Label() With {.Name = "Label2", .Text = "Numeric Up Down2:", .AutoSize = True}
        Me.Label4 = New Label() With {.Name = "Label4", .Text = "", .AutoSize = True}
        Me.Label5 = New Label() With {.Name = "Label5", .Text = "", .AutoSize = True}
        Me.Label6 = New Label() With {.Name = "Label6", .Text = "", .AutoSize = True}
        Me.Label9 = New Label() With {.Name = "Label9", .Text = "", .AutoSize = True}
        Me.Label8 = New Label() With {.Name = "Label8", .Text = "", .AutoSize = True}
        Me.Label7 = New Label() With {.Name = "Label7", .Text = "", .AutoSize = True}
        Me.Label_bytePixel = New Label() With {.Name = "Label_bytePixel", .Text = "Bytes per pixel:", .AutoSize = True}
        Me.Label15 = New Label() With {.Name = "Label15", .Text = "", .AutoSize = True}
        Me.Label14 = New Label() With {.Name = "Label14", .Text = "", .AutoSize = True}
        Me.Label13 = New Label() With {.Name = "Label13", .Text = "", .AutoSize = True}
        Me.lblFieldMask = New Label() With {.Name = "lblFieldMask", .Text = "Field Mask", .AutoSize = True}
        Me.Label11 = New Label() With {.Name = "Label11", .Text = "Field Name:", .AutoSize = True}
        Me.lblFieldAction = New Label() With {.Name = "lblFieldAction", .Text = "Field Action", .AutoSize = True}
        Me.Label18 = New Label() With {.Name = "Label18", .Text = "", .AutoSize = True}
        Me.Label16 = New Label() With {.Name = "Label16", .Text = "", .AutoSize = True}
        Me.Label25 = New Label() With {.Name = "Label25", .Text = "Release Index File:", .AutoSize = True}
        Me.Label27 = New Label() With {.Name = "Label27", .Text = "Release Name:", .AutoSize = True}
        Me.Label26 = New Label() With {.Name = "Label26", .Text = "Realease Path:", .AutoSize = True}
        Me.lblThubanPublishClass = New Label() With {.Name = "lblThubanPublishClass", .Text = "Thuban Publish Class", .AutoSize = True}
        Me.SeparatorHelp = New ToolStripSeparator() With {.Name = "SeparatorHelp"}
        Me.lblUpgradeCaptika = New ToolStripLabel() With {.Name = "lblUpgradeCaptika", .Text = "Upgrade"}
        Me.lblPurchasePro = New ToolStripLabel() With {.Name = "lblPurchasePro", .Text = "Licences"}
        Me.txt_SeparatePerPage = New NumericUpDown() With {.Name = "txt_SeparatePerPage", .Maximum = 1000000, .Width = 80}
        Me.btn_FieldDown = New Button() With {.Name = "btn_FieldDown", .Text = "Field Down", .Size = New Size(86, 25)}
        Me.btn_FieldUp = New Button() With {.Name = "btn_FieldUp", .Text = "Field Up", .Size = New Size(75, 25)}
        Me.Label33 = New Label() With {.Name = "Label33", .Text = "Input Folder:", .AutoSize = True}
        Me.btnInputFolderPick = New Button() With {.Name = "btnInputFolderPick", .Text = "Input Folder Pick", .Size = New Size(135, 25)}
        Me.txt_OutputBreakEachNPages = New NumericUpDown() With {.Name = "txt_OutputBreakEachNPages", .Maximum = 1000000, .Width = 80}
        Me.lbl_OutputBreakEachNPages = New Label() With {.Name = "lbl_OutputBreakEachNPages", .Text = "Output Break Each N Pages", .AutoSize = True}
        Me.chk_OutputBreakEachNPages = New CheckBox() With {.Name = "chk_OutputBreakEachNPages", .Text = "Output Break Each N Pages", .AutoSize = True}
        Me.chk_ExportAsync = New CheckBox() With {.Name = "chk_ExportAsync", .Text = "Export Async", .AutoSize = True}
        Me.StatusReleaserState = New ToolStripDropDownButton() With {.Name = "StatusReleaserState", .Text = "Releaser"}
        Me.ToolStripMenuItem_RecoverBatch = New ToolStripMenuItem() With {.Name = "ToolStripMenuItem_RecoverBatch", .Text = "Recover batch"}
        Me.ToolStripMenuItem_ResumeProcessing = New ToolStripMenuItem() With {.Name = "ToolStripMenuItem_ResumeProcessing", .Text = "Resume"}
        Me.ToolStripMenuItem_StopProcessing = New ToolStripMenuItem() With {.Name = "ToolStripMenuItem_StopProcessing", .Text = "Stop"}
        Me.lblBatchReleaserState = New ToolStripStatusLabel() With {.Name = "lblBatchReleaserState", .Text = "Batch Releaser State"}
        Me.Label34 = New Label() With {.Name = "Label34", .Text = "Field Access:", .AutoSize = True}
        Me.Label32 = New Label() With {.Name = "Label32", .Text = "Field Desc:", .AutoSize = True}
        Me.clb_FieldBarcode = New CheckedListBox() With {.Name = "clb_FieldBarcode", .CheckOnClick = True, .Size = New Size(260, 100)}
        Me.clb_FieldBarcode.Items.AddRange(New Object() {"CODE128", "CODE25", "CODE39", "CODABAR", "DATABAR", "DATAMATRIX", "EAN13", "EAN8", "PDF417", "UPCA", "UPCE", "QRCODE"})
        Me.Label37 = New Label() With {.Name = "Label37", .Text = "Field Scope:", .AutoSize = True}
        Me.cmb_FieldScope = New ComboBox() With {.Name = "cmb_FieldScope", .Width = 260}
        Me.cmb_FieldScope.Items.AddRange(New Object() {"Document", "Batch"})
        Me.ColumnHeader13 = New ColumnHeader() With {.Text = "Action", .Width = 100, .Tag = "cmb_FieldAction"}
        Me.cmb_FieldAction = New ComboBox() With {.Name = "cmb_FieldAction", .Width = 260}
        Me.cmb_FieldAction.Items.AddRange(New Object() {"None", "If value detected: Cut and keep other fields", "If value change: Cut on release batch", "If value change: Cut and keep other fields", "If value detected: Cut and clear other fields"})
        Me.cmb_FieldAccess = New ComboBox() With {.Name = "cmb_FieldAccess", .Width = 260}
        Me.cmb_FieldAccess.Items.AddRange(New Object() {"Write", "Read", "No Access", "Mandatory"})
        Me.ColumnHeader14 = New ColumnHeader() With {.Text = "Barcode zone", .Width = 100, .Tag = "txt_FieldBarcodeZone"}
        Me.Label38 = New Label() With {.Name = "Label38", .Text = "Field Type:", .AutoSize = True}
        Me.Label39 = New Label() With {.Name = "Label39", .Text = "Field Default:", .AutoSize = True}
        Me.Label19 = New Label() With {.Name = "Label19", .Text = "", .AutoSize = True}
        Me.picThuban = New PictureBox() With {.Name = "picThuban", .Size = New Size(32, 32), .SizeMode = PictureBoxSizeMode.Zoom}
        Me.chk_OutputDiscard1stPage = New CheckBox() With {.Name = "chk_OutputDiscard1stPage", .Text = "Output Discard1st Page", .AutoSize = True}
        Me.WorksetScripting = New TabPage() With {.Name = "WorksetScripting", .Text = "Scripting", .AutoScroll = True}
        Me.chkActivateCodeScript = New CheckBox() With {.Name = "chkActivateCodeScript", .Text = "Activate Code Script", .AutoSize = True}
        Me.txtCodeScript = New RichTextBox() With {.Name = "txtCodeScript", .Size = New Size(520, 300)}
        Me.btnThumbView = New ToolStripDropDownButton() With {.Name = "btnThumbView", .Text = "View"}
        Me.ColorDialog1 = New ColorDialog()
        Me.btnPreviewRight = New ToolStripMenuItem() With {.Name = "btnPreviewRight", .Text = "Preview right"}
        Me.btnPreviewDown = New ToolStripMenuItem() With {.Name = "btnPreviewDown", .Text = "Preview down"}
        Me.SeparatorConfigApp = New ToolStripSeparator() With {.Name = "SeparatorConfigApp"}
        Me.btnPreviewHide = New ToolStripMenuItem() With {.Name = "btnPreviewHide", .Text = "Hide preview"}
        Me.WorksetInputThuban = New TabPage() With {.Name = "WorksetInputThuban", .Text = "Input Thuban", .AutoScroll = True}
        Me.txtThubanInputSQLCriteria = New TextBox() With {.Name = "txtThubanInputSQLCriteria", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.Label44 = New Label() With {.Name = "Label44", .Text = "Thuban Input SQL Criteria:", .AutoSize = True}
        Me.Label45 = New Label() With {.Name = "Label45", .Text = "Thuban Input Fields Criteria:", .AutoSize = True}
        Me.txtBarcodeNoiseReduction = New NumericUpDown() With {.Name = "txtBarcodeNoiseReduction", .Maximum = 1000000, .Width = 80}
        Me.chkBarcodeMultipleRead = New CheckBox() With {.Name = "chkBarcodeMultipleRead", .Text = "Barcode Multiple Read", .AutoSize = True}
        Me.Label46 = New Label() With {.Name = "Label46", .Text = "Barcode Noise Reduction:", .AutoSize = True}
        Me.chkBarcodeUseDefault = New CheckBox() With {.Name = "chkBarcodeUseDefault", .Text = "Barcode Use Default", .AutoSize = True}
        Me.txtBarcodeQuietZoneSize = New NumericUpDown() With {.Name = "txtBarcodeQuietZoneSize", .Maximum = 1000000, .Width = 80}
        Me.Label47 = New Label() With {.Name = "Label47", .Text = "Barcode Quiet Zone Size:", .AutoSize = True}
        Me.txtBarcodeSkewTolerance = New NumericUpDown() With {.Name = "txtBarcodeSkewTolerance", .Maximum = 1000000, .Width = 80}
        Me.Label48 = New Label() With {.Name = "Label48", .Text = "Barcode Skew Tolerance:", .AutoSize = True}
        Me.txtBarcodeMinSpaceBarWidth = New NumericUpDown() With {.Name = "txtBarcodeMinSpaceBarWidth", .Maximum = 1000000, .Width = 80}
        Me.Label49 = New Label() With {.Name = "Label49", .Text = "Barcode Min Space Bar Width:", .AutoSize = True}
        Me.chkBarcodeMedianFilter = New CheckBox() With {.Name = "chkBarcodeMedianFilter", .Text = "Barcode Median Filter", .AutoSize = True}
        Me.Label50 = New Label() With {.Name = "Label50", .Text = "", .AutoSize = True}
        Me.WorkSetAppearance = New TabPage() With {.Name = "WorkSetAppearance", .Text = "Appearance", .AutoScroll = True}
        Me.lblFrameColors = New Label() With {.Name = "lblFrameColors", .Text = "Frame Colors", .AutoSize = True}
        Me.colorFrameSelectedLabel = New Button() With {.Name = "colorFrameSelectedLabel", .Text = "color Frame Selected Label", .Size = New Size(198, 25)}
        Me.colorFrameAlternativeLabel = New Button() With {.Name = "colorFrameAlternativeLabel", .Text = "color Frame Alternative Label", .Size = New Size(219, 25)}
        Me.colorFrameLabel = New Button() With {.Name = "colorFrameLabel", .Text = "color Frame Label", .Size = New Size(135, 25)}
        Me.colorFrameSelected = New Button() With {.Name = "colorFrameSelected", .Text = "color Frame Selected", .Size = New Size(156, 25)}
        Me.colorFrameAlternative = New Button() With {.Name = "colorFrameAlternative", .Text = "color Frame Alternative", .Size = New Size(177, 25)}
        Me.Label17 = New Label() With {.Name = "Label17", .Text = "Field Max Size:", .AutoSize = True}
        Me.txtThubanHttpItemName = New TextBox() With {.Name = "txtThubanHttpItemName", .Width = 260}
        Me.Label10 = New Label() With {.Name = "Label10", .Text = "Field Value List:", .AutoSize = True}
        Me.txtThubanHttpFields = New TextBox() With {.Name = "txtThubanHttpFields", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.txtThubanHttpUpdateCriteria = New TextBox() With {.Name = "txtThubanHttpUpdateCriteria", .Width = 260}
        Me.Label73 = New Label() With {.Name = "Label73", .Text = "Field Config:", .AutoSize = True}
        Me.WorkSetButtons = New TabPage() With {.Name = "WorkSetButtons", .Text = "Buttons", .AutoScroll = True}
        Me.clbVisualCustomizationMainButtons = New CheckedListBox() With {.Name = "clbVisualCustomizationMainButtons", .CheckOnClick = True, .Size = New Size(260, 100)}
        Me.lblVisualCustomizationMainButtons = New Label() With {.Name = "lblVisualCustomizationMainButtons", .Text = "Visual Customization Main Buttons", .AutoSize = True}
        Me.lblVisualCustomizationThumbsButtons = New Label() With {.Name = "lblVisualCustomizationThumbsButtons", .Text = "Visual Customization Thumbs Buttons", .AutoSize = True}
        Me.clbVisualCustomizationThumbsButtons = New CheckedListBox() With {.Name = "clbVisualCustomizationThumbsButtons", .CheckOnClick = True, .Size = New Size(260, 100)}
        Me.clbVisualCustomizationDocumentButtons = New CheckedListBox() With {.Name = "clbVisualCustomizationDocumentButtons", .CheckOnClick = True, .Size = New Size(260, 100)}
        Me.lblVisualCustomizationDocumentButtons = New Label() With {.Name = "lblVisualCustomizationDocumentButtons", .Text = "Visual Customization Document Buttons", .AutoSize = True}
        Me.WorksetOutputSharepoint = New TabPage() With {.Name = "WorksetOutputSharepoint", .Text = "Output Sharepoint", .AutoScroll = True}
        Me.cb_ReleaseSharepoint = New CheckBox() With {.Name = "cb_ReleaseSharepoint", .Text = "Release Sharepoint", .AutoSize = True}
        Me.lblOutputSharepointUploadName = New Label() With {.Name = "lblOutputSharepointUploadName", .Text = "Output Sharepoint Upload Name", .AutoSize = True}
        Me.txtOutputSharepointUploadName = New TextBox() With {.Name = "txtOutputSharepointUploadName", .Width = 260}
        Me.Label78 = New Label() With {.Name = "Label78", .Text = "Output Sharepoint Sec File:", .AutoSize = True}
        Me.lvOutputSharepointFields = New ListView() With {.Name = "lvOutputSharepointFields", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.ColumnHeader15 = New ColumnHeader() With {.Text = "Field", .Width = 100}
        Me.ColumnHeader16 = New ColumnHeader() With {.Text = "Type", .Width = 100}
        Me.btnOutputSharepointQueryFields = New Button() With {.Name = "btnOutputSharepointQueryFields", .Text = "Output Sharepoint Query Fields", .Size = New Size(226, 25)}
        Me.Label81 = New Label() With {.Name = "Label81", .Text = "Output Sharepoint Library Name:", .AutoSize = True}
        Me.txtOutputSharepointLibraryName = New TextBox() With {.Name = "txtOutputSharepointLibraryName", .Width = 260}
        Me.Label82 = New Label() With {.Name = "Label82", .Text = "Output Sharepoint URL:", .AutoSize = True}
        Me.lvOutputSharepointURL = New ListView() With {.Name = "lvOutputSharepointURL", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.SharepointLibName = New ColumnHeader() With {.Text = "Library", .Width = 100}
        Me.SharepointLibCreationDate = New ColumnHeader() With {.Text = "Created", .Width = 100}
        Me.SharepointLibItemCount = New ColumnHeader() With {.Text = "Items", .Width = 100}
        Me.btnOutputSharepointQueryLibraries = New Button() With {.Name = "btnOutputSharepointQueryLibraries", .Text = "Output Sharepoint Query Libraries", .Size = New Size(247, 25)}
        Me.btnOutputSharepointServerPing = New Button() With {.Name = "btnOutputSharepointServerPing", .Text = "Output Sharepoint Server Ping", .Size = New Size(219, 25)}
        Me.btnConfigWorkset = New ToolStripButton() With {.Name = "btnConfigWorkset", .Text = "Workset"}
        Me.SeparatorWorkSet = New ToolStripSeparator() With {.Name = "SeparatorWorkSet"}
        Me.clb_SaveAsPDF_MetaDataFields = New CheckedListBox() With {.Name = "clb_SaveAsPDF_MetaDataFields", .CheckOnClick = True, .Size = New Size(260, 100)}
        Me.Label86 = New Label() With {.Name = "Label86", .Text = "Field Barcode:", .AutoSize = True}
        Me.WorksetWebServiceValidation = New TabPage() With {.Name = "WorksetWebServiceValidation", .Text = "Web Service Validation", .AutoScroll = True}
        Me.btnWebServiceSOAPCheck = New Button() With {.Name = "btnWebServiceSOAPCheck", .Text = "Web Service SOAP Check", .Size = New Size(170, 25)}
        Me.Label91 = New Label() With {.Name = "Label91", .Text = "Web Service SOAP Envelope:", .AutoSize = True}
        Me.txtWebServiceSOAPEnvelope = New TextBox() With {.Name = "txtWebServiceSOAPEnvelope", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.Label90 = New Label() With {.Name = "Label90", .Text = "Web Service SOAP Action:", .AutoSize = True}
        Me.txtWebServiceSOAPAction = New TextBox() With {.Name = "txtWebServiceSOAPAction", .Width = 260}
        Me.Label87 = New Label() With {.Name = "Label87", .Text = "Web Service Endpoint:", .AutoSize = True}
        Me.Label88 = New Label() With {.Name = "Label88", .Text = "Web Service User:", .AutoSize = True}
        Me.Label89 = New Label() With {.Name = "Label89", .Text = "Web Service Pass:", .AutoSize = True}
        Me.txtWebServicePass = New TextBox() With {.Name = "txtWebServicePass", .Width = 260}
        Me.txtWebServiceUser = New TextBox() With {.Name = "txtWebServiceUser", .Width = 260}
        Me.txtWebServiceEndpoint = New TextBox() With {.Name = "txtWebServiceEndpoint", .Width = 260}
        Me.chkWebServiceValidate = New CheckBox() With {.Name = "chkWebServiceValidate", .Text = "Web Service Validate", .AutoSize = True}
        Me.btnWebServiceTestCurrentDoc = New Button() With {.Name = "btnWebServiceTestCurrentDoc", .Text = "Web Service Test Current Doc", .Size = New Size(212, 25)}
        Me.btnFieldSharepointMetadata = New Button() With {.Name = "btnFieldSharepointMetadata", .Text = "Field Sharepoint Metadata", .Size = New Size(191, 25)}
        Me.btnCheckBarcodes = New Button() With {.Name = "btnCheckBarcodes", .Text = "Check Barcodes", .Size = New Size(114, 25)}
        Me.btnWebServiceSOAPViewMsg = New Button() With {.Name = "btnWebServiceSOAPViewMsg", .Text = "Web Service SOAP View Msg", .Size = New Size(191, 25)}
        Me.btnCheckBarcodesWithConfig = New Button() With {.Name = "btnCheckBarcodesWithConfig", .Text = "Check Barcodes With Config", .Size = New Size(198, 25)}
        Me.btnCheckBarcodesWithoutConfig = New Button() With {.Name = "btnCheckBarcodesWithoutConfig", .Text = "Check Barcodes Without Config", .Size = New Size(219, 25)}
        Me.WorksetCustomButtons = New TabPage() With {.Name = "WorksetCustomButtons", .Text = "Custom Buttons", .AutoScroll = True}
        Me.chkCustomButtons = New CheckBox() With {.Name = "chkCustomButtons", .Text = "Custom Buttons", .AutoSize = True}
        Me.txtCustomButton1Name = New TextBox() With {.Name = "txtCustomButton1Name", .Width = 260}
        Me.Label93 = New Label() With {.Name = "Label93", .Text = "Custom Button1 Name:", .AutoSize = True}
        Me.txtCustomButton3Name = New TextBox() With {.Name = "txtCustomButton3Name", .Width = 260}
        Me.Label95 = New Label() With {.Name = "Label95", .Text = "Custom Button3 Name:", .AutoSize = True}
        Me.txtCustomButton2Name = New TextBox() With {.Name = "txtCustomButton2Name", .Width = 260}
        Me.Label94 = New Label() With {.Name = "Label94", .Text = "Custom Button2 Name:", .AutoSize = True}
        Me.WorksetInputScanner = New TabPage() With {.Name = "WorksetInputScanner", .Text = "Input Scanner", .AutoScroll = True}
        Me.Label97 = New Label() With {.Name = "Label97", .Text = "Input Scan Device:", .AutoSize = True}
        Me.rbInputScanMemFile = New RadioButton() With {.Name = "rbInputScanMemFile", .Text = "Input Scan Mem File", .AutoSize = True}
        Me.rbInputScanMemory = New RadioButton() With {.Name = "rbInputScanMemory", .Text = "Input Scan Memory", .AutoSize = True}
        Me.rbInputScanNative = New RadioButton() With {.Name = "rbInputScanNative", .Text = "Input Scan Native", .AutoSize = True}
        Me.Label96 = New Label() With {.Name = "Label96", .Text = "Input Scan Default:", .AutoSize = True}
        Me.chkInputScanShowUI = New CheckBox() With {.Name = "chkInputScanShowUI", .Text = "Input Scan Show UI", .AutoSize = True}
        Me.chkInputScanShowScannerSelector = New CheckBox() With {.Name = "chkInputScanShowScannerSelector", .Text = "Input Scan Show Scanner Selector", .AutoSize = True}
        Me.WorkSetInputFS = New TabPage() With {.Name = "WorkSetInputFS", .Text = "Input FS", .AutoScroll = True}
        Me.WorksetRecognition = New TabPage() With {.Name = "WorksetRecognition", .Text = "Recognition", .AutoScroll = True}
        Me.Label69 = New Label() With {.Name = "Label69", .Text = "", .AutoSize = True}
        Me.lvConfigureDataExtraction = New ListView() With {.Name = "lvConfigureDataExtraction", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.ColumnHeader19 = New ColumnHeader() With {.Text = "Configuration", .Width = 100}
        Me.ColumnHeader20 = New ColumnHeader() With {.Text = "Templates", .Width = 100}
        Me.Label102 = New Label() With {.Name = "Label102", .Text = "Output Kb Limit Per File:", .AutoSize = True}
        Me.txt_OutputKbLimitPerFile = New NumericUpDown() With {.Name = "txt_OutputKbLimitPerFile", .Maximum = 1000000, .Width = 80}
        Me.chk_OutputKbLimitPerFile = New CheckBox() With {.Name = "chk_OutputKbLimitPerFile", .Text = "Output Kb Limit Per File", .AutoSize = True}
        Me.btnThubanInputCheckConnection = New Button() With {.Name = "btnThubanInputCheckConnection", .Text = "Thuban Input Check Connection", .Size = New Size(219, 25)}
        Me.btn_ConfigZoneBarcodeAdv = New Button() With {.Name = "btn_ConfigZoneBarcodeAdv", .Text = "Config Zone Barcode Adv", .Size = New Size(177, 25)}
        Me.btn_ConfigCaptureAdv = New Button() With {.Name = "btn_ConfigCaptureAdv", .Text = "Config Capture Adv", .Size = New Size(142, 25)}
        Me.Label104 = New Label() With {.Name = "Label104", .Text = "Field Barcode Zone:", .AutoSize = True}
        Me.chk_ReleaseIndexFileName = New CheckBox() With {.Name = "chk_ReleaseIndexFileName", .Text = "Release Index File Name", .AutoSize = True}
        Me.txt_ReleaseIndexFilePath = New TextBox() With {.Name = "txt_ReleaseIndexFilePath", .Width = 260}
        Me.rbInputScanDefault = New RadioButton() With {.Name = "rbInputScanDefault", .Text = "Input Scan Default", .AutoSize = True}
        Me.txtThubanInputFieldsCriteria = New TextBox() With {.Name = "txtThubanInputFieldsCriteria", .Width = 260}
        Me.rbThubanInputConnectHttpService = New RadioButton() With {.Name = "rbThubanInputConnectHttpService", .Text = "Thuban Input Connect Http Service", .AutoSize = True}
        Me.rbThubanInputConnectIntegrated = New RadioButton() With {.Name = "rbThubanInputConnectIntegrated", .Text = "Thuban Input Connect Integrated", .AutoSize = True}
        Me.cmbThubanInputFieldsCriteriaClass = New ComboBox() With {.Name = "cmbThubanInputFieldsCriteriaClass", .Width = 260}
        Me.Label43 = New Label() With {.Name = "Label43", .Text = "Thuban Input Fields Criteria Class:", .AutoSize = True}
        Me.Label105 = New Label() With {.Name = "Label105", .Text = "Thuban Input Fields Bring This:", .AutoSize = True}
        Me.chkThubanInputFieldsCriteria = New CheckBox() With {.Name = "chkThubanInputFieldsCriteria", .Text = "Thuban Input Fields Criteria", .AutoSize = True}
        Me.chkThubanInputSQLCriteria = New CheckBox() With {.Name = "chkThubanInputSQLCriteria", .Text = "Thuban Input SQL Criteria", .AutoSize = True}
        Me.btnBatchImportFromTh = New ToolStripButton() With {.Name = "btnBatchImportFromTh", .Text = "Import Thuban"}
        Me.chkThubanImport = New CheckBox() With {.Name = "chkThubanImport", .Text = "Thuban Import", .AutoSize = True}
        Me.Label106 = New Label() With {.Name = "Label106", .Text = "Thuban Input Field IDU:", .AutoSize = True}
        Me.txtThubanInputFieldsBringThis = New TextBox() With {.Name = "txtThubanInputFieldsBringThis", .Width = 260}
        Me.btnSQLExecuteWithCurrentDoc = New Button() With {.Name = "btnSQLExecuteWithCurrentDoc", .Text = "SQL Execute With Current Doc", .Size = New Size(212, 25)}
        Me.cmbThubanInputFieldIDU = New ComboBox() With {.Name = "cmbThubanInputFieldIDU", .Width = 260}
        Me.Label107 = New Label() With {.Name = "Label107", .Text = "Export Reorder Doc Criteria:", .AutoSize = True}
        Me.Label108 = New Label() With {.Name = "Label108", .Text = "Export Reorder Page Criteria:", .AutoSize = True}
        Me.cmbExportReorderPageCriteria = New ComboBox() With {.Name = "cmbExportReorderPageCriteria", .Width = 260}
        Me.cmbExportReorderDocCriteria = New ComboBox() With {.Name = "cmbExportReorderDocCriteria", .Width = 260}
        Me.gbProcessing = New GroupBox() With {.Name = "gbProcessing", .Text = "Processing", .Visible = False}
        Me.pbProcessing = New ProgressBar() With {.Name = "pbProcessing", .Size = New Size(280, 20)}
        Me.lblProcesing = New Label() With {.Name = "lblProcesing", .Text = "Procesing", .AutoSize = True}
        Me.picProcessingClock = New PictureBox() With {.Name = "picProcessingClock", .Size = New Size(32, 32), .SizeMode = PictureBoxSizeMode.Zoom}
        Me.WorksetInputSharepoint = New TabPage() With {.Name = "WorksetInputSharepoint", .Text = "Input Sharepoint", .AutoScroll = True}
        Me.btnSharepointInputCheckSite = New Button() With {.Name = "btnSharepointInputCheckSite", .Text = "Sharepoint Input Check Site", .Size = New Size(205, 25)}
        Me.Label112 = New Label() With {.Name = "Label112", .Text = "Sharepoint Input Library:", .AutoSize = True}
        Me.txtSharepointInputLibrary = New TextBox() With {.Name = "txtSharepointInputLibrary", .Width = 260}
        Me.Label113 = New Label() With {.Name = "Label113", .Text = "Sharepoint Input Lists:", .AutoSize = True}
        Me.lvSharepointInputLists = New ListView() With {.Name = "lvSharepointInputLists", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.ColumnHeader21 = New ColumnHeader() With {.Text = "Title", .Width = 100}
        Me.ColumnHeader22 = New ColumnHeader() With {.Text = "Created", .Width = 100}
        Me.ColumnHeader23 = New ColumnHeader() With {.Text = "Items", .Width = 100}
        Me.btnSharepointInputCheckLibrary = New Button() With {.Name = "btnSharepointInputCheckLibrary", .Text = "Sharepoint Input Check Library", .Size = New Size(226, 25)}
        Me.chkSharepointInput = New CheckBox() With {.Name = "chkSharepointInput", .Text = "Sharepoint Input", .AutoSize = True}
        Me.Label115 = New Label() With {.Name = "Label115", .Text = "Sharepoint Input Criteria:", .AutoSize = True}
        Me.rtSharepointInputCriteria = New RichTextBox() With {.Name = "rtSharepointInputCriteria", .Size = New Size(520, 100)}
        Me.btnSharepointInputDefaultCriteria = New Button() With {.Name = "btnSharepointInputDefaultCriteria", .Text = "Sharepoint Input Default Criteria", .Size = New Size(247, 25)}
        Me.ColumnHeader24 = New ColumnHeader() With {.Text = "Internal name", .Width = 100}
        Me.btnBatchImportFromSp = New ToolStripButton() With {.Name = "btnBatchImportFromSp", .Text = "Import SharePoint"}
        Me.ColumnHeader25 = New ColumnHeader() With {.Text = "Items", .Width = 100}
        Me.ColumnHeader26 = New ColumnHeader() With {.Text = "", .Width = 100}
        Me.cmbInputScanDevice = New ComboBox() With {.Name = "cmbInputScanDevice", .Width = 260}
        Me.chkInputScanForceScanDevice = New CheckBox() With {.Name = "chkInputScanForceScanDevice", .Text = "Input Scan Force Scan Device", .AutoSize = True}
        Me.WorkSetOutputWebservice = New TabPage() With {.Name = "WorkSetOutputWebservice", .Text = "Output Webservice", .AutoScroll = True}
        Me.btnReleaseWebServiceShowMsg = New Button() With {.Name = "btnReleaseWebServiceShowMsg", .Text = "Release Web Service Show Msg", .Size = New Size(212, 25)}
        Me.btnReleaseWebServiceUseCurrentDoc = New Button() With {.Name = "btnReleaseWebServiceUseCurrentDoc", .Text = "Release Web Service Use Current Doc", .Size = New Size(261, 25)}
        Me.cbReleaseWebService = New CheckBox() With {.Name = "cbReleaseWebService", .Text = "Release Web Service", .AutoSize = True}
        Me.btnReleaseWebServiceConsume = New Button() With {.Name = "btnReleaseWebServiceConsume", .Text = "Release Web Service Consume", .Size = New Size(205, 25)}
        Me.Label40 = New Label() With {.Name = "Label40", .Text = "Output Rest Sec File:", .AutoSize = True}
        Me.txtOutputRestJson = New TextBox() With {.Name = "txtOutputRestJson", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.WorkSetOutputGdrive = New TabPage() With {.Name = "WorkSetOutputGdrive", .Text = "Output Gdrive", .AutoScroll = True}
        Me.btnOutputGdriveTest = New Button() With {.Name = "btnOutputGdriveTest", .Text = "Output Gdrive Test", .Size = New Size(142, 25)}
        Me.cbReleaseGDrive = New CheckBox() With {.Name = "cbReleaseGDrive", .Text = "Release G Drive", .AutoSize = True}
        Me.WorkSetService = New TabPage() With {.Name = "WorkSetService", .Text = "Service", .AutoScroll = True}
        Me.WorksetDescription = New TabPage() With {.Name = "WorksetDescription", .Text = "Description", .AutoScroll = True}
        Me.Label120 = New Label() With {.Name = "Label120", .Text = "Service Schedule No Items:", .AutoSize = True}
        Me.Label85 = New Label() With {.Name = "Label85", .Text = "Workstep Version:", .AutoSize = True}
        Me.rtWorkstepChangeLog = New RichTextBox() With {.Name = "rtWorkstepChangeLog", .Size = New Size(520, 100)}
        Me.rtWorkstepDescription = New RichTextBox() With {.Name = "rtWorkstepDescription", .Size = New Size(520, 100)}
        Me.lvServiceSchedule = New ListView() With {.Name = "lvServiceSchedule", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.txtServiceSchedule = New ColumnHeader() With {.Text = "Day", .Width = 100}
        Me.txtWorkstepVersion = New TextBox() With {.Name = "txtWorkstepVersion", .Width = 260}
        Me.chkWorkstepVersioning = New CheckBox() With {.Name = "chkWorkstepVersioning", .Text = "Workstep Versioning", .AutoSize = True}
        Me.rbServiceScheduleOn = New RadioButton() With {.Name = "rbServiceScheduleOn", .Text = "Service Schedule On", .AutoSize = True}
        Me.rbServiceScheduleAlways = New RadioButton() With {.Name = "rbServiceScheduleAlways", .Text = "Service Schedule Always", .AutoSize = True}
        Me.Label122 = New Label() With {.Name = "Label122", .Text = "Service Schedule From:", .AutoSize = True}
        Me.Label125 = New Label() With {.Name = "Label125", .Text = "Service Schedule To:", .AutoSize = True}
        Me.cmbServiceScheduleNoItems = New NumericUpDown() With {.Name = "cmbServiceScheduleNoItems", .Maximum = 1000000, .Width = 80}
        Me.cmbServiceScheduleEachMin = New NumericUpDown() With {.Name = "cmbServiceScheduleEachMin", .Maximum = 1000000, .Width = 80}
        Me.cmbServiceScheduleTo = New NumericUpDown() With {.Name = "cmbServiceScheduleTo", .Maximum = 1000000, .Width = 80}
        Me.cmbServiceScheduleFrom = New NumericUpDown() With {.Name = "cmbServiceScheduleFrom", .Maximum = 1000000, .Width = 80}
        Me.Label121 = New Label() With {.Name = "Label121", .Text = "Service Schedule Day:", .AutoSize = True}
        Me.Label127 = New Label() With {.Name = "Label127", .Text = "Service Schedule Each Sec:", .AutoSize = True}
        Me.cmbServiceScheduleDay = New ComboBox() With {.Name = "cmbServiceScheduleDay", .Width = 260}
        Me.cmbServiceScheduleDay.Items.AddRange(New Object() {"All", "Week", "Wknd", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun"})
        Me.Label126 = New Label() With {.Name = "Label126", .Text = "Service Schedule Each Min:", .AutoSize = True}
        Me.chkService = New CheckBox() With {.Name = "chkService", .Text = "Service", .AutoSize = True}
        Me.lblServiceSchedule = New Label() With {.Name = "lblServiceSchedule", .Text = "Service Schedule", .AutoSize = True}
        Me.ColumnHeader27 = New ColumnHeader() With {.Text = "From", .Width = 100}
        Me.ColumnHeader28 = New ColumnHeader() With {.Text = "To", .Width = 100}
        Me.ColumnHeader29 = New ColumnHeader() With {.Text = "Each", .Width = 100}
        Me.txt_SQLDataValidation = New RichTextBox() With {.Name = "txt_SQLDataValidation", .Size = New Size(520, 100)}
        Me.chkInputEnableNested = New CheckBox() With {.Name = "chkInputEnableNested", .Text = "Input Enable Nested", .AutoSize = True}
        Me.cmbInputFieldPath = New ComboBox() With {.Name = "cmbInputFieldPath", .Width = 260}
        Me.Label124 = New Label() With {.Name = "Label124", .Text = "Input Field Name Separator Order:", .AutoSize = True}
        Me.Label129 = New Label() With {.Name = "Label129", .Text = "Input Field Path:", .AutoSize = True}
        Me.cmbInputPDFRenderizationFormat = New ComboBox() With {.Name = "cmbInputPDFRenderizationFormat", .Width = 260}
        Me.chkViewPagesInNativeViewer = New CheckBox() With {.Name = "chkViewPagesInNativeViewer", .Text = "View Pages In Native Viewer", .AutoSize = True}
        Me.chk_OutputAllowDocsWithoutPages = New CheckBox() With {.Name = "chk_OutputAllowDocsWithoutPages", .Text = "Output Allow Docs Without Pages", .AutoSize = True}
        Me.OpenFileDialog1 = New OpenFileDialog()
        Me.chk_ReleaseBatchComplete = New CheckBox() With {.Name = "chk_ReleaseBatchComplete", .Text = "Release Batch Complete", .AutoSize = True}
        Me.Label143 = New Label() With {.Name = "Label143", .Text = "Release Batch Complete Path:", .AutoSize = True}
        Me.btnReleaseBatchCompletePath = New Button() With {.Name = "btnReleaseBatchCompletePath", .Text = "Release Batch Complete Path", .Size = New Size(205, 25)}
        Me.txtReleaseBatchCompletePath = New TextBox() With {.Name = "txtReleaseBatchCompletePath", .Width = 260}
        Me.lblAction = New Label() With {.Name = "lblAction", .Text = "Action", .AutoSize = True}
        Me.btnWorkbenchManager = New ToolStripButton() With {.Name = "btnWorkbenchManager", .Text = "Workbenches"}
        Me.StatusDailyStatics = New ToolStripStatusLabel() With {.Name = "StatusDailyStatics"}
        Me.StatusBatchPages = New ToolStripStatusLabel() With {.Name = "StatusBatchPages"}
        Me.tsConfigureDataExtraction = New ToolStrip() With {.Name = "tsConfigureDataExtraction", .Dock = DockStyle.None, .GripStyle = ToolStripGripStyle.Hidden}
        Me.btnConfigureDataExtraction = New ToolStripButton() With {.Name = "btnConfigureDataExtraction", .Text = "Edit"}
        Me.btnConfigureDataExtractionDown = New ToolStripButton() With {.Name = "btnConfigureDataExtractionDown", .Text = "Configure Data Extraction Down"}
        Me.btnConfigureDataExtractionRefresh = New ToolStripButton() With {.Name = "btnConfigureDataExtractionRefresh", .Text = "Configure Data Extraction Refresh"}
        Me.btnConfigureDataExtractionUp = New ToolStripButton() With {.Name = "btnConfigureDataExtractionUp", .Text = "Configure Data Extraction Up"}
        Me.btnConfigureDataExtractionSave = New ToolStripButton() With {.Name = "btnConfigureDataExtractionSave", .Text = "Configure Data Extraction Save"}
        Me.StatusUserID = New ToolStripStatusLabel() With {.Name = "StatusUserID"}
        Me.tsWorkSetConfig = New ToolStrip() With {.Name = "tsWorkSetConfig", .Dock = DockStyle.Top}
        Me.btnWorkSetNew = New ToolStripButton() With {.Name = "btnWorkSetNew", .Text = "New"}
        Me.btnWorkSetSave = New ToolStripButton() With {.Name = "btnWorkSetSave", .Text = "Save"}
        Me.btnWorkSetDelete = New ToolStripButton() With {.Name = "btnWorkSetDelete", .Text = "Delete"}
        Me.btnWorksetClone = New ToolStripButton() With {.Name = "btnWorksetClone", .Text = "Clone"}
        Me.btnWorkSetImportXML = New ToolStripButton() With {.Name = "btnWorkSetImportXML", .Text = "Import XML"}
        Me.ToolStripSeparator1 = New ToolStripSeparator() With {.Name = "ToolStripSeparator1"}
        Me.cmbWorksetConfigTabs = New ToolStripComboBox() With {.Name = "cmbWorksetConfigTabs"}
        Me.PanelDocumentSearch = New Panel() With {.Name = "PanelDocumentSearch", .Visible = False}
        Me.txtDocSearchCriteria = New TextBox() With {.Name = "txtDocSearchCriteria", .Width = 260}
        Me.lblSearchCriteria = New Label() With {.Name = "lblSearchCriteria", .Text = "Search Criteria", .AutoSize = True}
        Me.lblDocSearchResult = New Label() With {.Name = "lblDocSearchResult", .Text = "Doc Search Result", .AutoSize = True}
        Me.lvDocSearchResult = New ListView() With {.Name = "lvDocSearchResult", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.lvDocumentSearchMatch = New ColumnHeader() With {.Text = "Match", .Width = 100}
        Me.btnDocSearchHide = New Button() With {.Name = "btnDocSearchHide", .Text = "Hide", .Size = New Size(75, 25)}
        Me.btnBatchInputFilesystemCancel = New Button() With {.Name = "btnBatchInputFilesystemCancel", .Text = "Cancel", .Size = New Size(75, 25), .Visible = False}
        Me.rb_SaveAsPDFTextLayer = New RadioButton() With {.Name = "rb_SaveAsPDFTextLayer", .Text = "PDF with text layer", .AutoSize = True}
        Me.PanelThubanWorkflow = New Panel() With {.Name = "PanelThubanWorkflow", .Visible = False}
        Me.lblThubanWorkflow = New Label() With {.Name = "lblThubanWorkflow", .Text = "Thuban Workflow", .AutoSize = True}
        Me.txtThubanInputWorkflowTray = New ComboBox() With {.Name = "txtThubanInputWorkflowTray", .Width = 260}
        Me.btnBatchQA = New ToolStripButton() With {.Name = "btnBatchQA", .Text = "QA"}
        Me.PanelQA = New Panel() With {.Name = "PanelQA", .Visible = False}
        Me.Label147 = New Label() With {.Name = "Label147", .Text = "Validate QA Show Field Name Filter:", .AutoSize = True}
        Me.cmbValidateQAShowFieldNameFilter = New ComboBox() With {.Name = "cmbValidateQAShowFieldNameFilter", .Width = 260}
        Me.Label146 = New Label() With {.Name = "Label146", .Text = "Validate QA Show Field Value Filter:", .AutoSize = True}
        Me.Label144 = New Label() With {.Name = "Label144", .Text = "", .AutoSize = True}
        Me.btnValidateQAShowConsecutiveBlank = New Button() With {.Name = "btnValidateQAShowConsecutiveBlank", .Text = "Validate QA Show Consecutive Blank", .Size = New Size(254, 25)}
        Me.btnValidateQAShowBlankPages = New Button() With {.Name = "btnValidateQAShowBlankPages", .Text = "Validate QA Show Blank Pages", .Size = New Size(212, 25)}
        Me.btnValidateQAShowByFields = New Button() With {.Name = "btnValidateQAShowByFields", .Text = "Validate QA Show By Fields", .Size = New Size(198, 25)}
        Me.cmbValidateQAShowFieldValueFilter = New ComboBox() With {.Name = "cmbValidateQAShowFieldValueFilter", .Width = 260}
        Me.btnValidateQAShowAllPages = New Button() With {.Name = "btnValidateQAShowAllPages", .Text = "Validate QA Show All Pages", .Size = New Size(198, 25)}
        Me.btnValidateQAShowByDocs = New Button() With {.Name = "btnValidateQAShowByDocs", .Text = "Validate QA Show By Docs", .Size = New Size(184, 25)}
        Me.Label151 = New Label() With {.Name = "Label151", .Text = "QA Thumbs X:", .AutoSize = True}
        Me.Label148 = New Label() With {.Name = "Label148", .Text = "", .AutoSize = True}
        Me.btnValidateQActionRotatePages = New Button() With {.Name = "btnValidateQActionRotatePages", .Text = "Validate Q Action Rotate Pages", .Size = New Size(226, 25)}
        Me.btnValidateQActionDeletePages = New Button() With {.Name = "btnValidateQActionDeletePages", .Text = "Validate Q Action Delete Pages", .Size = New Size(226, 25)}
        Me.btnValidateQActionKeepPages = New Button() With {.Name = "btnValidateQActionKeepPages", .Text = "Validate Q Action Keep Pages", .Size = New Size(212, 25)}
        Me.Label152 = New Label() With {.Name = "Label152", .Text = "QA Thumbs Y:", .AutoSize = True}
        Me.Label149 = New Label() With {.Name = "Label149", .Text = "", .AutoSize = True}
        Me.Label150 = New Label() With {.Name = "Label150", .Text = "", .AutoSize = True}
        Me.PanelBlankPagesCriteria = New Panel() With {.Name = "PanelBlankPagesCriteria"}
        Me.Label153 = New Label() With {.Name = "Label153", .Text = "Delete Blank Pages Criteria:", .AutoSize = True}
        Me.Label154 = New Label() With {.Name = "Label154", .Text = "Validate QA Stage:", .AutoSize = True}
        Me.cmbValidateQAStage = New ComboBox() With {.Name = "cmbValidateQAStage", .Width = 260}
        Me.btnValidateQAOK = New Button() With {.Name = "btnValidateQAOK", .Text = "OK", .Size = New Size(75, 25)}
        Me.ToolStripSeparator2 = New ToolStripSeparator() With {.Name = "ToolStripSeparator2"}
        Me.btnValidateQACancel = New Button() With {.Name = "btnValidateQACancel", .Text = "Cancel", .Size = New Size(75, 25)}
        Me.btnThubanWorkflowHide = New Button() With {.Name = "btnThubanWorkflowHide", .Text = "Hide", .Size = New Size(75, 25)}
        Me.btnThubanWorkflowRefresh = New Button() With {.Name = "btnThubanWorkflowRefresh", .Text = "Thuban Workflow Refresh", .Size = New Size(177, 25)}
        Me.txt_FrameY = New NumericUpDown() With {.Name = "txt_FrameY", .Maximum = 1000000, .Width = 80}
        Me.txt_FrameX = New NumericUpDown() With {.Name = "txt_FrameX", .Maximum = 1000000, .Width = 80}
        Me.Label155 = New Label() With {.Name = "Label155", .Text = "", .AutoSize = True}
        Me.nupQAThumbsY = New NumericUpDown() With {.Name = "nupQAThumbsY", .Maximum = 1000000, .Width = 80}
        Me.nupQAThumbsX = New NumericUpDown() With {.Name = "nupQAThumbsX", .Maximum = 1000000, .Width = 80}
        Me.Label156 = New Label() With {.Name = "Label156", .Text = "", .AutoSize = True}
        Me.btnScanCancel = New Button() With {.Name = "btnScanCancel", .Text = "Cancel", .Size = New Size(75, 25), .Visible = False}
        Me.btnValidateQACancelReview = New Button() With {.Name = "btnValidateQACancelReview", .Text = "Validate QA Cancel Review", .Size = New Size(191, 25), .Visible = False}
        Me.txtFramesShowCriteria = New ComboBox() With {.Name = "txtFramesShowCriteria", .Width = 260}
        Me.txtFramesShowCriteria.Items.AddRange(New Object() {"ByDocs", "AllPages"})
        Me.Label157 = New Label() With {.Name = "Label157", .Text = "Frames Show Criteria:", .AutoSize = True}
        Me.txtServiceScheduleComplete = New TextBox() With {.Name = "txtServiceScheduleComplete", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.ColumnHeader30 = New ColumnHeader() With {.Text = "Enabled", .Width = 100}
        Me.gbServiceShedule = New GroupBox() With {.Name = "gbServiceShedule", .Text = "Service"}
        Me.btnServiceStart = New Button() With {.Name = "btnServiceStart", .Text = "Service Start", .Size = New Size(107, 25)}
        Me.btnServiceScheduleAdd = New Button() With {.Name = "btnServiceScheduleAdd", .Text = "Service Schedule Add", .Size = New Size(156, 25)}
        Me.btnServiceScheduleRemove = New Button() With {.Name = "btnServiceScheduleRemove", .Text = "Service Schedule Remove", .Size = New Size(177, 25)}
        Me.lblServiceStatus = New Label() With {.Name = "lblServiceStatus", .Text = "Service Status", .AutoSize = True}
        Me.btnServiceStop = New Button() With {.Name = "btnServiceStop", .Text = "Service Stop", .Size = New Size(100, 25)}
        Me.lblServiceStatusMsg = New Label() With {.Name = "lblServiceStatusMsg", .Text = "Service Status Msg", .AutoSize = True}
        Me.txtThubanInputUpdateError = New TextBox() With {.Name = "txtThubanInputUpdateError", .Width = 260}
        Me.Label123 = New Label() With {.Name = "Label123", .Text = "Thuban Input Update Error:", .AutoSize = True}
        Me.chkInputFSCriteriaAccess = New CheckBox() With {.Name = "chkInputFSCriteriaAccess", .Text = "Input FS Criteria Access", .AutoSize = True}
        Me.Label160 = New Label() With {.Name = "Label160", .Text = "Input FS Criteria Aging:", .AutoSize = True}
        Me.Label159 = New Label() With {.Name = "Label159", .Text = "Input FS Criteria Size:", .AutoSize = True}
        Me.Label158 = New Label() With {.Name = "Label158", .Text = "Input FS Criteria Flag:", .AutoSize = True}
        Me.txtInputFSCriteriaFlag = New TextBox() With {.Name = "txtInputFSCriteriaFlag", .Width = 260}
        Me.nupInputFSCriteriaSize = New NumericUpDown() With {.Name = "nupInputFSCriteriaSize", .Maximum = 1000000, .Width = 80}
        Me.Label128 = New Label() With {.Name = "Label128", .Text = "Input FS Error Dir:", .AutoSize = True}
        Me.nupInputFSCriteriaAging = New NumericUpDown() With {.Name = "nupInputFSCriteriaAging", .Maximum = 1000000, .Width = 80}
        Me.txtInputFolder = New TextBox() With {.Name = "txtInputFolder", .Width = 260}
        Me.nupInputFSFileCount = New NumericUpDown() With {.Name = "nupInputFSFileCount", .Maximum = 1000000, .Width = 80}
        Me.Label161 = New Label() With {.Name = "Label161", .Text = "Input FS File Count:", .AutoSize = True}
        Me.WorksetInputEmail = New TabPage() With {.Name = "WorksetInputEmail", .Text = "Input Email", .AutoScroll = True}
        Me.lblEmailInputMailboxName = New Label() With {.Name = "lblEmailInputMailboxName", .Text = "Email Input Mailbox Name", .AutoSize = True}
        Me.txtEmailInputMailboxName = New TextBox() With {.Name = "txtEmailInputMailboxName", .Width = 260}
        Me.chkEmailInput = New CheckBox() With {.Name = "chkEmailInput", .Text = "Email Input", .AutoSize = True}
        Me.btnEmailInputVerify = New Button() With {.Name = "btnEmailInputVerify", .Text = "Email Input Verify", .Size = New Size(142, 25)}
        Me.lblEmailInputFields = New Label() With {.Name = "lblEmailInputFields", .Text = "Email Input Fields", .AutoSize = True}
        Me.rtEmailInputFields = New RichTextBox() With {.Name = "rtEmailInputFields", .Size = New Size(520, 100)}
        Me.chkInputFieldsFromIndexFile = New CheckBox() With {.Name = "chkInputFieldsFromIndexFile", .Text = "Input Fields From Index File", .AutoSize = True}
        Me.nupEmailCount = New NumericUpDown() With {.Name = "nupEmailCount", .Maximum = 1000000, .Width = 80}
        Me.btnBatchImportFromMail = New ToolStripButton() With {.Name = "btnBatchImportFromMail", .Text = "Import mail"}
        Me.txtInputFSErrorDir = New TextBox() With {.Name = "txtInputFSErrorDir", .Width = 260}
        Me.chkInputDralanexBatches = New CheckBox() With {.Name = "chkInputDralanexBatches", .Text = "Input Dralanex Batches", .AutoSize = True}
        Me.Label167 = New Label() With {.Name = "Label167", .Text = "Release Batch Complete Rename:", .AutoSize = True}
        Me.txtReleaseBatchCompleteRename = New TextBox() With {.Name = "txtReleaseBatchCompleteRename", .Width = 260}
        Me.chkCaptureSingleBatch = New CheckBox() With {.Name = "chkCaptureSingleBatch", .Text = "Capture Single Batch", .AutoSize = True}
        Me.txt_Thuban_Class = New ComboBox() With {.Name = "txt_Thuban_Class", .Width = 260}
        Me.txt_FieldMask = New ComboBox() With {.Name = "txt_FieldMask", .Width = 260}
        Me.chkCaptureAutoNextBatch = New CheckBox() With {.Name = "chkCaptureAutoNextBatch", .Text = "Capture Auto Next Batch", .AutoSize = True}
        Me.cmbReleaseIndexFileFormat = New ComboBox() With {.Name = "cmbReleaseIndexFileFormat", .Width = 260}
        Me.lblSaveAsPDFTextLayerTimeout = New Label() With {.Name = "lblSaveAsPDFTextLayerTimeout", .Text = "Save As PDF Text Layer Timeout", .AutoSize = True}
        Me.nupSaveAsPDFTextLayerTimeout = New NumericUpDown() With {.Name = "nupSaveAsPDFTextLayerTimeout", .Maximum = 1000000, .Width = 80}
        Me.chkSaveAsPDFTextLayerTimeoutAction = New CheckBox() With {.Name = "chkSaveAsPDFTextLayerTimeoutAction", .Text = "Save As PDF Text Layer Timeout Action", .AutoSize = True}
        Me.btnThubanFieldsCreate = New Button() With {.Name = "btnThubanFieldsCreate", .Text = "Thuban Fields Create", .Size = New Size(156, 25)}
        Me.lblServiceMultithreading = New Label() With {.Name = "lblServiceMultithreading", .Text = "Service Multithreading", .AutoSize = True}
        Me.nupServiceMultithreading = New NumericUpDown() With {.Name = "nupServiceMultithreading", .Maximum = 1000000, .Width = 80}
        Me.chkServiceMultithreading = New CheckBox() With {.Name = "chkServiceMultithreading", .Text = "Service Multithreading", .AutoSize = True}
        Me.btnFeedback = New ToolStripButton() With {.Name = "btnFeedback", .Text = "Feedback"}
        Me.cmbServiceScheduleEachSec = New NumericUpDown() With {.Name = "cmbServiceScheduleEachSec", .Maximum = 1000000, .Width = 80}
        Me.lblSaveAsPDFTextLayerThreads = New Label() With {.Name = "lblSaveAsPDFTextLayerThreads", .Text = "Save As PDF Text Layer Threads", .AutoSize = True}
        Me.nupSaveAsPDFTextLayerThreads = New NumericUpDown() With {.Name = "nupSaveAsPDFTextLayerThreads", .Maximum = 1000000, .Width = 80}
        Me.chkSaveAsPDFTextLayerCheckFirst = New CheckBox() With {.Name = "chkSaveAsPDFTextLayerCheckFirst", .Text = "Save As PDF Text Layer Check First", .AutoSize = True}
        Me.lblSaveAsPDFTextLayerOptions = New Label() With {.Name = "lblSaveAsPDFTextLayerOptions", .Text = "Save As PDF Text Layer Options", .AutoSize = True}
        Me.lblSaveAsPDFTextLanguage = New Label() With {.Name = "lblSaveAsPDFTextLanguage", .Text = "Save As PDF Text Language", .AutoSize = True}
        Me.cmbSaveAsPDFTextLanguage = New ComboBox() With {.Name = "cmbSaveAsPDFTextLanguage", .Width = 260}
        Me.btnSharepointInputQuery = New Button() With {.Name = "btnSharepointInputQuery", .Text = "Sharepoint Input Query", .Size = New Size(170, 25)}
        Me.lblSharepointInputMaxDocs = New Label() With {.Name = "lblSharepointInputMaxDocs", .Text = "Sharepoint Input Max Docs", .AutoSize = True}
        Me.nupSharepointInputMaxDocs = New NumericUpDown() With {.Name = "nupSharepointInputMaxDocs", .Maximum = 1000000, .Width = 80}
        Me.txtOutputSharepointIfExists = New Label() With {.Name = "txtOutputSharepointIfExists", .Text = "Output Sharepoint If Exists", .AutoSize = True}
        Me.cmbOutputSharepointUploadStragey = New ComboBox() With {.Name = "cmbOutputSharepointUploadStragey", .Width = 260}
        Me.WorksetInputFTP = New TabPage() With {.Name = "WorksetInputFTP", .Text = "Input FTP", .AutoScroll = True}
        Me.chkFTPInput = New CheckBox() With {.Name = "chkFTPInput", .Text = "FTP Input", .AutoSize = True}
        Me.Label177 = New Label() With {.Name = "Label177", .Text = "Input FTP Timeout:", .AutoSize = True}
        Me.nupInputFTPTimeout = New NumericUpDown() With {.Name = "nupInputFTPTimeout", .Maximum = 1000000, .Width = 80}
        Me.btnInputFTPCheckConnection = New Button() With {.Name = "btnInputFTPCheckConnection", .Text = "Input FTP Check Connection", .Size = New Size(198, 25)}
        Me.txtInputFTPSourcePath = New TextBox() With {.Name = "txtInputFTPSourcePath", .Width = 260}
        Me.Label172 = New Label() With {.Name = "Label172", .Text = "Input PDF Renderization Format:", .AutoSize = True}
        Me.cmbInputFieldOwner = New ComboBox() With {.Name = "cmbInputFieldOwner", .Width = 260}
        Me.Label182 = New Label() With {.Name = "Label182", .Text = "Input Field Owner:", .AutoSize = True}
        Me.cmb_FieldConfig = New TextBox() With {.Name = "cmb_FieldConfig", .Width = 260}
        Me.txt_FieldBarcodeZone = New TextBox() With {.Name = "txt_FieldBarcodeZone", .Width = 260}
        Me.WorkSetOutputAmazonS3 = New TabPage() With {.Name = "WorkSetOutputAmazonS3", .Text = "Output Amazon S3", .AutoScroll = True}
        Me.cb_ReleaseAmazon = New CheckBox() With {.Name = "cb_ReleaseAmazon", .Text = "Release Amazon", .AutoSize = True}
        Me.btnConfigureDataExtractionChangeConfigs = New Button() With {.Name = "btnConfigureDataExtractionChangeConfigs", .Text = "Configure Data Extraction Change Configs", .Size = New Size(296, 25)}
        Me.Label12 = New Label() With {.Name = "Label12", .Text = "Field Min Size:", .AutoSize = True}
        Me.cmbOutputAmazonBucket = New ComboBox() With {.Name = "cmbOutputAmazonBucket", .Width = 260}
        Me.btnOutputAmazonCheck = New Button() With {.Name = "btnOutputAmazonCheck", .Text = "Output Amazon Check", .Size = New Size(149, 25)}
        Me.txtOutputAmazonDocName = New TextBox() With {.Name = "txtOutputAmazonDocName", .Width = 260}
        Me.Label185 = New Label() With {.Name = "Label185", .Text = "Output Amazon Doc Name:", .AutoSize = True}
        Me.Label184 = New Label() With {.Name = "Label184", .Text = "Output Amazon Bucket:", .AutoSize = True}
        Me.Label186 = New Label() With {.Name = "Label186", .Text = "Recognition Threads:", .AutoSize = True}
        Me.nupRecognitionThreads = New NumericUpDown() With {.Name = "nupRecognitionThreads", .Maximum = 1000000, .Width = 80}
        Me.cmbThubanInputMode = New ComboBox() With {.Name = "cmbThubanInputMode", .Width = 260}
        Me.cmbThubanPublishMode = New ComboBox() With {.Name = "cmbThubanPublishMode", .Width = 260}
        Me.cmbOutputAmazonSecFile = New ComboBox() With {.Name = "cmbOutputAmazonSecFile", .Width = 260}
        Me.Label183 = New Label() With {.Name = "Label183", .Text = "Output Amazon Sec File:", .AutoSize = True}
        Me.Label189 = New Label() With {.Name = "Label189", .Text = "", .AutoSize = True}
        Me.chkCaptureProtectBatchImport = New CheckBox() With {.Name = "chkCaptureProtectBatchImport", .Text = "Capture Protect Batch Import", .AutoSize = True}
        Me.chkThubanInputAutoOpen = New CheckBox() With {.Name = "chkThubanInputAutoOpen", .Text = "Thuban Input Auto Open", .AutoSize = True}
        Me.nupThubanInputAutoOpenThreads = New NumericUpDown() With {.Name = "nupThubanInputAutoOpenThreads", .Maximum = 1000000, .Width = 80}
        Me.Label181 = New Label() With {.Name = "Label181", .Text = "Thuban Input Auto Open Threads:", .AutoSize = True}
        Me.Label180 = New Label() With {.Name = "Label180", .Text = "Thuban Input Auto Open Cache Items:", .AutoSize = True}
        Me.nupThubanInputAutoOpenCacheItems = New NumericUpDown() With {.Name = "nupThubanInputAutoOpenCacheItems", .Maximum = 1000000, .Width = 80}
        Me.chkThubanInputWorkflowTray = New CheckBox() With {.Name = "chkThubanInputWorkflowTray", .Text = "Thuban Input Workflow Tray", .AutoSize = True}
        Me.cmbConfigureDataExtractionOCRLang = New ComboBox() With {.Name = "cmbConfigureDataExtractionOCRLang", .Width = 260}
        Me.lblOCRDictionary = New Label() With {.Name = "lblOCRDictionary", .Text = "OCR Dictionary", .AutoSize = True}
        Me.Label109 = New Label() With {.Name = "Label109", .Text = "Configure Data Extraction OCR Mode:", .AutoSize = True}
        Me.cmbConfigureDataExtractionOCRMode = New ComboBox() With {.Name = "cmbConfigureDataExtractionOCRMode", .Width = 260}
        Me.PanelConfigureDataExtractionConfigChanges = New Panel() With {.Name = "PanelConfigureDataExtractionConfigChanges"}
        Me.StatusStrip = New StatusStrip() With {.Name = "StatusStrip"}
        Me.cmbWorkSet = New ToolStripComboBox() With {.Name = "cmbWorkSet"}
        Me.SeparatorDocs = New ToolStripSeparator() With {.Name = "SeparatorDocs"}
        Me.btnScanBatch = New ToolStripButton() With {.Name = "btnScanBatch", .Text = "Scan"}
        Me.btnDocPrev = New ToolStripButton() With {.Name = "btnDocPrev", .Text = "<"}
        Me.txtDocsTotal = New ToolStripTextBox() With {.Name = "txtDocsTotal"}
        Me.btnDocNext = New ToolStripButton() With {.Name = "btnDocNext", .Text = ">"}
        Me.tsScanDocuments = New ToolStrip() With {.Name = "tsScanDocuments", .LayoutStyle = ToolStripLayoutStyle.Flow}
        Me.SeparatorBatch = New ToolStripSeparator() With {.Name = "SeparatorBatch"}
        Me.cmbBatches = New ToolStripComboBox() With {.Name = "cmbBatches"}
        Me.SeparatorViewPanes = New ToolStripSeparator() With {.Name = "SeparatorViewPanes"}
        Me.btnBatchRelease = New ToolStripButton() With {.Name = "btnBatchRelease", .Text = "Release"}
        Me.btnScannerShowGUI = New ToolStripButton() With {.Name = "btnScannerShowGUI", .Text = "Scanner UI", .CheckOnClick = True}
        Me.btnBatchDelete = New ToolStripButton() With {.Name = "btnBatchDelete", .Text = "Delete batch"}
        Me.FolderBrowserDialog1 = New FolderBrowserDialog()
        Me.btnBatchNew = New ToolStripButton() With {.Name = "btnBatchNew", .Text = "New batch"}
        Me.btnDocumentDelete = New ToolStripButton() With {.Name = "btnDocumentDelete", .Text = "Delete document"}
        Me.btnDocFirst = New ToolStripButton() With {.Name = "btnDocFirst", .Text = "|<"}
        Me.btnDocLast = New ToolStripButton() With {.Name = "btnDocLast", .Text = ">|"}
        Me.txtDocCurrent = New ToolStripTextBox() With {.Name = "txtDocCurrent"}
        Me.lblPageDash = New ToolStripLabel() With {.Name = "lblPageDash", .Text = "/"}
        Me.btnBatchImportFromFs = New ToolStripButton() With {.Name = "btnBatchImportFromFs", .Text = "Import folder"}
        Me.TabConfigWorksetConfig = New TabControl() With {.Name = "TabConfigWorksetConfig", .Location = New Point(0, 25), .Size = New Size(540, 760)}
        Me.WorkSetInput = New TabPage() With {.Name = "WorkSetInput", .Text = "Input", .AutoScroll = True}
        Me.txt_DeleteBlankPagesCriteria = New NumericUpDown() With {.Name = "txt_DeleteBlankPagesCriteria", .Maximum = 1000000, .Width = 80, .DecimalPlaces = 3}
        Me.chk_DeleteBlankPages = New CheckBox() With {.Name = "chk_DeleteBlankPages", .Text = "Delete Blank Pages", .AutoSize = True}
        Me.chk_SeparatePerPages = New CheckBox() With {.Name = "chk_SeparatePerPages", .Text = "Separate Per Pages", .AutoSize = True}
        Me.WorkSetFields = New TabPage() With {.Name = "WorkSetFields", .Text = "Fields", .AutoScroll = True}
        Me.btn_ConfigCapture = New Button() With {.Name = "btn_ConfigCapture", .Text = "Config Capture", .Size = New Size(114, 25)}
        Me.txt_FieldMaxSize = New NumericUpDown() With {.Name = "txt_FieldMaxSize", .Maximum = 1000000, .Width = 80}
        Me.txt_FieldMinSize = New NumericUpDown() With {.Name = "txt_FieldMinSize", .Maximum = 1000000, .Width = 80}
        Me.txt_FieldValueList = New TextBox() With {.Name = "txt_FieldValueList", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.cmb_FieldType = New ComboBox() With {.Name = "cmb_FieldType", .Width = 260}
        Me.cmb_FieldType.Items.AddRange(New Object() {"Text", "Integer", "Decimal", "Date"})
        Me.lv_DataFields = New ListView() With {.Name = "lv_DataFields", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(520, 150)}
        Me.ColumnHeader1 = New ColumnHeader() With {.Text = "Name", .Width = 100, .Tag = "txt_FieldName"}
        Me.ColumnHeader2 = New ColumnHeader() With {.Text = "Description", .Width = 100, .Tag = "txt_FieldDesc"}
        Me.ColumnHeader3 = New ColumnHeader() With {.Text = "Scope", .Width = 100, .Tag = "cmb_FieldScope"}
        Me.ColumnHeader4 = New ColumnHeader() With {.Text = "Access", .Width = 100, .Tag = "cmb_FieldAccess"}
        Me.ColumnHeader5 = New ColumnHeader() With {.Text = "Type", .Width = 100, .Tag = "cmb_FieldType"}
        Me.ColumnHeader6 = New ColumnHeader() With {.Text = "Mask", .Width = 100, .Tag = "txt_FieldMask"}
        Me.ColumnHeader7 = New ColumnHeader() With {.Text = "Default", .Width = 100, .Tag = "cmb_FieldDefault"}
        Me.ColumnHeader9 = New ColumnHeader() With {.Text = "Min size", .Width = 100, .Tag = "txt_FieldMinSize"}
        Me.ColumnHeader10 = New ColumnHeader() With {.Text = "Max size", .Width = 100, .Tag = "txt_FieldMaxSize"}
        Me.ColumnHeader11 = New ColumnHeader() With {.Text = "Value list", .Width = 100, .Tag = "txt_FieldValueList"}
        Me.txt_FieldDesc = New TextBox() With {.Name = "txt_FieldDesc", .Width = 260}
        Me.txt_FieldName = New TextBox() With {.Name = "txt_FieldName", .Width = 260}
        Me.cmb_FieldDefault = New ComboBox() With {.Name = "cmb_FieldDefault", .Width = 260}
        Me.WorksetSQLValidation = New TabPage() With {.Name = "WorksetSQLValidation", .Text = "SQL Validation", .AutoScroll = True}
        Me.colorFrame = New Button() With {.Name = "colorFrame", .Text = "color Frame", .Size = New Size(93, 25)}
        Me.lblDocumentName = New Label() With {.Name = "lblDocumentName", .Text = "Document Name", .AutoSize = True}
        Me.Label51 = New Label() With {.Name = "Label51", .Text = "Frame Label Name:", .AutoSize = True}
        Me.cmbFrameLabelName = New ComboBox() With {.Name = "cmbFrameLabelName", .Width = 260}
        Me.chkViewAllowCustomFieldView = New CheckBox() With {.Name = "chkViewAllowCustomFieldView", .Text = "View Allow Custom Field View", .AutoSize = True}
        Me.cmbViewCustomFieldView = New ComboBox() With {.Name = "cmbViewCustomFieldView", .Width = 260}
        Me.cmbViewCustomFieldView.Items.AddRange(New Object() {"FieldPanelRight", "FieldPanelDown", "NoFieldPanel"})
        Me.Label54 = New Label() With {.Name = "Label54", .Text = "View Custom Preview Doc:", .AutoSize = True}
        Me.cmbViewCustomPreviewDoc = New ComboBox() With {.Name = "cmbViewCustomPreviewDoc", .Width = 260}
        Me.cmbViewCustomPreviewDoc.Items.AddRange(New Object() {"ShowDocumentRight", "ShowDocumentDown", "ShowDocumentOnDoubleClick"})
        Me.Label55 = New Label() With {.Name = "Label55", .Text = "View Custom Field View:", .AutoSize = True}
        Me.chkViewAllowCustomPreviewDoc = New CheckBox() With {.Name = "chkViewAllowCustomPreviewDoc", .Text = "View Allow Custom Preview Doc", .AutoSize = True}
        Me.Label52 = New Label() With {.Name = "Label52", .Text = "Frame X:", .AutoSize = True}
        Me.Label53 = New Label() With {.Name = "Label53", .Text = "Frame Y:", .AutoSize = True}
        Me.btnDocSearch = New ToolStripButton() With {.Name = "btnDocSearch", .Text = "Search"}
        Me.ContextMenuSearchDocs = New ContextMenuStrip(components) With {.Name = "ContextMenuSearchDocs"}
        Me.btnThubanCheckHttpConnection = New Button() With {.Name = "btnThubanCheckHttpConnection", .Text = "Thuban Check Http Connection", .Size = New Size(212, 25)}
        Me.btnBatchRecognize = New ToolStripButton() With {.Name = "btnBatchRecognize", .Text = "Recognize"}
        Me.Label62 = New Label() With {.Name = "Label62", .Text = "Input Field Name:", .AutoSize = True}
        Me.cmbInputFieldName = New ComboBox() With {.Name = "cmbInputFieldName", .Width = 260}
        Me.chkInputDeleteOnImport = New CheckBox() With {.Name = "chkInputDeleteOnImport", .Text = "Input Delete On Import", .AutoSize = True}
        Me.lblInputAcceptedFiles = New Label() With {.Name = "lblInputAcceptedFiles", .Text = "Input Accepted Files", .AutoSize = True}
        Me.clbInputAcceptedFiles = New CheckedListBox() With {.Name = "clbInputAcceptedFiles", .CheckOnClick = True, .Size = New Size(260, 100)}
        Me.clbInputAcceptedFiles.Items.AddRange(New Object() {".PDF", ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG", ".BMP"})
        Me.chkInputCutEachDocument = New CheckBox() With {.Name = "chkInputCutEachDocument", .Text = "Input Cut Each Document", .AutoSize = True}
        Me.Label61 = New Label() With {.Name = "Label61", .Text = "Input Field Name Separator List:", .AutoSize = True}
        Me.cmbInputFieldNameSeparatorOrder = New ComboBox() With {.Name = "cmbInputFieldNameSeparatorOrder", .Width = 260}
        Me.cmbInputFieldNameSeparatorList = New ComboBox() With {.Name = "cmbInputFieldNameSeparatorList", .Width = 260}
        Me.WorksetOutputSQL = New TabPage() With {.Name = "WorksetOutputSQL", .Text = "Output SQL", .AutoScroll = True}
        Me.txtOutputSQLCommand = New TextBox() With {.Name = "txtOutputSQLCommand", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(520, 80)}
        Me.Label63 = New Label() With {.Name = "Label63", .Text = "Output SQL Command:", .AutoSize = True}
        Me.btnOutputSQLTestConnection = New Button() With {.Name = "btnOutputSQLTestConnection", .Text = "Output SQL Test Connection", .Size = New Size(198, 25)}
        Me.cmbOutputSQLCommand = New ComboBox() With {.Name = "cmbOutputSQLCommand", .Width = 260}
        Me.btnOutputSQLTestCommand = New Button() With {.Name = "btnOutputSQLTestCommand", .Text = "Output SQL Test Command", .Size = New Size(177, 25)}
        Me.cb_ReleaseSQL = New CheckBox() With {.Name = "cb_ReleaseSQL", .Text = "Release SQL", .AutoSize = True}
        Me.chk_HaltIfTwoBlankPagesDetected = New CheckBox() With {.Name = "chk_HaltIfTwoBlankPagesDetected", .Text = "Halt If Two Blank Pages Detected", .AutoSize = True}
        Me.Label67 = New Label() With {.Name = "Label67", .Text = "Save As PDF Meta Data Fields:", .AutoSize = True}
        Me.Label65 = New Label() With {.Name = "Label65", .Text = "Output Resolution X:", .AutoSize = True}
        Me.nup_OutputResolutionY = New NumericUpDown() With {.Name = "nup_OutputResolutionY", .Maximum = 1000000, .Width = 80}
        Me.nup_OutputResolutionX = New NumericUpDown() With {.Name = "nup_OutputResolutionX", .Maximum = 1000000, .Width = 80}
        Me.Label66 = New Label() With {.Name = "Label66", .Text = "Output Resolution Y:", .AutoSize = True}
        Me.chk_SQLValidate = New CheckBox() With {.Name = "chk_SQLValidate", .Text = "SQL Validate", .AutoSize = True}
        Me.chk_OutputReformat = New CheckBox() With {.Name = "chk_OutputReformat", .Text = "Output Reformat", .AutoSize = True}
        Me.cmb_OutputCompressionType = New ComboBox() With {.Name = "cmb_OutputCompressionType", .Width = 260}
        Me.cmb_OutputCompressionType.Items.AddRange(New Object() {"CompressionNone", "CompressionBest", "CompressionLossless", "CompressionLegacy", "CompressionLZW", "CompressionCCITT3", "CompressionCCITT4", "CompressionRle", "CompressionJpeg"})
        Me.Label68 = New Label() With {.Name = "Label68", .Text = "Output Compression Type:", .AutoSize = True}
        Me.Label70 = New Label() With {.Name = "Label70", .Text = "Input Compression Type:", .AutoSize = True}
        Me.cmb_InputCompressionType = New ComboBox() With {.Name = "cmb_InputCompressionType", .Width = 260}
        Me.cmb_InputCompressionType.Items.AddRange(New Object() {"CompressionNone", "CompressionBest", "CompressionLossless", "CompressionLegacy", "CompressionLZW", "CompressionCCITT3", "CompressionCCITT4", "CompressionRle", "CompressionJpeg"})
        Me.lblInputResolutionY = New Label() With {.Name = "lblInputResolutionY", .Text = "Input Resolution Y", .AutoSize = True}
        Me.nup_InputResolutionY = New NumericUpDown() With {.Name = "nup_InputResolutionY", .Maximum = 1000000, .Width = 80}
        Me.nup_InputResolutionX = New NumericUpDown() With {.Name = "nup_InputResolutionX", .Maximum = 1000000, .Width = 80}
        Me.lblInputResolutionX = New Label() With {.Name = "lblInputResolutionX", .Text = "Input Resolution X", .AutoSize = True}
        Me.tbDeleteBlankPagesCriteria = New TrackBar() With {.Name = "tbDeleteBlankPagesCriteria", .Width = 200, .Maximum = 100}
        Me.txt_UserDeleteBlankPagesCriteria = New TextBox() With {.Name = "txt_UserDeleteBlankPagesCriteria", .Width = 260}
        Me.chkUserDeleteBlankPagesCriteria = New CheckBox() With {.Name = "chkUserDeleteBlankPagesCriteria", .Text = "User Delete Blank Pages Criteria", .AutoSize = True}
        Me.chkAllowCustomDeleteBlankPagesCriteria = New CheckBox() With {.Name = "chkAllowCustomDeleteBlankPagesCriteria", .Text = "Allow Custom Delete Blank Pages Criteria", .AutoSize = True}
        Me.btn_ConfigZoneBarcode = New Button() With {.Name = "btn_ConfigZoneBarcode", .Text = "Config Zone Barcode", .Size = New Size(149, 25)}
        Me.ColumnHeader8 = New ColumnHeader() With {.Text = "Zone", .Width = 100, .Tag = "cmb_FieldConfig"}
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()

        ' Tool strips, drop-down menus and list columns
        Me.tsScanDocuments.Items.AddRange(New ToolStripItem() {Me.lblWorkset, Me.cmbWorkSet, Me.SeparatorWorkSet, Me.lblBatch, Me.cmbBatches, Me.SeparatorBatch, Me.btnBatchNew, Me.btnScanBatch, Me.btnScannerShowGUI, Me.btnBatchImportFromFs, Me.btnBatchImportFromTh, Me.btnBatchImportFromSp, Me.btnBatchImportFromMail, Me.btnBatchImportFromFTP, Me.btnBatchRecognize, Me.btnBatchQA, Me.btnBatchRelease, Me.btnBatchDelete, Me.SeparatorDocs, Me.lblDocuments, Me.btnDocFirst, Me.btnDocPrev, Me.txtDocCurrent, Me.lblPageDash, Me.txtDocsTotal, Me.btnDocNext, Me.btnDocLast, Me.btnDocumentDelete, Me.btnDocSearch, Me.SeparatorViewPanes, Me.btnThumbView, Me.SeparatorConfigApp, Me.btnConfigWorkset, Me.btnConfigApp, Me.btnWorkbenchManager, Me.ToolStripSeparator2, Me.btnHelp, Me.btnShowKeyHelp, Me.btnFeedback, Me.SeparatorHelp, Me.lblPurchasePro, Me.lblUpgradeCaptika, Me.lblUpgradeDralanex})
        Me.StatusStrip.Items.AddRange(New ToolStripItem() {Me.StatusUserID, Me.StatusDailyStatics, Me.StatusBatchPages, Me.StatusReleaserState, Me.lblBatchReleaserState})
        Me.tsWorkSetConfig.Items.AddRange(New ToolStripItem() {Me.btnWorkSetNew, Me.btnWorkSetSave, Me.btnWorkSetDelete, Me.btnWorksetClone, Me.btnWorkSetImportXML, Me.ToolStripSeparator1, Me.cmbWorksetConfigTabs})
        Me.tsConfigureDataExtraction.Items.AddRange(New ToolStripItem() {Me.btnConfigureDataExtraction, Me.btnConfigureDataExtractionUp, Me.btnConfigureDataExtractionDown, Me.btnConfigureDataExtractionRefresh, Me.btnConfigureDataExtractionSave, Me.btnConfigureDataExtractionAddFields})
        Me.ToolStrip4.Items.AddRange(New ToolStripItem() {Me.ToolStripLabel7, Me.btnScriptingNewVB, Me.btnScriptingNewC, Me.btnScriptingDLL})
        Me.btnThumbView.DropDownItems.AddRange(New ToolStripItem() {Me.btnPreviewRight, Me.btnPreviewDown, Me.btnPreviewHide})
        Me.StatusReleaserState.DropDownItems.AddRange(New ToolStripItem() {Me.ToolStripMenuItem_StopProcessing, Me.ToolStripMenuItem_ResumeProcessing, Me.ToolStripMenuItem_RecoverBatch})
        Me.btnConfigureDataExtractionAddFields.DropDownItems.AddRange(New ToolStripItem() {Me.DocumentToolStripMenuItem, Me.PageTempToolStripMenuItem, Me.BatchToolStripMenuItem})
        Me.lv_DataFields.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader11, Me.ColumnHeader12, Me.ColumnHeader13, Me.ColumnHeader14})
        Me.lvConfigureDataExtraction.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader19, Me.ColumnHeader20, Me.ColumnHeader31, Me.ColumnHeader32, Me.ColumnHeader30})
        Me.lvSharepointInputLists.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader21, Me.ColumnHeader22, Me.ColumnHeader23})
        Me.lvOutputSharepointURL.Columns.AddRange(New ColumnHeader() {Me.SharepointLibName, Me.SharepointLibCreationDate, Me.SharepointLibItemCount})
        Me.lvOutputSharepointFields.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader15, Me.ColumnHeader16, Me.ColumnHeader24})
        Me.lvServiceSchedule.Columns.AddRange(New ColumnHeader() {Me.txtServiceSchedule, Me.ColumnHeader27, Me.ColumnHeader28, Me.ColumnHeader29, Me.ColumnHeader25, Me.ColumnHeader26})
        Me.lvDocSearchResult.Columns.AddRange(New ColumnHeader() {Me.lvDocumentSearchMatch})
        Me.lvDocSearchResult.ContextMenuStrip = Me.ContextMenuSearchDocs

        ' Containers, innermost first so that each panel takes the size of its content
        Me.TabConfigWorksetConfig.TabPages.AddRange(New TabPage() {Me.WorkSetInput, Me.WorkSetInputFS, Me.WorksetInputScanner, Me.WorksetInputThuban, Me.WorksetInputSharepoint, Me.WorksetInputEmail, Me.WorksetInputFTP, Me.WorkSetFields, Me.WorksetRecognition, Me.WorksetBarcode, Me.WorksetSQLValidation, Me.WorksetWebServiceValidation, Me.WorksetOutputFormat, Me.WorksetOutputFileSystem, Me.WorksetOutputFTP, Me.WorkSetOutputThuban, Me.WorksetOutputSharepoint, Me.WorksetOutputSQL, Me.WorkSetOutputAmazonS3, Me.WorksetOutputEmail, Me.WorkSetOutputWebservice, Me.WorkSetOutputGdrive, Me.WorksetScripting, Me.WorkSetAppearance, Me.WorkSetButtons, Me.WorksetCustomButtons, Me.WorkSetService, Me.WorksetDescription})
        FlowAdd(Me.Panel_Fields, Me.btnFieldNew, Me.btnFieldAdd, Me.btnFieldDelete, Me.btnFieldDeleteSelection, Me.btn_FieldUp, Me.btn_FieldDown,
            Nothing, Me.Label11, Me.txt_FieldName, Nothing, Me.Label32, Me.txt_FieldDesc,
            Nothing, Me.Label37, Me.cmb_FieldScope, Nothing, Me.Label34, Me.cmb_FieldAccess,
            Nothing, Me.Label38, Me.cmb_FieldType, Nothing, Me.lblFieldMask, Me.txt_FieldMask,
            Nothing, Me.Label39, Me.cmb_FieldDefault, Nothing, Me.Label12, Me.txt_FieldMinSize,
            Me.Label17, Me.txt_FieldMaxSize, Nothing, Me.Label10, Me.txt_FieldValueList, Nothing,
            Me.lblFieldAction, Me.cmb_FieldAction, Nothing, Me.Label73, Me.cmb_FieldConfig, Me.btn_ConfigCapture,
            Me.btn_ConfigCaptureAdv, Nothing, Me.Label86, Me.clb_FieldBarcode, Nothing, Me.Label104,
            Me.txt_FieldBarcodeZone, Me.btn_ConfigZoneBarcode, Me.btn_ConfigZoneBarcodeAdv, Nothing, Me.btnFieldSharepointMetadata)
        FlowAdd(Me.PanelConfigureDataExtractionConfigChanges, Me.Label190, Me.cmbConfigureDataExtractionExecTime, Nothing, Me.Label192, Me.cmbConfigureDataExtractionOnOff, Me.btnConfigureDataExtractionChangeConfigs,
            Nothing, Me.Label191)
        FlowAdd(Me.Panel1, Me.chk_ReleaseBatchComplete, Nothing, Me.Label143, Me.txtReleaseBatchCompletePath, Me.btnReleaseBatchCompletePath, Nothing,
            Me.Label167, Me.txtReleaseBatchCompleteRename)
        FlowAdd(Me.Panel2, Me.cb_ReleaseFileSystem, Nothing, Me.Label26, Me.txt_RealeasePath, Me.btn_ReleasePathSelect, Nothing,
            Me.Label27, Me.txt_ReleaseName, Nothing, Me.chk_ReleaseIndexFile, Me.Label25, Me.txt_ReleaseIndexFile,
            Nothing, Me.Label166, Me.cmbReleaseIndexFileFormat, Nothing, Me.chk_ReleaseIndexFileName, Me.txt_ReleaseIndexFilePath)
        FlowAdd(Me.gbServiceShedule, Me.btnServiceStart, Me.btnServiceStop, Nothing, Me.lblServiceStatus, Me.lblServiceStatusMsg)
        FlowAdd(Me.PanelBlankPagesCriteria, Me.chkUserDeleteBlankPagesCriteria, Nothing, Me.Label153, Me.tbDeleteBlankPagesCriteria, Me.txt_UserDeleteBlankPagesCriteria)
        FlowAdd(Me.WorkSetInput, Me.chk_DeleteBlankPages, Me.Label_bytePixel, Me.txt_DeleteBlankPagesCriteria, Nothing, Me.chkAllowCustomDeleteBlankPagesCriteria, Me.btnAllowCustomDeleteBlankPagesCriteria,
            Nothing, Me.chk_SeparatePerPages, Me.txt_SeparatePerPage, Nothing, Me.chk_HaltIfTwoBlankPagesDetected, Nothing,
            Me.Label70, Me.cmb_InputCompressionType, Nothing, Me.lblInputResolutionX, Me.nup_InputResolutionX, Me.lblInputResolutionY,
            Me.nup_InputResolutionY, Nothing, Me.chkCaptureSingleBatch, Me.chkCaptureAutoNextBatch, Nothing, Me.chkCaptureProtectBatchImport,
            Nothing, Me.Label154, Me.cmbValidateQAStage, Nothing, Me.Label2, Me.NumericUpDown2,
            Nothing, Me.Label3, Me.Label4, Me.Label5, Me.Label6, Me.Label7,
            Me.Label8, Me.Label9, Me.Label13, Me.Label14, Me.Label15, Me.Label16,
            Me.Label18, Me.Label19)
        FlowAdd(Me.WorkSetInputFS, Me.Label33, Me.txtInputFolder, Me.btnInputFolderPick, Nothing, Me.lblInputAcceptedFiles, Me.clbInputAcceptedFiles,
            Nothing, Me.chkInputDeleteOnImport, Me.chkInputCutEachDocument, Me.chkInputEnableNested, Nothing, Me.chkInputFieldsFromIndexFile,
            Me.chkInputDralanexBatches, Nothing, Me.Label62, Me.cmbInputFieldName, Nothing, Me.Label61,
            Me.cmbInputFieldNameSeparatorList, Nothing, Me.Label124, Me.cmbInputFieldNameSeparatorOrder, Nothing, Me.Label129,
            Me.cmbInputFieldPath, Nothing, Me.Label182, Me.cmbInputFieldOwner, Nothing, Me.Label172,
            Me.cmbInputPDFRenderizationFormat, Nothing, Me.chkInputFSCriteriaAccess, Nothing, Me.Label158, Me.txtInputFSCriteriaFlag,
            Nothing, Me.Label159, Me.nupInputFSCriteriaSize, Nothing, Me.Label160, Me.nupInputFSCriteriaAging,
            Nothing, Me.Label161, Me.nupInputFSFileCount, Nothing, Me.Label128, Me.txtInputFSErrorDir,
            Me.btnInputFSErrorDir)
        FlowAdd(Me.WorksetInputScanner, Me.Label96, Me.rbInputScanDefault, Me.rbInputScanNative, Me.rbInputScanMemory, Me.rbInputScanMemFile, Nothing,
            Me.chkInputScanShowUI, Me.chkInputScanShowScannerSelector, Nothing, Me.Label97, Me.cmbInputScanDevice, Me.chkInputScanForceScanDevice)
        FlowAdd(Me.WorksetInputThuban, Me.chkThubanImport, Nothing, Me.picThuban, Nothing, Me.Label22, Me.cmbThubanInputMode,
            Me.btnThubanInputMode, Me.btnThubanInputCheckConnection, Nothing, Me.rbThubanInputConnectHttpService, Me.rbThubanInputConnectIntegrated, Nothing,
            Me.chkThubanInputSQLCriteria, Nothing, Me.Label44, Me.txtThubanInputSQLCriteria, Nothing, Me.chkThubanInputFieldsCriteria,
            Nothing, Me.Label43, Me.cmbThubanInputFieldsCriteriaClass, Nothing, Me.Label45, Me.txtThubanInputFieldsCriteria,
            Nothing, Me.Label105, Me.txtThubanInputFieldsBringThis, Nothing, Me.Label106, Me.cmbThubanInputFieldIDU,
            Nothing, Me.Label123, Me.txtThubanInputUpdateError, Nothing, Me.chkThubanInputWorkflowTray, Me.txtThubanInputWorkflowTray,
            Nothing, Me.chkThubanInputAutoOpen, Nothing, Me.Label181, Me.nupThubanInputAutoOpenThreads, Me.Label180,
            Me.nupThubanInputAutoOpenCacheItems)
        FlowAdd(Me.WorksetInputSharepoint, Me.chkSharepointInput, Nothing, Me.Label196, Me.cmbSharepointInputSecFile, Me.btnSharepointInputSecFile, Me.btnSharepointInputCheckSite,
            Nothing, Me.Label112, Me.txtSharepointInputLibrary, Me.btnSharepointInputCheckLibrary, Nothing, Me.Label113,
            Me.lvSharepointInputLists, Nothing, Me.Label115, Me.rtSharepointInputCriteria, Nothing, Me.btnSharepointInputDefaultCriteria,
            Me.btnSharepointInputQuery, Nothing, Me.lblSharepointInputMaxDocs, Me.nupSharepointInputMaxDocs)
        FlowAdd(Me.WorksetInputEmail, Me.chkEmailInput, Nothing, Me.lblEmailInputSecFile, Me.cmbEmailInputSecFile, Me.btnEmailInputSecFile, Nothing,
            Me.lblEmailInputMailboxName, Me.txtEmailInputMailboxName, Me.btnEmailInputVerify, Nothing, Me.lblEmailInputFolderName, Me.cmbEmailInputFolderName,
            Nothing, Me.lblEmailIInputDownloadPath, Me.txtEmailIInputDownloadPath, Me.btnEmailIInputDownloadPath, Nothing, Me.lblEmailInputCount,
            Me.nupEmailInputCount, Me.nupEmailCount, Nothing, Me.lblEmailInputAcceptedFormats, Me.rtEmailInputAcceptedFormats, Nothing,
            Me.lblEmailInputAction, Me.cmbEmailInputAction, Nothing, Me.lblEmailInputFields, Me.rtEmailInputFields, Me.btnEmailInputFields)
        FlowAdd(Me.WorksetInputFTP, Me.chkFTPInput, Nothing, Me.Label31, Me.cmbInputFtpSecFile, Me.btnInputFtpSecFile, Me.btnInputFTPCheckConnection,
            Nothing, Me.Label195, Me.txtInputFTPSourcePath, Nothing, Me.Label177, Me.nupInputFTPTimeout,
            Me.Label194, Me.nupInputFTPFileCountLimit)
        FlowAdd(Me.WorkSetFields, Me.lv_DataFields, Me.Panel_Fields)
        FlowAdd(Me.WorksetRecognition, Me.tsConfigureDataExtraction, Nothing, Me.Label69, Nothing, Me.lvConfigureDataExtraction, Nothing,
            Me.PanelConfigureDataExtractionConfigChanges, Nothing, Me.lblOCRDictionary, Me.cmbConfigureDataExtractionOCRLang, Nothing, Me.Label109,
            Me.cmbConfigureDataExtractionOCRMode, Nothing, Me.Label186, Me.nupRecognitionThreads)
        FlowAdd(Me.WorksetBarcode, Me.chkBarcodeUseDefault, Me.chkBarcodeMultipleRead, Me.chkBarcodeMedianFilter, Nothing, Me.Label46, Me.txtBarcodeNoiseReduction,
            Nothing, Me.Label47, Me.txtBarcodeQuietZoneSize, Nothing, Me.Label48, Me.txtBarcodeSkewTolerance,
            Nothing, Me.Label49, Me.txtBarcodeMinSpaceBarWidth, Nothing, Me.Label50, Nothing,
            Me.btnCheckBarcodes, Me.btnCheckBarcodesWithConfig, Me.btnCheckBarcodesWithoutConfig)
        FlowAdd(Me.WorksetSQLValidation, Me.chk_SQLValidate, Nothing, Me.Label20, Me.txt_SQLSeverType, Me.btn_SQLSeverType, Me.btn_SQL_Connect,
            Nothing, Me.Label21, Me.txt_SQLDataValidation, Nothing, Me.btnSQLExecute, Me.btnSQLExecuteWithCurrentDoc,
            Nothing, Me.Label23, Me.txt_SQL_CustomMsg)
        FlowAdd(Me.WorksetWebServiceValidation, Me.chkWebServiceValidate, Nothing, Me.Label87, Me.txtWebServiceEndpoint, Nothing, Me.Label88,
            Me.txtWebServiceUser, Nothing, Me.Label89, Me.txtWebServicePass, Nothing, Me.Label90,
            Me.txtWebServiceSOAPAction, Nothing, Me.Label91, Me.txtWebServiceSOAPEnvelope, Nothing, Me.btnWebServiceSOAPCheck,
            Me.btnWebServiceSOAPViewMsg, Me.btnWebServiceTestCurrentDoc)
        FlowAdd(Me.WorksetOutputFormat, Me.rb_SaveAsTIF, Me.rb_SaveAsPDF, Me.rb_SaveAsPDFTextLayer, Nothing, Me.lblSaveAsPDFEngines, Me.cmbSaveAsPDFEngines,
            Nothing, Me.lblSaveAsPDFTextLayerOptions, Nothing, Me.lblSaveAsPDFTextLanguage, Me.cmbSaveAsPDFTextLanguage, Nothing,
            Me.lblSaveAsPDFTextLayerThreads, Me.nupSaveAsPDFTextLayerThreads, Nothing, Me.lblSaveAsPDFTextLayerTimeout, Me.nupSaveAsPDFTextLayerTimeout, Me.chkSaveAsPDFTextLayerTimeoutAction,
            Nothing, Me.chkSaveAsPDFTextLayerCheckFirst, Nothing, Me.chk_OutputReformat, Nothing, Me.Label68,
            Me.cmb_OutputCompressionType, Nothing, Me.Label65, Me.nup_OutputResolutionX, Me.Label66, Me.nup_OutputResolutionY,
            Nothing, Me.Label193, Me.nupOutputCompressionTolerance, Nothing, Me.chk_OutputBreakEachNPages, Me.lbl_OutputBreakEachNPages,
            Me.txt_OutputBreakEachNPages, Nothing, Me.chk_OutputKbLimitPerFile, Me.Label102, Me.txt_OutputKbLimitPerFile, Nothing,
            Me.chk_OutputDiscard1stPage, Me.chk_OutputAllowDocsWithoutPages, Nothing, Me.chk_ExportAsync, Nothing, Me.Label107,
            Me.cmbExportReorderDocCriteria, Nothing, Me.Label108, Me.cmbExportReorderPageCriteria, Nothing, Me.Label67,
            Me.clb_SaveAsPDF_MetaDataFields)
        FlowAdd(Me.WorksetOutputFileSystem, Me.Panel2, Nothing, Me.Panel1)
        FlowAdd(Me.WorksetOutputFTP, Me.cb_ReleaseFTPServer, Nothing, Me.Label24, Me.cmbExportToFTPSecFile, Me.btnExportToFTPSecFile, Me.btnxportToFTPSecFileTest,
            Nothing, Me.Label1, Me.nud_FtpTimeout, Nothing, Me.Label30, Me.txt_FTPFileName,
            Me.chk_FTPSerializeNames, Nothing, Me.chk_FTPIndexFile, Me.txt_FTPIndexFile)
        FlowAdd(Me.WorkSetOutputThuban, Me.cb_ReleaseThuban, Nothing, Me.lblDownloadThuban, Nothing, Me.Label35, Me.cmbThubanPublishMode,
            Me.btnThubanPublishMode, Me.btnThubanCheckHttpConnection, Nothing, Me.lblThubanPublishClass, Me.txt_Thuban_Class, Me.btnThubanFieldsCreate,
            Nothing, Me.txtThubanHttpItemName, Nothing, Me.txtThubanHttpFields, Me.chkThubanHttpOnlyFields, Nothing,
            Me.txtThubanHttpUpdateCriteria)
        FlowAdd(Me.WorksetOutputSharepoint, Me.cb_ReleaseSharepoint, Nothing, Me.Label78, Me.cmbOutputSharepointSecFile, Me.btnOutputSharepointSecFile, Me.btnOutputSharepointServerPing,
            Nothing, Me.Label81, Me.txtOutputSharepointLibraryName, Me.btnOutputSharepointQueryLibraries, Nothing, Me.Label82,
            Me.lvOutputSharepointURL, Nothing, Me.lblOutputSharepointUploadName, Me.txtOutputSharepointUploadName, Nothing, Me.txtOutputSharepointIfExists,
            Me.cmbOutputSharepointUploadStragey, Nothing, Me.btnOutputSharepointQueryFields, Nothing, Me.lvOutputSharepointFields)
        FlowAdd(Me.WorksetOutputSQL, Me.cb_ReleaseSQL, Nothing, Me.btnOutputSQLTestConnection, Nothing, Me.Label63, Me.cmbOutputSQLCommand,
            Me.btnOutputSQLCommand, Nothing, Me.txtOutputSQLCommand, Nothing, Me.btnOutputSQLTestCommand)
        FlowAdd(Me.WorkSetOutputAmazonS3, Me.cb_ReleaseAmazon, Nothing, Me.Label183, Me.cmbOutputAmazonSecFile, Nothing, Me.Label184,
            Me.cmbOutputAmazonBucket, Me.btnOutputAmazonCheck, Nothing, Me.Label185, Me.txtOutputAmazonDocName, Nothing,
            Me.Label189)
        FlowAdd(Me.WorksetOutputEmail, Me.cbReleaseEmail, Nothing, Me.lblOutputEmailSecFile, Me.cmbOutputEmailSecFile, Me.btnOutputEmailSecFile, Me.btnOutputEmailCheck,
            Nothing, Me.lblOutputEmailMailbox, Me.txtOutputEmailMailbox, Nothing, Me.lblOutputEmailTo, Me.txtOutputEmailTo,
            Nothing, Me.lblOutputEmailCc, Me.txtOutputEmailCc, Nothing, Me.lblOutputEmailBcc, Me.txtOutputEmailBcc,
            Nothing, Me.lblOutputEmailSubject, Me.txtOutputEmailSubject, Nothing, Me.lblOutputEmailBody, Me.cmbOutputEmailHtmlFormat,
            Nothing, Me.rtOutputEmailBody, Nothing, Me.chkOutputEmailAddFile)
        FlowAdd(Me.WorkSetOutputWebservice, Me.cbReleaseWebService, Nothing, Me.Label40, Me.cmbOutputRestSecFile, Me.btnOutputRestSecFile, Me.btnOutputRestSecFileTest,
            Nothing, Me.txtOutputRestJson, Nothing, Me.btnReleaseWebServiceConsume, Me.btnReleaseWebServiceShowMsg, Me.btnReleaseWebServiceUseCurrentDoc)
        FlowAdd(Me.WorkSetOutputGdrive, Me.cbReleaseGDrive, Nothing, Me.btnOutputGdriveTest, Me.Button3, Me.Button4)
        FlowAdd(Me.WorksetScripting, Me.ToolStrip4, Nothing, Me.chkActivateCodeScript, Nothing, Me.txtCodeScript)
        FlowAdd(Me.WorkSetAppearance, Me.lblFrameColors, Nothing, Me.colorFrame, Me.colorFrameLabel, Me.colorFrameAlternative, Me.colorFrameAlternativeLabel,
            Me.colorFrameSelected, Me.colorFrameSelectedLabel, Nothing, Me.Label51, Me.cmbFrameLabelName, Nothing,
            Me.Label52, Me.txt_FrameX, Me.Label53, Me.txt_FrameY, Nothing, Me.Label157,
            Me.txtFramesShowCriteria, Nothing, Me.chkViewAllowCustomPreviewDoc, Nothing, Me.Label54, Me.cmbViewCustomPreviewDoc,
            Nothing, Me.chkViewAllowCustomFieldView, Nothing, Me.Label55, Me.cmbViewCustomFieldView, Nothing,
            Me.chkViewPagesInNativeViewer, Nothing, Me.lblDocumentName)
        FlowAdd(Me.WorkSetButtons, Me.lblVisualCustomizationMainButtons, Nothing, Me.clbVisualCustomizationMainButtons, Nothing, Me.lblVisualCustomizationThumbsButtons, Nothing,
            Me.clbVisualCustomizationThumbsButtons, Nothing, Me.lblVisualCustomizationDocumentButtons, Nothing, Me.clbVisualCustomizationDocumentButtons)
        FlowAdd(Me.WorksetCustomButtons, Me.chkCustomButtons, Nothing, Me.Label93, Me.txtCustomButton1Name, Nothing, Me.Label94,
            Me.txtCustomButton2Name, Nothing, Me.Label95, Me.txtCustomButton3Name)
        FlowAdd(Me.WorkSetService, Me.chkService, Nothing, Me.lblServiceSchedule, Nothing, Me.rbServiceScheduleAlways, Me.rbServiceScheduleOn,
            Nothing, Me.Label121, Me.cmbServiceScheduleDay, Nothing, Me.Label122, Me.cmbServiceScheduleFrom,
            Me.Label125, Me.cmbServiceScheduleTo, Nothing, Me.Label126, Me.cmbServiceScheduleEachMin, Me.Label127,
            Me.cmbServiceScheduleEachSec, Nothing, Me.Label120, Me.cmbServiceScheduleNoItems, Nothing, Me.btnServiceScheduleAdd,
            Me.btnServiceScheduleRemove, Nothing, Me.lvServiceSchedule, Nothing, Me.txtServiceScheduleComplete, Nothing,
            Me.chkServiceMultithreading, Me.lblServiceMultithreading, Me.nupServiceMultithreading, Nothing, Me.Label28, Me.cmbServiceRunRestrictions,
            Nothing, Me.Label29, Me.nupServiceReprocessTimer, Nothing, Me.gbServiceShedule)
        FlowAdd(Me.WorksetDescription, Me.Label85, Me.txtWorkstepVersion, Me.chkWorkstepVersioning, Nothing, Me.rtWorkstepDescription, Nothing,
            Me.rtWorkstepChangeLog)
        FlowAdd(Me.PanelDocumentSearch, Me.btnDocSearchHide, Nothing, Me.lblSearchCriteria, Nothing, Me.txtDocSearchCriteria, Nothing,
            Me.lblDocSearchResult, Nothing, Me.lvDocSearchResult)
        FlowAdd(Me.PanelThubanWorkflow, Me.btnThubanWorkflowHide, Nothing, Me.lblThubanWorkflow, Nothing, Me.btnThubanWorkflowRefresh, Me.btnThubanWorkflowAddSelected)
        FlowAdd(Me.PanelQA, Me.Label144, Nothing, Me.btnValidateQAShowByDocs, Me.btnValidateQAShowAllPages, Nothing, Me.btnValidateQAShowBlankPages,
            Me.btnValidateQAShowConsecutiveBlank, Nothing, Me.Label147, Me.cmbValidateQAShowFieldNameFilter, Nothing, Me.Label146,
            Me.cmbValidateQAShowFieldValueFilter, Me.btnValidateQAShowByFields, Nothing, Me.Label148, Nothing, Me.btnValidateQActionKeepPages,
            Me.btnValidateQActionDeletePages, Me.btnValidateQActionRotatePages, Nothing, Me.Label151, Me.nupQAThumbsX, Me.Label152,
            Me.nupQAThumbsY, Nothing, Me.PanelBlankPagesCriteria, Nothing, Me.btnValidateQACancelReview, Nothing,
            Me.Label155, Me.Label156, Me.Label149, Me.Label150, Nothing, Me.btnValidateQAOK,
            Me.btnValidateQACancel)
        FlowAdd(Me.gbProcessing, Me.picProcessingClock, Me.lblAction, Nothing, Me.lblProcesing, Nothing, Me.pbProcessing)
        Me.PanelWorkSetConfig.Controls.Add(Me.TabConfigWorksetConfig)
        Me.PanelWorkSetConfig.Controls.Add(Me.tsWorkSetConfig)

        ' The form
        Me.Text = "Dralanex"
        Me.ClientSize = New Size(1280, 800)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Controls.AddRange(New Control() {Me.gbProcessing, Me.btnScanCancel, Me.btnBatchInputFilesystemCancel, Me.PanelWorkSetConfig, Me.PanelDocumentSearch, Me.PanelThubanWorkflow, Me.PanelQA, Me.StatusStrip, Me.tsScanDocuments})
    End Sub

    ''' <summary>
    ''' Places the controls left to right in rows of up to 540 pixels (Nothing starts a new row), adds them to
    ''' the parent, and sizes a Panel or GroupBox parent to its content.
    ''' </summary>
    Private Shared Sub FlowAdd(parent As Control, ParamArray items() As Control)
        ' Rows start 6 pixels in; a GroupBox starts at y=20 so the first row clears its caption,
        ' while rowH tracks the tallest control in the current row.
        Dim x As Integer = 6, y As Integer = If(TypeOf parent Is GroupBox, 20, 6), rowH As Integer = 0, maxX As Integer = 0
        For Each c As Control In items
            ' Auto-sized labels and buttons take their preferred size first, so wrapping uses
            ' their real text width.
            If c IsNot Nothing AndAlso c.AutoSize AndAlso (TypeOf c Is Label OrElse TypeOf c Is ButtonBase) Then c.Size = c.PreferredSize
            ' Only a control that is not first in its row wraps, so an overlong one still fits on
            ' its own row.
            If c Is Nothing OrElse (x + c.Width > 540 AndAlso x > 6) Then
                x = 6 : y += rowH + 6 : rowH = 0
                If c Is Nothing Then Continue For
            End If
            c.Location = New Point(x, y)
            parent.Controls.Add(c)
            x += c.Width + 6 : rowH = Math.Max(rowH, c.Height) : maxX = Math.Max(maxX, x)
        Next
        ' For example, maxX 250 still gives width 300.
        If TypeOf parent Is Panel OrElse TypeOf parent Is GroupBox Then parent.Size = New Size(Math.Max(maxX, 300), y + rowH + 6)
    End Sub
End Class
