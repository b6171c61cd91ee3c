Partial Class frmConfigApp
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigApp))
        Me.TabConfigApp = New System.Windows.Forms.TabControl()
        Me.TabGeneral = New System.Windows.Forms.TabPage()
        Me.btnSecFiles = New System.Windows.Forms.Button()
        Me.Label94 = New System.Windows.Forms.Label()
        Me.Label95 = New System.Windows.Forms.Label()
        Me.nupAmazonCache = New System.Windows.Forms.NumericUpDown()
        Me.nupOpenAICache = New System.Windows.Forms.NumericUpDown()
        Me.Label93 = New System.Windows.Forms.Label()
        Me.Label92 = New System.Windows.Forms.Label()
        Me.nupAmazonLimit = New System.Windows.Forms.NumericUpDown()
        Me.nupOpenAILimit = New System.Windows.Forms.NumericUpDown()
        Me.Label91 = New System.Windows.Forms.Label()
        Me.cmbOpenAIDefaultSecFile = New System.Windows.Forms.ComboBox()
        Me.Label74 = New System.Windows.Forms.Label()
        Me.cmbAmazonDefaultSecFile = New System.Windows.Forms.ComboBox()
        Me.Label58 = New System.Windows.Forms.Label()
        Me.Label55 = New System.Windows.Forms.Label()
        Me.nupTimeOutPDFExtractImages = New System.Windows.Forms.NumericUpDown()
        Me.nupTimeOutPDFExtractPages = New System.Windows.Forms.NumericUpDown()
        Me.chkGeneralAppAutoUpgrade = New System.Windows.Forms.CheckBox()
        Me.lblServiceCPULimit = New System.Windows.Forms.Label()
        Me.lblServiceThreads = New System.Windows.Forms.Label()
        Me.nupServiceCPULimit = New System.Windows.Forms.NumericUpDown()
        Me.nupServiceThreads = New System.Windows.Forms.NumericUpDown()
        Me.lblLicenseCustomer = New System.Windows.Forms.Label()
        Me.lblLicenseType = New System.Windows.Forms.Label()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.nupServiceRestartInterval = New System.Windows.Forms.NumericUpDown()
        Me.nupServiceHealthMemRestart = New System.Windows.Forms.NumericUpDown()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.cmbGeneralLog2Thuban = New System.Windows.Forms.ComboBox()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.txtGeneralPDFEnginePriorizeList = New System.Windows.Forms.TextBox()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.txtGeneralJavaPath = New System.Windows.Forms.TextBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.cmbGeneralBatchName = New System.Windows.Forms.ComboBox()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.txtGeneralStartupConfigs = New System.Windows.Forms.TextBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.btnGeneralChangeLicense = New System.Windows.Forms.Button()
        Me.lblOCRDictionaries = New System.Windows.Forms.Label()
        Me.cmbOCRLibrary = New System.Windows.Forms.ComboBox()
        Me.lblOCREngine = New System.Windows.Forms.Label()
        Me.cmbOCREngine = New System.Windows.Forms.ComboBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.btnGeneralRootPath = New System.Windows.Forms.Button()
        Me.lblGeneralRootPath = New System.Windows.Forms.Label()
        Me.TabAuthentication = New System.Windows.Forms.TabPage()
        Me.lblAuthenticationMode = New System.Windows.Forms.Label()
        Me.cmbAuthenticationMode = New System.Windows.Forms.ComboBox()
        Me.gbAuthenticationWindows = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAuthenticateDomainUserGroups = New System.Windows.Forms.TextBox()
        Me.txtAuthenticateDomainAdminGroups = New System.Windows.Forms.TextBox()
        Me.txtAuthenticateDomainName = New System.Windows.Forms.TextBox()
        Me.lblAuthenticateDomainName = New System.Windows.Forms.Label()
        Me.gbAuthenticationWindowsUseAccount = New System.Windows.Forms.GroupBox()
        Me.lblAuthenticateDomainUsersGroups = New System.Windows.Forms.Label()
        Me.lblAuthenticateDomainAdminGroups = New System.Windows.Forms.Label()
        Me.clbAuthenticateDomainUserGroups = New System.Windows.Forms.CheckedListBox()
        Me.clbAuthenticateDomainAdminGroups = New System.Windows.Forms.CheckedListBox()
        Me.txtAuthenticateDomainUserID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAuthenticateDomainUserPass = New System.Windows.Forms.TextBox()
        Me.btnAuthenticateDomainRefresh = New System.Windows.Forms.Button()
        Me.gbAuthenticationThuban = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label90 = New System.Windows.Forms.Label()
        Me.btnAuthenticateThubanCheckConnection = New System.Windows.Forms.Button()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtAuthenticateThubanPass = New System.Windows.Forms.TextBox()
        Me.txtAuthenticateThubanUser = New System.Windows.Forms.TextBox()
        Me.chkAuthenticateThubanrRememberLogin = New System.Windows.Forms.CheckBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.txtAuthenticateThubanProxyServer = New System.Windows.Forms.TextBox()
        Me.lblAuthenticateThubanPreviousPage = New System.Windows.Forms.Label()
        Me.txtAuthenticateThubanTruPreviousPage = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtAuthenticateThubanAdminUsers = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtAuthenticateThubanEndPoint = New System.Windows.Forms.TextBox()
        Me.gbAuthenticationCaptika = New System.Windows.Forms.GroupBox()
        Me.txtAuthenticateInternalUserName = New System.Windows.Forms.TextBox()
        Me.txtAuthenticateInternalUserPassword = New System.Windows.Forms.TextBox()
        Me.txtAuthenticateInternalUserID = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnAuthenticateInternalDelete = New System.Windows.Forms.Button()
        Me.btnAuthenticateInternalUserAdd = New System.Windows.Forms.Button()
        Me.chkAuthenticateInternalUserAdmin = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lvAuthenticateInternalUsersList = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TabVisualCustomization = New System.Windows.Forms.TabPage()
        Me.tsVisualCustomization = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbVisualCustomizationTemplateName = New System.Windows.Forms.ToolStripComboBox()
        Me.btnVisualCustomizationTemplateSave = New System.Windows.Forms.ToolStripButton()
        Me.btnVisualCustomizationTemplateClone = New System.Windows.Forms.ToolStripButton()
        Me.btnVisualCustomizationTemplateDelete = New System.Windows.Forms.ToolStripButton()
        Me.btnVisualCustomizationTemplatePlay = New System.Windows.Forms.ToolStripButton()
        Me.btnWorkbenchConfig = New System.Windows.Forms.Button()
        Me.btnWorkbenchReset = New System.Windows.Forms.Button()
        Me.chkVisualCustomizationMainToolbarMainLogoShowStats = New System.Windows.Forms.CheckBox()
        Me.chkVisualCustomizationHideTitle = New System.Windows.Forms.CheckBox()
        Me.chkVisualCustomizationFullScreen = New System.Windows.Forms.CheckBox()
        Me.chkVisualCustomizationAllwaysOnTop = New System.Windows.Forms.CheckBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.cmbVisualCustomizationWellcomeWorkbench = New System.Windows.Forms.ComboBox()
        Me.gbVisualCustomizationTemplate = New System.Windows.Forms.GroupBox()
        Me.picVisualCustomizationSection = New System.Windows.Forms.PictureBox()
        Me.cmbVisualCustomizationSection = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationSectionClear = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationLoginScreenClear = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationThumbsButtonsTextImageRelation = New System.Windows.Forms.ComboBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.tsVisualCustomizationToolbarExampleDocs = New System.Windows.Forms.ToolStrip()
        Me.btnVisualCustomizationDocumentButtonsFont = New System.Windows.Forms.ToolStripButton()
        Me.cmbVisualCustomizationDocumentButtonsDisplayStyle = New System.Windows.Forms.ComboBox()
        Me.tsVisualCustomizationToolbarExampleThumbs = New System.Windows.Forms.ToolStrip()
        Me.btnVisualCustomizationThumbsButtonsFont = New System.Windows.Forms.ToolStripButton()
        Me.nupVisualCustomizationDocumentButtonsSize = New System.Windows.Forms.NumericUpDown()
        Me.tsVisualCustomizationToolbarExampleMain = New System.Windows.Forms.ToolStrip()
        Me.btnVisualCustomizationMainButtonsFont = New System.Windows.Forms.ToolStripButton()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.picVisualCustomizationLoginScreen = New System.Windows.Forms.PictureBox()
        Me.nupVisualCustomizationThumbsButtonsSize = New System.Windows.Forms.NumericUpDown()
        Me.cmbVisualCustomizationLoginScreen = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationDocumentButtonsTextImageRelation = New System.Windows.Forms.ComboBox()
        Me.lblVisualCustomizationTextExample = New System.Windows.Forms.Label()
        Me.picVisualCustomizationLogo = New System.Windows.Forms.PictureBox()
        Me.nupVisualCustomizationMainButtonsSize = New System.Windows.Forms.NumericUpDown()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.lblVisualCustomizationFieldExample = New System.Windows.Forms.Label()
        Me.clbVisualCustomizationDocumentButtons = New System.Windows.Forms.CheckedListBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.btnVisualCustomizationToolbarBackColor = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationFieldFont = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationThumbsButtonsDisplayStyle = New System.Windows.Forms.ComboBox()
        Me.btnVisualCustomizationToolbarForeColor = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationTextFont = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationButtonExample = New System.Windows.Forms.Button()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.btnVisualCustomizationTitleBackImageClear = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationLogo = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationButtonBackImageClear = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationToolbarBackImage = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationButtonBackImage = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationButtonBackColor = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationToolbarBackImageClear = New System.Windows.Forms.Button()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.clbVisualCustomizationThumbsButtons = New System.Windows.Forms.CheckedListBox()
        Me.btnVisualCustomizationButtonForeColor = New System.Windows.Forms.Button()
        Me.btnVisualCustomizationTitleFont = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationMainButtonsTextImageRelation = New System.Windows.Forms.ComboBox()
        Me.btnVisualCustomizationButtonFont = New System.Windows.Forms.Button()
        Me.cmbVisualCustomizationMainButtonsDisplayStyle = New System.Windows.Forms.ComboBox()
        Me.btnVisualCustomizationTitleForeColor = New System.Windows.Forms.Button()
        Me.tsVisualCustomizationToolbarExample = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.btnVisualCustomizationButtonTitleBackColor = New System.Windows.Forms.Button()
        Me.lblVisualCustomizationTitleExample = New System.Windows.Forms.Label()
        Me.btnVisualCustomizationTitleBackImage = New System.Windows.Forms.Button()
        Me.clbVisualCustomizationMainButtons = New System.Windows.Forms.CheckedListBox()
        Me.cmbVisualCustomizationLogoClear = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.TabConfiguration = New System.Windows.Forms.TabPage()
        Me.tvConfigEngineThubanComponents = New System.Windows.Forms.TreeView()
        Me.chkConfigEngineDelPreviousConfigs = New System.Windows.Forms.CheckBox()
        Me.chkConfigEngineDelPreviousTemplates = New System.Windows.Forms.CheckBox()
        Me.chkConfigEngineDelPreviousWorkbenches = New System.Windows.Forms.CheckBox()
        Me.chkConfigEngineDelPreviousBatch = New System.Windows.Forms.CheckBox()
        Me.rbConfigEngineCMIS = New System.Windows.Forms.RadioButton()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.rbConfigEngineFTP = New System.Windows.Forms.RadioButton()
        Me.PanelConfigEngineFileSystem = New System.Windows.Forms.Panel()
        Me.btnConfigEngineFSMasterPath = New System.Windows.Forms.Button()
        Me.btnThubanConfigEngineFSMasterPath = New System.Windows.Forms.Button()
        Me.txtConfigEngineFSMasterPath = New System.Windows.Forms.TextBox()
        Me.lblThubanConfigEngineFSMasterPath = New System.Windows.Forms.Label()
        Me.rbConfigEngineSharepoint = New System.Windows.Forms.RadioButton()
        Me.rbConfigEngineCaptikaCloud = New System.Windows.Forms.RadioButton()
        Me.rbConfigEngineNone = New System.Windows.Forms.RadioButton()
        Me.rbConfigEngineFileSystem = New System.Windows.Forms.RadioButton()
        Me.rbConfigEngineThuban = New System.Windows.Forms.RadioButton()
        Me.PanelConfigEngineCaptikaCloud = New System.Windows.Forms.Panel()
        Me.cmbConfigEngineCaptikaCloudServerFilter = New System.Windows.Forms.ComboBox()
        Me.cmbConfigEngineCaptikaCloudFilter = New System.Windows.Forms.ComboBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.cmbConfigEngineCaptikaCloudTags = New System.Windows.Forms.ComboBox()
        Me.btnConfigEngineCaptikaCloudNew = New System.Windows.Forms.Button()
        Me.btnConfigEngineCaptikaCloudDownload = New System.Windows.Forms.Button()
        Me.btnConfigEngineCaptikaCloudDelete = New System.Windows.Forms.Button()
        Me.btnConfigEngineCaptikaCloudSave = New System.Windows.Forms.Button()
        Me.txtConfigEngineCaptikaCloudDesc = New System.Windows.Forms.TextBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.txtConfigEngineCaptikaCloudName = New System.Windows.Forms.TextBox()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.txtConfigEngineCaptikaCloudHash = New System.Windows.Forms.TextBox()
        Me.oConfigEngineCaptikaCloudList = New DraviVo.ThMonitorStep()
        Me.PanelConfigEngineThuban = New System.Windows.Forms.Panel()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.txtConfigEngineThubanProxy = New System.Windows.Forms.TextBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.txtConfigEngineThubanTruPreviousPage = New System.Windows.Forms.TextBox()
        Me.txtConfigEngineThubanItemFieldsUpdatePrevious = New System.Windows.Forms.TextBox()
        Me.txtConfigEngineThubanItemFields = New System.Windows.Forms.TextBox()
        Me.chkConfigEngineThubanVersionate = New System.Windows.Forms.CheckBox()
        Me.btnThubanConfigEngineThubanQueryServer = New System.Windows.Forms.Button()
        Me.btnThubanConfigEngineThubanSaveConfig = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtConfigEngineThubanItemName = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtConfigEngineThubanItemClass = New System.Windows.Forms.TextBox()
        Me.btnThubanConfigEngineThubanCheckConnection = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label57 = New System.Windows.Forms.Label()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.txtConfigEngineThubanPass = New System.Windows.Forms.TextBox()
        Me.txtConfigEngineThubanUser = New System.Windows.Forms.TextBox()
        Me.txtConfigEngineThubanEndPoint = New System.Windows.Forms.TextBox()
        Me.PanelConfigEngineSharepoint = New System.Windows.Forms.Panel()
        Me.btnConfigEngineSharepointCriteriaCreate = New System.Windows.Forms.Button()
        Me.Label77 = New System.Windows.Forms.Label()
        Me.txtConfigEngineSharepointItemName = New System.Windows.Forms.TextBox()
        Me.lvConfigEngineSharepointFields = New System.Windows.Forms.ListView()
        Me.ColumnHeader15 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader16 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader24 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnConfigEngineSharepointCheckFields = New System.Windows.Forms.Button()
        Me.txtConfigEngineSharepointLoginUser = New System.Windows.Forms.TextBox()
        Me.btnConfigEngineSharepointQuery = New System.Windows.Forms.Button()
        Me.btnConfigEngineSharepointSave = New System.Windows.Forms.Button()
        Me.txtConfigEngineSharepointSiteURL = New System.Windows.Forms.TextBox()
        Me.Label115 = New System.Windows.Forms.Label()
        Me.rtConfigEngineSharepointCriteria = New System.Windows.Forms.RichTextBox()
        Me.btnConfigEngineSharepointCheckSite = New System.Windows.Forms.Button()
        Me.rbConfigEngineSharepointLoginCredentials = New System.Windows.Forms.RadioButton()
        Me.rbConfigEngineSharepointLoginForms = New System.Windows.Forms.RadioButton()
        Me.rbConfigEngineSharepointLoginIntegrated = New System.Windows.Forms.RadioButton()
        Me.Label110 = New System.Windows.Forms.Label()
        Me.Label111 = New System.Windows.Forms.Label()
        Me.txtConfigEngineSharepointLoginPassword = New System.Windows.Forms.TextBox()
        Me.btnSharepointInputDefaultCriteria = New System.Windows.Forms.Button()
        Me.btnSharepointInputQuery = New System.Windows.Forms.Button()
        Me.Label112 = New System.Windows.Forms.Label()
        Me.txtConfigEngineSharepointLibrary = New System.Windows.Forms.TextBox()
        Me.Label114 = New System.Windows.Forms.Label()
        Me.lvConfigEngineSharepointLists = New System.Windows.Forms.ListView()
        Me.ColumnHeader21 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader22 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader23 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnConfigEngineSharepointCheckLibrary = New System.Windows.Forms.Button()
        Me.Label113 = New System.Windows.Forms.Label()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.TabCloudReports = New System.Windows.Forms.TabPage()
        Me.lblLicencesLimit = New System.Windows.Forms.Label()
        Me.cmbCloudReports = New System.Windows.Forms.ComboBox()
        Me.chkCloudReportsActivate = New System.Windows.Forms.CheckBox()
        Me.oCloudReportsActivate = New DraviVo.ThMonitorStep()
        Me.TabWebScan = New System.Windows.Forms.TabPage()
        Me.cmbWebScanAPiConnectionStr = New System.Windows.Forms.ComboBox()
        Me.nupWebScanAPiPortHttp = New System.Windows.Forms.NumericUpDown()
        Me.nupWebScanAPiPortHttps = New System.Windows.Forms.NumericUpDown()
        Me.gbWebScanAPI = New System.Windows.Forms.GroupBox()
        Me.Label71 = New System.Windows.Forms.Label()
        Me.txtWebScanAPiShowCaptureFS = New System.Windows.Forms.TextBox()
        Me.chkWebScanAPiCaptureUseNTwain = New System.Windows.Forms.CheckBox()
        Me.btnWebScanApiTest = New System.Windows.Forms.Button()
        Me.chkWebScanAPiShowCaptureFSAllow = New System.Windows.Forms.CheckBox()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.nupAPITokenLifetime = New System.Windows.Forms.NumericUpDown()
        Me.chkAPITokenValidateLifetime = New System.Windows.Forms.CheckBox()
        Me.chkAPITokenValidateAudience = New System.Windows.Forms.CheckBox()
        Me.chkAPITokenValidateIssuer = New System.Windows.Forms.CheckBox()
        Me.Label69 = New System.Windows.Forms.Label()
        Me.txtAPITokenValidIssuer = New System.Windows.Forms.TextBox()
        Me.txtAPITokenValidAudience = New System.Windows.Forms.TextBox()
        Me.Label70 = New System.Windows.Forms.Label()
        Me.txtAPiTokenSigningKey = New System.Windows.Forms.TextBox()
        Me.Label68 = New System.Windows.Forms.Label()
        Me.Label54 = New System.Windows.Forms.Label()
        Me.lblWebScanAPiPortHttps = New System.Windows.Forms.Label()
        Me.lblWebScanAPiPortHttp = New System.Windows.Forms.Label()
        Me.lblWebScanAPisCertifPass = New System.Windows.Forms.Label()
        Me.txtWebScanAPisCertifPass = New System.Windows.Forms.TextBox()
        Me.txtWebScanAPisCertifName = New System.Windows.Forms.TextBox()
        Me.txtWebScanAPiAcceptedOrigins = New System.Windows.Forms.TextBox()
        Me.lblWebScanAPisCertifName = New System.Windows.Forms.Label()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.Label72 = New System.Windows.Forms.Label()
        Me.gbAPILimits = New System.Windows.Forms.GroupBox()
        Me.lblAPILoginRateLimitPerMinute = New System.Windows.Forms.Label()
        Me.nupAPILoginRateLimitPerMinute = New System.Windows.Forms.NumericUpDown()
        Me.lblAPIMaxRequestBodyMB = New System.Windows.Forms.Label()
        Me.nupAPIMaxRequestBodyMB = New System.Windows.Forms.NumericUpDown()
        Me.lblAPISyncMaxWaitSeconds = New System.Windows.Forms.Label()
        Me.nupAPISyncMaxWaitSeconds = New System.Windows.Forms.NumericUpDown()
        Me.lblAPIDocsMode = New System.Windows.Forms.Label()
        Me.cmbAPIDocsMode = New System.Windows.Forms.ComboBox()
        Me.TabAPIClients = New System.Windows.Forms.TabPage()
        Me.lvAPIClientsList = New System.Windows.Forms.ListView()
        Me.ColumnHeaderAPICli1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeaderAPICli2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeaderAPICli3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeaderAPICli4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeaderAPICli5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.gbAPIClientDetail = New System.Windows.Forms.GroupBox()
        Me.lblAPIClientId = New System.Windows.Forms.Label()
        Me.txtAPIClientId = New System.Windows.Forms.TextBox()
        Me.lblAPIClientDescription = New System.Windows.Forms.Label()
        Me.txtAPIClientDescription = New System.Windows.Forms.TextBox()
        Me.lblAPIClientExpires = New System.Windows.Forms.Label()
        Me.chkAPIClientNoExpiry = New System.Windows.Forms.CheckBox()
        Me.dtpAPIClientExpires = New System.Windows.Forms.DateTimePicker()
        Me.chkAPIClientEnabled = New System.Windows.Forms.CheckBox()
        Me.gbAPIClientWorksets = New System.Windows.Forms.GroupBox()
        Me.chkAPIClientAllWorksets = New System.Windows.Forms.CheckBox()
        Me.clbAPIClientWorksets = New System.Windows.Forms.CheckedListBox()
        Me.gbAPIClientSecret = New System.Windows.Forms.GroupBox()
        Me.lblAPIClientSecretWarning = New System.Windows.Forms.Label()
        Me.txtAPIClientSecret = New System.Windows.Forms.TextBox()
        Me.btnAPIClientCopySecret = New System.Windows.Forms.Button()
        Me.btnAPIClientNew = New System.Windows.Forms.Button()
        Me.btnAPIClientGenerate = New System.Windows.Forms.Button()
        Me.btnAPIClientSave = New System.Windows.Forms.Button()
        Me.btnAPIClientRevoke = New System.Windows.Forms.Button()
        Me.btnAPIClientDelete = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.FontDialog1 = New System.Windows.Forms.FontDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCancelDemoClose = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnCaptikaClose = New System.Windows.Forms.Button()
        Me.picCaptikaLogo = New System.Windows.Forms.PictureBox()
        Me.TabConfigApp.SuspendLayout()
        Me.TabGeneral.SuspendLayout()
        CType(Me.nupAmazonCache, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupOpenAICache, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupAmazonLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupOpenAILimit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupTimeOutPDFExtractImages, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupTimeOutPDFExtractPages, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupServiceCPULimit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupServiceThreads, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupServiceRestartInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupServiceHealthMemRestart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabAuthentication.SuspendLayout()
        Me.gbAuthenticationWindows.SuspendLayout()
        Me.gbAuthenticationWindowsUseAccount.SuspendLayout()
        Me.gbAuthenticationThuban.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.gbAuthenticationCaptika.SuspendLayout()
        Me.TabVisualCustomization.SuspendLayout()
        Me.tsVisualCustomization.SuspendLayout()
        Me.gbVisualCustomizationTemplate.SuspendLayout()
        CType(Me.picVisualCustomizationSection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsVisualCustomizationToolbarExampleDocs.SuspendLayout()
        Me.tsVisualCustomizationToolbarExampleThumbs.SuspendLayout()
        CType(Me.nupVisualCustomizationDocumentButtonsSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsVisualCustomizationToolbarExampleMain.SuspendLayout()
        CType(Me.picVisualCustomizationLoginScreen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupVisualCustomizationThumbsButtonsSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVisualCustomizationLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupVisualCustomizationMainButtonsSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsVisualCustomizationToolbarExample.SuspendLayout()
        Me.TabConfiguration.SuspendLayout()
        Me.PanelConfigEngineFileSystem.SuspendLayout()
        Me.PanelConfigEngineCaptikaCloud.SuspendLayout()
        Me.PanelConfigEngineThuban.SuspendLayout()
        Me.PanelConfigEngineSharepoint.SuspendLayout()
        Me.TabCloudReports.SuspendLayout()
        Me.TabWebScan.SuspendLayout()
        CType(Me.nupWebScanAPiPortHttp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupWebScanAPiPortHttps, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbWebScanAPI.SuspendLayout()
        CType(Me.nupAPITokenLifetime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbAPILimits.SuspendLayout()
        CType(Me.nupAPILoginRateLimitPerMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupAPIMaxRequestBodyMB, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupAPISyncMaxWaitSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabAPIClients.SuspendLayout()
        Me.gbAPIClientDetail.SuspendLayout()
        Me.gbAPIClientWorksets.SuspendLayout()
        Me.gbAPIClientSecret.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.picCaptikaLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabConfigApp
        '
        Me.TabConfigApp.Controls.Add(Me.TabGeneral)
        Me.TabConfigApp.Controls.Add(Me.TabAuthentication)
        Me.TabConfigApp.Controls.Add(Me.TabVisualCustomization)
        Me.TabConfigApp.Controls.Add(Me.TabConfiguration)
        Me.TabConfigApp.Controls.Add(Me.TabCloudReports)
        Me.TabConfigApp.Controls.Add(Me.TabWebScan)
        Me.TabConfigApp.Controls.Add(Me.TabAPIClients)
        resources.ApplyResources(Me.TabConfigApp, "TabConfigApp")
        Me.TabConfigApp.Name = "TabConfigApp"
        Me.TabConfigApp.SelectedIndex = 0
        '
        'TabGeneral
        '
        resources.ApplyResources(Me.TabGeneral, "TabGeneral")
        Me.TabGeneral.Controls.Add(Me.btnSecFiles)
        Me.TabGeneral.Controls.Add(Me.Label94)
        Me.TabGeneral.Controls.Add(Me.Label95)
        Me.TabGeneral.Controls.Add(Me.nupAmazonCache)
        Me.TabGeneral.Controls.Add(Me.nupOpenAICache)
        Me.TabGeneral.Controls.Add(Me.Label93)
        Me.TabGeneral.Controls.Add(Me.Label92)
        Me.TabGeneral.Controls.Add(Me.nupAmazonLimit)
        Me.TabGeneral.Controls.Add(Me.nupOpenAILimit)
        Me.TabGeneral.Controls.Add(Me.Label91)
        Me.TabGeneral.Controls.Add(Me.cmbOpenAIDefaultSecFile)
        Me.TabGeneral.Controls.Add(Me.Label74)
        Me.TabGeneral.Controls.Add(Me.cmbAmazonDefaultSecFile)
        Me.TabGeneral.Controls.Add(Me.Label58)
        Me.TabGeneral.Controls.Add(Me.Label55)
        Me.TabGeneral.Controls.Add(Me.nupTimeOutPDFExtractImages)
        Me.TabGeneral.Controls.Add(Me.nupTimeOutPDFExtractPages)
        Me.TabGeneral.Controls.Add(Me.chkGeneralAppAutoUpgrade)
        Me.TabGeneral.Controls.Add(Me.lblServiceCPULimit)
        Me.TabGeneral.Controls.Add(Me.lblServiceThreads)
        Me.TabGeneral.Controls.Add(Me.nupServiceCPULimit)
        Me.TabGeneral.Controls.Add(Me.nupServiceThreads)
        Me.TabGeneral.Controls.Add(Me.lblLicenseCustomer)
        Me.TabGeneral.Controls.Add(Me.lblLicenseType)
        Me.TabGeneral.Controls.Add(Me.Label51)
        Me.TabGeneral.Controls.Add(Me.Label50)
        Me.TabGeneral.Controls.Add(Me.nupServiceRestartInterval)
        Me.TabGeneral.Controls.Add(Me.nupServiceHealthMemRestart)
        Me.TabGeneral.Controls.Add(Me.Label49)
        Me.TabGeneral.Controls.Add(Me.cmbGeneralLog2Thuban)
        Me.TabGeneral.Controls.Add(Me.Label48)
        Me.TabGeneral.Controls.Add(Me.txtGeneralPDFEnginePriorizeList)
        Me.TabGeneral.Controls.Add(Me.Label47)
        Me.TabGeneral.Controls.Add(Me.txtGeneralJavaPath)
        Me.TabGeneral.Controls.Add(Me.Label33)
        Me.TabGeneral.Controls.Add(Me.cmbGeneralBatchName)
        Me.TabGeneral.Controls.Add(Me.Label46)
        Me.TabGeneral.Controls.Add(Me.txtGeneralStartupConfigs)
        Me.TabGeneral.Controls.Add(Me.Label45)
        Me.TabGeneral.Controls.Add(Me.btnGeneralChangeLicense)
        Me.TabGeneral.Controls.Add(Me.lblOCRDictionaries)
        Me.TabGeneral.Controls.Add(Me.cmbOCRLibrary)
        Me.TabGeneral.Controls.Add(Me.lblOCREngine)
        Me.TabGeneral.Controls.Add(Me.cmbOCREngine)
        Me.TabGeneral.Controls.Add(Me.Label40)
        Me.TabGeneral.Controls.Add(Me.Label39)
        Me.TabGeneral.Controls.Add(Me.btnGeneralRootPath)
        Me.TabGeneral.Controls.Add(Me.lblGeneralRootPath)
        Me.TabGeneral.Name = "TabGeneral"
        Me.TabGeneral.UseVisualStyleBackColor = True
        '
        'btnSecFiles
        '
        resources.ApplyResources(Me.btnSecFiles, "btnSecFiles")
        Me.btnSecFiles.Name = "btnSecFiles"
        Me.btnSecFiles.UseVisualStyleBackColor = False
        '
        'Label94
        '
        Me.Label94.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label94, "Label94")
        Me.Label94.Name = "Label94"
        '
        'Label95
        '
        Me.Label95.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label95, "Label95")
        Me.Label95.Name = "Label95"
        '
        'nupAmazonCache
        '
        resources.ApplyResources(Me.nupAmazonCache, "nupAmazonCache")
        Me.nupAmazonCache.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.nupAmazonCache.Name = "nupAmazonCache"
        '
        'nupOpenAICache
        '
        resources.ApplyResources(Me.nupOpenAICache, "nupOpenAICache")
        Me.nupOpenAICache.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.nupOpenAICache.Name = "nupOpenAICache"
        '
        'Label93
        '
        Me.Label93.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label93, "Label93")
        Me.Label93.Name = "Label93"
        '
        'Label92
        '
        Me.Label92.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label92, "Label92")
        Me.Label92.Name = "Label92"
        '
        'nupAmazonLimit
        '
        resources.ApplyResources(Me.nupAmazonLimit, "nupAmazonLimit")
        Me.nupAmazonLimit.Maximum = New Decimal(New Integer() {500000, 0, 0, 0})
        Me.nupAmazonLimit.Name = "nupAmazonLimit"
        '
        'nupOpenAILimit
        '
        resources.ApplyResources(Me.nupOpenAILimit, "nupOpenAILimit")
        Me.nupOpenAILimit.Maximum = New Decimal(New Integer() {500000, 0, 0, 0})
        Me.nupOpenAILimit.Name = "nupOpenAILimit"
        '
        'Label91
        '
        Me.Label91.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label91, "Label91")
        Me.Label91.ForeColor = System.Drawing.Color.White
        Me.Label91.Name = "Label91"
        '
        'cmbOpenAIDefaultSecFile
        '
        resources.ApplyResources(Me.cmbOpenAIDefaultSecFile, "cmbOpenAIDefaultSecFile")
        Me.cmbOpenAIDefaultSecFile.FormattingEnabled = True
        Me.cmbOpenAIDefaultSecFile.Name = "cmbOpenAIDefaultSecFile"
        '
        'Label74
        '
        Me.Label74.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label74, "Label74")
        Me.Label74.ForeColor = System.Drawing.Color.White
        Me.Label74.Name = "Label74"
        '
        'cmbAmazonDefaultSecFile
        '
        resources.ApplyResources(Me.cmbAmazonDefaultSecFile, "cmbAmazonDefaultSecFile")
        Me.cmbAmazonDefaultSecFile.FormattingEnabled = True
        Me.cmbAmazonDefaultSecFile.Name = "cmbAmazonDefaultSecFile"
        '
        'Label58
        '
        Me.Label58.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label58, "Label58")
        Me.Label58.ForeColor = System.Drawing.Color.White
        Me.Label58.Name = "Label58"
        '
        'Label55
        '
        Me.Label55.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label55, "Label55")
        Me.Label55.ForeColor = System.Drawing.Color.White
        Me.Label55.Name = "Label55"
        '
        'nupTimeOutPDFExtractImages
        '
        resources.ApplyResources(Me.nupTimeOutPDFExtractImages, "nupTimeOutPDFExtractImages")
        Me.nupTimeOutPDFExtractImages.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nupTimeOutPDFExtractImages.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nupTimeOutPDFExtractImages.Name = "nupTimeOutPDFExtractImages"
        Me.nupTimeOutPDFExtractImages.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'nupTimeOutPDFExtractPages
        '
        resources.ApplyResources(Me.nupTimeOutPDFExtractPages, "nupTimeOutPDFExtractPages")
        Me.nupTimeOutPDFExtractPages.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nupTimeOutPDFExtractPages.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nupTimeOutPDFExtractPages.Name = "nupTimeOutPDFExtractPages"
        Me.nupTimeOutPDFExtractPages.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'chkGeneralAppAutoUpgrade
        '
        resources.ApplyResources(Me.chkGeneralAppAutoUpgrade, "chkGeneralAppAutoUpgrade")
        Me.chkGeneralAppAutoUpgrade.BackColor = System.Drawing.Color.Transparent
        Me.chkGeneralAppAutoUpgrade.Name = "chkGeneralAppAutoUpgrade"
        Me.chkGeneralAppAutoUpgrade.UseVisualStyleBackColor = False
        '
        'lblServiceCPULimit
        '
        Me.lblServiceCPULimit.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblServiceCPULimit, "lblServiceCPULimit")
        Me.lblServiceCPULimit.ForeColor = System.Drawing.Color.White
        Me.lblServiceCPULimit.Name = "lblServiceCPULimit"
        '
        'lblServiceThreads
        '
        Me.lblServiceThreads.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblServiceThreads, "lblServiceThreads")
        Me.lblServiceThreads.ForeColor = System.Drawing.Color.White
        Me.lblServiceThreads.Name = "lblServiceThreads"
        '
        'nupServiceCPULimit
        '
        resources.ApplyResources(Me.nupServiceCPULimit, "nupServiceCPULimit")
        Me.nupServiceCPULimit.Name = "nupServiceCPULimit"
        Me.nupServiceCPULimit.Value = New Decimal(New Integer() {70, 0, 0, 0})
        '
        'nupServiceThreads
        '
        resources.ApplyResources(Me.nupServiceThreads, "nupServiceThreads")
        Me.nupServiceThreads.Name = "nupServiceThreads"
        '
        'lblLicenseCustomer
        '
        resources.ApplyResources(Me.lblLicenseCustomer, "lblLicenseCustomer")
        Me.lblLicenseCustomer.BackColor = System.Drawing.Color.Transparent
        Me.lblLicenseCustomer.Name = "lblLicenseCustomer"
        '
        'lblLicenseType
        '
        resources.ApplyResources(Me.lblLicenseType, "lblLicenseType")
        Me.lblLicenseType.BackColor = System.Drawing.Color.Transparent
        Me.lblLicenseType.Name = "lblLicenseType"
        '
        'Label51
        '
        Me.Label51.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label51, "Label51")
        Me.Label51.ForeColor = System.Drawing.Color.White
        Me.Label51.Name = "Label51"
        '
        'Label50
        '
        Me.Label50.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label50, "Label50")
        Me.Label50.ForeColor = System.Drawing.Color.White
        Me.Label50.Name = "Label50"
        '
        'nupServiceRestartInterval
        '
        resources.ApplyResources(Me.nupServiceRestartInterval, "nupServiceRestartInterval")
        Me.nupServiceRestartInterval.Name = "nupServiceRestartInterval"
        '
        'nupServiceHealthMemRestart
        '
        resources.ApplyResources(Me.nupServiceHealthMemRestart, "nupServiceHealthMemRestart")
        Me.nupServiceHealthMemRestart.Name = "nupServiceHealthMemRestart"
        '
        'Label49
        '
        resources.ApplyResources(Me.Label49, "Label49")
        Me.Label49.Name = "Label49"
        '
        'cmbGeneralLog2Thuban
        '
        resources.ApplyResources(Me.cmbGeneralLog2Thuban, "cmbGeneralLog2Thuban")
        Me.cmbGeneralLog2Thuban.FormattingEnabled = True
        Me.cmbGeneralLog2Thuban.Items.AddRange(New Object() {resources.GetString("cmbGeneralLog2Thuban.Items"), resources.GetString("cmbGeneralLog2Thuban.Items1"), resources.GetString("cmbGeneralLog2Thuban.Items2"), resources.GetString("cmbGeneralLog2Thuban.Items3"), resources.GetString("cmbGeneralLog2Thuban.Items4"), resources.GetString("cmbGeneralLog2Thuban.Items5"), resources.GetString("cmbGeneralLog2Thuban.Items6"), resources.GetString("cmbGeneralLog2Thuban.Items7"), resources.GetString("cmbGeneralLog2Thuban.Items8")})
        Me.cmbGeneralLog2Thuban.Name = "cmbGeneralLog2Thuban"
        '
        'Label48
        '
        Me.Label48.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label48, "Label48")
        Me.Label48.ForeColor = System.Drawing.Color.White
        Me.Label48.Name = "Label48"
        '
        'txtGeneralPDFEnginePriorizeList
        '
        resources.ApplyResources(Me.txtGeneralPDFEnginePriorizeList, "txtGeneralPDFEnginePriorizeList")
        Me.txtGeneralPDFEnginePriorizeList.Name = "txtGeneralPDFEnginePriorizeList"
        '
        'Label47
        '
        Me.Label47.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label47, "Label47")
        Me.Label47.ForeColor = System.Drawing.Color.White
        Me.Label47.Name = "Label47"
        '
        'txtGeneralJavaPath
        '
        resources.ApplyResources(Me.txtGeneralJavaPath, "txtGeneralJavaPath")
        Me.txtGeneralJavaPath.Name = "txtGeneralJavaPath"
        '
        'Label33
        '
        Me.Label33.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label33, "Label33")
        Me.Label33.ForeColor = System.Drawing.Color.White
        Me.Label33.Name = "Label33"
        '
        'cmbGeneralBatchName
        '
        resources.ApplyResources(Me.cmbGeneralBatchName, "cmbGeneralBatchName")
        Me.cmbGeneralBatchName.FormattingEnabled = True
        Me.cmbGeneralBatchName.Items.AddRange(New Object() {resources.GetString("cmbGeneralBatchName.Items"), resources.GetString("cmbGeneralBatchName.Items1")})
        Me.cmbGeneralBatchName.Name = "cmbGeneralBatchName"
        '
        'Label46
        '
        Me.Label46.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label46, "Label46")
        Me.Label46.ForeColor = System.Drawing.Color.White
        Me.Label46.Name = "Label46"
        '
        'txtGeneralStartupConfigs
        '
        resources.ApplyResources(Me.txtGeneralStartupConfigs, "txtGeneralStartupConfigs")
        Me.txtGeneralStartupConfigs.Name = "txtGeneralStartupConfigs"
        '
        'Label45
        '
        Me.Label45.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label45, "Label45")
        Me.Label45.ForeColor = System.Drawing.Color.White
        Me.Label45.Name = "Label45"
        '
        'btnGeneralChangeLicense
        '
        resources.ApplyResources(Me.btnGeneralChangeLicense, "btnGeneralChangeLicense")
        Me.btnGeneralChangeLicense.Name = "btnGeneralChangeLicense"
        Me.btnGeneralChangeLicense.UseVisualStyleBackColor = False
        '
        'lblOCRDictionaries
        '
        Me.lblOCRDictionaries.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblOCRDictionaries, "lblOCRDictionaries")
        Me.lblOCRDictionaries.Name = "lblOCRDictionaries"
        '
        'cmbOCRLibrary
        '
        resources.ApplyResources(Me.cmbOCRLibrary, "cmbOCRLibrary")
        Me.cmbOCRLibrary.FormattingEnabled = True
        Me.cmbOCRLibrary.Name = "cmbOCRLibrary"
        '
        'lblOCREngine
        '
        Me.lblOCREngine.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblOCREngine, "lblOCREngine")
        Me.lblOCREngine.Name = "lblOCREngine"
        '
        'cmbOCREngine
        '
        resources.ApplyResources(Me.cmbOCREngine, "cmbOCREngine")
        Me.cmbOCREngine.FormattingEnabled = True
        Me.cmbOCREngine.Items.AddRange(New Object() {resources.GetString("cmbOCREngine.Items"), resources.GetString("cmbOCREngine.Items1")})
        Me.cmbOCREngine.Name = "cmbOCREngine"
        '
        'Label40
        '
        Me.Label40.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label40, "Label40")
        Me.Label40.ForeColor = System.Drawing.Color.White
        Me.Label40.Name = "Label40"
        '
        'Label39
        '
        Me.Label39.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label39, "Label39")
        Me.Label39.ForeColor = System.Drawing.Color.White
        Me.Label39.Name = "Label39"
        '
        'btnGeneralRootPath
        '
        resources.ApplyResources(Me.btnGeneralRootPath, "btnGeneralRootPath")
        Me.btnGeneralRootPath.Name = "btnGeneralRootPath"
        Me.btnGeneralRootPath.UseVisualStyleBackColor = False
        '
        'lblGeneralRootPath
        '
        Me.lblGeneralRootPath.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblGeneralRootPath, "lblGeneralRootPath")
        Me.lblGeneralRootPath.ForeColor = System.Drawing.Color.Green
        Me.lblGeneralRootPath.Name = "lblGeneralRootPath"
        '
        'TabAuthentication
        '
        resources.ApplyResources(Me.TabAuthentication, "TabAuthentication")
        Me.TabAuthentication.Controls.Add(Me.lblAuthenticationMode)
        Me.TabAuthentication.Controls.Add(Me.cmbAuthenticationMode)
        Me.TabAuthentication.Controls.Add(Me.gbAuthenticationWindows)
        Me.TabAuthentication.Controls.Add(Me.gbAuthenticationThuban)
        Me.TabAuthentication.Controls.Add(Me.gbAuthenticationCaptika)
        Me.TabAuthentication.Name = "TabAuthentication"
        Me.TabAuthentication.UseVisualStyleBackColor = True
        '
        'lblAuthenticationMode
        '
        Me.lblAuthenticationMode.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblAuthenticationMode, "lblAuthenticationMode")
        Me.lblAuthenticationMode.Name = "lblAuthenticationMode"
        '
        'cmbAuthenticationMode
        '
        Me.cmbAuthenticationMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbAuthenticationMode, "cmbAuthenticationMode")
        Me.cmbAuthenticationMode.FormattingEnabled = True
        Me.cmbAuthenticationMode.Items.AddRange(New Object() {resources.GetString("cmbAuthenticationMode.Items"), resources.GetString("cmbAuthenticationMode.Items1"), resources.GetString("cmbAuthenticationMode.Items2"), resources.GetString("cmbAuthenticationMode.Items3"), resources.GetString("cmbAuthenticationMode.Items4")})
        Me.cmbAuthenticationMode.Name = "cmbAuthenticationMode"
        '
        'gbAuthenticationWindows
        '
        Me.gbAuthenticationWindows.BackColor = System.Drawing.Color.Transparent
        Me.gbAuthenticationWindows.Controls.Add(Me.Label4)
        Me.gbAuthenticationWindows.Controls.Add(Me.Label3)
        Me.gbAuthenticationWindows.Controls.Add(Me.txtAuthenticateDomainUserGroups)
        Me.gbAuthenticationWindows.Controls.Add(Me.txtAuthenticateDomainAdminGroups)
        Me.gbAuthenticationWindows.Controls.Add(Me.txtAuthenticateDomainName)
        Me.gbAuthenticationWindows.Controls.Add(Me.lblAuthenticateDomainName)
        Me.gbAuthenticationWindows.Controls.Add(Me.gbAuthenticationWindowsUseAccount)
        resources.ApplyResources(Me.gbAuthenticationWindows, "gbAuthenticationWindows")
        Me.gbAuthenticationWindows.Name = "gbAuthenticationWindows"
        Me.gbAuthenticationWindows.TabStop = False
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'txtAuthenticateDomainUserGroups
        '
        resources.ApplyResources(Me.txtAuthenticateDomainUserGroups, "txtAuthenticateDomainUserGroups")
        Me.txtAuthenticateDomainUserGroups.Name = "txtAuthenticateDomainUserGroups"
        '
        'txtAuthenticateDomainAdminGroups
        '
        resources.ApplyResources(Me.txtAuthenticateDomainAdminGroups, "txtAuthenticateDomainAdminGroups")
        Me.txtAuthenticateDomainAdminGroups.Name = "txtAuthenticateDomainAdminGroups"
        '
        'txtAuthenticateDomainName
        '
        resources.ApplyResources(Me.txtAuthenticateDomainName, "txtAuthenticateDomainName")
        Me.txtAuthenticateDomainName.Name = "txtAuthenticateDomainName"
        '
        'lblAuthenticateDomainName
        '
        resources.ApplyResources(Me.lblAuthenticateDomainName, "lblAuthenticateDomainName")
        Me.lblAuthenticateDomainName.Name = "lblAuthenticateDomainName"
        '
        'gbAuthenticationWindowsUseAccount
        '
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.lblAuthenticateDomainUsersGroups)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.lblAuthenticateDomainAdminGroups)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.clbAuthenticateDomainUserGroups)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.clbAuthenticateDomainAdminGroups)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.txtAuthenticateDomainUserID)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.Label2)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.Label1)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.txtAuthenticateDomainUserPass)
        Me.gbAuthenticationWindowsUseAccount.Controls.Add(Me.btnAuthenticateDomainRefresh)
        resources.ApplyResources(Me.gbAuthenticationWindowsUseAccount, "gbAuthenticationWindowsUseAccount")
        Me.gbAuthenticationWindowsUseAccount.Name = "gbAuthenticationWindowsUseAccount"
        Me.gbAuthenticationWindowsUseAccount.TabStop = False
        '
        'lblAuthenticateDomainUsersGroups
        '
        resources.ApplyResources(Me.lblAuthenticateDomainUsersGroups, "lblAuthenticateDomainUsersGroups")
        Me.lblAuthenticateDomainUsersGroups.Name = "lblAuthenticateDomainUsersGroups"
        '
        'lblAuthenticateDomainAdminGroups
        '
        resources.ApplyResources(Me.lblAuthenticateDomainAdminGroups, "lblAuthenticateDomainAdminGroups")
        Me.lblAuthenticateDomainAdminGroups.Name = "lblAuthenticateDomainAdminGroups"
        '
        'clbAuthenticateDomainUserGroups
        '
        Me.clbAuthenticateDomainUserGroups.FormattingEnabled = True
        resources.ApplyResources(Me.clbAuthenticateDomainUserGroups, "clbAuthenticateDomainUserGroups")
        Me.clbAuthenticateDomainUserGroups.Name = "clbAuthenticateDomainUserGroups"
        '
        'clbAuthenticateDomainAdminGroups
        '
        Me.clbAuthenticateDomainAdminGroups.FormattingEnabled = True
        resources.ApplyResources(Me.clbAuthenticateDomainAdminGroups, "clbAuthenticateDomainAdminGroups")
        Me.clbAuthenticateDomainAdminGroups.Name = "clbAuthenticateDomainAdminGroups"
        '
        'txtAuthenticateDomainUserID
        '
        resources.ApplyResources(Me.txtAuthenticateDomainUserID, "txtAuthenticateDomainUserID")
        Me.txtAuthenticateDomainUserID.Name = "txtAuthenticateDomainUserID"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtAuthenticateDomainUserPass
        '
        resources.ApplyResources(Me.txtAuthenticateDomainUserPass, "txtAuthenticateDomainUserPass")
        Me.txtAuthenticateDomainUserPass.Name = "txtAuthenticateDomainUserPass"
        '
        'btnAuthenticateDomainRefresh
        '
        resources.ApplyResources(Me.btnAuthenticateDomainRefresh, "btnAuthenticateDomainRefresh")
        Me.btnAuthenticateDomainRefresh.Name = "btnAuthenticateDomainRefresh"
        Me.btnAuthenticateDomainRefresh.UseVisualStyleBackColor = True
        '
        'gbAuthenticationThuban
        '
        Me.gbAuthenticationThuban.BackColor = System.Drawing.Color.Transparent
        Me.gbAuthenticationThuban.Controls.Add(Me.GroupBox4)
        Me.gbAuthenticationThuban.Controls.Add(Me.chkAuthenticateThubanrRememberLogin)
        Me.gbAuthenticationThuban.Controls.Add(Me.Label36)
        Me.gbAuthenticationThuban.Controls.Add(Me.txtAuthenticateThubanProxyServer)
        Me.gbAuthenticationThuban.Controls.Add(Me.lblAuthenticateThubanPreviousPage)
        Me.gbAuthenticationThuban.Controls.Add(Me.txtAuthenticateThubanTruPreviousPage)
        Me.gbAuthenticationThuban.Controls.Add(Me.Label17)
        Me.gbAuthenticationThuban.Controls.Add(Me.txtAuthenticateThubanAdminUsers)
        Me.gbAuthenticationThuban.Controls.Add(Me.Label14)
        Me.gbAuthenticationThuban.Controls.Add(Me.txtAuthenticateThubanEndPoint)
        resources.ApplyResources(Me.gbAuthenticationThuban, "gbAuthenticationThuban")
        Me.gbAuthenticationThuban.Name = "gbAuthenticationThuban"
        Me.gbAuthenticationThuban.TabStop = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label90)
        Me.GroupBox4.Controls.Add(Me.btnAuthenticateThubanCheckConnection)
        Me.GroupBox4.Controls.Add(Me.Label15)
        Me.GroupBox4.Controls.Add(Me.Label16)
        Me.GroupBox4.Controls.Add(Me.txtAuthenticateThubanPass)
        Me.GroupBox4.Controls.Add(Me.txtAuthenticateThubanUser)
        Me.GroupBox4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        resources.ApplyResources(Me.GroupBox4, "GroupBox4")
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.TabStop = False
        '
        'Label90
        '
        Me.Label90.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label90, "Label90")
        Me.Label90.ForeColor = System.Drawing.Color.White
        Me.Label90.Name = "Label90"
        '
        'btnAuthenticateThubanCheckConnection
        '
        Me.btnAuthenticateThubanCheckConnection.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnAuthenticateThubanCheckConnection, "btnAuthenticateThubanCheckConnection")
        Me.btnAuthenticateThubanCheckConnection.Name = "btnAuthenticateThubanCheckConnection"
        Me.btnAuthenticateThubanCheckConnection.UseVisualStyleBackColor = False
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Name = "Label15"
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label16, "Label16")
        Me.Label16.ForeColor = System.Drawing.Color.Black
        Me.Label16.Name = "Label16"
        '
        'txtAuthenticateThubanPass
        '
        resources.ApplyResources(Me.txtAuthenticateThubanPass, "txtAuthenticateThubanPass")
        Me.txtAuthenticateThubanPass.Name = "txtAuthenticateThubanPass"
        '
        'txtAuthenticateThubanUser
        '
        resources.ApplyResources(Me.txtAuthenticateThubanUser, "txtAuthenticateThubanUser")
        Me.txtAuthenticateThubanUser.Name = "txtAuthenticateThubanUser"
        '
        'chkAuthenticateThubanrRememberLogin
        '
        resources.ApplyResources(Me.chkAuthenticateThubanrRememberLogin, "chkAuthenticateThubanrRememberLogin")
        Me.chkAuthenticateThubanrRememberLogin.BackColor = System.Drawing.Color.Transparent
        Me.chkAuthenticateThubanrRememberLogin.Name = "chkAuthenticateThubanrRememberLogin"
        Me.chkAuthenticateThubanrRememberLogin.UseVisualStyleBackColor = False
        '
        'Label36
        '
        Me.Label36.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label36, "Label36")
        Me.Label36.ForeColor = System.Drawing.Color.Black
        Me.Label36.Name = "Label36"
        '
        'txtAuthenticateThubanProxyServer
        '
        resources.ApplyResources(Me.txtAuthenticateThubanProxyServer, "txtAuthenticateThubanProxyServer")
        Me.txtAuthenticateThubanProxyServer.Name = "txtAuthenticateThubanProxyServer"
        '
        'lblAuthenticateThubanPreviousPage
        '
        Me.lblAuthenticateThubanPreviousPage.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblAuthenticateThubanPreviousPage, "lblAuthenticateThubanPreviousPage")
        Me.lblAuthenticateThubanPreviousPage.ForeColor = System.Drawing.Color.Black
        Me.lblAuthenticateThubanPreviousPage.Name = "lblAuthenticateThubanPreviousPage"
        '
        'txtAuthenticateThubanTruPreviousPage
        '
        resources.ApplyResources(Me.txtAuthenticateThubanTruPreviousPage, "txtAuthenticateThubanTruPreviousPage")
        Me.txtAuthenticateThubanTruPreviousPage.Name = "txtAuthenticateThubanTruPreviousPage"
        '
        'Label17
        '
        Me.Label17.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label17, "Label17")
        Me.Label17.ForeColor = System.Drawing.Color.White
        Me.Label17.Name = "Label17"
        '
        'txtAuthenticateThubanAdminUsers
        '
        resources.ApplyResources(Me.txtAuthenticateThubanAdminUsers, "txtAuthenticateThubanAdminUsers")
        Me.txtAuthenticateThubanAdminUsers.Name = "txtAuthenticateThubanAdminUsers"
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label14, "Label14")
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.Name = "Label14"
        '
        'txtAuthenticateThubanEndPoint
        '
        resources.ApplyResources(Me.txtAuthenticateThubanEndPoint, "txtAuthenticateThubanEndPoint")
        Me.txtAuthenticateThubanEndPoint.Name = "txtAuthenticateThubanEndPoint"
        '
        'gbAuthenticationCaptika
        '
        Me.gbAuthenticationCaptika.BackColor = System.Drawing.Color.Transparent
        Me.gbAuthenticationCaptika.Controls.Add(Me.txtAuthenticateInternalUserName)
        Me.gbAuthenticationCaptika.Controls.Add(Me.txtAuthenticateInternalUserPassword)
        Me.gbAuthenticationCaptika.Controls.Add(Me.txtAuthenticateInternalUserID)
        Me.gbAuthenticationCaptika.Controls.Add(Me.Label7)
        Me.gbAuthenticationCaptika.Controls.Add(Me.btnAuthenticateInternalDelete)
        Me.gbAuthenticationCaptika.Controls.Add(Me.btnAuthenticateInternalUserAdd)
        Me.gbAuthenticationCaptika.Controls.Add(Me.chkAuthenticateInternalUserAdmin)
        Me.gbAuthenticationCaptika.Controls.Add(Me.Label6)
        Me.gbAuthenticationCaptika.Controls.Add(Me.Label5)
        Me.gbAuthenticationCaptika.Controls.Add(Me.lvAuthenticateInternalUsersList)
        resources.ApplyResources(Me.gbAuthenticationCaptika, "gbAuthenticationCaptika")
        Me.gbAuthenticationCaptika.Name = "gbAuthenticationCaptika"
        Me.gbAuthenticationCaptika.TabStop = False
        '
        'txtAuthenticateInternalUserName
        '
        resources.ApplyResources(Me.txtAuthenticateInternalUserName, "txtAuthenticateInternalUserName")
        Me.txtAuthenticateInternalUserName.Name = "txtAuthenticateInternalUserName"
        '
        'txtAuthenticateInternalUserPassword
        '
        resources.ApplyResources(Me.txtAuthenticateInternalUserPassword, "txtAuthenticateInternalUserPassword")
        Me.txtAuthenticateInternalUserPassword.Name = "txtAuthenticateInternalUserPassword"
        '
        'txtAuthenticateInternalUserID
        '
        resources.ApplyResources(Me.txtAuthenticateInternalUserID, "txtAuthenticateInternalUserID")
        Me.txtAuthenticateInternalUserID.Name = "txtAuthenticateInternalUserID"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Name = "Label7"
        '
        'btnAuthenticateInternalDelete
        '
        resources.ApplyResources(Me.btnAuthenticateInternalDelete, "btnAuthenticateInternalDelete")
        Me.btnAuthenticateInternalDelete.Name = "btnAuthenticateInternalDelete"
        Me.btnAuthenticateInternalDelete.UseVisualStyleBackColor = True
        '
        'btnAuthenticateInternalUserAdd
        '
        resources.ApplyResources(Me.btnAuthenticateInternalUserAdd, "btnAuthenticateInternalUserAdd")
        Me.btnAuthenticateInternalUserAdd.Name = "btnAuthenticateInternalUserAdd"
        Me.btnAuthenticateInternalUserAdd.UseVisualStyleBackColor = True
        '
        'chkAuthenticateInternalUserAdmin
        '
        resources.ApplyResources(Me.chkAuthenticateInternalUserAdmin, "chkAuthenticateInternalUserAdmin")
        Me.chkAuthenticateInternalUserAdmin.Name = "chkAuthenticateInternalUserAdmin"
        Me.chkAuthenticateInternalUserAdmin.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.ForeColor = System.Drawing.Color.White
        Me.Label6.Name = "Label6"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Name = "Label5"
        '
        'lvAuthenticateInternalUsersList
        '
        Me.lvAuthenticateInternalUsersList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        resources.ApplyResources(Me.lvAuthenticateInternalUsersList, "lvAuthenticateInternalUsersList")
        Me.lvAuthenticateInternalUsersList.FullRowSelect = True
        Me.lvAuthenticateInternalUsersList.Name = "lvAuthenticateInternalUsersList"
        Me.lvAuthenticateInternalUsersList.UseCompatibleStateImageBehavior = False
        Me.lvAuthenticateInternalUsersList.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        resources.ApplyResources(Me.ColumnHeader1, "ColumnHeader1")
        '
        'ColumnHeader2
        '
        resources.ApplyResources(Me.ColumnHeader2, "ColumnHeader2")
        '
        'ColumnHeader3
        '
        resources.ApplyResources(Me.ColumnHeader3, "ColumnHeader3")
        '
        'TabVisualCustomization
        '
        resources.ApplyResources(Me.TabVisualCustomization, "TabVisualCustomization")
        Me.TabVisualCustomization.Controls.Add(Me.tsVisualCustomization)
        Me.TabVisualCustomization.Controls.Add(Me.btnWorkbenchConfig)
        Me.TabVisualCustomization.Controls.Add(Me.btnWorkbenchReset)
        Me.TabVisualCustomization.Controls.Add(Me.chkVisualCustomizationMainToolbarMainLogoShowStats)
        Me.TabVisualCustomization.Controls.Add(Me.chkVisualCustomizationHideTitle)
        Me.TabVisualCustomization.Controls.Add(Me.chkVisualCustomizationFullScreen)
        Me.TabVisualCustomization.Controls.Add(Me.chkVisualCustomizationAllwaysOnTop)
        Me.TabVisualCustomization.Controls.Add(Me.Label20)
        Me.TabVisualCustomization.Controls.Add(Me.cmbVisualCustomizationWellcomeWorkbench)
        Me.TabVisualCustomization.Controls.Add(Me.gbVisualCustomizationTemplate)
        Me.TabVisualCustomization.Name = "TabVisualCustomization"
        Me.TabVisualCustomization.UseVisualStyleBackColor = True
        '
        'tsVisualCustomization
        '
        resources.ApplyResources(Me.tsVisualCustomization, "tsVisualCustomization")
        Me.tsVisualCustomization.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsVisualCustomization.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel2, Me.cmbVisualCustomizationTemplateName, Me.btnVisualCustomizationTemplateSave, Me.btnVisualCustomizationTemplateClone, Me.btnVisualCustomizationTemplateDelete, Me.btnVisualCustomizationTemplatePlay})
        Me.tsVisualCustomization.Name = "tsVisualCustomization"
        '
        'ToolStripLabel2
        '
        resources.ApplyResources(Me.ToolStripLabel2, "ToolStripLabel2")
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        '
        'cmbVisualCustomizationTemplateName
        '
        Me.cmbVisualCustomizationTemplateName.BackColor = System.Drawing.Color.WhiteSmoke
        resources.ApplyResources(Me.cmbVisualCustomizationTemplateName, "cmbVisualCustomizationTemplateName")
        Me.cmbVisualCustomizationTemplateName.Name = "cmbVisualCustomizationTemplateName"
        '
        'btnVisualCustomizationTemplateSave
        '
        Me.btnVisualCustomizationTemplateSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnVisualCustomizationTemplateSave, "btnVisualCustomizationTemplateSave")
        Me.btnVisualCustomizationTemplateSave.Name = "btnVisualCustomizationTemplateSave"
        '
        'btnVisualCustomizationTemplateClone
        '
        Me.btnVisualCustomizationTemplateClone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnVisualCustomizationTemplateClone, "btnVisualCustomizationTemplateClone")
        Me.btnVisualCustomizationTemplateClone.Name = "btnVisualCustomizationTemplateClone"
        '
        'btnVisualCustomizationTemplateDelete
        '
        Me.btnVisualCustomizationTemplateDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnVisualCustomizationTemplateDelete, "btnVisualCustomizationTemplateDelete")
        Me.btnVisualCustomizationTemplateDelete.Name = "btnVisualCustomizationTemplateDelete"
        '
        'btnVisualCustomizationTemplatePlay
        '
        Me.btnVisualCustomizationTemplatePlay.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnVisualCustomizationTemplatePlay, "btnVisualCustomizationTemplatePlay")
        Me.btnVisualCustomizationTemplatePlay.Name = "btnVisualCustomizationTemplatePlay"
        '
        'btnWorkbenchConfig
        '
        Me.btnWorkbenchConfig.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnWorkbenchConfig, "btnWorkbenchConfig")
        Me.btnWorkbenchConfig.Name = "btnWorkbenchConfig"
        Me.btnWorkbenchConfig.UseVisualStyleBackColor = False
        '
        'btnWorkbenchReset
        '
        Me.btnWorkbenchReset.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnWorkbenchReset, "btnWorkbenchReset")
        Me.btnWorkbenchReset.Name = "btnWorkbenchReset"
        Me.btnWorkbenchReset.UseVisualStyleBackColor = False
        '
        'chkVisualCustomizationMainToolbarMainLogoShowStats
        '
        resources.ApplyResources(Me.chkVisualCustomizationMainToolbarMainLogoShowStats, "chkVisualCustomizationMainToolbarMainLogoShowStats")
        Me.chkVisualCustomizationMainToolbarMainLogoShowStats.BackColor = System.Drawing.Color.Transparent
        Me.chkVisualCustomizationMainToolbarMainLogoShowStats.Name = "chkVisualCustomizationMainToolbarMainLogoShowStats"
        Me.chkVisualCustomizationMainToolbarMainLogoShowStats.UseVisualStyleBackColor = False
        '
        'chkVisualCustomizationHideTitle
        '
        resources.ApplyResources(Me.chkVisualCustomizationHideTitle, "chkVisualCustomizationHideTitle")
        Me.chkVisualCustomizationHideTitle.BackColor = System.Drawing.Color.Transparent
        Me.chkVisualCustomizationHideTitle.Name = "chkVisualCustomizationHideTitle"
        Me.chkVisualCustomizationHideTitle.UseVisualStyleBackColor = False
        '
        'chkVisualCustomizationFullScreen
        '
        resources.ApplyResources(Me.chkVisualCustomizationFullScreen, "chkVisualCustomizationFullScreen")
        Me.chkVisualCustomizationFullScreen.BackColor = System.Drawing.Color.Transparent
        Me.chkVisualCustomizationFullScreen.Name = "chkVisualCustomizationFullScreen"
        Me.chkVisualCustomizationFullScreen.UseVisualStyleBackColor = False
        '
        'chkVisualCustomizationAllwaysOnTop
        '
        resources.ApplyResources(Me.chkVisualCustomizationAllwaysOnTop, "chkVisualCustomizationAllwaysOnTop")
        Me.chkVisualCustomizationAllwaysOnTop.BackColor = System.Drawing.Color.Transparent
        Me.chkVisualCustomizationAllwaysOnTop.Name = "chkVisualCustomizationAllwaysOnTop"
        Me.chkVisualCustomizationAllwaysOnTop.UseVisualStyleBackColor = False
        '
        'Label20
        '
        Me.Label20.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label20, "Label20")
        Me.Label20.ForeColor = System.Drawing.Color.White
        Me.Label20.Name = "Label20"
        '
        'cmbVisualCustomizationWellcomeWorkbench
        '
        Me.cmbVisualCustomizationWellcomeWorkbench.FormattingEnabled = True
        resources.ApplyResources(Me.cmbVisualCustomizationWellcomeWorkbench, "cmbVisualCustomizationWellcomeWorkbench")
        Me.cmbVisualCustomizationWellcomeWorkbench.Name = "cmbVisualCustomizationWellcomeWorkbench"
        '
        'gbVisualCustomizationTemplate
        '
        Me.gbVisualCustomizationTemplate.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.gbVisualCustomizationTemplate, "gbVisualCustomizationTemplate")
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.picVisualCustomizationSection)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationSection)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationSectionClear)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationLoginScreenClear)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationThumbsButtonsTextImageRelation)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label34)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.tsVisualCustomizationToolbarExampleDocs)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationDocumentButtonsDisplayStyle)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.tsVisualCustomizationToolbarExampleThumbs)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.nupVisualCustomizationDocumentButtonsSize)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.tsVisualCustomizationToolbarExampleMain)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label29)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.picVisualCustomizationLoginScreen)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.nupVisualCustomizationThumbsButtonsSize)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationLoginScreen)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationDocumentButtonsTextImageRelation)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.lblVisualCustomizationTextExample)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.picVisualCustomizationLogo)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.nupVisualCustomizationMainButtonsSize)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label28)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.lblVisualCustomizationFieldExample)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.clbVisualCustomizationDocumentButtons)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label19)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationToolbarBackColor)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationFieldFont)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationThumbsButtonsDisplayStyle)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationToolbarForeColor)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationTextFont)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonExample)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label27)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationTitleBackImageClear)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationLogo)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonBackImageClear)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationToolbarBackImage)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonBackImage)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonBackColor)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationToolbarBackImageClear)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label18)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.clbVisualCustomizationThumbsButtons)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonForeColor)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationTitleFont)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationMainButtonsTextImageRelation)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonFont)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationMainButtonsDisplayStyle)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationTitleForeColor)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.tsVisualCustomizationToolbarExample)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationButtonTitleBackColor)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.lblVisualCustomizationTitleExample)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.btnVisualCustomizationTitleBackImage)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.clbVisualCustomizationMainButtons)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.cmbVisualCustomizationLogoClear)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label9)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label32)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label31)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label30)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label23)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label24)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label26)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label25)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label22)
        Me.gbVisualCustomizationTemplate.Controls.Add(Me.Label21)
        Me.gbVisualCustomizationTemplate.Name = "gbVisualCustomizationTemplate"
        Me.gbVisualCustomizationTemplate.TabStop = False
        '
        'picVisualCustomizationSection
        '
        resources.ApplyResources(Me.picVisualCustomizationSection, "picVisualCustomizationSection")
        Me.picVisualCustomizationSection.Name = "picVisualCustomizationSection"
        Me.picVisualCustomizationSection.TabStop = False
        '
        'cmbVisualCustomizationSection
        '
        resources.ApplyResources(Me.cmbVisualCustomizationSection, "cmbVisualCustomizationSection")
        Me.cmbVisualCustomizationSection.Name = "cmbVisualCustomizationSection"
        Me.cmbVisualCustomizationSection.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationSectionClear
        '
        resources.ApplyResources(Me.cmbVisualCustomizationSectionClear, "cmbVisualCustomizationSectionClear")
        Me.cmbVisualCustomizationSectionClear.Name = "cmbVisualCustomizationSectionClear"
        Me.cmbVisualCustomizationSectionClear.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationLoginScreenClear
        '
        resources.ApplyResources(Me.cmbVisualCustomizationLoginScreenClear, "cmbVisualCustomizationLoginScreenClear")
        Me.cmbVisualCustomizationLoginScreenClear.Name = "cmbVisualCustomizationLoginScreenClear"
        Me.cmbVisualCustomizationLoginScreenClear.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationThumbsButtonsTextImageRelation
        '
        Me.cmbVisualCustomizationThumbsButtonsTextImageRelation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVisualCustomizationThumbsButtonsTextImageRelation.FormattingEnabled = True
        Me.cmbVisualCustomizationThumbsButtonsTextImageRelation.Items.AddRange(New Object() {resources.GetString("cmbVisualCustomizationThumbsButtonsTextImageRelation.Items"), resources.GetString("cmbVisualCustomizationThumbsButtonsTextImageRelation.Items1"), resources.GetString("cmbVisualCustomizationThumbsButtonsTextImageRelation.Items2"), resources.GetString("cmbVisualCustomizationThumbsButtonsTextImageRelation.Items3"), resources.GetString("cmbVisualCustomizationThumbsButtonsTextImageRelation.Items4")})
        resources.ApplyResources(Me.cmbVisualCustomizationThumbsButtonsTextImageRelation, "cmbVisualCustomizationThumbsButtonsTextImageRelation")
        Me.cmbVisualCustomizationThumbsButtonsTextImageRelation.Name = "cmbVisualCustomizationThumbsButtonsTextImageRelation"
        '
        'Label34
        '
        Me.Label34.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label34, "Label34")
        Me.Label34.ForeColor = System.Drawing.Color.White
        Me.Label34.Name = "Label34"
        '
        'tsVisualCustomizationToolbarExampleDocs
        '
        resources.ApplyResources(Me.tsVisualCustomizationToolbarExampleDocs, "tsVisualCustomizationToolbarExampleDocs")
        Me.tsVisualCustomizationToolbarExampleDocs.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsVisualCustomizationToolbarExampleDocs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnVisualCustomizationDocumentButtonsFont})
        Me.tsVisualCustomizationToolbarExampleDocs.Name = "tsVisualCustomizationToolbarExampleDocs"
        '
        'btnVisualCustomizationDocumentButtonsFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationDocumentButtonsFont, "btnVisualCustomizationDocumentButtonsFont")
        Me.btnVisualCustomizationDocumentButtonsFont.Name = "btnVisualCustomizationDocumentButtonsFont"
        '
        'cmbVisualCustomizationDocumentButtonsDisplayStyle
        '
        Me.cmbVisualCustomizationDocumentButtonsDisplayStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVisualCustomizationDocumentButtonsDisplayStyle.FormattingEnabled = True
        Me.cmbVisualCustomizationDocumentButtonsDisplayStyle.Items.AddRange(New Object() {resources.GetString("cmbVisualCustomizationDocumentButtonsDisplayStyle.Items"), resources.GetString("cmbVisualCustomizationDocumentButtonsDisplayStyle.Items1"), resources.GetString("cmbVisualCustomizationDocumentButtonsDisplayStyle.Items2")})
        resources.ApplyResources(Me.cmbVisualCustomizationDocumentButtonsDisplayStyle, "cmbVisualCustomizationDocumentButtonsDisplayStyle")
        Me.cmbVisualCustomizationDocumentButtonsDisplayStyle.Name = "cmbVisualCustomizationDocumentButtonsDisplayStyle"
        '
        'tsVisualCustomizationToolbarExampleThumbs
        '
        resources.ApplyResources(Me.tsVisualCustomizationToolbarExampleThumbs, "tsVisualCustomizationToolbarExampleThumbs")
        Me.tsVisualCustomizationToolbarExampleThumbs.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsVisualCustomizationToolbarExampleThumbs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnVisualCustomizationThumbsButtonsFont})
        Me.tsVisualCustomizationToolbarExampleThumbs.Name = "tsVisualCustomizationToolbarExampleThumbs"
        '
        'btnVisualCustomizationThumbsButtonsFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationThumbsButtonsFont, "btnVisualCustomizationThumbsButtonsFont")
        Me.btnVisualCustomizationThumbsButtonsFont.Name = "btnVisualCustomizationThumbsButtonsFont"
        '
        'nupVisualCustomizationDocumentButtonsSize
        '
        resources.ApplyResources(Me.nupVisualCustomizationDocumentButtonsSize, "nupVisualCustomizationDocumentButtonsSize")
        Me.nupVisualCustomizationDocumentButtonsSize.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nupVisualCustomizationDocumentButtonsSize.Name = "nupVisualCustomizationDocumentButtonsSize"
        '
        'tsVisualCustomizationToolbarExampleMain
        '
        resources.ApplyResources(Me.tsVisualCustomizationToolbarExampleMain, "tsVisualCustomizationToolbarExampleMain")
        Me.tsVisualCustomizationToolbarExampleMain.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsVisualCustomizationToolbarExampleMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnVisualCustomizationMainButtonsFont})
        Me.tsVisualCustomizationToolbarExampleMain.Name = "tsVisualCustomizationToolbarExampleMain"
        '
        'btnVisualCustomizationMainButtonsFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationMainButtonsFont, "btnVisualCustomizationMainButtonsFont")
        Me.btnVisualCustomizationMainButtonsFont.Name = "btnVisualCustomizationMainButtonsFont"
        '
        'Label29
        '
        resources.ApplyResources(Me.Label29, "Label29")
        Me.Label29.BackColor = System.Drawing.Color.Transparent
        Me.Label29.Name = "Label29"
        '
        'picVisualCustomizationLoginScreen
        '
        resources.ApplyResources(Me.picVisualCustomizationLoginScreen, "picVisualCustomizationLoginScreen")
        Me.picVisualCustomizationLoginScreen.Name = "picVisualCustomizationLoginScreen"
        Me.picVisualCustomizationLoginScreen.TabStop = False
        '
        'nupVisualCustomizationThumbsButtonsSize
        '
        resources.ApplyResources(Me.nupVisualCustomizationThumbsButtonsSize, "nupVisualCustomizationThumbsButtonsSize")
        Me.nupVisualCustomizationThumbsButtonsSize.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nupVisualCustomizationThumbsButtonsSize.Name = "nupVisualCustomizationThumbsButtonsSize"
        '
        'cmbVisualCustomizationLoginScreen
        '
        resources.ApplyResources(Me.cmbVisualCustomizationLoginScreen, "cmbVisualCustomizationLoginScreen")
        Me.cmbVisualCustomizationLoginScreen.Name = "cmbVisualCustomizationLoginScreen"
        Me.cmbVisualCustomizationLoginScreen.Tag = ""
        Me.cmbVisualCustomizationLoginScreen.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationDocumentButtonsTextImageRelation
        '
        Me.cmbVisualCustomizationDocumentButtonsTextImageRelation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVisualCustomizationDocumentButtonsTextImageRelation.FormattingEnabled = True
        Me.cmbVisualCustomizationDocumentButtonsTextImageRelation.Items.AddRange(New Object() {resources.GetString("cmbVisualCustomizationDocumentButtonsTextImageRelation.Items"), resources.GetString("cmbVisualCustomizationDocumentButtonsTextImageRelation.Items1"), resources.GetString("cmbVisualCustomizationDocumentButtonsTextImageRelation.Items2"), resources.GetString("cmbVisualCustomizationDocumentButtonsTextImageRelation.Items3"), resources.GetString("cmbVisualCustomizationDocumentButtonsTextImageRelation.Items4")})
        resources.ApplyResources(Me.cmbVisualCustomizationDocumentButtonsTextImageRelation, "cmbVisualCustomizationDocumentButtonsTextImageRelation")
        Me.cmbVisualCustomizationDocumentButtonsTextImageRelation.Name = "cmbVisualCustomizationDocumentButtonsTextImageRelation"
        '
        'lblVisualCustomizationTextExample
        '
        Me.lblVisualCustomizationTextExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblVisualCustomizationTextExample, "lblVisualCustomizationTextExample")
        Me.lblVisualCustomizationTextExample.Name = "lblVisualCustomizationTextExample"
        '
        'picVisualCustomizationLogo
        '
        resources.ApplyResources(Me.picVisualCustomizationLogo, "picVisualCustomizationLogo")
        Me.picVisualCustomizationLogo.Name = "picVisualCustomizationLogo"
        Me.picVisualCustomizationLogo.TabStop = False
        '
        'nupVisualCustomizationMainButtonsSize
        '
        resources.ApplyResources(Me.nupVisualCustomizationMainButtonsSize, "nupVisualCustomizationMainButtonsSize")
        Me.nupVisualCustomizationMainButtonsSize.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nupVisualCustomizationMainButtonsSize.Name = "nupVisualCustomizationMainButtonsSize"
        '
        'Label28
        '
        resources.ApplyResources(Me.Label28, "Label28")
        Me.Label28.BackColor = System.Drawing.Color.Transparent
        Me.Label28.Name = "Label28"
        '
        'lblVisualCustomizationFieldExample
        '
        Me.lblVisualCustomizationFieldExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblVisualCustomizationFieldExample, "lblVisualCustomizationFieldExample")
        Me.lblVisualCustomizationFieldExample.Name = "lblVisualCustomizationFieldExample"
        '
        'clbVisualCustomizationDocumentButtons
        '
        Me.clbVisualCustomizationDocumentButtons.FormattingEnabled = True
        resources.ApplyResources(Me.clbVisualCustomizationDocumentButtons, "clbVisualCustomizationDocumentButtons")
        Me.clbVisualCustomizationDocumentButtons.Name = "clbVisualCustomizationDocumentButtons"
        '
        'Label19
        '
        Me.Label19.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label19, "Label19")
        Me.Label19.ForeColor = System.Drawing.Color.White
        Me.Label19.Name = "Label19"
        '
        'btnVisualCustomizationToolbarBackColor
        '
        resources.ApplyResources(Me.btnVisualCustomizationToolbarBackColor, "btnVisualCustomizationToolbarBackColor")
        Me.btnVisualCustomizationToolbarBackColor.Name = "btnVisualCustomizationToolbarBackColor"
        Me.btnVisualCustomizationToolbarBackColor.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationFieldFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationFieldFont, "btnVisualCustomizationFieldFont")
        Me.btnVisualCustomizationFieldFont.Name = "btnVisualCustomizationFieldFont"
        Me.btnVisualCustomizationFieldFont.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationThumbsButtonsDisplayStyle
        '
        Me.cmbVisualCustomizationThumbsButtonsDisplayStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVisualCustomizationThumbsButtonsDisplayStyle.FormattingEnabled = True
        Me.cmbVisualCustomizationThumbsButtonsDisplayStyle.Items.AddRange(New Object() {resources.GetString("cmbVisualCustomizationThumbsButtonsDisplayStyle.Items"), resources.GetString("cmbVisualCustomizationThumbsButtonsDisplayStyle.Items1"), resources.GetString("cmbVisualCustomizationThumbsButtonsDisplayStyle.Items2"), resources.GetString("cmbVisualCustomizationThumbsButtonsDisplayStyle.Items3")})
        resources.ApplyResources(Me.cmbVisualCustomizationThumbsButtonsDisplayStyle, "cmbVisualCustomizationThumbsButtonsDisplayStyle")
        Me.cmbVisualCustomizationThumbsButtonsDisplayStyle.Name = "cmbVisualCustomizationThumbsButtonsDisplayStyle"
        '
        'btnVisualCustomizationToolbarForeColor
        '
        resources.ApplyResources(Me.btnVisualCustomizationToolbarForeColor, "btnVisualCustomizationToolbarForeColor")
        Me.btnVisualCustomizationToolbarForeColor.Name = "btnVisualCustomizationToolbarForeColor"
        Me.btnVisualCustomizationToolbarForeColor.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationTextFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationTextFont, "btnVisualCustomizationTextFont")
        Me.btnVisualCustomizationTextFont.Name = "btnVisualCustomizationTextFont"
        Me.btnVisualCustomizationTextFont.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationButtonExample
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonExample, "btnVisualCustomizationButtonExample")
        Me.btnVisualCustomizationButtonExample.Name = "btnVisualCustomizationButtonExample"
        Me.btnVisualCustomizationButtonExample.UseVisualStyleBackColor = True
        '
        'Label27
        '
        resources.ApplyResources(Me.Label27, "Label27")
        Me.Label27.BackColor = System.Drawing.Color.Transparent
        Me.Label27.Name = "Label27"
        '
        'btnVisualCustomizationTitleBackImageClear
        '
        resources.ApplyResources(Me.btnVisualCustomizationTitleBackImageClear, "btnVisualCustomizationTitleBackImageClear")
        Me.btnVisualCustomizationTitleBackImageClear.Name = "btnVisualCustomizationTitleBackImageClear"
        Me.btnVisualCustomizationTitleBackImageClear.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationLogo
        '
        resources.ApplyResources(Me.cmbVisualCustomizationLogo, "cmbVisualCustomizationLogo")
        Me.cmbVisualCustomizationLogo.Name = "cmbVisualCustomizationLogo"
        Me.cmbVisualCustomizationLogo.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationButtonBackImageClear
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonBackImageClear, "btnVisualCustomizationButtonBackImageClear")
        Me.btnVisualCustomizationButtonBackImageClear.Name = "btnVisualCustomizationButtonBackImageClear"
        Me.btnVisualCustomizationButtonBackImageClear.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationToolbarBackImage
        '
        resources.ApplyResources(Me.btnVisualCustomizationToolbarBackImage, "btnVisualCustomizationToolbarBackImage")
        Me.btnVisualCustomizationToolbarBackImage.Name = "btnVisualCustomizationToolbarBackImage"
        Me.btnVisualCustomizationToolbarBackImage.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationButtonBackImage
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonBackImage, "btnVisualCustomizationButtonBackImage")
        Me.btnVisualCustomizationButtonBackImage.Name = "btnVisualCustomizationButtonBackImage"
        Me.btnVisualCustomizationButtonBackImage.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationButtonBackColor
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonBackColor, "btnVisualCustomizationButtonBackColor")
        Me.btnVisualCustomizationButtonBackColor.Name = "btnVisualCustomizationButtonBackColor"
        Me.btnVisualCustomizationButtonBackColor.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationToolbarBackImageClear
        '
        resources.ApplyResources(Me.btnVisualCustomizationToolbarBackImageClear, "btnVisualCustomizationToolbarBackImageClear")
        Me.btnVisualCustomizationToolbarBackImageClear.Name = "btnVisualCustomizationToolbarBackImageClear"
        Me.btnVisualCustomizationToolbarBackImageClear.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label18, "Label18")
        Me.Label18.ForeColor = System.Drawing.Color.White
        Me.Label18.Name = "Label18"
        '
        'clbVisualCustomizationThumbsButtons
        '
        Me.clbVisualCustomizationThumbsButtons.FormattingEnabled = True
        resources.ApplyResources(Me.clbVisualCustomizationThumbsButtons, "clbVisualCustomizationThumbsButtons")
        Me.clbVisualCustomizationThumbsButtons.Name = "clbVisualCustomizationThumbsButtons"
        '
        'btnVisualCustomizationButtonForeColor
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonForeColor, "btnVisualCustomizationButtonForeColor")
        Me.btnVisualCustomizationButtonForeColor.Name = "btnVisualCustomizationButtonForeColor"
        Me.btnVisualCustomizationButtonForeColor.UseVisualStyleBackColor = True
        '
        'btnVisualCustomizationTitleFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationTitleFont, "btnVisualCustomizationTitleFont")
        Me.btnVisualCustomizationTitleFont.Name = "btnVisualCustomizationTitleFont"
        Me.btnVisualCustomizationTitleFont.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationMainButtonsTextImageRelation
        '
        Me.cmbVisualCustomizationMainButtonsTextImageRelation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVisualCustomizationMainButtonsTextImageRelation.FormattingEnabled = True
        Me.cmbVisualCustomizationMainButtonsTextImageRelation.Items.AddRange(New Object() {resources.GetString("cmbVisualCustomizationMainButtonsTextImageRelation.Items"), resources.GetString("cmbVisualCustomizationMainButtonsTextImageRelation.Items1"), resources.GetString("cmbVisualCustomizationMainButtonsTextImageRelation.Items2"), resources.GetString("cmbVisualCustomizationMainButtonsTextImageRelation.Items3"), resources.GetString("cmbVisualCustomizationMainButtonsTextImageRelation.Items4")})
        resources.ApplyResources(Me.cmbVisualCustomizationMainButtonsTextImageRelation, "cmbVisualCustomizationMainButtonsTextImageRelation")
        Me.cmbVisualCustomizationMainButtonsTextImageRelation.Name = "cmbVisualCustomizationMainButtonsTextImageRelation"
        '
        'btnVisualCustomizationButtonFont
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonFont, "btnVisualCustomizationButtonFont")
        Me.btnVisualCustomizationButtonFont.Name = "btnVisualCustomizationButtonFont"
        Me.btnVisualCustomizationButtonFont.UseVisualStyleBackColor = True
        '
        'cmbVisualCustomizationMainButtonsDisplayStyle
        '
        Me.cmbVisualCustomizationMainButtonsDisplayStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVisualCustomizationMainButtonsDisplayStyle.FormattingEnabled = True
        Me.cmbVisualCustomizationMainButtonsDisplayStyle.Items.AddRange(New Object() {resources.GetString("cmbVisualCustomizationMainButtonsDisplayStyle.Items"), resources.GetString("cmbVisualCustomizationMainButtonsDisplayStyle.Items1"), resources.GetString("cmbVisualCustomizationMainButtonsDisplayStyle.Items2")})
        resources.ApplyResources(Me.cmbVisualCustomizationMainButtonsDisplayStyle, "cmbVisualCustomizationMainButtonsDisplayStyle")
        Me.cmbVisualCustomizationMainButtonsDisplayStyle.Name = "cmbVisualCustomizationMainButtonsDisplayStyle"
        '
        'btnVisualCustomizationTitleForeColor
        '
        resources.ApplyResources(Me.btnVisualCustomizationTitleForeColor, "btnVisualCustomizationTitleForeColor")
        Me.btnVisualCustomizationTitleForeColor.Name = "btnVisualCustomizationTitleForeColor"
        Me.btnVisualCustomizationTitleForeColor.UseVisualStyleBackColor = True
        '
        'tsVisualCustomizationToolbarExample
        '
        resources.ApplyResources(Me.tsVisualCustomizationToolbarExample, "tsVisualCustomizationToolbarExample")
        Me.tsVisualCustomizationToolbarExample.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsVisualCustomizationToolbarExample.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1})
        Me.tsVisualCustomizationToolbarExample.Name = "tsVisualCustomizationToolbarExample"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        resources.ApplyResources(Me.ToolStripLabel1, "ToolStripLabel1")
        '
        'btnVisualCustomizationButtonTitleBackColor
        '
        resources.ApplyResources(Me.btnVisualCustomizationButtonTitleBackColor, "btnVisualCustomizationButtonTitleBackColor")
        Me.btnVisualCustomizationButtonTitleBackColor.Name = "btnVisualCustomizationButtonTitleBackColor"
        Me.btnVisualCustomizationButtonTitleBackColor.UseVisualStyleBackColor = True
        '
        'lblVisualCustomizationTitleExample
        '
        Me.lblVisualCustomizationTitleExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblVisualCustomizationTitleExample, "lblVisualCustomizationTitleExample")
        Me.lblVisualCustomizationTitleExample.Name = "lblVisualCustomizationTitleExample"
        Me.lblVisualCustomizationTitleExample.Tag = "Title"
        '
        'btnVisualCustomizationTitleBackImage
        '
        resources.ApplyResources(Me.btnVisualCustomizationTitleBackImage, "btnVisualCustomizationTitleBackImage")
        Me.btnVisualCustomizationTitleBackImage.Name = "btnVisualCustomizationTitleBackImage"
        Me.btnVisualCustomizationTitleBackImage.UseVisualStyleBackColor = True
        '
        'clbVisualCustomizationMainButtons
        '
        Me.clbVisualCustomizationMainButtons.FormattingEnabled = True
        resources.ApplyResources(Me.clbVisualCustomizationMainButtons, "clbVisualCustomizationMainButtons")
        Me.clbVisualCustomizationMainButtons.Name = "clbVisualCustomizationMainButtons"
        '
        'cmbVisualCustomizationLogoClear
        '
        resources.ApplyResources(Me.cmbVisualCustomizationLogoClear, "cmbVisualCustomizationLogoClear")
        Me.cmbVisualCustomizationLogoClear.Name = "cmbVisualCustomizationLogoClear"
        Me.cmbVisualCustomizationLogoClear.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.ForeColor = System.Drawing.Color.White
        Me.Label9.Name = "Label9"
        '
        'Label32
        '
        resources.ApplyResources(Me.Label32, "Label32")
        Me.Label32.BackColor = System.Drawing.Color.Transparent
        Me.Label32.Name = "Label32"
        '
        'Label31
        '
        resources.ApplyResources(Me.Label31, "Label31")
        Me.Label31.BackColor = System.Drawing.Color.Transparent
        Me.Label31.Name = "Label31"
        '
        'Label30
        '
        resources.ApplyResources(Me.Label30, "Label30")
        Me.Label30.BackColor = System.Drawing.Color.Transparent
        Me.Label30.Name = "Label30"
        '
        'Label23
        '
        resources.ApplyResources(Me.Label23, "Label23")
        Me.Label23.BackColor = System.Drawing.Color.Transparent
        Me.Label23.Name = "Label23"
        '
        'Label24
        '
        resources.ApplyResources(Me.Label24, "Label24")
        Me.Label24.BackColor = System.Drawing.Color.Transparent
        Me.Label24.Name = "Label24"
        '
        'Label26
        '
        resources.ApplyResources(Me.Label26, "Label26")
        Me.Label26.BackColor = System.Drawing.Color.Transparent
        Me.Label26.Name = "Label26"
        '
        'Label25
        '
        resources.ApplyResources(Me.Label25, "Label25")
        Me.Label25.BackColor = System.Drawing.Color.Transparent
        Me.Label25.Name = "Label25"
        '
        'Label22
        '
        resources.ApplyResources(Me.Label22, "Label22")
        Me.Label22.BackColor = System.Drawing.Color.Transparent
        Me.Label22.Name = "Label22"
        '
        'Label21
        '
        resources.ApplyResources(Me.Label21, "Label21")
        Me.Label21.BackColor = System.Drawing.Color.Transparent
        Me.Label21.Name = "Label21"
        '
        'TabConfiguration
        '
        resources.ApplyResources(Me.TabConfiguration, "TabConfiguration")
        Me.TabConfiguration.Controls.Add(Me.tvConfigEngineThubanComponents)
        Me.TabConfiguration.Controls.Add(Me.chkConfigEngineDelPreviousConfigs)
        Me.TabConfiguration.Controls.Add(Me.chkConfigEngineDelPreviousTemplates)
        Me.TabConfiguration.Controls.Add(Me.chkConfigEngineDelPreviousWorkbenches)
        Me.TabConfiguration.Controls.Add(Me.chkConfigEngineDelPreviousBatch)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineCMIS)
        Me.TabConfiguration.Controls.Add(Me.Label13)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineFTP)
        Me.TabConfiguration.Controls.Add(Me.PanelConfigEngineFileSystem)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineSharepoint)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineCaptikaCloud)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineNone)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineFileSystem)
        Me.TabConfiguration.Controls.Add(Me.rbConfigEngineThuban)
        Me.TabConfiguration.Controls.Add(Me.PanelConfigEngineCaptikaCloud)
        Me.TabConfiguration.Controls.Add(Me.PanelConfigEngineThuban)
        Me.TabConfiguration.Controls.Add(Me.PanelConfigEngineSharepoint)
        Me.TabConfiguration.Name = "TabConfiguration"
        Me.TabConfiguration.UseVisualStyleBackColor = True
        '
        'tvConfigEngineThubanComponents
        '
        Me.tvConfigEngineThubanComponents.CheckBoxes = True
        resources.ApplyResources(Me.tvConfigEngineThubanComponents, "tvConfigEngineThubanComponents")
        Me.tvConfigEngineThubanComponents.Name = "tvConfigEngineThubanComponents"
        '
        'chkConfigEngineDelPreviousConfigs
        '
        Me.chkConfigEngineDelPreviousConfigs.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.chkConfigEngineDelPreviousConfigs, "chkConfigEngineDelPreviousConfigs")
        Me.chkConfigEngineDelPreviousConfigs.ForeColor = System.Drawing.Color.White
        Me.chkConfigEngineDelPreviousConfigs.Name = "chkConfigEngineDelPreviousConfigs"
        Me.chkConfigEngineDelPreviousConfigs.UseVisualStyleBackColor = False
        '
        'chkConfigEngineDelPreviousTemplates
        '
        resources.ApplyResources(Me.chkConfigEngineDelPreviousTemplates, "chkConfigEngineDelPreviousTemplates")
        Me.chkConfigEngineDelPreviousTemplates.BackColor = System.Drawing.Color.Transparent
        Me.chkConfigEngineDelPreviousTemplates.Name = "chkConfigEngineDelPreviousTemplates"
        Me.chkConfigEngineDelPreviousTemplates.UseVisualStyleBackColor = False
        '
        'chkConfigEngineDelPreviousWorkbenches
        '
        resources.ApplyResources(Me.chkConfigEngineDelPreviousWorkbenches, "chkConfigEngineDelPreviousWorkbenches")
        Me.chkConfigEngineDelPreviousWorkbenches.BackColor = System.Drawing.Color.Transparent
        Me.chkConfigEngineDelPreviousWorkbenches.Name = "chkConfigEngineDelPreviousWorkbenches"
        Me.chkConfigEngineDelPreviousWorkbenches.UseVisualStyleBackColor = False
        '
        'chkConfigEngineDelPreviousBatch
        '
        resources.ApplyResources(Me.chkConfigEngineDelPreviousBatch, "chkConfigEngineDelPreviousBatch")
        Me.chkConfigEngineDelPreviousBatch.BackColor = System.Drawing.Color.Transparent
        Me.chkConfigEngineDelPreviousBatch.Name = "chkConfigEngineDelPreviousBatch"
        Me.chkConfigEngineDelPreviousBatch.UseVisualStyleBackColor = False
        '
        'rbConfigEngineCMIS
        '
        resources.ApplyResources(Me.rbConfigEngineCMIS, "rbConfigEngineCMIS")
        Me.rbConfigEngineCMIS.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineCMIS.Name = "rbConfigEngineCMIS"
        Me.rbConfigEngineCMIS.UseVisualStyleBackColor = False
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label13, "Label13")
        Me.Label13.ForeColor = System.Drawing.Color.White
        Me.Label13.Name = "Label13"
        '
        'rbConfigEngineFTP
        '
        resources.ApplyResources(Me.rbConfigEngineFTP, "rbConfigEngineFTP")
        Me.rbConfigEngineFTP.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineFTP.Name = "rbConfigEngineFTP"
        Me.rbConfigEngineFTP.UseVisualStyleBackColor = False
        '
        'PanelConfigEngineFileSystem
        '
        Me.PanelConfigEngineFileSystem.BackColor = System.Drawing.Color.Transparent
        Me.PanelConfigEngineFileSystem.Controls.Add(Me.btnConfigEngineFSMasterPath)
        Me.PanelConfigEngineFileSystem.Controls.Add(Me.btnThubanConfigEngineFSMasterPath)
        Me.PanelConfigEngineFileSystem.Controls.Add(Me.txtConfigEngineFSMasterPath)
        Me.PanelConfigEngineFileSystem.Controls.Add(Me.lblThubanConfigEngineFSMasterPath)
        resources.ApplyResources(Me.PanelConfigEngineFileSystem, "PanelConfigEngineFileSystem")
        Me.PanelConfigEngineFileSystem.Name = "PanelConfigEngineFileSystem"
        '
        'btnConfigEngineFSMasterPath
        '
        Me.btnConfigEngineFSMasterPath.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.btnConfigEngineFSMasterPath, "btnConfigEngineFSMasterPath")
        Me.btnConfigEngineFSMasterPath.Name = "btnConfigEngineFSMasterPath"
        Me.btnConfigEngineFSMasterPath.UseVisualStyleBackColor = False
        '
        'btnThubanConfigEngineFSMasterPath
        '
        Me.btnThubanConfigEngineFSMasterPath.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.btnThubanConfigEngineFSMasterPath, "btnThubanConfigEngineFSMasterPath")
        Me.btnThubanConfigEngineFSMasterPath.Name = "btnThubanConfigEngineFSMasterPath"
        Me.btnThubanConfigEngineFSMasterPath.UseVisualStyleBackColor = False
        '
        'txtConfigEngineFSMasterPath
        '
        resources.ApplyResources(Me.txtConfigEngineFSMasterPath, "txtConfigEngineFSMasterPath")
        Me.txtConfigEngineFSMasterPath.Name = "txtConfigEngineFSMasterPath"
        '
        'lblThubanConfigEngineFSMasterPath
        '
        Me.lblThubanConfigEngineFSMasterPath.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblThubanConfigEngineFSMasterPath, "lblThubanConfigEngineFSMasterPath")
        Me.lblThubanConfigEngineFSMasterPath.ForeColor = System.Drawing.Color.White
        Me.lblThubanConfigEngineFSMasterPath.Name = "lblThubanConfigEngineFSMasterPath"
        '
        'rbConfigEngineSharepoint
        '
        resources.ApplyResources(Me.rbConfigEngineSharepoint, "rbConfigEngineSharepoint")
        Me.rbConfigEngineSharepoint.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineSharepoint.Name = "rbConfigEngineSharepoint"
        Me.rbConfigEngineSharepoint.UseVisualStyleBackColor = False
        '
        'rbConfigEngineCaptikaCloud
        '
        resources.ApplyResources(Me.rbConfigEngineCaptikaCloud, "rbConfigEngineCaptikaCloud")
        Me.rbConfigEngineCaptikaCloud.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineCaptikaCloud.Name = "rbConfigEngineCaptikaCloud"
        Me.rbConfigEngineCaptikaCloud.UseVisualStyleBackColor = False
        '
        'rbConfigEngineNone
        '
        resources.ApplyResources(Me.rbConfigEngineNone, "rbConfigEngineNone")
        Me.rbConfigEngineNone.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineNone.Checked = True
        Me.rbConfigEngineNone.Name = "rbConfigEngineNone"
        Me.rbConfigEngineNone.TabStop = True
        Me.rbConfigEngineNone.UseVisualStyleBackColor = False
        '
        'rbConfigEngineFileSystem
        '
        resources.ApplyResources(Me.rbConfigEngineFileSystem, "rbConfigEngineFileSystem")
        Me.rbConfigEngineFileSystem.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineFileSystem.Name = "rbConfigEngineFileSystem"
        Me.rbConfigEngineFileSystem.UseVisualStyleBackColor = False
        '
        'rbConfigEngineThuban
        '
        resources.ApplyResources(Me.rbConfigEngineThuban, "rbConfigEngineThuban")
        Me.rbConfigEngineThuban.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineThuban.Name = "rbConfigEngineThuban"
        Me.rbConfigEngineThuban.UseVisualStyleBackColor = False
        '
        'PanelConfigEngineCaptikaCloud
        '
        Me.PanelConfigEngineCaptikaCloud.BackColor = System.Drawing.Color.Transparent
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.cmbConfigEngineCaptikaCloudServerFilter)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.cmbConfigEngineCaptikaCloudFilter)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.Label41)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.Label44)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.cmbConfigEngineCaptikaCloudTags)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.btnConfigEngineCaptikaCloudNew)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.btnConfigEngineCaptikaCloudDownload)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.btnConfigEngineCaptikaCloudDelete)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.btnConfigEngineCaptikaCloudSave)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.txtConfigEngineCaptikaCloudDesc)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.Label43)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.txtConfigEngineCaptikaCloudName)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.Label42)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.txtConfigEngineCaptikaCloudHash)
        Me.PanelConfigEngineCaptikaCloud.Controls.Add(Me.oConfigEngineCaptikaCloudList)
        resources.ApplyResources(Me.PanelConfigEngineCaptikaCloud, "PanelConfigEngineCaptikaCloud")
        Me.PanelConfigEngineCaptikaCloud.Name = "PanelConfigEngineCaptikaCloud"
        '
        'cmbConfigEngineCaptikaCloudServerFilter
        '
        Me.cmbConfigEngineCaptikaCloudServerFilter.BackColor = System.Drawing.Color.LightGreen
        Me.cmbConfigEngineCaptikaCloudServerFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConfigEngineCaptikaCloudServerFilter.FormattingEnabled = True
        resources.ApplyResources(Me.cmbConfigEngineCaptikaCloudServerFilter, "cmbConfigEngineCaptikaCloudServerFilter")
        Me.cmbConfigEngineCaptikaCloudServerFilter.Name = "cmbConfigEngineCaptikaCloudServerFilter"
        '
        'cmbConfigEngineCaptikaCloudFilter
        '
        Me.cmbConfigEngineCaptikaCloudFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConfigEngineCaptikaCloudFilter.FormattingEnabled = True
        resources.ApplyResources(Me.cmbConfigEngineCaptikaCloudFilter, "cmbConfigEngineCaptikaCloudFilter")
        Me.cmbConfigEngineCaptikaCloudFilter.Name = "cmbConfigEngineCaptikaCloudFilter"
        '
        'Label41
        '
        Me.Label41.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label41, "Label41")
        Me.Label41.ForeColor = System.Drawing.Color.White
        Me.Label41.Name = "Label41"
        '
        'Label44
        '
        Me.Label44.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label44, "Label44")
        Me.Label44.ForeColor = System.Drawing.Color.White
        Me.Label44.Name = "Label44"
        '
        'cmbConfigEngineCaptikaCloudTags
        '
        resources.ApplyResources(Me.cmbConfigEngineCaptikaCloudTags, "cmbConfigEngineCaptikaCloudTags")
        Me.cmbConfigEngineCaptikaCloudTags.FormattingEnabled = True
        Me.cmbConfigEngineCaptikaCloudTags.Items.AddRange(New Object() {resources.GetString("cmbConfigEngineCaptikaCloudTags.Items"), resources.GetString("cmbConfigEngineCaptikaCloudTags.Items1"), resources.GetString("cmbConfigEngineCaptikaCloudTags.Items2"), resources.GetString("cmbConfigEngineCaptikaCloudTags.Items3"), resources.GetString("cmbConfigEngineCaptikaCloudTags.Items4")})
        Me.cmbConfigEngineCaptikaCloudTags.Name = "cmbConfigEngineCaptikaCloudTags"
        '
        'btnConfigEngineCaptikaCloudNew
        '
        Me.btnConfigEngineCaptikaCloudNew.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineCaptikaCloudNew, "btnConfigEngineCaptikaCloudNew")
        Me.btnConfigEngineCaptikaCloudNew.Name = "btnConfigEngineCaptikaCloudNew"
        Me.btnConfigEngineCaptikaCloudNew.UseVisualStyleBackColor = False
        '
        'btnConfigEngineCaptikaCloudDownload
        '
        Me.btnConfigEngineCaptikaCloudDownload.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineCaptikaCloudDownload, "btnConfigEngineCaptikaCloudDownload")
        Me.btnConfigEngineCaptikaCloudDownload.Name = "btnConfigEngineCaptikaCloudDownload"
        Me.btnConfigEngineCaptikaCloudDownload.UseVisualStyleBackColor = False
        '
        'btnConfigEngineCaptikaCloudDelete
        '
        Me.btnConfigEngineCaptikaCloudDelete.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineCaptikaCloudDelete, "btnConfigEngineCaptikaCloudDelete")
        Me.btnConfigEngineCaptikaCloudDelete.Name = "btnConfigEngineCaptikaCloudDelete"
        Me.btnConfigEngineCaptikaCloudDelete.UseVisualStyleBackColor = False
        '
        'btnConfigEngineCaptikaCloudSave
        '
        Me.btnConfigEngineCaptikaCloudSave.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineCaptikaCloudSave, "btnConfigEngineCaptikaCloudSave")
        Me.btnConfigEngineCaptikaCloudSave.Name = "btnConfigEngineCaptikaCloudSave"
        Me.btnConfigEngineCaptikaCloudSave.UseVisualStyleBackColor = False
        '
        'txtConfigEngineCaptikaCloudDesc
        '
        resources.ApplyResources(Me.txtConfigEngineCaptikaCloudDesc, "txtConfigEngineCaptikaCloudDesc")
        Me.txtConfigEngineCaptikaCloudDesc.Name = "txtConfigEngineCaptikaCloudDesc"
        '
        'Label43
        '
        Me.Label43.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label43, "Label43")
        Me.Label43.ForeColor = System.Drawing.Color.White
        Me.Label43.Name = "Label43"
        '
        'txtConfigEngineCaptikaCloudName
        '
        resources.ApplyResources(Me.txtConfigEngineCaptikaCloudName, "txtConfigEngineCaptikaCloudName")
        Me.txtConfigEngineCaptikaCloudName.Name = "txtConfigEngineCaptikaCloudName"
        '
        'Label42
        '
        Me.Label42.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label42, "Label42")
        Me.Label42.ForeColor = System.Drawing.Color.White
        Me.Label42.Name = "Label42"
        '
        'txtConfigEngineCaptikaCloudHash
        '
        resources.ApplyResources(Me.txtConfigEngineCaptikaCloudHash, "txtConfigEngineCaptikaCloudHash")
        Me.txtConfigEngineCaptikaCloudHash.Name = "txtConfigEngineCaptikaCloudHash"
        '
        'oConfigEngineCaptikaCloudList
        '
        resources.ApplyResources(Me.oConfigEngineCaptikaCloudList, "oConfigEngineCaptikaCloudList")
        Me.oConfigEngineCaptikaCloudList.Name = "oConfigEngineCaptikaCloudList"
        '
        'PanelConfigEngineThuban
        '
        Me.PanelConfigEngineThuban.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.PanelConfigEngineThuban, "PanelConfigEngineThuban")
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label37)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanProxy)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label35)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanTruPreviousPage)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanItemFieldsUpdatePrevious)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanItemFields)
        Me.PanelConfigEngineThuban.Controls.Add(Me.chkConfigEngineThubanVersionate)
        Me.PanelConfigEngineThuban.Controls.Add(Me.btnThubanConfigEngineThubanQueryServer)
        Me.PanelConfigEngineThuban.Controls.Add(Me.btnThubanConfigEngineThubanSaveConfig)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label12)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label11)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanItemName)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label10)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanItemClass)
        Me.PanelConfigEngineThuban.Controls.Add(Me.btnThubanConfigEngineThubanCheckConnection)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label8)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label57)
        Me.PanelConfigEngineThuban.Controls.Add(Me.Label56)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanPass)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanUser)
        Me.PanelConfigEngineThuban.Controls.Add(Me.txtConfigEngineThubanEndPoint)
        Me.PanelConfigEngineThuban.Name = "PanelConfigEngineThuban"
        '
        'Label37
        '
        Me.Label37.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label37, "Label37")
        Me.Label37.ForeColor = System.Drawing.Color.White
        Me.Label37.Name = "Label37"
        '
        'txtConfigEngineThubanProxy
        '
        resources.ApplyResources(Me.txtConfigEngineThubanProxy, "txtConfigEngineThubanProxy")
        Me.txtConfigEngineThubanProxy.Name = "txtConfigEngineThubanProxy"
        '
        'Label35
        '
        Me.Label35.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label35, "Label35")
        Me.Label35.ForeColor = System.Drawing.Color.White
        Me.Label35.Name = "Label35"
        '
        'txtConfigEngineThubanTruPreviousPage
        '
        resources.ApplyResources(Me.txtConfigEngineThubanTruPreviousPage, "txtConfigEngineThubanTruPreviousPage")
        Me.txtConfigEngineThubanTruPreviousPage.Name = "txtConfigEngineThubanTruPreviousPage"
        '
        'txtConfigEngineThubanItemFieldsUpdatePrevious
        '
        resources.ApplyResources(Me.txtConfigEngineThubanItemFieldsUpdatePrevious, "txtConfigEngineThubanItemFieldsUpdatePrevious")
        Me.txtConfigEngineThubanItemFieldsUpdatePrevious.Name = "txtConfigEngineThubanItemFieldsUpdatePrevious"
        '
        'txtConfigEngineThubanItemFields
        '
        resources.ApplyResources(Me.txtConfigEngineThubanItemFields, "txtConfigEngineThubanItemFields")
        Me.txtConfigEngineThubanItemFields.Name = "txtConfigEngineThubanItemFields"
        '
        'chkConfigEngineThubanVersionate
        '
        Me.chkConfigEngineThubanVersionate.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.chkConfigEngineThubanVersionate, "chkConfigEngineThubanVersionate")
        Me.chkConfigEngineThubanVersionate.ForeColor = System.Drawing.Color.White
        Me.chkConfigEngineThubanVersionate.Name = "chkConfigEngineThubanVersionate"
        Me.chkConfigEngineThubanVersionate.UseVisualStyleBackColor = False
        '
        'btnThubanConfigEngineThubanQueryServer
        '
        Me.btnThubanConfigEngineThubanQueryServer.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnThubanConfigEngineThubanQueryServer, "btnThubanConfigEngineThubanQueryServer")
        Me.btnThubanConfigEngineThubanQueryServer.Name = "btnThubanConfigEngineThubanQueryServer"
        Me.btnThubanConfigEngineThubanQueryServer.UseVisualStyleBackColor = False
        '
        'btnThubanConfigEngineThubanSaveConfig
        '
        Me.btnThubanConfigEngineThubanSaveConfig.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnThubanConfigEngineThubanSaveConfig, "btnThubanConfigEngineThubanSaveConfig")
        Me.btnThubanConfigEngineThubanSaveConfig.Name = "btnThubanConfigEngineThubanSaveConfig"
        Me.btnThubanConfigEngineThubanSaveConfig.UseVisualStyleBackColor = False
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.ForeColor = System.Drawing.Color.White
        Me.Label12.Name = "Label12"
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.ForeColor = System.Drawing.Color.White
        Me.Label11.Name = "Label11"
        '
        'txtConfigEngineThubanItemName
        '
        resources.ApplyResources(Me.txtConfigEngineThubanItemName, "txtConfigEngineThubanItemName")
        Me.txtConfigEngineThubanItemName.Name = "txtConfigEngineThubanItemName"
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.ForeColor = System.Drawing.Color.White
        Me.Label10.Name = "Label10"
        '
        'txtConfigEngineThubanItemClass
        '
        resources.ApplyResources(Me.txtConfigEngineThubanItemClass, "txtConfigEngineThubanItemClass")
        Me.txtConfigEngineThubanItemClass.Name = "txtConfigEngineThubanItemClass"
        '
        'btnThubanConfigEngineThubanCheckConnection
        '
        Me.btnThubanConfigEngineThubanCheckConnection.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnThubanConfigEngineThubanCheckConnection, "btnThubanConfigEngineThubanCheckConnection")
        Me.btnThubanConfigEngineThubanCheckConnection.Name = "btnThubanConfigEngineThubanCheckConnection"
        Me.btnThubanConfigEngineThubanCheckConnection.UseVisualStyleBackColor = False
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.ForeColor = System.Drawing.Color.White
        Me.Label8.Name = "Label8"
        '
        'Label57
        '
        Me.Label57.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label57, "Label57")
        Me.Label57.ForeColor = System.Drawing.Color.White
        Me.Label57.Name = "Label57"
        '
        'Label56
        '
        Me.Label56.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label56, "Label56")
        Me.Label56.ForeColor = System.Drawing.Color.White
        Me.Label56.Name = "Label56"
        '
        'txtConfigEngineThubanPass
        '
        resources.ApplyResources(Me.txtConfigEngineThubanPass, "txtConfigEngineThubanPass")
        Me.txtConfigEngineThubanPass.Name = "txtConfigEngineThubanPass"
        '
        'txtConfigEngineThubanUser
        '
        resources.ApplyResources(Me.txtConfigEngineThubanUser, "txtConfigEngineThubanUser")
        Me.txtConfigEngineThubanUser.Name = "txtConfigEngineThubanUser"
        '
        'txtConfigEngineThubanEndPoint
        '
        resources.ApplyResources(Me.txtConfigEngineThubanEndPoint, "txtConfigEngineThubanEndPoint")
        Me.txtConfigEngineThubanEndPoint.Name = "txtConfigEngineThubanEndPoint"
        '
        'PanelConfigEngineSharepoint
        '
        Me.PanelConfigEngineSharepoint.BackColor = System.Drawing.Color.Transparent
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnConfigEngineSharepointCriteriaCreate)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label77)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.txtConfigEngineSharepointItemName)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.lvConfigEngineSharepointFields)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnConfigEngineSharepointCheckFields)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.txtConfigEngineSharepointLoginUser)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnConfigEngineSharepointQuery)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnConfigEngineSharepointSave)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.txtConfigEngineSharepointSiteURL)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label115)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.rtConfigEngineSharepointCriteria)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnConfigEngineSharepointCheckSite)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.rbConfigEngineSharepointLoginCredentials)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.rbConfigEngineSharepointLoginForms)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.rbConfigEngineSharepointLoginIntegrated)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label110)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label111)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.txtConfigEngineSharepointLoginPassword)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnSharepointInputDefaultCriteria)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnSharepointInputQuery)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label112)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.txtConfigEngineSharepointLibrary)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label114)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.lvConfigEngineSharepointLists)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.btnConfigEngineSharepointCheckLibrary)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label113)
        Me.PanelConfigEngineSharepoint.Controls.Add(Me.Label38)
        resources.ApplyResources(Me.PanelConfigEngineSharepoint, "PanelConfigEngineSharepoint")
        Me.PanelConfigEngineSharepoint.Name = "PanelConfigEngineSharepoint"
        '
        'btnConfigEngineSharepointCriteriaCreate
        '
        Me.btnConfigEngineSharepointCriteriaCreate.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineSharepointCriteriaCreate, "btnConfigEngineSharepointCriteriaCreate")
        Me.btnConfigEngineSharepointCriteriaCreate.Name = "btnConfigEngineSharepointCriteriaCreate"
        Me.btnConfigEngineSharepointCriteriaCreate.UseVisualStyleBackColor = False
        '
        'Label77
        '
        Me.Label77.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label77, "Label77")
        Me.Label77.ForeColor = System.Drawing.Color.White
        Me.Label77.Name = "Label77"
        '
        'txtConfigEngineSharepointItemName
        '
        resources.ApplyResources(Me.txtConfigEngineSharepointItemName, "txtConfigEngineSharepointItemName")
        Me.txtConfigEngineSharepointItemName.Name = "txtConfigEngineSharepointItemName"
        '
        'lvConfigEngineSharepointFields
        '
        Me.lvConfigEngineSharepointFields.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader15, Me.ColumnHeader16, Me.ColumnHeader24})
        resources.ApplyResources(Me.lvConfigEngineSharepointFields, "lvConfigEngineSharepointFields")
        Me.lvConfigEngineSharepointFields.Name = "lvConfigEngineSharepointFields"
        Me.lvConfigEngineSharepointFields.UseCompatibleStateImageBehavior = False
        Me.lvConfigEngineSharepointFields.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader15
        '
        resources.ApplyResources(Me.ColumnHeader15, "ColumnHeader15")
        '
        'ColumnHeader16
        '
        resources.ApplyResources(Me.ColumnHeader16, "ColumnHeader16")
        '
        'ColumnHeader24
        '
        resources.ApplyResources(Me.ColumnHeader24, "ColumnHeader24")
        '
        'btnConfigEngineSharepointCheckFields
        '
        Me.btnConfigEngineSharepointCheckFields.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineSharepointCheckFields, "btnConfigEngineSharepointCheckFields")
        Me.btnConfigEngineSharepointCheckFields.ForeColor = System.Drawing.Color.Black
        Me.btnConfigEngineSharepointCheckFields.Name = "btnConfigEngineSharepointCheckFields"
        Me.btnConfigEngineSharepointCheckFields.UseVisualStyleBackColor = False
        '
        'txtConfigEngineSharepointLoginUser
        '
        resources.ApplyResources(Me.txtConfigEngineSharepointLoginUser, "txtConfigEngineSharepointLoginUser")
        Me.txtConfigEngineSharepointLoginUser.Name = "txtConfigEngineSharepointLoginUser"
        '
        'btnConfigEngineSharepointQuery
        '
        Me.btnConfigEngineSharepointQuery.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineSharepointQuery, "btnConfigEngineSharepointQuery")
        Me.btnConfigEngineSharepointQuery.Name = "btnConfigEngineSharepointQuery"
        Me.btnConfigEngineSharepointQuery.UseVisualStyleBackColor = False
        '
        'btnConfigEngineSharepointSave
        '
        Me.btnConfigEngineSharepointSave.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineSharepointSave, "btnConfigEngineSharepointSave")
        Me.btnConfigEngineSharepointSave.Name = "btnConfigEngineSharepointSave"
        Me.btnConfigEngineSharepointSave.UseVisualStyleBackColor = False
        '
        'txtConfigEngineSharepointSiteURL
        '
        resources.ApplyResources(Me.txtConfigEngineSharepointSiteURL, "txtConfigEngineSharepointSiteURL")
        Me.txtConfigEngineSharepointSiteURL.Name = "txtConfigEngineSharepointSiteURL"
        '
        'Label115
        '
        Me.Label115.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label115, "Label115")
        Me.Label115.ForeColor = System.Drawing.Color.White
        Me.Label115.Name = "Label115"
        '
        'rtConfigEngineSharepointCriteria
        '
        resources.ApplyResources(Me.rtConfigEngineSharepointCriteria, "rtConfigEngineSharepointCriteria")
        Me.rtConfigEngineSharepointCriteria.Name = "rtConfigEngineSharepointCriteria"
        '
        'btnConfigEngineSharepointCheckSite
        '
        Me.btnConfigEngineSharepointCheckSite.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineSharepointCheckSite, "btnConfigEngineSharepointCheckSite")
        Me.btnConfigEngineSharepointCheckSite.Name = "btnConfigEngineSharepointCheckSite"
        Me.btnConfigEngineSharepointCheckSite.UseVisualStyleBackColor = False
        '
        'rbConfigEngineSharepointLoginCredentials
        '
        resources.ApplyResources(Me.rbConfigEngineSharepointLoginCredentials, "rbConfigEngineSharepointLoginCredentials")
        Me.rbConfigEngineSharepointLoginCredentials.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineSharepointLoginCredentials.Name = "rbConfigEngineSharepointLoginCredentials"
        Me.rbConfigEngineSharepointLoginCredentials.UseVisualStyleBackColor = False
        '
        'rbConfigEngineSharepointLoginForms
        '
        resources.ApplyResources(Me.rbConfigEngineSharepointLoginForms, "rbConfigEngineSharepointLoginForms")
        Me.rbConfigEngineSharepointLoginForms.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineSharepointLoginForms.Name = "rbConfigEngineSharepointLoginForms"
        Me.rbConfigEngineSharepointLoginForms.UseVisualStyleBackColor = False
        '
        'rbConfigEngineSharepointLoginIntegrated
        '
        resources.ApplyResources(Me.rbConfigEngineSharepointLoginIntegrated, "rbConfigEngineSharepointLoginIntegrated")
        Me.rbConfigEngineSharepointLoginIntegrated.BackColor = System.Drawing.Color.Transparent
        Me.rbConfigEngineSharepointLoginIntegrated.Checked = True
        Me.rbConfigEngineSharepointLoginIntegrated.Name = "rbConfigEngineSharepointLoginIntegrated"
        Me.rbConfigEngineSharepointLoginIntegrated.TabStop = True
        Me.rbConfigEngineSharepointLoginIntegrated.UseVisualStyleBackColor = False
        '
        'Label110
        '
        Me.Label110.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label110, "Label110")
        Me.Label110.ForeColor = System.Drawing.Color.White
        Me.Label110.Name = "Label110"
        '
        'Label111
        '
        Me.Label111.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label111, "Label111")
        Me.Label111.ForeColor = System.Drawing.Color.White
        Me.Label111.Name = "Label111"
        '
        'txtConfigEngineSharepointLoginPassword
        '
        resources.ApplyResources(Me.txtConfigEngineSharepointLoginPassword, "txtConfigEngineSharepointLoginPassword")
        Me.txtConfigEngineSharepointLoginPassword.Name = "txtConfigEngineSharepointLoginPassword"
        '
        'btnSharepointInputDefaultCriteria
        '
        Me.btnSharepointInputDefaultCriteria.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnSharepointInputDefaultCriteria, "btnSharepointInputDefaultCriteria")
        Me.btnSharepointInputDefaultCriteria.ForeColor = System.Drawing.Color.Black
        Me.btnSharepointInputDefaultCriteria.Name = "btnSharepointInputDefaultCriteria"
        Me.btnSharepointInputDefaultCriteria.UseVisualStyleBackColor = False
        '
        'btnSharepointInputQuery
        '
        Me.btnSharepointInputQuery.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnSharepointInputQuery, "btnSharepointInputQuery")
        Me.btnSharepointInputQuery.ForeColor = System.Drawing.Color.Black
        Me.btnSharepointInputQuery.Name = "btnSharepointInputQuery"
        Me.btnSharepointInputQuery.UseVisualStyleBackColor = False
        '
        'Label112
        '
        Me.Label112.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label112, "Label112")
        Me.Label112.ForeColor = System.Drawing.Color.White
        Me.Label112.Name = "Label112"
        '
        'txtConfigEngineSharepointLibrary
        '
        resources.ApplyResources(Me.txtConfigEngineSharepointLibrary, "txtConfigEngineSharepointLibrary")
        Me.txtConfigEngineSharepointLibrary.Name = "txtConfigEngineSharepointLibrary"
        '
        'Label114
        '
        Me.Label114.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label114, "Label114")
        Me.Label114.ForeColor = System.Drawing.Color.White
        Me.Label114.Name = "Label114"
        '
        'lvConfigEngineSharepointLists
        '
        Me.lvConfigEngineSharepointLists.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader21, Me.ColumnHeader22, Me.ColumnHeader23})
        resources.ApplyResources(Me.lvConfigEngineSharepointLists, "lvConfigEngineSharepointLists")
        Me.lvConfigEngineSharepointLists.Name = "lvConfigEngineSharepointLists"
        Me.lvConfigEngineSharepointLists.UseCompatibleStateImageBehavior = False
        Me.lvConfigEngineSharepointLists.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader21
        '
        resources.ApplyResources(Me.ColumnHeader21, "ColumnHeader21")
        '
        'ColumnHeader22
        '
        resources.ApplyResources(Me.ColumnHeader22, "ColumnHeader22")
        '
        'ColumnHeader23
        '
        resources.ApplyResources(Me.ColumnHeader23, "ColumnHeader23")
        '
        'btnConfigEngineSharepointCheckLibrary
        '
        Me.btnConfigEngineSharepointCheckLibrary.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnConfigEngineSharepointCheckLibrary, "btnConfigEngineSharepointCheckLibrary")
        Me.btnConfigEngineSharepointCheckLibrary.Name = "btnConfigEngineSharepointCheckLibrary"
        Me.btnConfigEngineSharepointCheckLibrary.UseVisualStyleBackColor = False
        '
        'Label113
        '
        Me.Label113.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label113, "Label113")
        Me.Label113.ForeColor = System.Drawing.Color.White
        Me.Label113.Name = "Label113"
        '
        'Label38
        '
        Me.Label38.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label38, "Label38")
        Me.Label38.ForeColor = System.Drawing.Color.White
        Me.Label38.Name = "Label38"
        '
        'TabCloudReports
        '
        resources.ApplyResources(Me.TabCloudReports, "TabCloudReports")
        Me.TabCloudReports.Controls.Add(Me.lblLicencesLimit)
        Me.TabCloudReports.Controls.Add(Me.cmbCloudReports)
        Me.TabCloudReports.Controls.Add(Me.chkCloudReportsActivate)
        Me.TabCloudReports.Controls.Add(Me.oCloudReportsActivate)
        Me.TabCloudReports.Name = "TabCloudReports"
        Me.TabCloudReports.UseVisualStyleBackColor = True
        '
        'lblLicencesLimit
        '
        Me.lblLicencesLimit.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblLicencesLimit, "lblLicencesLimit")
        Me.lblLicencesLimit.Name = "lblLicencesLimit"
        '
        'cmbCloudReports
        '
        Me.cmbCloudReports.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCloudReports.FormattingEnabled = True
        Me.cmbCloudReports.Items.AddRange(New Object() {resources.GetString("cmbCloudReports.Items"), resources.GetString("cmbCloudReports.Items1"), resources.GetString("cmbCloudReports.Items2"), resources.GetString("cmbCloudReports.Items3"), resources.GetString("cmbCloudReports.Items4"), resources.GetString("cmbCloudReports.Items5"), resources.GetString("cmbCloudReports.Items6"), resources.GetString("cmbCloudReports.Items7"), resources.GetString("cmbCloudReports.Items8"), resources.GetString("cmbCloudReports.Items9"), resources.GetString("cmbCloudReports.Items10"), resources.GetString("cmbCloudReports.Items11"), resources.GetString("cmbCloudReports.Items12")})
        resources.ApplyResources(Me.cmbCloudReports, "cmbCloudReports")
        Me.cmbCloudReports.Name = "cmbCloudReports"
        '
        'chkCloudReportsActivate
        '
        Me.chkCloudReportsActivate.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.chkCloudReportsActivate, "chkCloudReportsActivate")
        Me.chkCloudReportsActivate.ForeColor = System.Drawing.Color.White
        Me.chkCloudReportsActivate.Name = "chkCloudReportsActivate"
        Me.chkCloudReportsActivate.UseVisualStyleBackColor = False
        '
        'oCloudReportsActivate
        '
        resources.ApplyResources(Me.oCloudReportsActivate, "oCloudReportsActivate")
        Me.oCloudReportsActivate.Name = "oCloudReportsActivate"
        '
        'TabWebScan
        '
        resources.ApplyResources(Me.TabWebScan, "TabWebScan")
        Me.TabWebScan.Controls.Add(Me.cmbWebScanAPiConnectionStr)
        Me.TabWebScan.Controls.Add(Me.nupWebScanAPiPortHttp)
        Me.TabWebScan.Controls.Add(Me.nupWebScanAPiPortHttps)
        Me.TabWebScan.Controls.Add(Me.gbWebScanAPI)
        Me.TabWebScan.Controls.Add(Me.nupAPITokenLifetime)
        Me.TabWebScan.Controls.Add(Me.chkAPITokenValidateLifetime)
        Me.TabWebScan.Controls.Add(Me.chkAPITokenValidateAudience)
        Me.TabWebScan.Controls.Add(Me.chkAPITokenValidateIssuer)
        Me.TabWebScan.Controls.Add(Me.Label69)
        Me.TabWebScan.Controls.Add(Me.txtAPITokenValidIssuer)
        Me.TabWebScan.Controls.Add(Me.txtAPITokenValidAudience)
        Me.TabWebScan.Controls.Add(Me.Label70)
        Me.TabWebScan.Controls.Add(Me.txtAPiTokenSigningKey)
        Me.TabWebScan.Controls.Add(Me.Label68)
        Me.TabWebScan.Controls.Add(Me.Label54)
        Me.TabWebScan.Controls.Add(Me.lblWebScanAPiPortHttps)
        Me.TabWebScan.Controls.Add(Me.lblWebScanAPiPortHttp)
        Me.TabWebScan.Controls.Add(Me.lblWebScanAPisCertifPass)
        Me.TabWebScan.Controls.Add(Me.txtWebScanAPisCertifPass)
        Me.TabWebScan.Controls.Add(Me.txtWebScanAPisCertifName)
        Me.TabWebScan.Controls.Add(Me.txtWebScanAPiAcceptedOrigins)
        Me.TabWebScan.Controls.Add(Me.lblWebScanAPisCertifName)
        Me.TabWebScan.Controls.Add(Me.Label52)
        Me.TabWebScan.Controls.Add(Me.Label72)
        Me.TabWebScan.Controls.Add(Me.gbAPILimits)
        Me.TabWebScan.Name = "TabWebScan"
        Me.TabWebScan.UseVisualStyleBackColor = True
        '
        'cmbWebScanAPiConnectionStr
        '
        Me.cmbWebScanAPiConnectionStr.FormattingEnabled = True
        resources.ApplyResources(Me.cmbWebScanAPiConnectionStr, "cmbWebScanAPiConnectionStr")
        Me.cmbWebScanAPiConnectionStr.Name = "cmbWebScanAPiConnectionStr"
        '
        'nupWebScanAPiPortHttp
        '
        resources.ApplyResources(Me.nupWebScanAPiPortHttp, "nupWebScanAPiPortHttp")
        Me.nupWebScanAPiPortHttp.Maximum = New Decimal(New Integer() {90000, 0, 0, 0})
        Me.nupWebScanAPiPortHttp.Name = "nupWebScanAPiPortHttp"
        '
        'nupWebScanAPiPortHttps
        '
        resources.ApplyResources(Me.nupWebScanAPiPortHttps, "nupWebScanAPiPortHttps")
        Me.nupWebScanAPiPortHttps.Maximum = New Decimal(New Integer() {90000, 0, 0, 0})
        Me.nupWebScanAPiPortHttps.Name = "nupWebScanAPiPortHttps"
        '
        'gbWebScanAPI
        '
        Me.gbWebScanAPI.Controls.Add(Me.Label71)
        Me.gbWebScanAPI.Controls.Add(Me.txtWebScanAPiShowCaptureFS)
        Me.gbWebScanAPI.Controls.Add(Me.chkWebScanAPiCaptureUseNTwain)
        Me.gbWebScanAPI.Controls.Add(Me.btnWebScanApiTest)
        Me.gbWebScanAPI.Controls.Add(Me.chkWebScanAPiShowCaptureFSAllow)
        Me.gbWebScanAPI.Controls.Add(Me.Label53)
        resources.ApplyResources(Me.gbWebScanAPI, "gbWebScanAPI")
        Me.gbWebScanAPI.Name = "gbWebScanAPI"
        Me.gbWebScanAPI.TabStop = False
        '
        'Label71
        '
        Me.Label71.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label71, "Label71")
        Me.Label71.ForeColor = System.Drawing.Color.White
        Me.Label71.Name = "Label71"
        '
        'txtWebScanAPiShowCaptureFS
        '
        resources.ApplyResources(Me.txtWebScanAPiShowCaptureFS, "txtWebScanAPiShowCaptureFS")
        Me.txtWebScanAPiShowCaptureFS.Name = "txtWebScanAPiShowCaptureFS"
        '
        'chkWebScanAPiCaptureUseNTwain
        '
        resources.ApplyResources(Me.chkWebScanAPiCaptureUseNTwain, "chkWebScanAPiCaptureUseNTwain")
        Me.chkWebScanAPiCaptureUseNTwain.BackColor = System.Drawing.Color.Transparent
        Me.chkWebScanAPiCaptureUseNTwain.Name = "chkWebScanAPiCaptureUseNTwain"
        Me.chkWebScanAPiCaptureUseNTwain.UseVisualStyleBackColor = False
        '
        'btnWebScanApiTest
        '
        resources.ApplyResources(Me.btnWebScanApiTest, "btnWebScanApiTest")
        Me.btnWebScanApiTest.Name = "btnWebScanApiTest"
        Me.btnWebScanApiTest.UseVisualStyleBackColor = True
        '
        'chkWebScanAPiShowCaptureFSAllow
        '
        Me.chkWebScanAPiShowCaptureFSAllow.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.chkWebScanAPiShowCaptureFSAllow, "chkWebScanAPiShowCaptureFSAllow")
        Me.chkWebScanAPiShowCaptureFSAllow.Name = "chkWebScanAPiShowCaptureFSAllow"
        Me.chkWebScanAPiShowCaptureFSAllow.UseVisualStyleBackColor = False
        '
        'Label53
        '
        Me.Label53.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label53, "Label53")
        Me.Label53.ForeColor = System.Drawing.Color.White
        Me.Label53.Name = "Label53"
        '
        'nupAPITokenLifetime
        '
        resources.ApplyResources(Me.nupAPITokenLifetime, "nupAPITokenLifetime")
        Me.nupAPITokenLifetime.Maximum = New Decimal(New Integer() {9999999, 0, 0, 0})
        Me.nupAPITokenLifetime.Name = "nupAPITokenLifetime"
        '
        'chkAPITokenValidateLifetime
        '
        resources.ApplyResources(Me.chkAPITokenValidateLifetime, "chkAPITokenValidateLifetime")
        Me.chkAPITokenValidateLifetime.Name = "chkAPITokenValidateLifetime"
        Me.chkAPITokenValidateLifetime.UseVisualStyleBackColor = True
        '
        'chkAPITokenValidateAudience
        '
        resources.ApplyResources(Me.chkAPITokenValidateAudience, "chkAPITokenValidateAudience")
        Me.chkAPITokenValidateAudience.Name = "chkAPITokenValidateAudience"
        Me.chkAPITokenValidateAudience.UseVisualStyleBackColor = True
        '
        'chkAPITokenValidateIssuer
        '
        resources.ApplyResources(Me.chkAPITokenValidateIssuer, "chkAPITokenValidateIssuer")
        Me.chkAPITokenValidateIssuer.Name = "chkAPITokenValidateIssuer"
        Me.chkAPITokenValidateIssuer.UseVisualStyleBackColor = True
        '
        'Label69
        '
        Me.Label69.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label69, "Label69")
        Me.Label69.ForeColor = System.Drawing.Color.White
        Me.Label69.Name = "Label69"
        '
        'txtAPITokenValidIssuer
        '
        resources.ApplyResources(Me.txtAPITokenValidIssuer, "txtAPITokenValidIssuer")
        Me.txtAPITokenValidIssuer.Name = "txtAPITokenValidIssuer"
        '
        'txtAPITokenValidAudience
        '
        resources.ApplyResources(Me.txtAPITokenValidAudience, "txtAPITokenValidAudience")
        Me.txtAPITokenValidAudience.Name = "txtAPITokenValidAudience"
        '
        'Label70
        '
        Me.Label70.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label70, "Label70")
        Me.Label70.ForeColor = System.Drawing.Color.White
        Me.Label70.Name = "Label70"
        '
        'txtAPiTokenSigningKey
        '
        resources.ApplyResources(Me.txtAPiTokenSigningKey, "txtAPiTokenSigningKey")
        Me.txtAPiTokenSigningKey.Name = "txtAPiTokenSigningKey"
        '
        'Label68
        '
        Me.Label68.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label68, "Label68")
        Me.Label68.ForeColor = System.Drawing.Color.White
        Me.Label68.Name = "Label68"
        '
        'Label54
        '
        Me.Label54.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label54, "Label54")
        Me.Label54.ForeColor = System.Drawing.Color.White
        Me.Label54.Name = "Label54"
        '
        'lblWebScanAPiPortHttps
        '
        Me.lblWebScanAPiPortHttps.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblWebScanAPiPortHttps, "lblWebScanAPiPortHttps")
        Me.lblWebScanAPiPortHttps.Name = "lblWebScanAPiPortHttps"
        '
        'lblWebScanAPiPortHttp
        '
        Me.lblWebScanAPiPortHttp.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblWebScanAPiPortHttp, "lblWebScanAPiPortHttp")
        Me.lblWebScanAPiPortHttp.Name = "lblWebScanAPiPortHttp"
        '
        'lblWebScanAPisCertifPass
        '
        Me.lblWebScanAPisCertifPass.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblWebScanAPisCertifPass, "lblWebScanAPisCertifPass")
        Me.lblWebScanAPisCertifPass.ForeColor = System.Drawing.Color.White
        Me.lblWebScanAPisCertifPass.Name = "lblWebScanAPisCertifPass"
        '
        'txtWebScanAPisCertifPass
        '
        resources.ApplyResources(Me.txtWebScanAPisCertifPass, "txtWebScanAPisCertifPass")
        Me.txtWebScanAPisCertifPass.Name = "txtWebScanAPisCertifPass"
        '
        'txtWebScanAPisCertifName
        '
        resources.ApplyResources(Me.txtWebScanAPisCertifName, "txtWebScanAPisCertifName")
        Me.txtWebScanAPisCertifName.Name = "txtWebScanAPisCertifName"
        '
        'txtWebScanAPiAcceptedOrigins
        '
        resources.ApplyResources(Me.txtWebScanAPiAcceptedOrigins, "txtWebScanAPiAcceptedOrigins")
        Me.txtWebScanAPiAcceptedOrigins.Name = "txtWebScanAPiAcceptedOrigins"
        '
        'lblWebScanAPisCertifName
        '
        Me.lblWebScanAPisCertifName.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblWebScanAPisCertifName, "lblWebScanAPisCertifName")
        Me.lblWebScanAPisCertifName.ForeColor = System.Drawing.Color.White
        Me.lblWebScanAPisCertifName.Name = "lblWebScanAPisCertifName"
        '
        'Label52
        '
        Me.Label52.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.Label52, "Label52")
        Me.Label52.ForeColor = System.Drawing.Color.White
        Me.Label52.Name = "Label52"
        '
        'Label72
        '
        resources.ApplyResources(Me.Label72, "Label72")
        Me.Label72.Name = "Label72"
        '
        'gbAPILimits
        '
        Me.gbAPILimits.Controls.Add(Me.lblAPILoginRateLimitPerMinute)
        Me.gbAPILimits.Controls.Add(Me.nupAPILoginRateLimitPerMinute)
        Me.gbAPILimits.Controls.Add(Me.lblAPIMaxRequestBodyMB)
        Me.gbAPILimits.Controls.Add(Me.nupAPIMaxRequestBodyMB)
        Me.gbAPILimits.Controls.Add(Me.lblAPISyncMaxWaitSeconds)
        Me.gbAPILimits.Controls.Add(Me.nupAPISyncMaxWaitSeconds)
        Me.gbAPILimits.Controls.Add(Me.lblAPIDocsMode)
        Me.gbAPILimits.Controls.Add(Me.cmbAPIDocsMode)
        resources.ApplyResources(Me.gbAPILimits, "gbAPILimits")
        Me.gbAPILimits.Name = "gbAPILimits"
        Me.gbAPILimits.TabStop = False
        '
        'lblAPILoginRateLimitPerMinute
        '
        Me.lblAPILoginRateLimitPerMinute.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblAPILoginRateLimitPerMinute, "lblAPILoginRateLimitPerMinute")
        Me.lblAPILoginRateLimitPerMinute.ForeColor = System.Drawing.Color.White
        Me.lblAPILoginRateLimitPerMinute.Name = "lblAPILoginRateLimitPerMinute"
        '
        'nupAPILoginRateLimitPerMinute
        '
        resources.ApplyResources(Me.nupAPILoginRateLimitPerMinute, "nupAPILoginRateLimitPerMinute")
        Me.nupAPILoginRateLimitPerMinute.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nupAPILoginRateLimitPerMinute.Name = "nupAPILoginRateLimitPerMinute"
        '
        'lblAPIMaxRequestBodyMB
        '
        Me.lblAPIMaxRequestBodyMB.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblAPIMaxRequestBodyMB, "lblAPIMaxRequestBodyMB")
        Me.lblAPIMaxRequestBodyMB.ForeColor = System.Drawing.Color.White
        Me.lblAPIMaxRequestBodyMB.Name = "lblAPIMaxRequestBodyMB"
        '
        'nupAPIMaxRequestBodyMB
        '
        resources.ApplyResources(Me.nupAPIMaxRequestBodyMB, "nupAPIMaxRequestBodyMB")
        Me.nupAPIMaxRequestBodyMB.Maximum = New Decimal(New Integer() {512, 0, 0, 0})
        Me.nupAPIMaxRequestBodyMB.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupAPIMaxRequestBodyMB.Name = "nupAPIMaxRequestBodyMB"
        Me.nupAPIMaxRequestBodyMB.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblAPISyncMaxWaitSeconds
        '
        Me.lblAPISyncMaxWaitSeconds.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblAPISyncMaxWaitSeconds, "lblAPISyncMaxWaitSeconds")
        Me.lblAPISyncMaxWaitSeconds.ForeColor = System.Drawing.Color.White
        Me.lblAPISyncMaxWaitSeconds.Name = "lblAPISyncMaxWaitSeconds"
        '
        'nupAPISyncMaxWaitSeconds
        '
        resources.ApplyResources(Me.nupAPISyncMaxWaitSeconds, "nupAPISyncMaxWaitSeconds")
        Me.nupAPISyncMaxWaitSeconds.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.nupAPISyncMaxWaitSeconds.Name = "nupAPISyncMaxWaitSeconds"
        '
        'lblAPIDocsMode
        '
        Me.lblAPIDocsMode.BackColor = System.Drawing.Color.DarkSeaGreen
        resources.ApplyResources(Me.lblAPIDocsMode, "lblAPIDocsMode")
        Me.lblAPIDocsMode.ForeColor = System.Drawing.Color.White
        Me.lblAPIDocsMode.Name = "lblAPIDocsMode"
        '
        'cmbAPIDocsMode
        '
        Me.cmbAPIDocsMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAPIDocsMode.FormattingEnabled = True
        Me.cmbAPIDocsMode.Items.AddRange(New Object() {resources.GetString("cmbAPIDocsMode.Items"), resources.GetString("cmbAPIDocsMode.Items1"), resources.GetString("cmbAPIDocsMode.Items2")})
        resources.ApplyResources(Me.cmbAPIDocsMode, "cmbAPIDocsMode")
        Me.cmbAPIDocsMode.Name = "cmbAPIDocsMode"
        '
        'TabAPIClients
        '
        Me.TabAPIClients.Controls.Add(Me.lvAPIClientsList)
        Me.TabAPIClients.Controls.Add(Me.gbAPIClientDetail)
        Me.TabAPIClients.Controls.Add(Me.gbAPIClientWorksets)
        Me.TabAPIClients.Controls.Add(Me.gbAPIClientSecret)
        Me.TabAPIClients.Controls.Add(Me.btnAPIClientNew)
        Me.TabAPIClients.Controls.Add(Me.btnAPIClientGenerate)
        Me.TabAPIClients.Controls.Add(Me.btnAPIClientSave)
        Me.TabAPIClients.Controls.Add(Me.btnAPIClientRevoke)
        Me.TabAPIClients.Controls.Add(Me.btnAPIClientDelete)
        resources.ApplyResources(Me.TabAPIClients, "TabAPIClients")
        Me.TabAPIClients.Name = "TabAPIClients"
        Me.TabAPIClients.UseVisualStyleBackColor = True
        '
        'lvAPIClientsList
        '
        Me.lvAPIClientsList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeaderAPICli1, Me.ColumnHeaderAPICli2, Me.ColumnHeaderAPICli3, Me.ColumnHeaderAPICli4, Me.ColumnHeaderAPICli5})
        Me.lvAPIClientsList.FullRowSelect = True
        resources.ApplyResources(Me.lvAPIClientsList, "lvAPIClientsList")
        Me.lvAPIClientsList.Name = "lvAPIClientsList"
        Me.lvAPIClientsList.UseCompatibleStateImageBehavior = False
        Me.lvAPIClientsList.View = System.Windows.Forms.View.Details
        '
        'ColumnHeaderAPICli1
        '
        resources.ApplyResources(Me.ColumnHeaderAPICli1, "ColumnHeaderAPICli1")
        '
        'ColumnHeaderAPICli2
        '
        resources.ApplyResources(Me.ColumnHeaderAPICli2, "ColumnHeaderAPICli2")
        '
        'ColumnHeaderAPICli3
        '
        resources.ApplyResources(Me.ColumnHeaderAPICli3, "ColumnHeaderAPICli3")
        '
        'ColumnHeaderAPICli4
        '
        resources.ApplyResources(Me.ColumnHeaderAPICli4, "ColumnHeaderAPICli4")
        '
        'ColumnHeaderAPICli5
        '
        resources.ApplyResources(Me.ColumnHeaderAPICli5, "ColumnHeaderAPICli5")
        '
        'gbAPIClientDetail
        '
        Me.gbAPIClientDetail.Controls.Add(Me.lblAPIClientId)
        Me.gbAPIClientDetail.Controls.Add(Me.txtAPIClientId)
        Me.gbAPIClientDetail.Controls.Add(Me.lblAPIClientDescription)
        Me.gbAPIClientDetail.Controls.Add(Me.txtAPIClientDescription)
        Me.gbAPIClientDetail.Controls.Add(Me.lblAPIClientExpires)
        Me.gbAPIClientDetail.Controls.Add(Me.chkAPIClientNoExpiry)
        Me.gbAPIClientDetail.Controls.Add(Me.dtpAPIClientExpires)
        Me.gbAPIClientDetail.Controls.Add(Me.chkAPIClientEnabled)
        resources.ApplyResources(Me.gbAPIClientDetail, "gbAPIClientDetail")
        Me.gbAPIClientDetail.Name = "gbAPIClientDetail"
        Me.gbAPIClientDetail.TabStop = False
        '
        'lblAPIClientId
        '
        resources.ApplyResources(Me.lblAPIClientId, "lblAPIClientId")
        Me.lblAPIClientId.Name = "lblAPIClientId"
        '
        'txtAPIClientId
        '
        resources.ApplyResources(Me.txtAPIClientId, "txtAPIClientId")
        Me.txtAPIClientId.Name = "txtAPIClientId"
        '
        'lblAPIClientDescription
        '
        resources.ApplyResources(Me.lblAPIClientDescription, "lblAPIClientDescription")
        Me.lblAPIClientDescription.Name = "lblAPIClientDescription"
        '
        'txtAPIClientDescription
        '
        resources.ApplyResources(Me.txtAPIClientDescription, "txtAPIClientDescription")
        Me.txtAPIClientDescription.Name = "txtAPIClientDescription"
        '
        'lblAPIClientExpires
        '
        resources.ApplyResources(Me.lblAPIClientExpires, "lblAPIClientExpires")
        Me.lblAPIClientExpires.Name = "lblAPIClientExpires"
        '
        'chkAPIClientNoExpiry
        '
        resources.ApplyResources(Me.chkAPIClientNoExpiry, "chkAPIClientNoExpiry")
        Me.chkAPIClientNoExpiry.Name = "chkAPIClientNoExpiry"
        '
        'dtpAPIClientExpires
        '
        Me.dtpAPIClientExpires.Format = System.Windows.Forms.DateTimePickerFormat.Short
        resources.ApplyResources(Me.dtpAPIClientExpires, "dtpAPIClientExpires")
        Me.dtpAPIClientExpires.Name = "dtpAPIClientExpires"
        '
        'chkAPIClientEnabled
        '
        resources.ApplyResources(Me.chkAPIClientEnabled, "chkAPIClientEnabled")
        Me.chkAPIClientEnabled.Name = "chkAPIClientEnabled"
        '
        'gbAPIClientWorksets
        '
        Me.gbAPIClientWorksets.Controls.Add(Me.chkAPIClientAllWorksets)
        Me.gbAPIClientWorksets.Controls.Add(Me.clbAPIClientWorksets)
        resources.ApplyResources(Me.gbAPIClientWorksets, "gbAPIClientWorksets")
        Me.gbAPIClientWorksets.Name = "gbAPIClientWorksets"
        Me.gbAPIClientWorksets.TabStop = False
        '
        'chkAPIClientAllWorksets
        '
        resources.ApplyResources(Me.chkAPIClientAllWorksets, "chkAPIClientAllWorksets")
        Me.chkAPIClientAllWorksets.Name = "chkAPIClientAllWorksets"
        '
        'clbAPIClientWorksets
        '
        Me.clbAPIClientWorksets.CheckOnClick = True
        Me.clbAPIClientWorksets.FormattingEnabled = True
        resources.ApplyResources(Me.clbAPIClientWorksets, "clbAPIClientWorksets")
        Me.clbAPIClientWorksets.Name = "clbAPIClientWorksets"
        '
        'gbAPIClientSecret
        '
        Me.gbAPIClientSecret.Controls.Add(Me.lblAPIClientSecretWarning)
        Me.gbAPIClientSecret.Controls.Add(Me.txtAPIClientSecret)
        Me.gbAPIClientSecret.Controls.Add(Me.btnAPIClientCopySecret)
        resources.ApplyResources(Me.gbAPIClientSecret, "gbAPIClientSecret")
        Me.gbAPIClientSecret.Name = "gbAPIClientSecret"
        Me.gbAPIClientSecret.TabStop = False
        '
        'lblAPIClientSecretWarning
        '
        Me.lblAPIClientSecretWarning.ForeColor = System.Drawing.Color.Firebrick
        resources.ApplyResources(Me.lblAPIClientSecretWarning, "lblAPIClientSecretWarning")
        Me.lblAPIClientSecretWarning.Name = "lblAPIClientSecretWarning"
        '
        'txtAPIClientSecret
        '
        resources.ApplyResources(Me.txtAPIClientSecret, "txtAPIClientSecret")
        Me.txtAPIClientSecret.Name = "txtAPIClientSecret"
        Me.txtAPIClientSecret.ReadOnly = True
        '
        'btnAPIClientCopySecret
        '
        resources.ApplyResources(Me.btnAPIClientCopySecret, "btnAPIClientCopySecret")
        Me.btnAPIClientCopySecret.Name = "btnAPIClientCopySecret"
        '
        'btnAPIClientNew
        '
        resources.ApplyResources(Me.btnAPIClientNew, "btnAPIClientNew")
        Me.btnAPIClientNew.Name = "btnAPIClientNew"
        '
        'btnAPIClientGenerate
        '
        resources.ApplyResources(Me.btnAPIClientGenerate, "btnAPIClientGenerate")
        Me.btnAPIClientGenerate.Name = "btnAPIClientGenerate"
        '
        'btnAPIClientSave
        '
        resources.ApplyResources(Me.btnAPIClientSave, "btnAPIClientSave")
        Me.btnAPIClientSave.Name = "btnAPIClientSave"
        '
        'btnAPIClientRevoke
        '
        resources.ApplyResources(Me.btnAPIClientRevoke, "btnAPIClientRevoke")
        Me.btnAPIClientRevoke.Name = "btnAPIClientRevoke"
        '
        'btnAPIClientDelete
        '
        resources.ApplyResources(Me.btnAPIClientDelete, "btnAPIClientDelete")
        Me.btnAPIClientDelete.Name = "btnAPIClientDelete"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Panel1
        '
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Controls.Add(Me.btnCancelDemoClose)
        Me.Panel1.Controls.Add(Me.btnApply)
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.btnCaptikaClose)
        Me.Panel1.Name = "Panel1"
        '
        'btnCancelDemoClose
        '
        Me.btnCancelDemoClose.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnCancelDemoClose, "btnCancelDemoClose")
        Me.btnCancelDemoClose.Name = "btnCancelDemoClose"
        Me.btnCancelDemoClose.UseVisualStyleBackColor = False
        '
        'btnApply
        '
        Me.btnApply.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnApply, "btnApply")
        Me.btnApply.Name = "btnApply"
        Me.btnApply.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnCaptikaClose
        '
        Me.btnCaptikaClose.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnCaptikaClose, "btnCaptikaClose")
        Me.btnCaptikaClose.Name = "btnCaptikaClose"
        Me.btnCaptikaClose.UseVisualStyleBackColor = False
        '
        'picCaptikaLogo
        '
        Me.picCaptikaLogo.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.picCaptikaLogo, "picCaptikaLogo")
        Me.picCaptikaLogo.Name = "picCaptikaLogo"
        Me.picCaptikaLogo.TabStop = False
        '
        'frmConfigApp
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TabConfigApp)
        Me.Controls.Add(Me.picCaptikaLogo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmConfigApp"
        Me.TabConfigApp.ResumeLayout(False)
        Me.TabGeneral.ResumeLayout(False)
        Me.TabGeneral.PerformLayout()
        CType(Me.nupAmazonCache, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupOpenAICache, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupAmazonLimit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupOpenAILimit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupTimeOutPDFExtractImages, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupTimeOutPDFExtractPages, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupServiceCPULimit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupServiceThreads, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupServiceRestartInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupServiceHealthMemRestart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabAuthentication.ResumeLayout(False)
        Me.gbAuthenticationWindows.ResumeLayout(False)
        Me.gbAuthenticationWindows.PerformLayout()
        Me.gbAuthenticationWindowsUseAccount.ResumeLayout(False)
        Me.gbAuthenticationWindowsUseAccount.PerformLayout()
        Me.gbAuthenticationThuban.ResumeLayout(False)
        Me.gbAuthenticationThuban.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.gbAuthenticationCaptika.ResumeLayout(False)
        Me.gbAuthenticationCaptika.PerformLayout()
        Me.TabVisualCustomization.ResumeLayout(False)
        Me.TabVisualCustomization.PerformLayout()
        Me.tsVisualCustomization.ResumeLayout(False)
        Me.tsVisualCustomization.PerformLayout()
        Me.gbVisualCustomizationTemplate.ResumeLayout(False)
        Me.gbVisualCustomizationTemplate.PerformLayout()
        CType(Me.picVisualCustomizationSection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsVisualCustomizationToolbarExampleDocs.ResumeLayout(False)
        Me.tsVisualCustomizationToolbarExampleDocs.PerformLayout()
        Me.tsVisualCustomizationToolbarExampleThumbs.ResumeLayout(False)
        Me.tsVisualCustomizationToolbarExampleThumbs.PerformLayout()
        CType(Me.nupVisualCustomizationDocumentButtonsSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsVisualCustomizationToolbarExampleMain.ResumeLayout(False)
        Me.tsVisualCustomizationToolbarExampleMain.PerformLayout()
        CType(Me.picVisualCustomizationLoginScreen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupVisualCustomizationThumbsButtonsSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVisualCustomizationLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupVisualCustomizationMainButtonsSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsVisualCustomizationToolbarExample.ResumeLayout(False)
        Me.tsVisualCustomizationToolbarExample.PerformLayout()
        Me.TabConfiguration.ResumeLayout(False)
        Me.TabConfiguration.PerformLayout()
        Me.PanelConfigEngineFileSystem.ResumeLayout(False)
        Me.PanelConfigEngineFileSystem.PerformLayout()
        Me.PanelConfigEngineCaptikaCloud.ResumeLayout(False)
        Me.PanelConfigEngineCaptikaCloud.PerformLayout()
        Me.PanelConfigEngineThuban.ResumeLayout(False)
        Me.PanelConfigEngineThuban.PerformLayout()
        Me.PanelConfigEngineSharepoint.ResumeLayout(False)
        Me.PanelConfigEngineSharepoint.PerformLayout()
        Me.TabCloudReports.ResumeLayout(False)
        Me.TabWebScan.ResumeLayout(False)
        Me.TabWebScan.PerformLayout()
        CType(Me.nupWebScanAPiPortHttp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupWebScanAPiPortHttps, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbWebScanAPI.ResumeLayout(False)
        Me.gbWebScanAPI.PerformLayout()
        CType(Me.nupAPITokenLifetime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbAPILimits.ResumeLayout(False)
        CType(Me.nupAPILoginRateLimitPerMinute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupAPIMaxRequestBodyMB, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupAPISyncMaxWaitSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabAPIClients.ResumeLayout(False)
        Me.gbAPIClientDetail.ResumeLayout(False)
        Me.gbAPIClientDetail.PerformLayout()
        Me.gbAPIClientWorksets.ResumeLayout(False)
        Me.gbAPIClientSecret.ResumeLayout(False)
        Me.gbAPIClientSecret.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        CType(Me.picCaptikaLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
