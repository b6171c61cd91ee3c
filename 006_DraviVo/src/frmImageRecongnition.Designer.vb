Partial Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImageRecongnition))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem_Evaluate = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_Ignore = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.btnConfigTemplate = New System.Windows.Forms.Button()
        Me.btnConfigSet = New System.Windows.Forms.Button()
        Me.oTabConfig = New System.Windows.Forms.TabControl()
        Me.TabPageSet = New System.Windows.Forms.TabPage()
        Me.oTabTemplate = New System.Windows.Forms.TabControl()
        Me.TabPageRecognition = New System.Windows.Forms.TabPage()
        Me.txtMatchingBarcodeValues = New System.Windows.Forms.ComboBox()
        Me.txtMatchingFieldValues = New System.Windows.Forms.ComboBox()
        Me.n_GlobalBagsOfWordsMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.chkRecognizePerBagsOfWords = New System.Windows.Forms.CheckBox()
        Me.n_GlobalSimilarityMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.chkRecognizePerSimilarity = New System.Windows.Forms.CheckBox()
        Me.chkRecognizePerScripting = New System.Windows.Forms.CheckBox()
        Me.cmbMatchingFieldName = New System.Windows.Forms.ComboBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.chkRecognizePerField = New System.Windows.Forms.CheckBox()
        Me.n_ColorDistributionToleranceLevel = New System.Windows.Forms.NumericUpDown()
        Me.cmbMatchingBarcodeName = New System.Windows.Forms.ComboBox()
        Me.n_GlobalZonalMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.txtTemplateKB = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.n_2ndZonalMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.txtPageNo = New System.Windows.Forms.NumericUpDown()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.chkRecognizePerPageNo = New System.Windows.Forms.CheckBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.n_GlobalOCRMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.n_1stZonalMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkRecognizePerBarcode = New System.Windows.Forms.CheckBox()
        Me.chkRecognizePerOCR = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkRecognizePerSize = New System.Windows.Forms.CheckBox()
        Me.chkRecognizePerBytes = New System.Windows.Forms.CheckBox()
        Me.n_GlobalSizeMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.n_GlobalBytesMatchingLvl = New System.Windows.Forms.NumericUpDown()
        Me.chk_RecognizePerForms = New System.Windows.Forms.CheckBox()
        Me.chkRecognizePerPatterns = New System.Windows.Forms.CheckBox()
        Me.txtTemplateHeight = New System.Windows.Forms.TextBox()
        Me.txtTemplateWidth = New System.Windows.Forms.TextBox()
        Me.TabPageRecognizePatterns = New System.Windows.Forms.TabPage()
        Me.nupFingerPrintsBoldBlocksGrow = New System.Windows.Forms.NumericUpDown()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.nupFingerPrintsBoldBlocksCount = New System.Windows.Forms.NumericUpDown()
        Me.lvFingerPrintBoldBlocks = New System.Windows.Forms.ListView()
        Me.FingerPrintBoldBlockName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImageFingerPrintBoldBlockCoordinates = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TemplateFingerPrintBoldBlockCoordinates = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnFingerPrintsBoldBlocks = New System.Windows.Forms.Button()
        Me.btnRecognizePatternsDetectFaces = New System.Windows.Forms.Button()
        Me.chkRecognizePatternsCheckFaces = New System.Windows.Forms.CheckBox()
        Me.TabPageRecognizeScript = New System.Windows.Forms.TabPage()
        Me.PanelScript = New System.Windows.Forms.Panel()
        Me.rtRecognizePerScripting = New System.Windows.Forms.RichTextBox()
        Me.ToolStrip3 = New System.Windows.Forms.ToolStrip()
        Me.btnRecognizePerScriptingBase = New System.Windows.Forms.ToolStripButton()
        Me.btnRecognizePerScriptingC = New System.Windows.Forms.ToolStripButton()
        Me.btnRecognizePerScriptingDll = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRecognizePerScriptingTestTemplate = New System.Windows.Forms.ToolStripButton()
        Me.btnRecognizePerScriptingTestImage = New System.Windows.Forms.ToolStripButton()
        Me.TabPageRecognizeTextSimilarity = New System.Windows.Forms.TabPage()
        Me.rtTextSimilarityBase = New System.Windows.Forms.RichTextBox()
        Me.PanelSimilarityText = New System.Windows.Forms.Panel()
        Me.ToolStripTextSimilarityExtract = New System.Windows.Forms.ToolStrip()
        Me.cmbTestSimilarityExtractMode = New System.Windows.Forms.ToolStripComboBox()
        Me.cmbTestSimilarityExtractLang = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripTextSimilarity = New System.Windows.Forms.ToolStrip()
        Me.btnTextSimilarityClear = New System.Windows.Forms.ToolStripButton()
        Me.btnTextSimilarityGetFromTemplate = New System.Windows.Forms.ToolStripButton()
        Me.btnTextSimilarityGetFromTest = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTestSimilarityTestTemplate = New System.Windows.Forms.ToolStripButton()
        Me.btnTestSimilarityTestTest = New System.Windows.Forms.ToolStripButton()
        Me.TabPageRecognizeBagsOfWords = New System.Windows.Forms.TabPage()
        Me.rtBagsOfWords3 = New System.Windows.Forms.RichTextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.rtBagsOfWords2 = New System.Windows.Forms.RichTextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.rtBagsOfWords1 = New System.Windows.Forms.RichTextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmbBagsOfWordsExtractionLanguage = New System.Windows.Forms.ComboBox()
        Me.cmbBagsOfWordsExtractionConfig = New System.Windows.Forms.ComboBox()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btnBagsOfWordsClear = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnBagsOfWordsTestOnTemplate = New System.Windows.Forms.ToolStripButton()
        Me.btnBagsOfWordsTestOnTestImage = New System.Windows.Forms.ToolStripButton()
        Me.nupBagsOfWordsCriteriaParam3 = New System.Windows.Forms.NumericUpDown()
        Me.nupBagsOfWordsCriteriaParam2 = New System.Windows.Forms.NumericUpDown()
        Me.cmbBagsOfWordsCriteria3 = New System.Windows.Forms.ComboBox()
        Me.cmbBagsOfWordsCriteria2 = New System.Windows.Forms.ComboBox()
        Me.nupBagsOfWordsCriteriaParam1 = New System.Windows.Forms.NumericUpDown()
        Me.cmbBagsOfWordsCriteria1 = New System.Windows.Forms.ComboBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.nupBagsOfWordsErr2 = New System.Windows.Forms.NumericUpDown()
        Me.nupBagsOfWordsValue1 = New System.Windows.Forms.NumericUpDown()
        Me.nupBagsOfWordsValue2 = New System.Windows.Forms.NumericUpDown()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.nupBagsOfWordsValue3 = New System.Windows.Forms.NumericUpDown()
        Me.nupBagsOfWordsErr3 = New System.Windows.Forms.NumericUpDown()
        Me.nupBagsOfWordsErr1 = New System.Windows.Forms.NumericUpDown()
        Me.TabPageExtraction = New System.Windows.Forms.TabPage()
        Me.PanelFieldExtractPick = New System.Windows.Forms.Panel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblFieldCapture = New System.Windows.Forms.Button()
        Me.cmbFieldList = New System.Windows.Forms.ComboBox()
        Me.cmbTesseractLanguage = New System.Windows.Forms.ComboBox()
        Me.cmbTesseractPageMode = New System.Windows.Forms.ComboBox()
        Me.gbOCR = New System.Windows.Forms.GroupBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.tabOCR = New System.Windows.Forms.TabControl()
        Me.tabOCRCleanUp = New System.Windows.Forms.TabPage()
        Me.PanelCleanUpRuleList = New System.Windows.Forms.Panel()
        Me.tsFieldOCRCleanUp = New System.Windows.Forms.ToolStrip()
        Me.btnFieldOCRCleanUpEditAsText = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnFieldOCRCleanUpCopy = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRCleanUpPaste = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRCleanUpInsert = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRCleanUpRuleDelete = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnFieldOCRTestAll = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRTestToHere = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRTestSelected = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRTestTarget = New System.Windows.Forms.ToolStripLabel()
        Me.rtFieldOCRCleanUp = New System.Windows.Forms.RichTextBox()
        Me.PanelCleanUpRuleListToolbar = New System.Windows.Forms.Panel()
        Me.lvFieldOCRCleanUp = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.PanelCleanUpRuleEdit = New System.Windows.Forms.Panel()
        Me.ts_RuleEditCreate = New System.Windows.Forms.ToolStrip()
        Me.btnRuleInsert2 = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleReplace = New System.Windows.Forms.ToolStripButton()
        Me.ts_RuleEditNavigate = New System.Windows.Forms.ToolStrip()
        Me.btnRuleFirst = New System.Windows.Forms.ToolStripButton()
        Me.btnRulePrev = New System.Windows.Forms.ToolStripButton()
        Me.lblRuleNo = New System.Windows.Forms.ToolStripLabel()
        Me.btnRuleNext = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleLast = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRuleUp = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleDown = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRuleDelete = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRulePlay = New System.Windows.Forms.ToolStripButton()
        Me.rtRuleDefinition = New System.Windows.Forms.RichTextBox()
        Me.cmbFieldOCRCleanUpRule = New DraviVo.ThCombobox()
        Me.TabOCRImageEnhance = New System.Windows.Forms.TabPage()
        Me.ThPageViewer_OCRPreview = New DraviVo.ThPageViewer()
        Me.chkPreviewZone = New System.Windows.Forms.CheckBox()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel6 = New System.Windows.Forms.ToolStripLabel()
        Me.btnFieldOCREnhanceImgRuleUp = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCREnhanceImgRuleDown = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnFieldOCREnhanceImgRuleDelete = New System.Windows.Forms.ToolStripButton()
        Me.lvOCREnhanceImageList = New System.Windows.Forms.ListView()
        Me.FilterList = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cmbOCRZoneImgFilters = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnFieldOCREnhanceImgAddRule = New System.Windows.Forms.Button()
        Me.tb1OCRZoneImgFilters = New System.Windows.Forms.TrackBar()
        Me.tb2OCRZoneImgFilters = New System.Windows.Forms.TrackBar()
        Me.TabOCRScripting = New System.Windows.Forms.TabPage()
        Me.tsRuleScripting = New System.Windows.Forms.ToolStrip()
        Me.lblRuleScripting = New System.Windows.Forms.ToolStripLabel()
        Me.btnFieldOCRCleanUpScriptingVB = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRCleanUpScriptingC = New System.Windows.Forms.ToolStripButton()
        Me.btnFieldOCRCleanUpScriptingDll = New System.Windows.Forms.ToolStripButton()
        Me.rtbRuleScripting = New System.Windows.Forms.RichTextBox()
        Me.tabOCRGeneral = New System.Windows.Forms.TabPage()
        Me.lvTesseractConfigFiles = New System.Windows.Forms.ListView()
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblOCRConfigFiles = New System.Windows.Forms.Label()
        Me.bgOCRFieldRecognition = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cmbRecognitionRulesOCR_Operator = New System.Windows.Forms.ComboBox()
        Me.nRecognitionRulesOCR_Incidence = New System.Windows.Forms.NumericUpDown()
        Me.txtRecognitionRulesOCR_FieldValue = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.chkFieldZonalOCR_UseInPageRecognition = New System.Windows.Forms.CheckBox()
        Me.ToolStrip5 = New System.Windows.Forms.ToolStrip()
        Me.btn_ConfigOCRZone = New System.Windows.Forms.ToolStripButton()
        Me.txtFieldZonalOCR = New System.Windows.Forms.ToolStripComboBox()
        Me.btnConfigOCRZoneAdv = New System.Windows.Forms.ToolStripButton()
        Me.btn_ConfigOCRShowLines = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.btn_ConfigOCRReadTemplate = New System.Windows.Forms.ToolStripButton()
        Me.btn_ConfigOCRReadTest = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.PanelFieldExtractConfig = New System.Windows.Forms.Panel()
        Me.btnFixIndexValueLabel = New System.Windows.Forms.Button()
        Me.txtFieldFixValue = New System.Windows.Forms.TextBox()
        Me.TabPageTemplate = New System.Windows.Forms.TabPage()
        Me.PnlAutoTemplate = New System.Windows.Forms.Panel()
        Me.lv_AutoTemplateFields = New System.Windows.Forms.ListView()
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblAutoTemplate = New System.Windows.Forms.Label()
        Me.chkAutogenarateTemplates = New System.Windows.Forms.CheckBox()
        Me.chkUseAlternativeStream = New System.Windows.Forms.CheckBox()
        Me.cmbRecognitionTime = New System.Windows.Forms.ComboBox()
        Me.btn_ColorPick = New System.Windows.Forms.Button()
        Me.lblRecognitionTime = New System.Windows.Forms.Label()
        Me.chkHiddenDoc = New System.Windows.Forms.CheckBox()
        Me.chkColorImage = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkAlertIfNotFirstPage = New System.Windows.Forms.CheckBox()
        Me.tsConfig = New System.Windows.Forms.ToolStrip()
        Me.lblConfigName = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmbConfigurationList = New System.Windows.Forms.ToolStripComboBox()
        Me.btnConfigNew = New System.Windows.Forms.ToolStripButton()
        Me.btnConfigSave = New System.Windows.Forms.ToolStripButton()
        Me.btnConfigClone = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnConfigDelete = New System.Windows.Forms.ToolStripButton()
        Me.btnConfigOnOFF = New System.Windows.Forms.ToolStripButton()
        Me.btnConfigRename = New System.Windows.Forms.ToolStripButton()
        Me.TableLayoutPanel_OCR = New System.Windows.Forms.TableLayoutPanel()
        Me.rtFieldOCRCleanUpRuleSearchRaw = New System.Windows.Forms.RichTextBox()
        Me.tsFieldOCRCleanUpRuleCleaned = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel4 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripLabel5 = New System.Windows.Forms.ToolStripLabel()
        Me.txtFieldOCRCleanUpRuleSearchCleaned = New System.Windows.Forms.ToolStripTextBox()
        Me.btnFieldOCRCleanUpRuleSearchCleanedMatches = New System.Windows.Forms.ToolStripButton()
        Me.FieldOCRCleanUpRuleMaximize = New System.Windows.Forms.ToolStripButton()
        Me.FieldOCRCleanUpRuleMidView = New System.Windows.Forms.ToolStripButton()
        Me.tsFieldOCRCleanUpRuleRaw = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripLabel3 = New System.Windows.Forms.ToolStripLabel()
        Me.txtFieldOCRCleanUpRuleSearchRaw = New System.Windows.Forms.ToolStripTextBox()
        Me.btnFieldOCRCleanUpRuleSearchRawMatches = New System.Windows.Forms.ToolStripButton()
        Me.rtFieldOCRCleanUpRuleSearchCleaned = New System.Windows.Forms.RichTextBox()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.gbProcessing = New System.Windows.Forms.GroupBox()
        Me.pbProcessing = New System.Windows.Forms.ProgressBar()
        Me.lblProcesing = New System.Windows.Forms.Label()
        Me.picProcessingClock = New System.Windows.Forms.PictureBox()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.tsTestPage = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.btnTestImageLoad = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTestImageCompare = New System.Windows.Forms.ToolStripButton()
        Me.btnTestImageCompareDatabase = New System.Windows.Forms.ToolStripButton()
        Me.spTestImageSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTestImageZoomBestFit = New System.Windows.Forms.ToolStripButton()
        Me.btnTestImageZoomIn = New System.Windows.Forms.ToolStripButton()
        Me.btnTestImageZoomOut = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTestNavigatePageLeft = New System.Windows.Forms.ToolStripButton()
        Me.lblTestNavigatePages = New System.Windows.Forms.ToolStripLabel()
        Me.btnTestNavigatePageRight = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTestNavigateDocLeft = New System.Windows.Forms.ToolStripButton()
        Me.lblTestNavigateDocs = New System.Windows.Forms.ToolStripLabel()
        Me.btnTestNavigateDocRight = New System.Windows.Forms.ToolStripButton()
        Me.oPictureBoxTemplateFinger = New System.Windows.Forms.PictureBox()
        Me.tsTemplate = New System.Windows.Forms.ToolStrip()
        Me.btnTemplateNew = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnTemplateNewFromFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTemplateNewFromTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTemplateNewFromTemplate = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTemplateClone = New System.Windows.Forms.ToolStripButton()
        Me.lblTemplatesCount = New System.Windows.Forms.ToolStripLabel()
        Me.cmbTemplatesList = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTemplateDelete = New System.Windows.Forms.ToolStripButton()
        Me.btnTemplateChangeImage = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnTemplateChangeImageFromFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTemplateChangeImageFromTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTemplateChangeName = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTemplateImageCompare = New System.Windows.Forms.ToolStripButton()
        Me.btnTemplateImageCompareDatabase = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnTemplateImageZoomBestFit = New System.Windows.Forms.ToolStripButton()
        Me.btnTemplateImageZoomIn = New System.Windows.Forms.ToolStripButton()
        Me.btnImageZoomOut = New System.Windows.Forms.ToolStripButton()
        Me.btnTemplateDelete2 = New System.Windows.Forms.Button()
        Me.oPictureBoxTestFinger = New System.Windows.Forms.PictureBox()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.oPictureBoxTemplateImageTh = New DraviVo.ThPageViewer()
        Me.PanelRecognitionConfig = New System.Windows.Forms.Panel()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.oTabConfig.SuspendLayout()
        Me.TabPageSet.SuspendLayout()
        Me.oTabTemplate.SuspendLayout()
        Me.TabPageRecognition.SuspendLayout()
        CType(Me.n_GlobalBagsOfWordsMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_GlobalSimilarityMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_ColorDistributionToleranceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_GlobalZonalMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_2ndZonalMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPageNo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_GlobalOCRMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_1stZonalMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_GlobalSizeMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.n_GlobalBytesMatchingLvl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageRecognizePatterns.SuspendLayout()
        CType(Me.nupFingerPrintsBoldBlocksGrow, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupFingerPrintsBoldBlocksCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageRecognizeScript.SuspendLayout()
        Me.PanelScript.SuspendLayout()
        Me.ToolStrip3.SuspendLayout()
        Me.TabPageRecognizeTextSimilarity.SuspendLayout()
        Me.ToolStripTextSimilarityExtract.SuspendLayout()
        Me.ToolStripTextSimilarity.SuspendLayout()
        Me.TabPageRecognizeBagsOfWords.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.nupBagsOfWordsCriteriaParam3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsCriteriaParam2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsCriteriaParam1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsErr2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsValue1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsValue2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsValue3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsErr3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupBagsOfWordsErr1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageExtraction.SuspendLayout()
        Me.PanelFieldExtractPick.SuspendLayout()
        Me.gbOCR.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.tabOCR.SuspendLayout()
        Me.tabOCRCleanUp.SuspendLayout()
        Me.PanelCleanUpRuleList.SuspendLayout()
        Me.tsFieldOCRCleanUp.SuspendLayout()
        Me.PanelCleanUpRuleEdit.SuspendLayout()
        Me.ts_RuleEditCreate.SuspendLayout()
        Me.ts_RuleEditNavigate.SuspendLayout()
        Me.TabOCRImageEnhance.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        CType(Me.tb1OCRZoneImgFilters, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tb2OCRZoneImgFilters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabOCRScripting.SuspendLayout()
        Me.tsRuleScripting.SuspendLayout()
        Me.tabOCRGeneral.SuspendLayout()
        Me.bgOCRFieldRecognition.SuspendLayout()
        CType(Me.nRecognitionRulesOCR_Incidence, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip5.SuspendLayout()
        Me.PanelFieldExtractConfig.SuspendLayout()
        Me.TabPageTemplate.SuspendLayout()
        Me.PnlAutoTemplate.SuspendLayout()
        Me.tsConfig.SuspendLayout()
        Me.TableLayoutPanel_OCR.SuspendLayout()
        Me.tsFieldOCRCleanUpRuleCleaned.SuspendLayout()
        Me.tsFieldOCRCleanUpRuleRaw.SuspendLayout()
        Me.gbProcessing.SuspendLayout()
        CType(Me.picProcessingClock, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsTestPage.SuspendLayout()
        CType(Me.oPictureBoxTemplateFinger, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsTemplate.SuspendLayout()
        CType(Me.oPictureBoxTestFinger, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelRecognitionConfig.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem_Evaluate, Me.ToolStripMenuItem_Ignore})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'ToolStripMenuItem_Evaluate
        '
        Me.ToolStripMenuItem_Evaluate.Name = "ToolStripMenuItem_Evaluate"
        resources.ApplyResources(Me.ToolStripMenuItem_Evaluate, "ToolStripMenuItem_Evaluate")
        '
        'ToolStripMenuItem_Ignore
        '
        Me.ToolStripMenuItem_Ignore.Name = "ToolStripMenuItem_Ignore"
        resources.ApplyResources(Me.ToolStripMenuItem_Ignore, "ToolStripMenuItem_Ignore")
        '
        'btnConfigTemplate
        '
        resources.ApplyResources(Me.btnConfigTemplate, "btnConfigTemplate")
        Me.btnConfigTemplate.Name = "btnConfigTemplate"
        Me.btnConfigTemplate.UseVisualStyleBackColor = True
        '
        'btnConfigSet
        '
        resources.ApplyResources(Me.btnConfigSet, "btnConfigSet")
        Me.btnConfigSet.Name = "btnConfigSet"
        Me.btnConfigSet.UseVisualStyleBackColor = True
        '
        'oTabConfig
        '
        Me.oTabConfig.Controls.Add(Me.TabPageSet)
        Me.oTabConfig.Controls.Add(Me.TabPageTemplate)
        resources.ApplyResources(Me.oTabConfig, "oTabConfig")
        Me.oTabConfig.Name = "oTabConfig"
        Me.oTabConfig.SelectedIndex = 0
        '
        'TabPageSet
        '
        resources.ApplyResources(Me.TabPageSet, "TabPageSet")
        Me.TabPageSet.BackColor = System.Drawing.SystemColors.Control
        Me.TabPageSet.Controls.Add(Me.oTabTemplate)
        Me.TabPageSet.Name = "TabPageSet"
        '
        'oTabTemplate
        '
        Me.oTabTemplate.Controls.Add(Me.TabPageRecognition)
        Me.oTabTemplate.Controls.Add(Me.TabPageRecognizePatterns)
        Me.oTabTemplate.Controls.Add(Me.TabPageRecognizeScript)
        Me.oTabTemplate.Controls.Add(Me.TabPageRecognizeTextSimilarity)
        Me.oTabTemplate.Controls.Add(Me.TabPageRecognizeBagsOfWords)
        Me.oTabTemplate.Controls.Add(Me.TabPageExtraction)
        resources.ApplyResources(Me.oTabTemplate, "oTabTemplate")
        Me.oTabTemplate.Name = "oTabTemplate"
        Me.oTabTemplate.SelectedIndex = 0
        '
        'TabPageRecognition
        '
        resources.ApplyResources(Me.TabPageRecognition, "TabPageRecognition")
        Me.TabPageRecognition.BackColor = System.Drawing.Color.Transparent
        Me.TabPageRecognition.Controls.Add(Me.txtMatchingBarcodeValues)
        Me.TabPageRecognition.Controls.Add(Me.txtMatchingFieldValues)
        Me.TabPageRecognition.Controls.Add(Me.n_GlobalBagsOfWordsMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerBagsOfWords)
        Me.TabPageRecognition.Controls.Add(Me.n_GlobalSimilarityMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerSimilarity)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerScripting)
        Me.TabPageRecognition.Controls.Add(Me.cmbMatchingFieldName)
        Me.TabPageRecognition.Controls.Add(Me.Label20)
        Me.TabPageRecognition.Controls.Add(Me.Label21)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerField)
        Me.TabPageRecognition.Controls.Add(Me.n_ColorDistributionToleranceLevel)
        Me.TabPageRecognition.Controls.Add(Me.cmbMatchingBarcodeName)
        Me.TabPageRecognition.Controls.Add(Me.n_GlobalZonalMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.txtTemplateKB)
        Me.TabPageRecognition.Controls.Add(Me.Label7)
        Me.TabPageRecognition.Controls.Add(Me.Label14)
        Me.TabPageRecognition.Controls.Add(Me.n_2ndZonalMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.txtPageNo)
        Me.TabPageRecognition.Controls.Add(Me.Label17)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerPageNo)
        Me.TabPageRecognition.Controls.Add(Me.Label16)
        Me.TabPageRecognition.Controls.Add(Me.Label1)
        Me.TabPageRecognition.Controls.Add(Me.n_GlobalOCRMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.n_1stZonalMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.Label2)
        Me.TabPageRecognition.Controls.Add(Me.Label4)
        Me.TabPageRecognition.Controls.Add(Me.Label3)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerBarcode)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerOCR)
        Me.TabPageRecognition.Controls.Add(Me.Label10)
        Me.TabPageRecognition.Controls.Add(Me.Label8)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerSize)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerBytes)
        Me.TabPageRecognition.Controls.Add(Me.n_GlobalSizeMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.n_GlobalBytesMatchingLvl)
        Me.TabPageRecognition.Controls.Add(Me.chk_RecognizePerForms)
        Me.TabPageRecognition.Controls.Add(Me.chkRecognizePerPatterns)
        Me.TabPageRecognition.Controls.Add(Me.txtTemplateHeight)
        Me.TabPageRecognition.Controls.Add(Me.txtTemplateWidth)
        Me.TabPageRecognition.Name = "TabPageRecognition"
        '
        'txtMatchingBarcodeValues
        '
        resources.ApplyResources(Me.txtMatchingBarcodeValues, "txtMatchingBarcodeValues")
        Me.txtMatchingBarcodeValues.FormattingEnabled = True
        Me.txtMatchingBarcodeValues.Items.AddRange(New Object() {resources.GetString("txtMatchingBarcodeValues.Items"), resources.GetString("txtMatchingBarcodeValues.Items1"), resources.GetString("txtMatchingBarcodeValues.Items2")})
        Me.txtMatchingBarcodeValues.Name = "txtMatchingBarcodeValues"
        '
        'txtMatchingFieldValues
        '
        resources.ApplyResources(Me.txtMatchingFieldValues, "txtMatchingFieldValues")
        Me.txtMatchingFieldValues.FormattingEnabled = True
        Me.txtMatchingFieldValues.Items.AddRange(New Object() {resources.GetString("txtMatchingFieldValues.Items"), resources.GetString("txtMatchingFieldValues.Items1"), resources.GetString("txtMatchingFieldValues.Items2")})
        Me.txtMatchingFieldValues.Name = "txtMatchingFieldValues"
        '
        'n_GlobalBagsOfWordsMatchingLvl
        '
        Me.n_GlobalBagsOfWordsMatchingLvl.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_GlobalBagsOfWordsMatchingLvl, "n_GlobalBagsOfWordsMatchingLvl")
        Me.n_GlobalBagsOfWordsMatchingLvl.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.n_GlobalBagsOfWordsMatchingLvl.Name = "n_GlobalBagsOfWordsMatchingLvl"
        Me.n_GlobalBagsOfWordsMatchingLvl.Value = New Decimal(New Integer() {90, 0, 0, 0})
        '
        'chkRecognizePerBagsOfWords
        '
        resources.ApplyResources(Me.chkRecognizePerBagsOfWords, "chkRecognizePerBagsOfWords")
        Me.chkRecognizePerBagsOfWords.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerBagsOfWords.Name = "chkRecognizePerBagsOfWords"
        Me.chkRecognizePerBagsOfWords.UseVisualStyleBackColor = False
        '
        'n_GlobalSimilarityMatchingLvl
        '
        Me.n_GlobalSimilarityMatchingLvl.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_GlobalSimilarityMatchingLvl, "n_GlobalSimilarityMatchingLvl")
        Me.n_GlobalSimilarityMatchingLvl.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.n_GlobalSimilarityMatchingLvl.Name = "n_GlobalSimilarityMatchingLvl"
        Me.n_GlobalSimilarityMatchingLvl.Value = New Decimal(New Integer() {90, 0, 0, 0})
        '
        'chkRecognizePerSimilarity
        '
        resources.ApplyResources(Me.chkRecognizePerSimilarity, "chkRecognizePerSimilarity")
        Me.chkRecognizePerSimilarity.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerSimilarity.Name = "chkRecognizePerSimilarity"
        Me.chkRecognizePerSimilarity.UseVisualStyleBackColor = False
        '
        'chkRecognizePerScripting
        '
        resources.ApplyResources(Me.chkRecognizePerScripting, "chkRecognizePerScripting")
        Me.chkRecognizePerScripting.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerScripting.Name = "chkRecognizePerScripting"
        Me.chkRecognizePerScripting.UseVisualStyleBackColor = False
        '
        'cmbMatchingFieldName
        '
        resources.ApplyResources(Me.cmbMatchingFieldName, "cmbMatchingFieldName")
        Me.cmbMatchingFieldName.FormattingEnabled = True
        Me.cmbMatchingFieldName.Name = "cmbMatchingFieldName"
        '
        'Label20
        '
        resources.ApplyResources(Me.Label20, "Label20")
        Me.Label20.Name = "Label20"
        '
        'Label21
        '
        resources.ApplyResources(Me.Label21, "Label21")
        Me.Label21.Name = "Label21"
        '
        'chkRecognizePerField
        '
        resources.ApplyResources(Me.chkRecognizePerField, "chkRecognizePerField")
        Me.chkRecognizePerField.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerField.Name = "chkRecognizePerField"
        Me.chkRecognizePerField.UseVisualStyleBackColor = False
        '
        'n_ColorDistributionToleranceLevel
        '
        Me.n_ColorDistributionToleranceLevel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_ColorDistributionToleranceLevel, "n_ColorDistributionToleranceLevel")
        Me.n_ColorDistributionToleranceLevel.Name = "n_ColorDistributionToleranceLevel"
        Me.n_ColorDistributionToleranceLevel.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'cmbMatchingBarcodeName
        '
        resources.ApplyResources(Me.cmbMatchingBarcodeName, "cmbMatchingBarcodeName")
        Me.cmbMatchingBarcodeName.FormattingEnabled = True
        Me.cmbMatchingBarcodeName.Name = "cmbMatchingBarcodeName"
        Me.cmbMatchingBarcodeName.Sorted = True
        '
        'n_GlobalZonalMatchingLvl
        '
        Me.n_GlobalZonalMatchingLvl.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_GlobalZonalMatchingLvl, "n_GlobalZonalMatchingLvl")
        Me.n_GlobalZonalMatchingLvl.Name = "n_GlobalZonalMatchingLvl"
        Me.n_GlobalZonalMatchingLvl.Value = New Decimal(New Integer() {95, 0, 0, 0})
        '
        'txtTemplateKB
        '
        resources.ApplyResources(Me.txtTemplateKB, "txtTemplateKB")
        Me.txtTemplateKB.Name = "txtTemplateKB"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'Label14
        '
        resources.ApplyResources(Me.Label14, "Label14")
        Me.Label14.Name = "Label14"
        '
        'n_2ndZonalMatchingLvl
        '
        resources.ApplyResources(Me.n_2ndZonalMatchingLvl, "n_2ndZonalMatchingLvl")
        Me.n_2ndZonalMatchingLvl.Name = "n_2ndZonalMatchingLvl"
        Me.n_2ndZonalMatchingLvl.Value = New Decimal(New Integer() {80, 0, 0, 0})
        '
        'txtPageNo
        '
        Me.txtPageNo.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.txtPageNo, "txtPageNo")
        Me.txtPageNo.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.txtPageNo.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtPageNo.Name = "txtPageNo"
        Me.txtPageNo.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label17
        '
        resources.ApplyResources(Me.Label17, "Label17")
        Me.Label17.Name = "Label17"
        '
        'chkRecognizePerPageNo
        '
        resources.ApplyResources(Me.chkRecognizePerPageNo, "chkRecognizePerPageNo")
        Me.chkRecognizePerPageNo.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerPageNo.Name = "chkRecognizePerPageNo"
        Me.chkRecognizePerPageNo.UseVisualStyleBackColor = False
        '
        'Label16
        '
        resources.ApplyResources(Me.Label16, "Label16")
        Me.Label16.Name = "Label16"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Name = "Label1"
        '
        'n_GlobalOCRMatchingLvl
        '
        Me.n_GlobalOCRMatchingLvl.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_GlobalOCRMatchingLvl, "n_GlobalOCRMatchingLvl")
        Me.n_GlobalOCRMatchingLvl.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.n_GlobalOCRMatchingLvl.Name = "n_GlobalOCRMatchingLvl"
        Me.n_GlobalOCRMatchingLvl.Value = New Decimal(New Integer() {95, 0, 0, 0})
        '
        'n_1stZonalMatchingLvl
        '
        resources.ApplyResources(Me.n_1stZonalMatchingLvl, "n_1stZonalMatchingLvl")
        Me.n_1stZonalMatchingLvl.Name = "n_1stZonalMatchingLvl"
        Me.n_1stZonalMatchingLvl.Value = New Decimal(New Integer() {90, 0, 0, 0})
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Name = "Label2"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Name = "Label3"
        '
        'chkRecognizePerBarcode
        '
        resources.ApplyResources(Me.chkRecognizePerBarcode, "chkRecognizePerBarcode")
        Me.chkRecognizePerBarcode.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerBarcode.Name = "chkRecognizePerBarcode"
        Me.chkRecognizePerBarcode.UseVisualStyleBackColor = False
        '
        'chkRecognizePerOCR
        '
        resources.ApplyResources(Me.chkRecognizePerOCR, "chkRecognizePerOCR")
        Me.chkRecognizePerOCR.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerOCR.Name = "chkRecognizePerOCR"
        Me.chkRecognizePerOCR.UseVisualStyleBackColor = False
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'chkRecognizePerSize
        '
        resources.ApplyResources(Me.chkRecognizePerSize, "chkRecognizePerSize")
        Me.chkRecognizePerSize.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerSize.Name = "chkRecognizePerSize"
        Me.chkRecognizePerSize.UseVisualStyleBackColor = False
        '
        'chkRecognizePerBytes
        '
        resources.ApplyResources(Me.chkRecognizePerBytes, "chkRecognizePerBytes")
        Me.chkRecognizePerBytes.BackColor = System.Drawing.Color.Transparent
        Me.chkRecognizePerBytes.Name = "chkRecognizePerBytes"
        Me.chkRecognizePerBytes.UseVisualStyleBackColor = False
        '
        'n_GlobalSizeMatchingLvl
        '
        Me.n_GlobalSizeMatchingLvl.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_GlobalSizeMatchingLvl, "n_GlobalSizeMatchingLvl")
        Me.n_GlobalSizeMatchingLvl.Name = "n_GlobalSizeMatchingLvl"
        Me.n_GlobalSizeMatchingLvl.Value = New Decimal(New Integer() {95, 0, 0, 0})
        '
        'n_GlobalBytesMatchingLvl
        '
        Me.n_GlobalBytesMatchingLvl.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.n_GlobalBytesMatchingLvl, "n_GlobalBytesMatchingLvl")
        Me.n_GlobalBytesMatchingLvl.Name = "n_GlobalBytesMatchingLvl"
        Me.n_GlobalBytesMatchingLvl.Value = New Decimal(New Integer() {95, 0, 0, 0})
        '
        'chk_RecognizePerForms
        '
        resources.ApplyResources(Me.chk_RecognizePerForms, "chk_RecognizePerForms")
        Me.chk_RecognizePerForms.BackColor = System.Drawing.Color.Transparent
        Me.chk_RecognizePerForms.Name = "chk_RecognizePerForms"
        Me.chk_RecognizePerForms.UseVisualStyleBackColor = False
        '
        'chkRecognizePerPatterns
        '
        Me.chkRecognizePerPatterns.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.chkRecognizePerPatterns, "chkRecognizePerPatterns")
        Me.chkRecognizePerPatterns.Name = "chkRecognizePerPatterns"
        Me.chkRecognizePerPatterns.UseVisualStyleBackColor = False
        '
        'txtTemplateHeight
        '
        resources.ApplyResources(Me.txtTemplateHeight, "txtTemplateHeight")
        Me.txtTemplateHeight.Name = "txtTemplateHeight"
        '
        'txtTemplateWidth
        '
        resources.ApplyResources(Me.txtTemplateWidth, "txtTemplateWidth")
        Me.txtTemplateWidth.Name = "txtTemplateWidth"
        '
        'TabPageRecognizePatterns
        '
        resources.ApplyResources(Me.TabPageRecognizePatterns, "TabPageRecognizePatterns")
        Me.TabPageRecognizePatterns.BackColor = System.Drawing.Color.Transparent
        Me.TabPageRecognizePatterns.Controls.Add(Me.nupFingerPrintsBoldBlocksGrow)
        Me.TabPageRecognizePatterns.Controls.Add(Me.Label19)
        Me.TabPageRecognizePatterns.Controls.Add(Me.Label18)
        Me.TabPageRecognizePatterns.Controls.Add(Me.nupFingerPrintsBoldBlocksCount)
        Me.TabPageRecognizePatterns.Controls.Add(Me.lvFingerPrintBoldBlocks)
        Me.TabPageRecognizePatterns.Controls.Add(Me.btnFingerPrintsBoldBlocks)
        Me.TabPageRecognizePatterns.Controls.Add(Me.btnRecognizePatternsDetectFaces)
        Me.TabPageRecognizePatterns.Controls.Add(Me.chkRecognizePatternsCheckFaces)
        Me.TabPageRecognizePatterns.Name = "TabPageRecognizePatterns"
        '
        'nupFingerPrintsBoldBlocksGrow
        '
        resources.ApplyResources(Me.nupFingerPrintsBoldBlocksGrow, "nupFingerPrintsBoldBlocksGrow")
        Me.nupFingerPrintsBoldBlocksGrow.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.nupFingerPrintsBoldBlocksGrow.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupFingerPrintsBoldBlocksGrow.Name = "nupFingerPrintsBoldBlocksGrow"
        Me.nupFingerPrintsBoldBlocksGrow.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label19
        '
        resources.ApplyResources(Me.Label19, "Label19")
        Me.Label19.Name = "Label19"
        '
        'Label18
        '
        resources.ApplyResources(Me.Label18, "Label18")
        Me.Label18.Name = "Label18"
        '
        'nupFingerPrintsBoldBlocksCount
        '
        resources.ApplyResources(Me.nupFingerPrintsBoldBlocksCount, "nupFingerPrintsBoldBlocksCount")
        Me.nupFingerPrintsBoldBlocksCount.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nupFingerPrintsBoldBlocksCount.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupFingerPrintsBoldBlocksCount.Name = "nupFingerPrintsBoldBlocksCount"
        Me.nupFingerPrintsBoldBlocksCount.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'lvFingerPrintBoldBlocks
        '
        Me.lvFingerPrintBoldBlocks.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.FingerPrintBoldBlockName, Me.ImageFingerPrintBoldBlockCoordinates, Me.TemplateFingerPrintBoldBlockCoordinates})
        resources.ApplyResources(Me.lvFingerPrintBoldBlocks, "lvFingerPrintBoldBlocks")
        Me.lvFingerPrintBoldBlocks.Name = "lvFingerPrintBoldBlocks"
        Me.lvFingerPrintBoldBlocks.UseCompatibleStateImageBehavior = False
        Me.lvFingerPrintBoldBlocks.View = System.Windows.Forms.View.Details
        '
        'FingerPrintBoldBlockName
        '
        Me.FingerPrintBoldBlockName.Name = "FingerPrintBoldBlockName"
        resources.ApplyResources(Me.FingerPrintBoldBlockName, "FingerPrintBoldBlockName")
        '
        'ImageFingerPrintBoldBlockCoordinates
        '
        Me.ImageFingerPrintBoldBlockCoordinates.Name = "ImageFingerPrintBoldBlockCoordinates"
        resources.ApplyResources(Me.ImageFingerPrintBoldBlockCoordinates, "ImageFingerPrintBoldBlockCoordinates")
        '
        'TemplateFingerPrintBoldBlockCoordinates
        '
        Me.TemplateFingerPrintBoldBlockCoordinates.Name = "TemplateFingerPrintBoldBlockCoordinates"
        resources.ApplyResources(Me.TemplateFingerPrintBoldBlockCoordinates, "TemplateFingerPrintBoldBlockCoordinates")
        '
        'btnFingerPrintsBoldBlocks
        '
        resources.ApplyResources(Me.btnFingerPrintsBoldBlocks, "btnFingerPrintsBoldBlocks")
        Me.btnFingerPrintsBoldBlocks.Name = "btnFingerPrintsBoldBlocks"
        Me.btnFingerPrintsBoldBlocks.UseVisualStyleBackColor = True
        '
        'btnRecognizePatternsDetectFaces
        '
        resources.ApplyResources(Me.btnRecognizePatternsDetectFaces, "btnRecognizePatternsDetectFaces")
        Me.btnRecognizePatternsDetectFaces.Name = "btnRecognizePatternsDetectFaces"
        Me.btnRecognizePatternsDetectFaces.UseVisualStyleBackColor = True
        '
        'chkRecognizePatternsCheckFaces
        '
        resources.ApplyResources(Me.chkRecognizePatternsCheckFaces, "chkRecognizePatternsCheckFaces")
        Me.chkRecognizePatternsCheckFaces.Name = "chkRecognizePatternsCheckFaces"
        Me.chkRecognizePatternsCheckFaces.UseVisualStyleBackColor = True
        '
        'TabPageRecognizeScript
        '
        resources.ApplyResources(Me.TabPageRecognizeScript, "TabPageRecognizeScript")
        Me.TabPageRecognizeScript.Controls.Add(Me.PanelScript)
        Me.TabPageRecognizeScript.Controls.Add(Me.ToolStrip3)
        Me.TabPageRecognizeScript.Name = "TabPageRecognizeScript"
        Me.TabPageRecognizeScript.UseVisualStyleBackColor = True
        '
        'PanelScript
        '
        resources.ApplyResources(Me.PanelScript, "PanelScript")
        Me.PanelScript.Controls.Add(Me.rtRecognizePerScripting)
        Me.PanelScript.Name = "PanelScript"
        '
        'rtRecognizePerScripting
        '
        resources.ApplyResources(Me.rtRecognizePerScripting, "rtRecognizePerScripting")
        Me.rtRecognizePerScripting.Name = "rtRecognizePerScripting"
        '
        'ToolStrip3
        '
        Me.ToolStrip3.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRecognizePerScriptingBase, Me.btnRecognizePerScriptingC, Me.btnRecognizePerScriptingDll, Me.ToolStripSeparator14, Me.btnRecognizePerScriptingTestTemplate, Me.btnRecognizePerScriptingTestImage})
        resources.ApplyResources(Me.ToolStrip3, "ToolStrip3")
        Me.ToolStrip3.Name = "ToolStrip3"
        '
        'btnRecognizePerScriptingBase
        '
        Me.btnRecognizePerScriptingBase.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRecognizePerScriptingBase, "btnRecognizePerScriptingBase")
        Me.btnRecognizePerScriptingBase.Name = "btnRecognizePerScriptingBase"
        '
        'btnRecognizePerScriptingC
        '
        Me.btnRecognizePerScriptingC.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRecognizePerScriptingC, "btnRecognizePerScriptingC")
        Me.btnRecognizePerScriptingC.Name = "btnRecognizePerScriptingC"
        '
        'btnRecognizePerScriptingDll
        '
        Me.btnRecognizePerScriptingDll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRecognizePerScriptingDll, "btnRecognizePerScriptingDll")
        Me.btnRecognizePerScriptingDll.Name = "btnRecognizePerScriptingDll"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        resources.ApplyResources(Me.ToolStripSeparator14, "ToolStripSeparator14")
        '
        'btnRecognizePerScriptingTestTemplate
        '
        Me.btnRecognizePerScriptingTestTemplate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRecognizePerScriptingTestTemplate, "btnRecognizePerScriptingTestTemplate")
        Me.btnRecognizePerScriptingTestTemplate.Name = "btnRecognizePerScriptingTestTemplate"
        '
        'btnRecognizePerScriptingTestImage
        '
        Me.btnRecognizePerScriptingTestImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRecognizePerScriptingTestImage, "btnRecognizePerScriptingTestImage")
        Me.btnRecognizePerScriptingTestImage.Name = "btnRecognizePerScriptingTestImage"
        '
        'TabPageRecognizeTextSimilarity
        '
        Me.TabPageRecognizeTextSimilarity.Controls.Add(Me.rtTextSimilarityBase)
        Me.TabPageRecognizeTextSimilarity.Controls.Add(Me.PanelSimilarityText)
        Me.TabPageRecognizeTextSimilarity.Controls.Add(Me.ToolStripTextSimilarityExtract)
        Me.TabPageRecognizeTextSimilarity.Controls.Add(Me.ToolStripTextSimilarity)
        resources.ApplyResources(Me.TabPageRecognizeTextSimilarity, "TabPageRecognizeTextSimilarity")
        Me.TabPageRecognizeTextSimilarity.Name = "TabPageRecognizeTextSimilarity"
        Me.TabPageRecognizeTextSimilarity.UseVisualStyleBackColor = True
        '
        'rtTextSimilarityBase
        '
        resources.ApplyResources(Me.rtTextSimilarityBase, "rtTextSimilarityBase")
        Me.rtTextSimilarityBase.Name = "rtTextSimilarityBase"
        '
        'PanelSimilarityText
        '
        resources.ApplyResources(Me.PanelSimilarityText, "PanelSimilarityText")
        Me.PanelSimilarityText.Name = "PanelSimilarityText"
        '
        'ToolStripTextSimilarityExtract
        '
        Me.ToolStripTextSimilarityExtract.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStripTextSimilarityExtract.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmbTestSimilarityExtractMode, Me.cmbTestSimilarityExtractLang})
        resources.ApplyResources(Me.ToolStripTextSimilarityExtract, "ToolStripTextSimilarityExtract")
        Me.ToolStripTextSimilarityExtract.Name = "ToolStripTextSimilarityExtract"
        '
        'cmbTestSimilarityExtractMode
        '
        Me.cmbTestSimilarityExtractMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbTestSimilarityExtractMode, "cmbTestSimilarityExtractMode")
        Me.cmbTestSimilarityExtractMode.Items.AddRange(New Object() {resources.GetString("cmbTestSimilarityExtractMode.Items"), resources.GetString("cmbTestSimilarityExtractMode.Items1"), resources.GetString("cmbTestSimilarityExtractMode.Items2"), resources.GetString("cmbTestSimilarityExtractMode.Items3"), resources.GetString("cmbTestSimilarityExtractMode.Items4"), resources.GetString("cmbTestSimilarityExtractMode.Items5"), resources.GetString("cmbTestSimilarityExtractMode.Items6"), resources.GetString("cmbTestSimilarityExtractMode.Items7"), resources.GetString("cmbTestSimilarityExtractMode.Items8"), resources.GetString("cmbTestSimilarityExtractMode.Items9"), resources.GetString("cmbTestSimilarityExtractMode.Items10"), resources.GetString("cmbTestSimilarityExtractMode.Items11"), resources.GetString("cmbTestSimilarityExtractMode.Items12"), resources.GetString("cmbTestSimilarityExtractMode.Items13"), resources.GetString("cmbTestSimilarityExtractMode.Items14"), resources.GetString("cmbTestSimilarityExtractMode.Items15"), resources.GetString("cmbTestSimilarityExtractMode.Items16"), resources.GetString("cmbTestSimilarityExtractMode.Items17"), resources.GetString("cmbTestSimilarityExtractMode.Items18")})
        Me.cmbTestSimilarityExtractMode.Name = "cmbTestSimilarityExtractMode"
        '
        'cmbTestSimilarityExtractLang
        '
        Me.cmbTestSimilarityExtractLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbTestSimilarityExtractLang, "cmbTestSimilarityExtractLang")
        Me.cmbTestSimilarityExtractLang.Name = "cmbTestSimilarityExtractLang"
        '
        'ToolStripTextSimilarity
        '
        Me.ToolStripTextSimilarity.CanOverflow = False
        Me.ToolStripTextSimilarity.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStripTextSimilarity.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnTextSimilarityClear, Me.btnTextSimilarityGetFromTemplate, Me.btnTextSimilarityGetFromTest, Me.ToolStripSeparator11, Me.btnTestSimilarityTestTemplate, Me.btnTestSimilarityTestTest})
        resources.ApplyResources(Me.ToolStripTextSimilarity, "ToolStripTextSimilarity")
        Me.ToolStripTextSimilarity.Name = "ToolStripTextSimilarity"
        '
        'btnTextSimilarityClear
        '
        Me.btnTextSimilarityClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTextSimilarityClear, "btnTextSimilarityClear")
        Me.btnTextSimilarityClear.Name = "btnTextSimilarityClear"
        '
        'btnTextSimilarityGetFromTemplate
        '
        Me.btnTextSimilarityGetFromTemplate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTextSimilarityGetFromTemplate, "btnTextSimilarityGetFromTemplate")
        Me.btnTextSimilarityGetFromTemplate.Name = "btnTextSimilarityGetFromTemplate"
        '
        'btnTextSimilarityGetFromTest
        '
        Me.btnTextSimilarityGetFromTest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTextSimilarityGetFromTest, "btnTextSimilarityGetFromTest")
        Me.btnTextSimilarityGetFromTest.Name = "btnTextSimilarityGetFromTest"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        resources.ApplyResources(Me.ToolStripSeparator11, "ToolStripSeparator11")
        '
        'btnTestSimilarityTestTemplate
        '
        Me.btnTestSimilarityTestTemplate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestSimilarityTestTemplate, "btnTestSimilarityTestTemplate")
        Me.btnTestSimilarityTestTemplate.Name = "btnTestSimilarityTestTemplate"
        '
        'btnTestSimilarityTestTest
        '
        Me.btnTestSimilarityTestTest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestSimilarityTestTest, "btnTestSimilarityTestTest")
        Me.btnTestSimilarityTestTest.Name = "btnTestSimilarityTestTest"
        '
        'TabPageRecognizeBagsOfWords
        '
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.rtBagsOfWords3)
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.TextBox3)
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.rtBagsOfWords2)
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.TextBox2)
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.rtBagsOfWords1)
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.TextBox1)
        Me.TabPageRecognizeBagsOfWords.Controls.Add(Me.Panel1)
        resources.ApplyResources(Me.TabPageRecognizeBagsOfWords, "TabPageRecognizeBagsOfWords")
        Me.TabPageRecognizeBagsOfWords.Name = "TabPageRecognizeBagsOfWords"
        Me.TabPageRecognizeBagsOfWords.UseVisualStyleBackColor = True
        '
        'rtBagsOfWords3
        '
        resources.ApplyResources(Me.rtBagsOfWords3, "rtBagsOfWords3")
        Me.rtBagsOfWords3.Name = "rtBagsOfWords3"
        '
        'TextBox3
        '
        Me.TextBox3.BackColor = System.Drawing.Color.Honeydew
        resources.ApplyResources(Me.TextBox3, "TextBox3")
        Me.TextBox3.Name = "TextBox3"
        '
        'rtBagsOfWords2
        '
        resources.ApplyResources(Me.rtBagsOfWords2, "rtBagsOfWords2")
        Me.rtBagsOfWords2.Name = "rtBagsOfWords2"
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.Honeydew
        resources.ApplyResources(Me.TextBox2, "TextBox2")
        Me.TextBox2.Name = "TextBox2"
        '
        'rtBagsOfWords1
        '
        resources.ApplyResources(Me.rtBagsOfWords1, "rtBagsOfWords1")
        Me.rtBagsOfWords1.Name = "rtBagsOfWords1"
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.Honeydew
        resources.ApplyResources(Me.TextBox1, "TextBox1")
        Me.TextBox1.Name = "TextBox1"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.cmbBagsOfWordsExtractionLanguage)
        Me.Panel1.Controls.Add(Me.cmbBagsOfWordsExtractionConfig)
        Me.Panel1.Controls.Add(Me.ToolStrip1)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsCriteriaParam3)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsCriteriaParam2)
        Me.Panel1.Controls.Add(Me.cmbBagsOfWordsCriteria3)
        Me.Panel1.Controls.Add(Me.cmbBagsOfWordsCriteria2)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsCriteriaParam1)
        Me.Panel1.Controls.Add(Me.cmbBagsOfWordsCriteria1)
        Me.Panel1.Controls.Add(Me.Label31)
        Me.Panel1.Controls.Add(Me.Label30)
        Me.Panel1.Controls.Add(Me.Label29)
        Me.Panel1.Controls.Add(Me.Label32)
        Me.Panel1.Controls.Add(Me.Label28)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsErr2)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsValue1)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsValue2)
        Me.Panel1.Controls.Add(Me.Label27)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsValue3)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsErr3)
        Me.Panel1.Controls.Add(Me.nupBagsOfWordsErr1)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'cmbBagsOfWordsExtractionLanguage
        '
        Me.cmbBagsOfWordsExtractionLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbBagsOfWordsExtractionLanguage, "cmbBagsOfWordsExtractionLanguage")
        Me.cmbBagsOfWordsExtractionLanguage.FormattingEnabled = True
        Me.cmbBagsOfWordsExtractionLanguage.Name = "cmbBagsOfWordsExtractionLanguage"
        '
        'cmbBagsOfWordsExtractionConfig
        '
        Me.cmbBagsOfWordsExtractionConfig.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbBagsOfWordsExtractionConfig, "cmbBagsOfWordsExtractionConfig")
        Me.cmbBagsOfWordsExtractionConfig.FormattingEnabled = True
        Me.cmbBagsOfWordsExtractionConfig.Name = "cmbBagsOfWordsExtractionConfig"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnBagsOfWordsClear, Me.ToolStripSeparator13, Me.btnBagsOfWordsTestOnTemplate, Me.btnBagsOfWordsTestOnTestImage})
        resources.ApplyResources(Me.ToolStrip1, "ToolStrip1")
        Me.ToolStrip1.Name = "ToolStrip1"
        '
        'btnBagsOfWordsClear
        '
        Me.btnBagsOfWordsClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnBagsOfWordsClear, "btnBagsOfWordsClear")
        Me.btnBagsOfWordsClear.Name = "btnBagsOfWordsClear"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        resources.ApplyResources(Me.ToolStripSeparator13, "ToolStripSeparator13")
        '
        'btnBagsOfWordsTestOnTemplate
        '
        Me.btnBagsOfWordsTestOnTemplate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnBagsOfWordsTestOnTemplate, "btnBagsOfWordsTestOnTemplate")
        Me.btnBagsOfWordsTestOnTemplate.Name = "btnBagsOfWordsTestOnTemplate"
        '
        'btnBagsOfWordsTestOnTestImage
        '
        Me.btnBagsOfWordsTestOnTestImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnBagsOfWordsTestOnTestImage, "btnBagsOfWordsTestOnTestImage")
        Me.btnBagsOfWordsTestOnTestImage.Name = "btnBagsOfWordsTestOnTestImage"
        '
        'nupBagsOfWordsCriteriaParam3
        '
        Me.nupBagsOfWordsCriteriaParam3.BackColor = System.Drawing.Color.LightGoldenrodYellow
        resources.ApplyResources(Me.nupBagsOfWordsCriteriaParam3, "nupBagsOfWordsCriteriaParam3")
        Me.nupBagsOfWordsCriteriaParam3.ForeColor = System.Drawing.Color.DimGray
        Me.nupBagsOfWordsCriteriaParam3.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupBagsOfWordsCriteriaParam3.Name = "nupBagsOfWordsCriteriaParam3"
        '
        'nupBagsOfWordsCriteriaParam2
        '
        Me.nupBagsOfWordsCriteriaParam2.BackColor = System.Drawing.Color.LightGoldenrodYellow
        resources.ApplyResources(Me.nupBagsOfWordsCriteriaParam2, "nupBagsOfWordsCriteriaParam2")
        Me.nupBagsOfWordsCriteriaParam2.ForeColor = System.Drawing.Color.DimGray
        Me.nupBagsOfWordsCriteriaParam2.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupBagsOfWordsCriteriaParam2.Name = "nupBagsOfWordsCriteriaParam2"
        '
        'cmbBagsOfWordsCriteria3
        '
        Me.cmbBagsOfWordsCriteria3.BackColor = System.Drawing.SystemColors.Info
        Me.cmbBagsOfWordsCriteria3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbBagsOfWordsCriteria3, "cmbBagsOfWordsCriteria3")
        Me.cmbBagsOfWordsCriteria3.FormattingEnabled = True
        Me.cmbBagsOfWordsCriteria3.Items.AddRange(New Object() {resources.GetString("cmbBagsOfWordsCriteria3.Items"), resources.GetString("cmbBagsOfWordsCriteria3.Items1"), resources.GetString("cmbBagsOfWordsCriteria3.Items2"), resources.GetString("cmbBagsOfWordsCriteria3.Items3"), resources.GetString("cmbBagsOfWordsCriteria3.Items4"), resources.GetString("cmbBagsOfWordsCriteria3.Items5"), resources.GetString("cmbBagsOfWordsCriteria3.Items6")})
        Me.cmbBagsOfWordsCriteria3.Name = "cmbBagsOfWordsCriteria3"
        '
        'cmbBagsOfWordsCriteria2
        '
        Me.cmbBagsOfWordsCriteria2.BackColor = System.Drawing.SystemColors.Info
        Me.cmbBagsOfWordsCriteria2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbBagsOfWordsCriteria2, "cmbBagsOfWordsCriteria2")
        Me.cmbBagsOfWordsCriteria2.FormattingEnabled = True
        Me.cmbBagsOfWordsCriteria2.Items.AddRange(New Object() {resources.GetString("cmbBagsOfWordsCriteria2.Items"), resources.GetString("cmbBagsOfWordsCriteria2.Items1"), resources.GetString("cmbBagsOfWordsCriteria2.Items2"), resources.GetString("cmbBagsOfWordsCriteria2.Items3"), resources.GetString("cmbBagsOfWordsCriteria2.Items4"), resources.GetString("cmbBagsOfWordsCriteria2.Items5"), resources.GetString("cmbBagsOfWordsCriteria2.Items6")})
        Me.cmbBagsOfWordsCriteria2.Name = "cmbBagsOfWordsCriteria2"
        '
        'nupBagsOfWordsCriteriaParam1
        '
        Me.nupBagsOfWordsCriteriaParam1.BackColor = System.Drawing.Color.LightGoldenrodYellow
        resources.ApplyResources(Me.nupBagsOfWordsCriteriaParam1, "nupBagsOfWordsCriteriaParam1")
        Me.nupBagsOfWordsCriteriaParam1.ForeColor = System.Drawing.Color.DimGray
        Me.nupBagsOfWordsCriteriaParam1.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupBagsOfWordsCriteriaParam1.Name = "nupBagsOfWordsCriteriaParam1"
        '
        'cmbBagsOfWordsCriteria1
        '
        Me.cmbBagsOfWordsCriteria1.BackColor = System.Drawing.SystemColors.Info
        Me.cmbBagsOfWordsCriteria1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbBagsOfWordsCriteria1, "cmbBagsOfWordsCriteria1")
        Me.cmbBagsOfWordsCriteria1.FormattingEnabled = True
        Me.cmbBagsOfWordsCriteria1.Items.AddRange(New Object() {resources.GetString("cmbBagsOfWordsCriteria1.Items"), resources.GetString("cmbBagsOfWordsCriteria1.Items1"), resources.GetString("cmbBagsOfWordsCriteria1.Items2"), resources.GetString("cmbBagsOfWordsCriteria1.Items3"), resources.GetString("cmbBagsOfWordsCriteria1.Items4"), resources.GetString("cmbBagsOfWordsCriteria1.Items5"), resources.GetString("cmbBagsOfWordsCriteria1.Items6")})
        Me.cmbBagsOfWordsCriteria1.Name = "cmbBagsOfWordsCriteria1"
        '
        'Label31
        '
        resources.ApplyResources(Me.Label31, "Label31")
        Me.Label31.Name = "Label31"
        '
        'Label30
        '
        resources.ApplyResources(Me.Label30, "Label30")
        Me.Label30.Name = "Label30"
        '
        'Label29
        '
        resources.ApplyResources(Me.Label29, "Label29")
        Me.Label29.Name = "Label29"
        '
        'Label32
        '
        resources.ApplyResources(Me.Label32, "Label32")
        Me.Label32.Name = "Label32"
        '
        'Label28
        '
        resources.ApplyResources(Me.Label28, "Label28")
        Me.Label28.Name = "Label28"
        '
        'nupBagsOfWordsErr2
        '
        Me.nupBagsOfWordsErr2.BackColor = System.Drawing.Color.LightPink
        resources.ApplyResources(Me.nupBagsOfWordsErr2, "nupBagsOfWordsErr2")
        Me.nupBagsOfWordsErr2.ForeColor = System.Drawing.Color.White
        Me.nupBagsOfWordsErr2.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nupBagsOfWordsErr2.Name = "nupBagsOfWordsErr2"
        '
        'nupBagsOfWordsValue1
        '
        Me.nupBagsOfWordsValue1.BackColor = System.Drawing.Color.LightGreen
        resources.ApplyResources(Me.nupBagsOfWordsValue1, "nupBagsOfWordsValue1")
        Me.nupBagsOfWordsValue1.ForeColor = System.Drawing.Color.White
        Me.nupBagsOfWordsValue1.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.nupBagsOfWordsValue1.Name = "nupBagsOfWordsValue1"
        Me.nupBagsOfWordsValue1.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'nupBagsOfWordsValue2
        '
        Me.nupBagsOfWordsValue2.BackColor = System.Drawing.Color.LightGreen
        resources.ApplyResources(Me.nupBagsOfWordsValue2, "nupBagsOfWordsValue2")
        Me.nupBagsOfWordsValue2.ForeColor = System.Drawing.Color.White
        Me.nupBagsOfWordsValue2.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.nupBagsOfWordsValue2.Name = "nupBagsOfWordsValue2"
        Me.nupBagsOfWordsValue2.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'Label27
        '
        resources.ApplyResources(Me.Label27, "Label27")
        Me.Label27.Name = "Label27"
        '
        'nupBagsOfWordsValue3
        '
        Me.nupBagsOfWordsValue3.BackColor = System.Drawing.Color.LightGreen
        resources.ApplyResources(Me.nupBagsOfWordsValue3, "nupBagsOfWordsValue3")
        Me.nupBagsOfWordsValue3.ForeColor = System.Drawing.Color.White
        Me.nupBagsOfWordsValue3.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.nupBagsOfWordsValue3.Name = "nupBagsOfWordsValue3"
        Me.nupBagsOfWordsValue3.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'nupBagsOfWordsErr3
        '
        Me.nupBagsOfWordsErr3.BackColor = System.Drawing.Color.LightPink
        resources.ApplyResources(Me.nupBagsOfWordsErr3, "nupBagsOfWordsErr3")
        Me.nupBagsOfWordsErr3.ForeColor = System.Drawing.Color.White
        Me.nupBagsOfWordsErr3.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nupBagsOfWordsErr3.Name = "nupBagsOfWordsErr3"
        '
        'nupBagsOfWordsErr1
        '
        Me.nupBagsOfWordsErr1.BackColor = System.Drawing.Color.LightPink
        resources.ApplyResources(Me.nupBagsOfWordsErr1, "nupBagsOfWordsErr1")
        Me.nupBagsOfWordsErr1.ForeColor = System.Drawing.Color.White
        Me.nupBagsOfWordsErr1.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nupBagsOfWordsErr1.Name = "nupBagsOfWordsErr1"
        '
        'TabPageExtraction
        '
        resources.ApplyResources(Me.TabPageExtraction, "TabPageExtraction")
        Me.TabPageExtraction.BackColor = System.Drawing.SystemColors.Control
        Me.TabPageExtraction.Controls.Add(Me.PanelFieldExtractPick)
        Me.TabPageExtraction.Controls.Add(Me.gbOCR)
        Me.TabPageExtraction.Controls.Add(Me.PanelFieldExtractConfig)
        Me.TabPageExtraction.Name = "TabPageExtraction"
        '
        'PanelFieldExtractPick
        '
        Me.PanelFieldExtractPick.BackColor = System.Drawing.Color.Transparent
        Me.PanelFieldExtractPick.Controls.Add(Me.Button1)
        Me.PanelFieldExtractPick.Controls.Add(Me.lblFieldCapture)
        Me.PanelFieldExtractPick.Controls.Add(Me.cmbFieldList)
        Me.PanelFieldExtractPick.Controls.Add(Me.cmbTesseractLanguage)
        Me.PanelFieldExtractPick.Controls.Add(Me.cmbTesseractPageMode)
        resources.ApplyResources(Me.PanelFieldExtractPick, "PanelFieldExtractPick")
        Me.PanelFieldExtractPick.Name = "PanelFieldExtractPick"
        '
        'Button1
        '
        resources.ApplyResources(Me.Button1, "Button1")
        Me.Button1.Name = "Button1"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'lblFieldCapture
        '
        resources.ApplyResources(Me.lblFieldCapture, "lblFieldCapture")
        Me.lblFieldCapture.Name = "lblFieldCapture"
        Me.lblFieldCapture.UseVisualStyleBackColor = False
        '
        'cmbFieldList
        '
        Me.cmbFieldList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbFieldList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbFieldList, "cmbFieldList")
        Me.cmbFieldList.FormattingEnabled = True
        Me.cmbFieldList.Name = "cmbFieldList"
        Me.cmbFieldList.Sorted = True
        '
        'cmbTesseractLanguage
        '
        Me.cmbTesseractLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbTesseractLanguage, "cmbTesseractLanguage")
        Me.cmbTesseractLanguage.FormattingEnabled = True
        Me.cmbTesseractLanguage.Name = "cmbTesseractLanguage"
        '
        'cmbTesseractPageMode
        '
        Me.cmbTesseractPageMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbTesseractPageMode, "cmbTesseractPageMode")
        Me.cmbTesseractPageMode.FormattingEnabled = True
        Me.cmbTesseractPageMode.Name = "cmbTesseractPageMode"
        '
        'gbOCR
        '
        Me.gbOCR.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.gbOCR, "gbOCR")
        Me.gbOCR.Controls.Add(Me.Panel2)
        Me.gbOCR.Controls.Add(Me.ToolStrip5)
        Me.gbOCR.Name = "gbOCR"
        Me.gbOCR.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.tabOCR)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'tabOCR
        '
        Me.tabOCR.Controls.Add(Me.tabOCRCleanUp)
        Me.tabOCR.Controls.Add(Me.TabOCRImageEnhance)
        Me.tabOCR.Controls.Add(Me.TabOCRScripting)
        Me.tabOCR.Controls.Add(Me.tabOCRGeneral)
        resources.ApplyResources(Me.tabOCR, "tabOCR")
        Me.tabOCR.Name = "tabOCR"
        Me.tabOCR.SelectedIndex = 0
        '
        'tabOCRCleanUp
        '
        Me.tabOCRCleanUp.Controls.Add(Me.PanelCleanUpRuleList)
        Me.tabOCRCleanUp.Controls.Add(Me.PanelCleanUpRuleEdit)
        resources.ApplyResources(Me.tabOCRCleanUp, "tabOCRCleanUp")
        Me.tabOCRCleanUp.Name = "tabOCRCleanUp"
        Me.tabOCRCleanUp.UseVisualStyleBackColor = True
        '
        'PanelCleanUpRuleList
        '
        Me.PanelCleanUpRuleList.Controls.Add(Me.tsFieldOCRCleanUp)
        Me.PanelCleanUpRuleList.Controls.Add(Me.rtFieldOCRCleanUp)
        Me.PanelCleanUpRuleList.Controls.Add(Me.PanelCleanUpRuleListToolbar)
        Me.PanelCleanUpRuleList.Controls.Add(Me.lvFieldOCRCleanUp)
        resources.ApplyResources(Me.PanelCleanUpRuleList, "PanelCleanUpRuleList")
        Me.PanelCleanUpRuleList.Name = "PanelCleanUpRuleList"
        '
        'tsFieldOCRCleanUp
        '
        resources.ApplyResources(Me.tsFieldOCRCleanUp, "tsFieldOCRCleanUp")
        Me.tsFieldOCRCleanUp.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsFieldOCRCleanUp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnFieldOCRCleanUpEditAsText, Me.ToolStripSeparator9, Me.btnFieldOCRCleanUpCopy, Me.btnFieldOCRCleanUpPaste, Me.btnFieldOCRCleanUpInsert, Me.btnFieldOCRCleanUpRuleDelete, Me.ToolStripSeparator12, Me.btnFieldOCRTestAll, Me.btnFieldOCRTestToHere, Me.btnFieldOCRTestSelected, Me.btnFieldOCRTestTarget})
        Me.tsFieldOCRCleanUp.Name = "tsFieldOCRCleanUp"
        '
        'btnFieldOCRCleanUpEditAsText
        '
        Me.btnFieldOCRCleanUpEditAsText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFieldOCRCleanUpEditAsText.Image = Global.DraviVo.My.Resources.Resources.Boton_editar_página
        resources.ApplyResources(Me.btnFieldOCRCleanUpEditAsText, "btnFieldOCRCleanUpEditAsText")
        Me.btnFieldOCRCleanUpEditAsText.Name = "btnFieldOCRCleanUpEditAsText"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        resources.ApplyResources(Me.ToolStripSeparator9, "ToolStripSeparator9")
        '
        'btnFieldOCRCleanUpCopy
        '
        resources.ApplyResources(Me.btnFieldOCRCleanUpCopy, "btnFieldOCRCleanUpCopy")
        Me.btnFieldOCRCleanUpCopy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFieldOCRCleanUpCopy.Name = "btnFieldOCRCleanUpCopy"
        '
        'btnFieldOCRCleanUpPaste
        '
        Me.btnFieldOCRCleanUpPaste.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRCleanUpPaste, "btnFieldOCRCleanUpPaste")
        Me.btnFieldOCRCleanUpPaste.Name = "btnFieldOCRCleanUpPaste"
        '
        'btnFieldOCRCleanUpInsert
        '
        Me.btnFieldOCRCleanUpInsert.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFieldOCRCleanUpInsert.Image = Global.DraviVo.My.Resources.Resources.btnMerge
        resources.ApplyResources(Me.btnFieldOCRCleanUpInsert, "btnFieldOCRCleanUpInsert")
        Me.btnFieldOCRCleanUpInsert.Name = "btnFieldOCRCleanUpInsert"
        '
        'btnFieldOCRCleanUpRuleDelete
        '
        Me.btnFieldOCRCleanUpRuleDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFieldOCRCleanUpRuleDelete.Image = Global.DraviVo.My.Resources.Resources.Boton_eliminar_lote
        resources.ApplyResources(Me.btnFieldOCRCleanUpRuleDelete, "btnFieldOCRCleanUpRuleDelete")
        Me.btnFieldOCRCleanUpRuleDelete.Name = "btnFieldOCRCleanUpRuleDelete"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        resources.ApplyResources(Me.ToolStripSeparator12, "ToolStripSeparator12")
        '
        'btnFieldOCRTestAll
        '
        Me.btnFieldOCRTestAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRTestAll, "btnFieldOCRTestAll")
        Me.btnFieldOCRTestAll.Name = "btnFieldOCRTestAll"
        '
        'btnFieldOCRTestToHere
        '
        Me.btnFieldOCRTestToHere.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRTestToHere, "btnFieldOCRTestToHere")
        Me.btnFieldOCRTestToHere.Name = "btnFieldOCRTestToHere"
        '
        'btnFieldOCRTestSelected
        '
        Me.btnFieldOCRTestSelected.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRTestSelected, "btnFieldOCRTestSelected")
        Me.btnFieldOCRTestSelected.Name = "btnFieldOCRTestSelected"
        '
        'btnFieldOCRTestTarget
        '
        Me.btnFieldOCRTestTarget.Name = "btnFieldOCRTestTarget"
        resources.ApplyResources(Me.btnFieldOCRTestTarget, "btnFieldOCRTestTarget")
        '
        'rtFieldOCRCleanUp
        '
        resources.ApplyResources(Me.rtFieldOCRCleanUp, "rtFieldOCRCleanUp")
        Me.rtFieldOCRCleanUp.Name = "rtFieldOCRCleanUp"
        '
        'PanelCleanUpRuleListToolbar
        '
        resources.ApplyResources(Me.PanelCleanUpRuleListToolbar, "PanelCleanUpRuleListToolbar")
        Me.PanelCleanUpRuleListToolbar.BackColor = System.Drawing.Color.RosyBrown
        Me.PanelCleanUpRuleListToolbar.Name = "PanelCleanUpRuleListToolbar"
        '
        'lvFieldOCRCleanUp
        '
        Me.lvFieldOCRCleanUp.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lvFieldOCRCleanUp.FullRowSelect = True
        Me.lvFieldOCRCleanUp.GridLines = True
        Me.lvFieldOCRCleanUp.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        resources.ApplyResources(Me.lvFieldOCRCleanUp, "lvFieldOCRCleanUp")
        Me.lvFieldOCRCleanUp.Name = "lvFieldOCRCleanUp"
        Me.lvFieldOCRCleanUp.UseCompatibleStateImageBehavior = False
        Me.lvFieldOCRCleanUp.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        resources.ApplyResources(Me.ColumnHeader1, "ColumnHeader1")
        '
        'PanelCleanUpRuleEdit
        '
        Me.PanelCleanUpRuleEdit.Controls.Add(Me.ts_RuleEditCreate)
        Me.PanelCleanUpRuleEdit.Controls.Add(Me.ts_RuleEditNavigate)
        Me.PanelCleanUpRuleEdit.Controls.Add(Me.rtRuleDefinition)
        Me.PanelCleanUpRuleEdit.Controls.Add(Me.cmbFieldOCRCleanUpRule)
        resources.ApplyResources(Me.PanelCleanUpRuleEdit, "PanelCleanUpRuleEdit")
        Me.PanelCleanUpRuleEdit.Name = "PanelCleanUpRuleEdit"
        '
        'ts_RuleEditCreate
        '
        resources.ApplyResources(Me.ts_RuleEditCreate, "ts_RuleEditCreate")
        Me.ts_RuleEditCreate.ImageScalingSize = New System.Drawing.Size(28, 28)
        Me.ts_RuleEditCreate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRuleInsert2, Me.btnRuleReplace})
        Me.ts_RuleEditCreate.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.ts_RuleEditCreate.Name = "ts_RuleEditCreate"
        '
        'btnRuleInsert2
        '
        resources.ApplyResources(Me.btnRuleInsert2, "btnRuleInsert2")
        Me.btnRuleInsert2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnRuleInsert2.Name = "btnRuleInsert2"
        '
        'btnRuleReplace
        '
        resources.ApplyResources(Me.btnRuleReplace, "btnRuleReplace")
        Me.btnRuleReplace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRuleReplace.Image = Global.DraviVo.My.Resources.Resources.Boton_editar_página
        Me.btnRuleReplace.Name = "btnRuleReplace"
        '
        'ts_RuleEditNavigate
        '
        resources.ApplyResources(Me.ts_RuleEditNavigate, "ts_RuleEditNavigate")
        Me.ts_RuleEditNavigate.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ts_RuleEditNavigate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRuleFirst, Me.btnRulePrev, Me.lblRuleNo, Me.btnRuleNext, Me.btnRuleLast, Me.ToolStripSeparator18, Me.btnRuleUp, Me.btnRuleDown, Me.ToolStripSeparator20, Me.btnRuleDelete, Me.ToolStripSeparator19, Me.btnRulePlay})
        Me.ts_RuleEditNavigate.Name = "ts_RuleEditNavigate"
        '
        'btnRuleFirst
        '
        Me.btnRuleFirst.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleFirst, "btnRuleFirst")
        Me.btnRuleFirst.Name = "btnRuleFirst"
        '
        'btnRulePrev
        '
        Me.btnRulePrev.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRulePrev, "btnRulePrev")
        Me.btnRulePrev.Name = "btnRulePrev"
        '
        'lblRuleNo
        '
        Me.lblRuleNo.Name = "lblRuleNo"
        resources.ApplyResources(Me.lblRuleNo, "lblRuleNo")
        '
        'btnRuleNext
        '
        Me.btnRuleNext.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleNext, "btnRuleNext")
        Me.btnRuleNext.Name = "btnRuleNext"
        '
        'btnRuleLast
        '
        Me.btnRuleLast.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleLast, "btnRuleLast")
        Me.btnRuleLast.Name = "btnRuleLast"
        '
        'ToolStripSeparator18
        '
        Me.ToolStripSeparator18.Name = "ToolStripSeparator18"
        resources.ApplyResources(Me.ToolStripSeparator18, "ToolStripSeparator18")
        '
        'btnRuleUp
        '
        Me.btnRuleUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleUp, "btnRuleUp")
        Me.btnRuleUp.Name = "btnRuleUp"
        '
        'btnRuleDown
        '
        Me.btnRuleDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleDown, "btnRuleDown")
        Me.btnRuleDown.Name = "btnRuleDown"
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        resources.ApplyResources(Me.ToolStripSeparator20, "ToolStripSeparator20")
        '
        'btnRuleDelete
        '
        Me.btnRuleDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleDelete, "btnRuleDelete")
        Me.btnRuleDelete.Name = "btnRuleDelete"
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        resources.ApplyResources(Me.ToolStripSeparator19, "ToolStripSeparator19")
        '
        'btnRulePlay
        '
        Me.btnRulePlay.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRulePlay, "btnRulePlay")
        Me.btnRulePlay.Name = "btnRulePlay"
        '
        'rtRuleDefinition
        '
        Me.rtRuleDefinition.BackColor = System.Drawing.Color.LightYellow
        resources.ApplyResources(Me.rtRuleDefinition, "rtRuleDefinition")
        Me.rtRuleDefinition.Name = "rtRuleDefinition"
        '
        'cmbFieldOCRCleanUpRule
        '
        Me.cmbFieldOCRCleanUpRule.FilterRule = Nothing
        Me.cmbFieldOCRCleanUpRule.FormattingEnabled = True
        resources.ApplyResources(Me.cmbFieldOCRCleanUpRule, "cmbFieldOCRCleanUpRule")
        Me.cmbFieldOCRCleanUpRule.Name = "cmbFieldOCRCleanUpRule"
        Me.cmbFieldOCRCleanUpRule.PropertySelector = Nothing
        Me.cmbFieldOCRCleanUpRule.SuggestBoxHeight = 96
        Me.cmbFieldOCRCleanUpRule.SuggestListOrderRule = Nothing
        '
        'TabOCRImageEnhance
        '
        resources.ApplyResources(Me.TabOCRImageEnhance, "TabOCRImageEnhance")
        Me.TabOCRImageEnhance.Controls.Add(Me.ThPageViewer_OCRPreview)
        Me.TabOCRImageEnhance.Controls.Add(Me.chkPreviewZone)
        Me.TabOCRImageEnhance.Controls.Add(Me.ToolStrip2)
        Me.TabOCRImageEnhance.Controls.Add(Me.lvOCREnhanceImageList)
        Me.TabOCRImageEnhance.Controls.Add(Me.cmbOCRZoneImgFilters)
        Me.TabOCRImageEnhance.Controls.Add(Me.Label12)
        Me.TabOCRImageEnhance.Controls.Add(Me.btnFieldOCREnhanceImgAddRule)
        Me.TabOCRImageEnhance.Controls.Add(Me.tb1OCRZoneImgFilters)
        Me.TabOCRImageEnhance.Controls.Add(Me.tb2OCRZoneImgFilters)
        Me.TabOCRImageEnhance.Name = "TabOCRImageEnhance"
        Me.TabOCRImageEnhance.UseVisualStyleBackColor = True
        '
        'ThPageViewer_OCRPreview
        '
        Me.ThPageViewer_OCRPreview.ImageZoomScale = New Decimal(New Integer() {5, 0, 0, 65536})
        resources.ApplyResources(Me.ThPageViewer_OCRPreview, "ThPageViewer_OCRPreview")
        Me.ThPageViewer_OCRPreview.Name = "ThPageViewer_OCRPreview"
        Me.ThPageViewer_OCRPreview.ThPage = Nothing
        Me.ThPageViewer_OCRPreview.ZoomType = DraviVo.ZoomType.ZoomFit
        '
        'chkPreviewZone
        '
        Me.chkPreviewZone.BackColor = System.Drawing.Color.Silver
        resources.ApplyResources(Me.chkPreviewZone, "chkPreviewZone")
        Me.chkPreviewZone.Name = "chkPreviewZone"
        Me.chkPreviewZone.UseVisualStyleBackColor = False
        '
        'ToolStrip2
        '
        resources.ApplyResources(Me.ToolStrip2, "ToolStrip2")
        Me.ToolStrip2.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel6, Me.btnFieldOCREnhanceImgRuleUp, Me.btnFieldOCREnhanceImgRuleDown, Me.ToolStripSeparator10, Me.btnFieldOCREnhanceImgRuleDelete})
        Me.ToolStrip2.Name = "ToolStrip2"
        '
        'ToolStripLabel6
        '
        Me.ToolStripLabel6.Name = "ToolStripLabel6"
        resources.ApplyResources(Me.ToolStripLabel6, "ToolStripLabel6")
        '
        'btnFieldOCREnhanceImgRuleUp
        '
        Me.btnFieldOCREnhanceImgRuleUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCREnhanceImgRuleUp, "btnFieldOCREnhanceImgRuleUp")
        Me.btnFieldOCREnhanceImgRuleUp.Name = "btnFieldOCREnhanceImgRuleUp"
        '
        'btnFieldOCREnhanceImgRuleDown
        '
        Me.btnFieldOCREnhanceImgRuleDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCREnhanceImgRuleDown, "btnFieldOCREnhanceImgRuleDown")
        Me.btnFieldOCREnhanceImgRuleDown.Name = "btnFieldOCREnhanceImgRuleDown"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        resources.ApplyResources(Me.ToolStripSeparator10, "ToolStripSeparator10")
        '
        'btnFieldOCREnhanceImgRuleDelete
        '
        Me.btnFieldOCREnhanceImgRuleDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCREnhanceImgRuleDelete, "btnFieldOCREnhanceImgRuleDelete")
        Me.btnFieldOCREnhanceImgRuleDelete.Name = "btnFieldOCREnhanceImgRuleDelete"
        '
        'lvOCREnhanceImageList
        '
        Me.lvOCREnhanceImageList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.FilterList})
        resources.ApplyResources(Me.lvOCREnhanceImageList, "lvOCREnhanceImageList")
        Me.lvOCREnhanceImageList.Name = "lvOCREnhanceImageList"
        Me.lvOCREnhanceImageList.UseCompatibleStateImageBehavior = False
        Me.lvOCREnhanceImageList.View = System.Windows.Forms.View.Details
        '
        'FilterList
        '
        Me.FilterList.Name = "FilterList"
        resources.ApplyResources(Me.FilterList, "FilterList")
        '
        'cmbOCRZoneImgFilters
        '
        Me.cmbOCRZoneImgFilters.FormattingEnabled = True
        Me.cmbOCRZoneImgFilters.Items.AddRange(New Object() {resources.GetString("cmbOCRZoneImgFilters.Items"), resources.GetString("cmbOCRZoneImgFilters.Items1"), resources.GetString("cmbOCRZoneImgFilters.Items2"), resources.GetString("cmbOCRZoneImgFilters.Items3"), resources.GetString("cmbOCRZoneImgFilters.Items4"), resources.GetString("cmbOCRZoneImgFilters.Items5"), resources.GetString("cmbOCRZoneImgFilters.Items6"), resources.GetString("cmbOCRZoneImgFilters.Items7"), resources.GetString("cmbOCRZoneImgFilters.Items8"), resources.GetString("cmbOCRZoneImgFilters.Items9"), resources.GetString("cmbOCRZoneImgFilters.Items10"), resources.GetString("cmbOCRZoneImgFilters.Items11"), resources.GetString("cmbOCRZoneImgFilters.Items12"), resources.GetString("cmbOCRZoneImgFilters.Items13"), resources.GetString("cmbOCRZoneImgFilters.Items14"), resources.GetString("cmbOCRZoneImgFilters.Items15")})
        resources.ApplyResources(Me.cmbOCRZoneImgFilters, "cmbOCRZoneImgFilters")
        Me.cmbOCRZoneImgFilters.Name = "cmbOCRZoneImgFilters"
        '
        'Label12
        '
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.Name = "Label12"
        '
        'btnFieldOCREnhanceImgAddRule
        '
        Me.btnFieldOCREnhanceImgAddRule.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.btnFieldOCREnhanceImgAddRule, "btnFieldOCREnhanceImgAddRule")
        Me.btnFieldOCREnhanceImgAddRule.Name = "btnFieldOCREnhanceImgAddRule"
        Me.btnFieldOCREnhanceImgAddRule.UseVisualStyleBackColor = False
        '
        'tb1OCRZoneImgFilters
        '
        Me.tb1OCRZoneImgFilters.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.tb1OCRZoneImgFilters, "tb1OCRZoneImgFilters")
        Me.tb1OCRZoneImgFilters.Maximum = 100
        Me.tb1OCRZoneImgFilters.Minimum = 1
        Me.tb1OCRZoneImgFilters.Name = "tb1OCRZoneImgFilters"
        Me.tb1OCRZoneImgFilters.Value = 1
        '
        'tb2OCRZoneImgFilters
        '
        Me.tb2OCRZoneImgFilters.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.tb2OCRZoneImgFilters, "tb2OCRZoneImgFilters")
        Me.tb2OCRZoneImgFilters.Maximum = 100
        Me.tb2OCRZoneImgFilters.Minimum = 1
        Me.tb2OCRZoneImgFilters.Name = "tb2OCRZoneImgFilters"
        Me.tb2OCRZoneImgFilters.Value = 1
        '
        'TabOCRScripting
        '
        Me.TabOCRScripting.Controls.Add(Me.tsRuleScripting)
        Me.TabOCRScripting.Controls.Add(Me.rtbRuleScripting)
        resources.ApplyResources(Me.TabOCRScripting, "TabOCRScripting")
        Me.TabOCRScripting.Name = "TabOCRScripting"
        Me.TabOCRScripting.UseVisualStyleBackColor = True
        '
        'tsRuleScripting
        '
        resources.ApplyResources(Me.tsRuleScripting, "tsRuleScripting")
        Me.tsRuleScripting.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsRuleScripting.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblRuleScripting, Me.btnFieldOCRCleanUpScriptingVB, Me.btnFieldOCRCleanUpScriptingC, Me.btnFieldOCRCleanUpScriptingDll})
        Me.tsRuleScripting.Name = "tsRuleScripting"
        '
        'lblRuleScripting
        '
        Me.lblRuleScripting.Name = "lblRuleScripting"
        resources.ApplyResources(Me.lblRuleScripting, "lblRuleScripting")
        '
        'btnFieldOCRCleanUpScriptingVB
        '
        Me.btnFieldOCRCleanUpScriptingVB.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRCleanUpScriptingVB, "btnFieldOCRCleanUpScriptingVB")
        Me.btnFieldOCRCleanUpScriptingVB.Name = "btnFieldOCRCleanUpScriptingVB"
        '
        'btnFieldOCRCleanUpScriptingC
        '
        Me.btnFieldOCRCleanUpScriptingC.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRCleanUpScriptingC, "btnFieldOCRCleanUpScriptingC")
        Me.btnFieldOCRCleanUpScriptingC.Name = "btnFieldOCRCleanUpScriptingC"
        '
        'btnFieldOCRCleanUpScriptingDll
        '
        Me.btnFieldOCRCleanUpScriptingDll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnFieldOCRCleanUpScriptingDll, "btnFieldOCRCleanUpScriptingDll")
        Me.btnFieldOCRCleanUpScriptingDll.Name = "btnFieldOCRCleanUpScriptingDll"
        '
        'rtbRuleScripting
        '
        resources.ApplyResources(Me.rtbRuleScripting, "rtbRuleScripting")
        Me.rtbRuleScripting.Name = "rtbRuleScripting"
        '
        'tabOCRGeneral
        '
        Me.tabOCRGeneral.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.tabOCRGeneral, "tabOCRGeneral")
        Me.tabOCRGeneral.Controls.Add(Me.lvTesseractConfigFiles)
        Me.tabOCRGeneral.Controls.Add(Me.lblOCRConfigFiles)
        Me.tabOCRGeneral.Controls.Add(Me.bgOCRFieldRecognition)
        Me.tabOCRGeneral.Controls.Add(Me.chkFieldZonalOCR_UseInPageRecognition)
        Me.tabOCRGeneral.Name = "tabOCRGeneral"
        '
        'lvTesseractConfigFiles
        '
        Me.lvTesseractConfigFiles.CheckBoxes = True
        Me.lvTesseractConfigFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3})
        Me.lvTesseractConfigFiles.FullRowSelect = True
        resources.ApplyResources(Me.lvTesseractConfigFiles, "lvTesseractConfigFiles")
        Me.lvTesseractConfigFiles.Name = "lvTesseractConfigFiles"
        Me.lvTesseractConfigFiles.UseCompatibleStateImageBehavior = False
        Me.lvTesseractConfigFiles.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Name = "ColumnHeader3"
        resources.ApplyResources(Me.ColumnHeader3, "ColumnHeader3")
        '
        'lblOCRConfigFiles
        '
        Me.lblOCRConfigFiles.BackColor = System.Drawing.Color.DarkGray
        resources.ApplyResources(Me.lblOCRConfigFiles, "lblOCRConfigFiles")
        Me.lblOCRConfigFiles.Name = "lblOCRConfigFiles"
        '
        'bgOCRFieldRecognition
        '
        Me.bgOCRFieldRecognition.Controls.Add(Me.Label13)
        Me.bgOCRFieldRecognition.Controls.Add(Me.cmbRecognitionRulesOCR_Operator)
        Me.bgOCRFieldRecognition.Controls.Add(Me.nRecognitionRulesOCR_Incidence)
        Me.bgOCRFieldRecognition.Controls.Add(Me.txtRecognitionRulesOCR_FieldValue)
        Me.bgOCRFieldRecognition.Controls.Add(Me.Label15)
        resources.ApplyResources(Me.bgOCRFieldRecognition, "bgOCRFieldRecognition")
        Me.bgOCRFieldRecognition.Name = "bgOCRFieldRecognition"
        Me.bgOCRFieldRecognition.TabStop = False
        '
        'Label13
        '
        resources.ApplyResources(Me.Label13, "Label13")
        Me.Label13.BackColor = System.Drawing.Color.Transparent
        Me.Label13.Name = "Label13"
        '
        'cmbRecognitionRulesOCR_Operator
        '
        Me.cmbRecognitionRulesOCR_Operator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRecognitionRulesOCR_Operator.FormattingEnabled = True
        Me.cmbRecognitionRulesOCR_Operator.Items.AddRange(New Object() {resources.GetString("cmbRecognitionRulesOCR_Operator.Items"), resources.GetString("cmbRecognitionRulesOCR_Operator.Items1"), resources.GetString("cmbRecognitionRulesOCR_Operator.Items2"), resources.GetString("cmbRecognitionRulesOCR_Operator.Items3"), resources.GetString("cmbRecognitionRulesOCR_Operator.Items4"), resources.GetString("cmbRecognitionRulesOCR_Operator.Items5")})
        resources.ApplyResources(Me.cmbRecognitionRulesOCR_Operator, "cmbRecognitionRulesOCR_Operator")
        Me.cmbRecognitionRulesOCR_Operator.Name = "cmbRecognitionRulesOCR_Operator"
        '
        'nRecognitionRulesOCR_Incidence
        '
        Me.nRecognitionRulesOCR_Incidence.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.nRecognitionRulesOCR_Incidence, "nRecognitionRulesOCR_Incidence")
        Me.nRecognitionRulesOCR_Incidence.Name = "nRecognitionRulesOCR_Incidence"
        Me.nRecognitionRulesOCR_Incidence.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'txtRecognitionRulesOCR_FieldValue
        '
        resources.ApplyResources(Me.txtRecognitionRulesOCR_FieldValue, "txtRecognitionRulesOCR_FieldValue")
        Me.txtRecognitionRulesOCR_FieldValue.Name = "txtRecognitionRulesOCR_FieldValue"
        '
        'Label15
        '
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        Me.Label15.Name = "Label15"
        '
        'chkFieldZonalOCR_UseInPageRecognition
        '
        Me.chkFieldZonalOCR_UseInPageRecognition.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.chkFieldZonalOCR_UseInPageRecognition, "chkFieldZonalOCR_UseInPageRecognition")
        Me.chkFieldZonalOCR_UseInPageRecognition.Name = "chkFieldZonalOCR_UseInPageRecognition"
        Me.chkFieldZonalOCR_UseInPageRecognition.UseVisualStyleBackColor = False
        '
        'ToolStrip5
        '
        Me.ToolStrip5.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip5.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btn_ConfigOCRZone, Me.txtFieldZonalOCR, Me.btnConfigOCRZoneAdv, Me.btn_ConfigOCRShowLines, Me.ToolStripSeparator15, Me.btn_ConfigOCRReadTemplate, Me.btn_ConfigOCRReadTest, Me.ToolStripButton1})
        resources.ApplyResources(Me.ToolStrip5, "ToolStrip5")
        Me.ToolStrip5.Name = "ToolStrip5"
        '
        'btn_ConfigOCRZone
        '
        Me.btn_ConfigOCRZone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btn_ConfigOCRZone, "btn_ConfigOCRZone")
        Me.btn_ConfigOCRZone.Name = "btn_ConfigOCRZone"
        '
        'txtFieldZonalOCR
        '
        Me.txtFieldZonalOCR.Name = "txtFieldZonalOCR"
        resources.ApplyResources(Me.txtFieldZonalOCR, "txtFieldZonalOCR")
        '
        'btnConfigOCRZoneAdv
        '
        Me.btnConfigOCRZoneAdv.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnConfigOCRZoneAdv, "btnConfigOCRZoneAdv")
        Me.btnConfigOCRZoneAdv.Name = "btnConfigOCRZoneAdv"
        Me.btnConfigOCRZoneAdv.TextDirection = System.Windows.Forms.ToolStripTextDirection.Horizontal
        '
        'btn_ConfigOCRShowLines
        '
        Me.btn_ConfigOCRShowLines.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btn_ConfigOCRShowLines, "btn_ConfigOCRShowLines")
        Me.btn_ConfigOCRShowLines.Image = Global.DraviVo.My.Resources.Resources.btnBackColor
        Me.btn_ConfigOCRShowLines.Name = "btn_ConfigOCRShowLines"
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        resources.ApplyResources(Me.ToolStripSeparator15, "ToolStripSeparator15")
        '
        'btn_ConfigOCRReadTemplate
        '
        Me.btn_ConfigOCRReadTemplate.BackColor = System.Drawing.Color.Transparent
        Me.btn_ConfigOCRReadTemplate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btn_ConfigOCRReadTemplate.Image = Global.DraviVo.My.Resources.Resources.Boton_digitalizar
        resources.ApplyResources(Me.btn_ConfigOCRReadTemplate, "btn_ConfigOCRReadTemplate")
        Me.btn_ConfigOCRReadTemplate.Name = "btn_ConfigOCRReadTemplate"
        '
        'btn_ConfigOCRReadTest
        '
        Me.btn_ConfigOCRReadTest.BackColor = System.Drawing.Color.Transparent
        Me.btn_ConfigOCRReadTest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btn_ConfigOCRReadTest, "btn_ConfigOCRReadTest")
        Me.btn_ConfigOCRReadTest.Name = "btn_ConfigOCRReadTest"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.CheckOnClick = True
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        resources.ApplyResources(Me.ToolStripButton1, "ToolStripButton1")
        Me.ToolStripButton1.Name = "ToolStripButton1"
        '
        'PanelFieldExtractConfig
        '
        Me.PanelFieldExtractConfig.BackColor = System.Drawing.Color.White
        Me.PanelFieldExtractConfig.Controls.Add(Me.btnFixIndexValueLabel)
        Me.PanelFieldExtractConfig.Controls.Add(Me.txtFieldFixValue)
        resources.ApplyResources(Me.PanelFieldExtractConfig, "PanelFieldExtractConfig")
        Me.PanelFieldExtractConfig.Name = "PanelFieldExtractConfig"
        '
        'btnFixIndexValueLabel
        '
        resources.ApplyResources(Me.btnFixIndexValueLabel, "btnFixIndexValueLabel")
        Me.btnFixIndexValueLabel.Name = "btnFixIndexValueLabel"
        Me.btnFixIndexValueLabel.UseVisualStyleBackColor = False
        '
        'txtFieldFixValue
        '
        resources.ApplyResources(Me.txtFieldFixValue, "txtFieldFixValue")
        Me.txtFieldFixValue.Name = "txtFieldFixValue"
        '
        'TabPageTemplate
        '
        Me.TabPageTemplate.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.TabPageTemplate, "TabPageTemplate")
        Me.TabPageTemplate.Controls.Add(Me.PnlAutoTemplate)
        Me.TabPageTemplate.Controls.Add(Me.chkUseAlternativeStream)
        Me.TabPageTemplate.Controls.Add(Me.cmbRecognitionTime)
        Me.TabPageTemplate.Controls.Add(Me.btn_ColorPick)
        Me.TabPageTemplate.Controls.Add(Me.lblRecognitionTime)
        Me.TabPageTemplate.Controls.Add(Me.chkHiddenDoc)
        Me.TabPageTemplate.Controls.Add(Me.chkColorImage)
        Me.TabPageTemplate.Controls.Add(Me.Label9)
        Me.TabPageTemplate.Controls.Add(Me.chkAlertIfNotFirstPage)
        Me.TabPageTemplate.Name = "TabPageTemplate"
        '
        'PnlAutoTemplate
        '
        Me.PnlAutoTemplate.Controls.Add(Me.lv_AutoTemplateFields)
        Me.PnlAutoTemplate.Controls.Add(Me.lblAutoTemplate)
        Me.PnlAutoTemplate.Controls.Add(Me.chkAutogenarateTemplates)
        resources.ApplyResources(Me.PnlAutoTemplate, "PnlAutoTemplate")
        Me.PnlAutoTemplate.Name = "PnlAutoTemplate"
        '
        'lv_AutoTemplateFields
        '
        Me.lv_AutoTemplateFields.CheckBoxes = True
        Me.lv_AutoTemplateFields.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2})
        Me.lv_AutoTemplateFields.FullRowSelect = True
        resources.ApplyResources(Me.lv_AutoTemplateFields, "lv_AutoTemplateFields")
        Me.lv_AutoTemplateFields.Name = "lv_AutoTemplateFields"
        Me.lv_AutoTemplateFields.UseCompatibleStateImageBehavior = False
        Me.lv_AutoTemplateFields.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Name = "ColumnHeader2"
        resources.ApplyResources(Me.ColumnHeader2, "ColumnHeader2")
        '
        'lblAutoTemplate
        '
        Me.lblAutoTemplate.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblAutoTemplate, "lblAutoTemplate")
        Me.lblAutoTemplate.Name = "lblAutoTemplate"
        '
        'chkAutogenarateTemplates
        '
        Me.chkAutogenarateTemplates.BackColor = System.Drawing.Color.Gray
        resources.ApplyResources(Me.chkAutogenarateTemplates, "chkAutogenarateTemplates")
        Me.chkAutogenarateTemplates.Name = "chkAutogenarateTemplates"
        Me.chkAutogenarateTemplates.UseVisualStyleBackColor = False
        '
        'chkUseAlternativeStream
        '
        resources.ApplyResources(Me.chkUseAlternativeStream, "chkUseAlternativeStream")
        Me.chkUseAlternativeStream.BackColor = System.Drawing.Color.Transparent
        Me.chkUseAlternativeStream.Name = "chkUseAlternativeStream"
        Me.chkUseAlternativeStream.UseVisualStyleBackColor = False
        '
        'cmbRecognitionTime
        '
        Me.cmbRecognitionTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRecognitionTime.FormattingEnabled = True
        Me.cmbRecognitionTime.Items.AddRange(New Object() {resources.GetString("cmbRecognitionTime.Items"), resources.GetString("cmbRecognitionTime.Items1"), resources.GetString("cmbRecognitionTime.Items2"), resources.GetString("cmbRecognitionTime.Items3")})
        resources.ApplyResources(Me.cmbRecognitionTime, "cmbRecognitionTime")
        Me.cmbRecognitionTime.Name = "cmbRecognitionTime"
        '
        'btn_ColorPick
        '
        Me.btn_ColorPick.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.btn_ColorPick, "btn_ColorPick")
        Me.btn_ColorPick.Name = "btn_ColorPick"
        Me.btn_ColorPick.UseVisualStyleBackColor = False
        '
        'lblRecognitionTime
        '
        Me.lblRecognitionTime.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblRecognitionTime, "lblRecognitionTime")
        Me.lblRecognitionTime.Name = "lblRecognitionTime"
        '
        'chkHiddenDoc
        '
        Me.chkHiddenDoc.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.chkHiddenDoc, "chkHiddenDoc")
        Me.chkHiddenDoc.Name = "chkHiddenDoc"
        Me.chkHiddenDoc.UseVisualStyleBackColor = False
        '
        'chkColorImage
        '
        resources.ApplyResources(Me.chkColorImage, "chkColorImage")
        Me.chkColorImage.BackColor = System.Drawing.Color.Transparent
        Me.chkColorImage.Name = "chkColorImage"
        Me.chkColorImage.UseVisualStyleBackColor = False
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.Gray
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'chkAlertIfNotFirstPage
        '
        resources.ApplyResources(Me.chkAlertIfNotFirstPage, "chkAlertIfNotFirstPage")
        Me.chkAlertIfNotFirstPage.BackColor = System.Drawing.Color.Transparent
        Me.chkAlertIfNotFirstPage.Name = "chkAlertIfNotFirstPage"
        Me.chkAlertIfNotFirstPage.UseVisualStyleBackColor = False
        '
        'tsConfig
        '
        resources.ApplyResources(Me.tsConfig, "tsConfig")
        Me.tsConfig.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsConfig.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblConfigName, Me.ToolStripSeparator4, Me.cmbConfigurationList, Me.btnConfigNew, Me.btnConfigSave, Me.btnConfigClone, Me.ToolStripSeparator7, Me.btnConfigDelete, Me.btnConfigOnOFF, Me.btnConfigRename})
        Me.tsConfig.Name = "tsConfig"
        '
        'lblConfigName
        '
        resources.ApplyResources(Me.lblConfigName, "lblConfigName")
        Me.lblConfigName.Name = "lblConfigName"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        resources.ApplyResources(Me.ToolStripSeparator4, "ToolStripSeparator4")
        '
        'cmbConfigurationList
        '
        Me.cmbConfigurationList.BackColor = System.Drawing.Color.PaleGreen
        Me.cmbConfigurationList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConfigurationList.Name = "cmbConfigurationList"
        resources.ApplyResources(Me.cmbConfigurationList, "cmbConfigurationList")
        Me.cmbConfigurationList.Sorted = True
        '
        'btnConfigNew
        '
        Me.btnConfigNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnConfigNew, "btnConfigNew")
        Me.btnConfigNew.Name = "btnConfigNew"
        '
        'btnConfigSave
        '
        Me.btnConfigSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnConfigSave, "btnConfigSave")
        Me.btnConfigSave.Name = "btnConfigSave"
        '
        'btnConfigClone
        '
        Me.btnConfigClone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnConfigClone.Image = Global.DraviVo.My.Resources.Resources.Boton_copiar
        resources.ApplyResources(Me.btnConfigClone, "btnConfigClone")
        Me.btnConfigClone.Name = "btnConfigClone"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        resources.ApplyResources(Me.ToolStripSeparator7, "ToolStripSeparator7")
        '
        'btnConfigDelete
        '
        Me.btnConfigDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnConfigDelete.Image = Global.DraviVo.My.Resources.Resources.Boton_eliminar_lote_2
        resources.ApplyResources(Me.btnConfigDelete, "btnConfigDelete")
        Me.btnConfigDelete.Name = "btnConfigDelete"
        '
        'btnConfigOnOFF
        '
        resources.ApplyResources(Me.btnConfigOnOFF, "btnConfigOnOFF")
        Me.btnConfigOnOFF.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnConfigOnOFF.Name = "btnConfigOnOFF"
        '
        'btnConfigRename
        '
        Me.btnConfigRename.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnConfigRename, "btnConfigRename")
        Me.btnConfigRename.Name = "btnConfigRename"
        '
        'TableLayoutPanel_OCR
        '
        resources.ApplyResources(Me.TableLayoutPanel_OCR, "TableLayoutPanel_OCR")
        Me.TableLayoutPanel_OCR.Controls.Add(Me.rtFieldOCRCleanUpRuleSearchRaw, 0, 1)
        Me.TableLayoutPanel_OCR.Controls.Add(Me.tsFieldOCRCleanUpRuleCleaned, 1, 0)
        Me.TableLayoutPanel_OCR.Controls.Add(Me.tsFieldOCRCleanUpRuleRaw, 0, 0)
        Me.TableLayoutPanel_OCR.Controls.Add(Me.rtFieldOCRCleanUpRuleSearchCleaned, 1, 1)
        Me.TableLayoutPanel_OCR.Name = "TableLayoutPanel_OCR"
        '
        'rtFieldOCRCleanUpRuleSearchRaw
        '
        resources.ApplyResources(Me.rtFieldOCRCleanUpRuleSearchRaw, "rtFieldOCRCleanUpRuleSearchRaw")
        Me.rtFieldOCRCleanUpRuleSearchRaw.Name = "rtFieldOCRCleanUpRuleSearchRaw"
        '
        'tsFieldOCRCleanUpRuleCleaned
        '
        Me.tsFieldOCRCleanUpRuleCleaned.BackColor = System.Drawing.Color.Gray
        resources.ApplyResources(Me.tsFieldOCRCleanUpRuleCleaned, "tsFieldOCRCleanUpRuleCleaned")
        Me.tsFieldOCRCleanUpRuleCleaned.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsFieldOCRCleanUpRuleCleaned.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel4, Me.ToolStripLabel5, Me.txtFieldOCRCleanUpRuleSearchCleaned, Me.btnFieldOCRCleanUpRuleSearchCleanedMatches, Me.FieldOCRCleanUpRuleMaximize, Me.FieldOCRCleanUpRuleMidView})
        Me.tsFieldOCRCleanUpRuleCleaned.Name = "tsFieldOCRCleanUpRuleCleaned"
        '
        'ToolStripLabel4
        '
        resources.ApplyResources(Me.ToolStripLabel4, "ToolStripLabel4")
        Me.ToolStripLabel4.ForeColor = System.Drawing.Color.PaleGreen
        Me.ToolStripLabel4.Name = "ToolStripLabel4"
        '
        'ToolStripLabel5
        '
        Me.ToolStripLabel5.ForeColor = System.Drawing.Color.White
        Me.ToolStripLabel5.Name = "ToolStripLabel5"
        resources.ApplyResources(Me.ToolStripLabel5, "ToolStripLabel5")
        '
        'txtFieldOCRCleanUpRuleSearchCleaned
        '
        Me.txtFieldOCRCleanUpRuleSearchCleaned.Name = "txtFieldOCRCleanUpRuleSearchCleaned"
        resources.ApplyResources(Me.txtFieldOCRCleanUpRuleSearchCleaned, "txtFieldOCRCleanUpRuleSearchCleaned")
        '
        'btnFieldOCRCleanUpRuleSearchCleanedMatches
        '
        Me.btnFieldOCRCleanUpRuleSearchCleanedMatches.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnFieldOCRCleanUpRuleSearchCleanedMatches.ForeColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnFieldOCRCleanUpRuleSearchCleanedMatches, "btnFieldOCRCleanUpRuleSearchCleanedMatches")
        Me.btnFieldOCRCleanUpRuleSearchCleanedMatches.Name = "btnFieldOCRCleanUpRuleSearchCleanedMatches"
        '
        'FieldOCRCleanUpRuleMaximize
        '
        Me.FieldOCRCleanUpRuleMaximize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.FieldOCRCleanUpRuleMaximize, "FieldOCRCleanUpRuleMaximize")
        Me.FieldOCRCleanUpRuleMaximize.Name = "FieldOCRCleanUpRuleMaximize"
        '
        'FieldOCRCleanUpRuleMidView
        '
        Me.FieldOCRCleanUpRuleMidView.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.FieldOCRCleanUpRuleMidView, "FieldOCRCleanUpRuleMidView")
        Me.FieldOCRCleanUpRuleMidView.Name = "FieldOCRCleanUpRuleMidView"
        '
        'tsFieldOCRCleanUpRuleRaw
        '
        resources.ApplyResources(Me.tsFieldOCRCleanUpRuleRaw, "tsFieldOCRCleanUpRuleRaw")
        Me.tsFieldOCRCleanUpRuleRaw.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsFieldOCRCleanUpRuleRaw.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel2, Me.ToolStripLabel3, Me.txtFieldOCRCleanUpRuleSearchRaw, Me.btnFieldOCRCleanUpRuleSearchRawMatches})
        Me.tsFieldOCRCleanUpRuleRaw.Name = "tsFieldOCRCleanUpRuleRaw"
        '
        'ToolStripLabel2
        '
        resources.ApplyResources(Me.ToolStripLabel2, "ToolStripLabel2")
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        '
        'ToolStripLabel3
        '
        Me.ToolStripLabel3.Name = "ToolStripLabel3"
        resources.ApplyResources(Me.ToolStripLabel3, "ToolStripLabel3")
        '
        'txtFieldOCRCleanUpRuleSearchRaw
        '
        Me.txtFieldOCRCleanUpRuleSearchRaw.BackColor = System.Drawing.Color.White
        Me.txtFieldOCRCleanUpRuleSearchRaw.Name = "txtFieldOCRCleanUpRuleSearchRaw"
        resources.ApplyResources(Me.txtFieldOCRCleanUpRuleSearchRaw, "txtFieldOCRCleanUpRuleSearchRaw")
        '
        'btnFieldOCRCleanUpRuleSearchRawMatches
        '
        Me.btnFieldOCRCleanUpRuleSearchRawMatches.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        resources.ApplyResources(Me.btnFieldOCRCleanUpRuleSearchRawMatches, "btnFieldOCRCleanUpRuleSearchRawMatches")
        Me.btnFieldOCRCleanUpRuleSearchRawMatches.Name = "btnFieldOCRCleanUpRuleSearchRawMatches"
        '
        'rtFieldOCRCleanUpRuleSearchCleaned
        '
        Me.rtFieldOCRCleanUpRuleSearchCleaned.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.rtFieldOCRCleanUpRuleSearchCleaned, "rtFieldOCRCleanUpRuleSearchCleaned")
        Me.rtFieldOCRCleanUpRuleSearchCleaned.Name = "rtFieldOCRCleanUpRuleSearchCleaned"
        '
        'gbProcessing
        '
        Me.gbProcessing.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.gbProcessing, "gbProcessing")
        Me.gbProcessing.Controls.Add(Me.pbProcessing)
        Me.gbProcessing.Controls.Add(Me.lblProcesing)
        Me.gbProcessing.Controls.Add(Me.picProcessingClock)
        Me.gbProcessing.Controls.Add(Me.lblAction)
        Me.gbProcessing.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.gbProcessing.Name = "gbProcessing"
        Me.gbProcessing.TabStop = False
        '
        'pbProcessing
        '
        resources.ApplyResources(Me.pbProcessing, "pbProcessing")
        Me.pbProcessing.Name = "pbProcessing"
        '
        'lblProcesing
        '
        resources.ApplyResources(Me.lblProcesing, "lblProcesing")
        Me.lblProcesing.Name = "lblProcesing"
        '
        'picProcessingClock
        '
        resources.ApplyResources(Me.picProcessingClock, "picProcessingClock")
        Me.picProcessingClock.Name = "picProcessingClock"
        Me.picProcessingClock.TabStop = False
        '
        'lblAction
        '
        Me.lblAction.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        resources.ApplyResources(Me.lblAction, "lblAction")
        Me.lblAction.ForeColor = System.Drawing.Color.White
        Me.lblAction.Name = "lblAction"
        '
        'tsTestPage
        '
        resources.ApplyResources(Me.tsTestPage, "tsTestPage")
        Me.tsTestPage.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsTestPage.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1, Me.btnTestImageLoad, Me.ToolStripSeparator3, Me.btnTestImageCompare, Me.btnTestImageCompareDatabase, Me.spTestImageSeparator1, Me.btnTestImageZoomBestFit, Me.btnTestImageZoomIn, Me.btnTestImageZoomOut, Me.ToolStripSeparator6, Me.btnTestNavigatePageLeft, Me.lblTestNavigatePages, Me.btnTestNavigatePageRight, Me.ToolStripSeparator17, Me.btnTestNavigateDocLeft, Me.lblTestNavigateDocs, Me.btnTestNavigateDocRight})
        Me.tsTestPage.Name = "tsTestPage"
        '
        'ToolStripLabel1
        '
        resources.ApplyResources(Me.ToolStripLabel1, "ToolStripLabel1")
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        '
        'btnTestImageLoad
        '
        Me.btnTestImageLoad.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestImageLoad, "btnTestImageLoad")
        Me.btnTestImageLoad.Name = "btnTestImageLoad"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'btnTestImageCompare
        '
        Me.btnTestImageCompare.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestImageCompare, "btnTestImageCompare")
        Me.btnTestImageCompare.Name = "btnTestImageCompare"
        '
        'btnTestImageCompareDatabase
        '
        Me.btnTestImageCompareDatabase.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestImageCompareDatabase, "btnTestImageCompareDatabase")
        Me.btnTestImageCompareDatabase.Name = "btnTestImageCompareDatabase"
        '
        'spTestImageSeparator1
        '
        Me.spTestImageSeparator1.Name = "spTestImageSeparator1"
        resources.ApplyResources(Me.spTestImageSeparator1, "spTestImageSeparator1")
        '
        'btnTestImageZoomBestFit
        '
        Me.btnTestImageZoomBestFit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestImageZoomBestFit, "btnTestImageZoomBestFit")
        Me.btnTestImageZoomBestFit.Name = "btnTestImageZoomBestFit"
        '
        'btnTestImageZoomIn
        '
        Me.btnTestImageZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestImageZoomIn, "btnTestImageZoomIn")
        Me.btnTestImageZoomIn.Name = "btnTestImageZoomIn"
        '
        'btnTestImageZoomOut
        '
        Me.btnTestImageZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTestImageZoomOut, "btnTestImageZoomOut")
        Me.btnTestImageZoomOut.Name = "btnTestImageZoomOut"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        resources.ApplyResources(Me.ToolStripSeparator6, "ToolStripSeparator6")
        '
        'btnTestNavigatePageLeft
        '
        Me.btnTestNavigatePageLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTestNavigatePageLeft.Image = Global.DraviVo.My.Resources.Resources.Boton_doc_anterior
        resources.ApplyResources(Me.btnTestNavigatePageLeft, "btnTestNavigatePageLeft")
        Me.btnTestNavigatePageLeft.Name = "btnTestNavigatePageLeft"
        '
        'lblTestNavigatePages
        '
        Me.lblTestNavigatePages.Name = "lblTestNavigatePages"
        resources.ApplyResources(Me.lblTestNavigatePages, "lblTestNavigatePages")
        '
        'btnTestNavigatePageRight
        '
        Me.btnTestNavigatePageRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTestNavigatePageRight.Image = Global.DraviVo.My.Resources.Resources.Boton_doc_posterior
        resources.ApplyResources(Me.btnTestNavigatePageRight, "btnTestNavigatePageRight")
        Me.btnTestNavigatePageRight.Name = "btnTestNavigatePageRight"
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        resources.ApplyResources(Me.ToolStripSeparator17, "ToolStripSeparator17")
        '
        'btnTestNavigateDocLeft
        '
        Me.btnTestNavigateDocLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTestNavigateDocLeft.Image = Global.DraviVo.My.Resources.Resources.Boton_doc_anterior
        resources.ApplyResources(Me.btnTestNavigateDocLeft, "btnTestNavigateDocLeft")
        Me.btnTestNavigateDocLeft.Name = "btnTestNavigateDocLeft"
        '
        'lblTestNavigateDocs
        '
        Me.lblTestNavigateDocs.Name = "lblTestNavigateDocs"
        resources.ApplyResources(Me.lblTestNavigateDocs, "lblTestNavigateDocs")
        '
        'btnTestNavigateDocRight
        '
        Me.btnTestNavigateDocRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTestNavigateDocRight.Image = Global.DraviVo.My.Resources.Resources.Boton_doc_posterior
        resources.ApplyResources(Me.btnTestNavigateDocRight, "btnTestNavigateDocRight")
        Me.btnTestNavigateDocRight.Name = "btnTestNavigateDocRight"
        '
        'oPictureBoxTemplateFinger
        '
        Me.oPictureBoxTemplateFinger.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.oPictureBoxTemplateFinger, "oPictureBoxTemplateFinger")
        Me.oPictureBoxTemplateFinger.Name = "oPictureBoxTemplateFinger"
        Me.oPictureBoxTemplateFinger.TabStop = False
        '
        'tsTemplate
        '
        resources.ApplyResources(Me.tsTemplate, "tsTemplate")
        Me.tsTemplate.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsTemplate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnTemplateNew, Me.btnTemplateClone, Me.lblTemplatesCount, Me.cmbTemplatesList, Me.ToolStripSeparator5, Me.btnTemplateDelete, Me.btnTemplateChangeImage, Me.btnTemplateChangeName, Me.ToolStripSeparator1, Me.btnTemplateImageCompare, Me.btnTemplateImageCompareDatabase, Me.ToolStripSeparator16, Me.btnTemplateImageZoomBestFit, Me.btnTemplateImageZoomIn, Me.btnImageZoomOut})
        Me.tsTemplate.Name = "tsTemplate"
        '
        'btnTemplateNew
        '
        Me.btnTemplateNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTemplateNew.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnTemplateNewFromFile, Me.btnTemplateNewFromTest, Me.btnTemplateNewFromTemplate})
        Me.btnTemplateNew.Image = Global.DraviVo.My.Resources.Resources.Boton_nuevo_trabajo
        resources.ApplyResources(Me.btnTemplateNew, "btnTemplateNew")
        Me.btnTemplateNew.Name = "btnTemplateNew"
        '
        'btnTemplateNewFromFile
        '
        Me.btnTemplateNewFromFile.Name = "btnTemplateNewFromFile"
        resources.ApplyResources(Me.btnTemplateNewFromFile, "btnTemplateNewFromFile")
        '
        'btnTemplateNewFromTest
        '
        Me.btnTemplateNewFromTest.Name = "btnTemplateNewFromTest"
        resources.ApplyResources(Me.btnTemplateNewFromTest, "btnTemplateNewFromTest")
        '
        'btnTemplateNewFromTemplate
        '
        Me.btnTemplateNewFromTemplate.Name = "btnTemplateNewFromTemplate"
        resources.ApplyResources(Me.btnTemplateNewFromTemplate, "btnTemplateNewFromTemplate")
        '
        'btnTemplateClone
        '
        Me.btnTemplateClone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTemplateClone, "btnTemplateClone")
        Me.btnTemplateClone.Name = "btnTemplateClone"
        '
        'lblTemplatesCount
        '
        resources.ApplyResources(Me.lblTemplatesCount, "lblTemplatesCount")
        Me.lblTemplatesCount.Name = "lblTemplatesCount"
        '
        'cmbTemplatesList
        '
        Me.cmbTemplatesList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTemplatesList.Name = "cmbTemplatesList"
        resources.ApplyResources(Me.cmbTemplatesList, "cmbTemplatesList")
        Me.cmbTemplatesList.Sorted = True
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        resources.ApplyResources(Me.ToolStripSeparator5, "ToolStripSeparator5")
        '
        'btnTemplateDelete
        '
        Me.btnTemplateDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTemplateDelete, "btnTemplateDelete")
        Me.btnTemplateDelete.Name = "btnTemplateDelete"
        '
        'btnTemplateChangeImage
        '
        Me.btnTemplateChangeImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTemplateChangeImage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnTemplateChangeImageFromFile, Me.btnTemplateChangeImageFromTest})
        Me.btnTemplateChangeImage.Image = Global.DraviVo.My.Resources.Resources.btnPastePages
        resources.ApplyResources(Me.btnTemplateChangeImage, "btnTemplateChangeImage")
        Me.btnTemplateChangeImage.Name = "btnTemplateChangeImage"
        '
        'btnTemplateChangeImageFromFile
        '
        Me.btnTemplateChangeImageFromFile.Name = "btnTemplateChangeImageFromFile"
        resources.ApplyResources(Me.btnTemplateChangeImageFromFile, "btnTemplateChangeImageFromFile")
        '
        'btnTemplateChangeImageFromTest
        '
        Me.btnTemplateChangeImageFromTest.Name = "btnTemplateChangeImageFromTest"
        resources.ApplyResources(Me.btnTemplateChangeImageFromTest, "btnTemplateChangeImageFromTest")
        '
        'btnTemplateChangeName
        '
        Me.btnTemplateChangeName.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTemplateChangeName.Image = Global.DraviVo.My.Resources.Resources.rename_icon_3
        resources.ApplyResources(Me.btnTemplateChangeName, "btnTemplateChangeName")
        Me.btnTemplateChangeName.Name = "btnTemplateChangeName"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'btnTemplateImageCompare
        '
        Me.btnTemplateImageCompare.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTemplateImageCompare.Image = Global.DraviVo.My.Resources.Resources.Boton_digitalizar_2
        resources.ApplyResources(Me.btnTemplateImageCompare, "btnTemplateImageCompare")
        Me.btnTemplateImageCompare.Name = "btnTemplateImageCompare"
        '
        'btnTemplateImageCompareDatabase
        '
        Me.btnTemplateImageCompareDatabase.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTemplateImageCompareDatabase.Image = Global.DraviVo.My.Resources.Resources.Boton_digitalizar_3
        resources.ApplyResources(Me.btnTemplateImageCompareDatabase, "btnTemplateImageCompareDatabase")
        Me.btnTemplateImageCompareDatabase.Name = "btnTemplateImageCompareDatabase"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        resources.ApplyResources(Me.ToolStripSeparator16, "ToolStripSeparator16")
        '
        'btnTemplateImageZoomBestFit
        '
        Me.btnTemplateImageZoomBestFit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTemplateImageZoomBestFit, "btnTemplateImageZoomBestFit")
        Me.btnTemplateImageZoomBestFit.Name = "btnTemplateImageZoomBestFit"
        '
        'btnTemplateImageZoomIn
        '
        Me.btnTemplateImageZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnTemplateImageZoomIn, "btnTemplateImageZoomIn")
        Me.btnTemplateImageZoomIn.Name = "btnTemplateImageZoomIn"
        '
        'btnImageZoomOut
        '
        Me.btnImageZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnImageZoomOut, "btnImageZoomOut")
        Me.btnImageZoomOut.Name = "btnImageZoomOut"
        '
        'btnTemplateDelete2
        '
        Me.btnTemplateDelete2.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.btnTemplateDelete2, "btnTemplateDelete2")
        Me.btnTemplateDelete2.ForeColor = System.Drawing.Color.White
        Me.btnTemplateDelete2.Name = "btnTemplateDelete2"
        Me.btnTemplateDelete2.UseVisualStyleBackColor = False
        '
        'oPictureBoxTestFinger
        '
        Me.oPictureBoxTestFinger.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.oPictureBoxTestFinger, "oPictureBoxTestFinger")
        Me.oPictureBoxTestFinger.Name = "oPictureBoxTestFinger"
        Me.oPictureBoxTestFinger.TabStop = False
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "601823-scanner-128.png")
        Me.ImageList1.Images.SetKeyName(1, "601823-scanner-1281.png")
        Me.ImageList1.Images.SetKeyName(2, "accessories-calculator-2.png")
        Me.ImageList1.Images.SetKeyName(3, "accessories-dictionary-2.png")
        Me.ImageList1.Images.SetKeyName(4, "accessories-text-editor-6.png")
        Me.ImageList1.Images.SetKeyName(5, "application-exit-2.png")
        Me.ImageList1.Images.SetKeyName(6, "application-exit-3.png")
        Me.ImageList1.Images.SetKeyName(7, "application-exit-4.png")
        Me.ImageList1.Images.SetKeyName(8, "application-exit-21.png")
        Me.ImageList1.Images.SetKeyName(9, "appointment-soon.ico")
        Me.ImageList1.Images.SetKeyName(10, "arrow-down-double-2.ico")
        Me.ImageList1.Images.SetKeyName(11, "arrow-left (1).png")
        Me.ImageList1.Images.SetKeyName(12, "arrow-left.png")
        Me.ImageList1.Images.SetKeyName(13, "arrow-left-3.ico")
        Me.ImageList1.Images.SetKeyName(14, "arrow-left-31.ico")
        Me.ImageList1.Images.SetKeyName(15, "arrow-left-double.png")
        Me.ImageList1.Images.SetKeyName(16, "arrow-left-double-3.ico")
        Me.ImageList1.Images.SetKeyName(17, "arrow-right.png")
        Me.ImageList1.Images.SetKeyName(18, "arrow-right-3.ico")
        Me.ImageList1.Images.SetKeyName(19, "arrow-right-double.png")
        Me.ImageList1.Images.SetKeyName(20, "arrow-right-double-3.ico")
        Me.ImageList1.Images.SetKeyName(21, "basket-2.png")
        Me.ImageList1.Images.SetKeyName(22, "Boton acercar imagen.png")
        Me.ImageList1.Images.SetKeyName(23, "Boton ajustar a tamaño real.png")
        Me.ImageList1.Images.SetKeyName(24, "Boton ajustar tamaño imagen.png")
        Me.ImageList1.Images.SetKeyName(25, "Boton alejar imagen.png")
        Me.ImageList1.Images.SetKeyName(26, "Boton ayuda.png")
        Me.ImageList1.Images.SetKeyName(27, "Boton borrar.png")
        Me.ImageList1.Images.SetKeyName(28, "Boton buscar documento.png")
        Me.ImageList1.Images.SetKeyName(29, "Boton cerrar documento.png")
        Me.ImageList1.Images.SetKeyName(30, "Boton configuración monitores.png")
        Me.ImageList1.Images.SetKeyName(31, "Boton configurar.png")
        Me.ImageList1.Images.SetKeyName(32, "Boton copiar.png")
        Me.ImageList1.Images.SetKeyName(33, "Boton crear nueva imagen.png")
        Me.ImageList1.Images.SetKeyName(34, "Boton cropear imagen.png")
        Me.ImageList1.Images.SetKeyName(35, "Boton deshacer.png")
        Me.ImageList1.Images.SetKeyName(36, "Boton digitalizar 2.png")
        Me.ImageList1.Images.SetKeyName(37, "Boton digitalizar 3.png")
        Me.ImageList1.Images.SetKeyName(38, "Boton digitalizar.png")
        Me.ImageList1.Images.SetKeyName(39, "Boton doc anterior.png")
        Me.ImageList1.Images.SetKeyName(40, "Boton doc posterior.png")
        Me.ImageList1.Images.SetKeyName(41, "Boton editar página.png")
        Me.ImageList1.Images.SetKeyName(42, "Boton eliminar documento.png")
        Me.ImageList1.Images.SetKeyName(43, "Boton eliminar lote 2.png")
        Me.ImageList1.Images.SetKeyName(44, "Boton eliminar lote 3.png")
        Me.ImageList1.Images.SetKeyName(45, "Boton eliminar lote.png")
        Me.ImageList1.Images.SetKeyName(46, "Boton eliminar trabajo.png")
        Me.ImageList1.Images.SetKeyName(47, "Boton engranaje.png")
        Me.ImageList1.Images.SetKeyName(48, "Boton importar filesystem.png")
        Me.ImageList1.Images.SetKeyName(49, "Boton importar.png")
        Me.ImageList1.Images.SetKeyName(50, "Boton ir al último doc.png")
        Me.ImageList1.Images.SetKeyName(51, "Boton notas.png")
        Me.ImageList1.Images.SetKeyName(52, "Boton nuevo lote.png")
        Me.ImageList1.Images.SetKeyName(53, "Boton nuevo trabajo.png")
        Me.ImageList1.Images.SetKeyName(54, "Boton publicar lote 2.png")
        Me.ImageList1.Images.SetKeyName(55, "Boton publicar lote 3.png")
        Me.ImageList1.Images.SetKeyName(56, "Boton publicar lote.png")
        Me.ImageList1.Images.SetKeyName(57, "Boton reconocer y extraer datos del lote.png")
        Me.ImageList1.Images.SetKeyName(58, "Botón Sharepoint.png")
        Me.ImageList1.Images.SetKeyName(59, "Botón Elvenix.png")
        Me.ImageList1.Images.SetKeyName(60, "Boton volver al primer doc - Copy.png")
        Me.ImageList1.Images.SetKeyName(61, "Boton volver al primer doc.png")
        Me.ImageList1.Images.SetKeyName(62, "Boton.png")
        Me.ImageList1.Images.SetKeyName(63, "BotonAgregarFoto.ico")
        Me.ImageList1.Images.SetKeyName(64, "botonBackColor.png")
        Me.ImageList1.Images.SetKeyName(65, "botonCancel.png")
        Me.ImageList1.Images.SetKeyName(66, "botonCancelSmall.png")
        Me.ImageList1.Images.SetKeyName(67, "botonCancelSmall1.png")
        Me.ImageList1.Images.SetKeyName(68, "BotonDown.png")
        Me.ImageList1.Images.SetKeyName(69, "BotonForeColor.png")
        Me.ImageList1.Images.SetKeyName(70, "BotonGuardarTrabajo.png")
        Me.ImageList1.Images.SetKeyName(71, "botonNotas.png")
        Me.ImageList1.Images.SetKeyName(72, "BOTON-OFF-CHIQUI.jpg")
        Me.ImageList1.Images.SetKeyName(73, "BOTON-ON-CHIQUI.jpg")
        Me.ImageList1.Images.SetKeyName(74, "botonRefresh.png")
        Me.ImageList1.Images.SetKeyName(75, "botonText.png")
        Me.ImageList1.Images.SetKeyName(76, "BotonTransparentColor.png")
        Me.ImageList1.Images.SetKeyName(77, "BotonUp.png")
        Me.ImageList1.Images.SetKeyName(78, "botonViewNone.png")
        Me.ImageList1.Images.SetKeyName(79, "botonViewRightLeft.png")
        Me.ImageList1.Images.SetKeyName(80, "botonViewTopBottom.png")
        Me.ImageList1.Images.SetKeyName(81, "btnAddButton.png")
        Me.ImageList1.Images.SetKeyName(82, "btnAddDocumentViewer.png")
        Me.ImageList1.Images.SetKeyName(83, "btnAddField.png")
        Me.ImageList1.Images.SetKeyName(84, "btnAddMonitor.png")
        Me.ImageList1.Images.SetKeyName(85, "btnAddSection.png")
        Me.ImageList1.Images.SetKeyName(86, "btnAddSignaturePad.png")
        Me.ImageList1.Images.SetKeyName(87, "btnAddVideo.png")
        Me.ImageList1.Images.SetKeyName(88, "btnAddVideoCapture.png")
        Me.ImageList1.Images.SetKeyName(89, "btnAddWeb.png")
        Me.ImageList1.Images.SetKeyName(90, "btnAddWorkflow.png")
        Me.ImageList1.Images.SetKeyName(91, "btnBackColor.png")
        Me.ImageList1.Images.SetKeyName(92, "btnBringFront.png")
        Me.ImageList1.Images.SetKeyName(93, "btnCopyAllPages.png")
        Me.ImageList1.Images.SetKeyName(94, "btnCopyPages.png")
        Me.ImageList1.Images.SetKeyName(95, "btnDeleteItem.png")
        Me.ImageList1.Images.SetKeyName(96, "btnDeletePages.png")
        Me.ImageList1.Images.SetKeyName(97, "btnfingerprint.png")
        Me.ImageList1.Images.SetKeyName(98, "btnForeColor.png")
        Me.ImageList1.Images.SetKeyName(99, "btnItemMove.png")
        Me.ImageList1.Images.SetKeyName(100, "btnMerge.png")
        Me.ImageList1.Images.SetKeyName(101, "btnNotes.png")
        Me.ImageList1.Images.SetKeyName(102, "btnOff.png")
        Me.ImageList1.Images.SetKeyName(103, "btnOn.png")
        Me.ImageList1.Images.SetKeyName(104, "btnPageFoward.png")
        Me.ImageList1.Images.SetKeyName(105, "btnPageRewind.png")
        Me.ImageList1.Images.SetKeyName(106, "btnPastePages.png")
        Me.ImageList1.Images.SetKeyName(107, "btnResize.png")
        Me.ImageList1.Images.SetKeyName(108, "btnRotateAllPages.png")
        Me.ImageList1.Images.SetKeyName(109, "btnRotateLeft.png")
        Me.ImageList1.Images.SetKeyName(110, "btnRotateRight.png")
        Me.ImageList1.Images.SetKeyName(111, "btnSendToBack.png")
        Me.ImageList1.Images.SetKeyName(112, "btnShowBytes.png")
        Me.ImageList1.Images.SetKeyName(113, "btnTransparent.png")
        Me.ImageList1.Images.SetKeyName(114, "btnUseAlternateImage.png")
        Me.ImageList1.Images.SetKeyName(115, "btnUseAlternateImage1.png")
        Me.ImageList1.Images.SetKeyName(116, "btnWorkbencClean.png")
        Me.ImageList1.Images.SetKeyName(117, "btnWorkbencDelete.png")
        Me.ImageList1.Images.SetKeyName(118, "btnWorkbenchEdit.png")
        Me.ImageList1.Images.SetKeyName(119, "btnWorkbenchPDF.png")
        Me.ImageList1.Images.SetKeyName(120, "btnWorkbenchRefres.png")
        Me.ImageList1.Images.SetKeyName(121, "btnWorkbenchReload.png")
        Me.ImageList1.Images.SetKeyName(122, "btnWorkbenchSave.png")
        Me.ImageList1.Images.SetKeyName(123, "btnWorkenchPrint.png")
        Me.ImageList1.Images.SetKeyName(124, "camera-photo-5.ico")
        Me.ImageList1.Images.SetKeyName(125, "RenvilixLogo (1).jpg")
        Me.ImageList1.Images.SetKeyName(126, "RenvilixLogo.jpg")
        Me.ImageList1.Images.SetKeyName(127, "RenvilixPanelConfig.jpg")
        Me.ImageList1.Images.SetKeyName(128, "RenvilixPanelConfig2.jpg")
        Me.ImageList1.Images.SetKeyName(129, "RenvilixPresentación2 copia.jpg")
        Me.ImageList1.Images.SetKeyName(130, "Dralanex-NewLogo.png")
        Me.ImageList1.Images.SetKeyName(131, "clipboard_cut.png")
        Me.ImageList1.Images.SetKeyName(132, "configure-5.ico")
        Me.ImageList1.Images.SetKeyName(133, "configure-5.png")
        Me.ImageList1.Images.SetKeyName(134, "configure-51.ico")
        Me.ImageList1.Images.SetKeyName(135, "configure-toolbars.ico")
        Me.ImageList1.Images.SetKeyName(136, "configure-toolbars.png")
        Me.ImageList1.Images.SetKeyName(137, "dialog-cancel-4.png")
        Me.ImageList1.Images.SetKeyName(138, "dialog-ok-2.ico")
        Me.ImageList1.Images.SetKeyName(139, "dialog-ok-2.png")
        Me.ImageList1.Images.SetKeyName(140, "dialog-ok-3.ico")
        Me.ImageList1.Images.SetKeyName(141, "dialog-ok-apply-6.png")
        Me.ImageList1.Images.SetKeyName(142, "dialog-ok-apply-61.png")
        Me.ImageList1.Images.SetKeyName(143, "document-new-3 (1).ico")
        Me.ImageList1.Images.SetKeyName(144, "document-new-3.ico")
        Me.ImageList1.Images.SetKeyName(145, "document-new-6.png")
        Me.ImageList1.Images.SetKeyName(146, "document-preview.png")
        Me.ImageList1.Images.SetKeyName(147, "document-preview1.png")
        Me.ImageList1.Images.SetKeyName(148, "document-print-5.png")
        Me.ImageList1.Images.SetKeyName(149, "document-print-frame-2.ico")
        Me.ImageList1.Images.SetKeyName(150, "document-properties-2.png")
        Me.ImageList1.Images.SetKeyName(151, "document-save-5.ico")
        Me.ImageList1.Images.SetKeyName(152, "document-save-5.png")
        Me.ImageList1.Images.SetKeyName(153, "document-save-7 (1).png")
        Me.ImageList1.Images.SetKeyName(154, "document-save-7.png")
        Me.ImageList1.Images.SetKeyName(155, "document-send.ico")
        Me.ImageList1.Images.SetKeyName(156, "document-sign-3.png")
        Me.ImageList1.Images.SetKeyName(157, "download-3.ico")
        Me.ImageList1.Images.SetKeyName(158, "download-31.ico")
        Me.ImageList1.Images.SetKeyName(159, "draw-eraser-2.png")
        Me.ImageList1.Images.SetKeyName(160, "draw-text-2.png")
        Me.ImageList1.Images.SetKeyName(161, "edit-add.ico")
        Me.ImageList1.Images.SetKeyName(162, "edit-add.png")
        Me.ImageList1.Images.SetKeyName(163, "edit-add-4.ico")
        Me.ImageList1.Images.SetKeyName(164, "edit-clear-3.png")
        Me.ImageList1.Images.SetKeyName(165, "edit-copy-3.ico")
        Me.ImageList1.Images.SetKeyName(166, "edit-copy-3.png")
        Me.ImageList1.Images.SetKeyName(167, "edit-cut-4.png")
        Me.ImageList1.Images.SetKeyName(168, "edit-cut-5.ico")
        Me.ImageList1.Images.SetKeyName(169, "edit-cut-6.png")
        Me.ImageList1.Images.SetKeyName(170, "edit-cut-7.ico")
        Me.ImageList1.Images.SetKeyName(171, "edit-delete-6.png")
        Me.ImageList1.Images.SetKeyName(172, "edit-find-9.ico")
        Me.ImageList1.Images.SetKeyName(173, "edit-find-and-replace-2.ico")
        Me.ImageList1.Images.SetKeyName(174, "edit-find-replace-4.png")
        Me.ImageList1.Images.SetKeyName(175, "edit-find-user.ico")
        Me.ImageList1.Images.SetKeyName(176, "edit-history.png")
        Me.ImageList1.Images.SetKeyName(177, "edit-paste-3.ico")
        Me.ImageList1.Images.SetKeyName(178, "ExtractZone.png")
        Me.ImageList1.Images.SetKeyName(179, "flag-br.ico")
        Me.ImageList1.Images.SetKeyName(180, "flag-br1.ico")
        Me.ImageList1.Images.SetKeyName(181, "flag-fr.png")
        Me.ImageList1.Images.SetKeyName(182, "folder-new-8.png")
        Me.ImageList1.Images.SetKeyName(183, "fondo transparente-Icono.png")
        Me.ImageList1.Images.SetKeyName(184, "FondoBarra.png")
        Me.ImageList1.Images.SetKeyName(185, "FondoBlanco.png")
        Me.ImageList1.Images.SetKeyName(186, "FondoLogin.png")
        Me.ImageList1.Images.SetKeyName(187, "Fondos-03.png")
        Me.ImageList1.Images.SetKeyName(188, "Fondos-05.png")
        Me.ImageList1.Images.SetKeyName(189, "Fondos-06.png")
        Me.ImageList1.Images.SetKeyName(190, "Fondos-051.png")
        Me.ImageList1.Images.SetKeyName(191, "FondoSeccion.png")
        Me.ImageList1.Images.SetKeyName(192, "FondoToolbar.png")
        Me.ImageList1.Images.SetKeyName(193, "format-text-color.png")
        Me.ImageList1.Images.SetKeyName(194, "gnumeric.png")
        Me.ImageList1.Images.SetKeyName(195, "graphics.png")
        Me.ImageList1.Images.SetKeyName(196, "graphics-scanner.png")
        Me.ImageList1.Images.SetKeyName(197, "help-2 (1).png")
        Me.ImageList1.Images.SetKeyName(198, "help-2.png")
        Me.ImageList1.Images.SetKeyName(199, "icon-ImportFolder.png")
        Me.ImageList1.Images.SetKeyName(200, "icon-ImportFolder1.png")
        Me.ImageList1.Images.SetKeyName(201, "Icono.png")
        Me.ImageList1.Images.SetKeyName(202, "Image1.png")
        Me.ImageList1.Images.SetKeyName(203, "images.png")
        Me.ImageList1.Images.SetKeyName(204, "Ingreso telmeren-02.png")
        Me.ImageList1.Images.SetKeyName(205, "insert-image-3.png")
        Me.ImageList1.Images.SetKeyName(206, "kcharselect-2.png")
        Me.ImageList1.Images.SetKeyName(207, "kghostview-4.png")
        Me.ImageList1.Images.SetKeyName(208, "klaptop.png")
        Me.ImageList1.Images.SetKeyName(209, "kspread-4.ico")
        Me.ImageList1.Images.SetKeyName(210, "list-add-5.ico")
        Me.ImageList1.Images.SetKeyName(211, "Login-Back-Recortado.png")
        Me.ImageList1.Images.SetKeyName(212, "Login-Back-Recortado1.png")
        Me.ImageList1.Images.SetKeyName(213, "Login-Back-Recortado2.png")
        Me.ImageList1.Images.SetKeyName(214, "Login-Back-Recortado3.png")
        Me.ImageList1.Images.SetKeyName(215, "Logo.png")
        Me.ImageList1.Images.SetKeyName(216, "logo_elvenix.jpg")
        Me.ImageList1.Images.SetKeyName(217, "Logo1.png")
        Me.ImageList1.Images.SetKeyName(218, "media-optical-video-new.png")
        Me.ImageList1.Images.SetKeyName(219, "media-playback-start.ico")
        Me.ImageList1.Images.SetKeyName(220, "media-playback-start-3.ico")
        Me.ImageList1.Images.SetKeyName(221, "media-playback-start-3.png")
        Me.ImageList1.Images.SetKeyName(222, "media-playback-start-7.png")
        Me.ImageList1.Images.SetKeyName(223, "media-playback-start-9.ico")
        Me.ImageList1.Images.SetKeyName(224, "media-playback-start-31.ico")
        Me.ImageList1.Images.SetKeyName(225, "media-playback-stop-2.ico")
        Me.ImageList1.Images.SetKeyName(226, "media-playback-stop-3.ico")
        Me.ImageList1.Images.SetKeyName(227, "multimedia-video.png")
        Me.ImageList1.Images.SetKeyName(228, "note-2-128.png")
        Me.ImageList1.Images.SetKeyName(229, "object-rotate-left.png")
        Me.ImageList1.Images.SetKeyName(230, "object-rotate-right.png")
        Me.ImageList1.Images.SetKeyName(231, "office-chart-bar.ico")
        Me.ImageList1.Images.SetKeyName(232, "office-chart-pie.png")
        Me.ImageList1.Images.SetKeyName(233, "office-word_processor.png")
        Me.ImageList1.Images.SetKeyName(234, "package-x-generic.ico")
        Me.ImageList1.Images.SetKeyName(235, "page-2sides.ico")
        Me.ImageList1.Images.SetKeyName(236, "pin-icon.png")
        Me.ImageList1.Images.SetKeyName(237, "process-stop-8.ico")
        Me.ImageList1.Images.SetKeyName(238, "quickopen.png")
        Me.ImageList1.Images.SetKeyName(239, "run-build-configure.ico")
        Me.ImageList1.Images.SetKeyName(240, "Scan.png")
        Me.ImageList1.Images.SetKeyName(241, "Separador.jpg")
        Me.ImageList1.Images.SetKeyName(242, "Separador2.jpg")
        Me.ImageList1.Images.SetKeyName(243, "Separador3.jpg")
        Me.ImageList1.Images.SetKeyName(244, "Separador4.jpg")
        Me.ImageList1.Images.SetKeyName(245, "Separador5.jpg")
        Me.ImageList1.Images.SetKeyName(246, "Separador41.jpg")
        Me.ImageList1.Images.SetKeyName(247, "Sharepoint.png")
        Me.ImageList1.Images.SetKeyName(248, "system-run-3.png")
        Me.ImageList1.Images.SetKeyName(249, "system-search-3.ico")
        Me.ImageList1.Images.SetKeyName(250, "Elvenix - fondo transparente.png")
        Me.ImageList1.Images.SetKeyName(251, "Toolbar.jpg")
        Me.ImageList1.Images.SetKeyName(252, "transform-crop.png")
        Me.ImageList1.Images.SetKeyName(253, "transform-rotate-2.ico")
        Me.ImageList1.Images.SetKeyName(254, "transform-rotate-2.png")
        Me.ImageList1.Images.SetKeyName(255, "unpin.png")
        Me.ImageList1.Images.SetKeyName(256, "user-away-2.ico")
        Me.ImageList1.Images.SetKeyName(257, "view-choose-2.ico")
        Me.ImageList1.Images.SetKeyName(258, "view-refresh-3.png")
        Me.ImageList1.Images.SetKeyName(259, "view-refresh-4.ico")
        Me.ImageList1.Images.SetKeyName(260, "view-remove-3.ico")
        Me.ImageList1.Images.SetKeyName(261, "view-split-left-right-2.ico")
        Me.ImageList1.Images.SetKeyName(262, "view-split-top-bottom-2.ico")
        Me.ImageList1.Images.SetKeyName(263, "webexport.png")
        Me.ImageList1.Images.SetKeyName(264, "zoom-fit-best-2.ico")
        Me.ImageList1.Images.SetKeyName(265, "zoom-fit-best-2.png")
        Me.ImageList1.Images.SetKeyName(266, "zoom-fit-best-4.ico")
        Me.ImageList1.Images.SetKeyName(267, "zoom-in-3.ico")
        Me.ImageList1.Images.SetKeyName(268, "zoom-in-3.png")
        Me.ImageList1.Images.SetKeyName(269, "zoom-original-2.ico")
        Me.ImageList1.Images.SetKeyName(270, "zoom-original-2.png")
        Me.ImageList1.Images.SetKeyName(271, "zoom-out-3.ico")
        Me.ImageList1.Images.SetKeyName(272, "zoom-out-3.png")
        '
        'oPictureBoxTemplateImageTh
        '
        Me.oPictureBoxTemplateImageTh.ImageZoomScale = New Decimal(New Integer() {5, 0, 0, 65536})
        resources.ApplyResources(Me.oPictureBoxTemplateImageTh, "oPictureBoxTemplateImageTh")
        Me.oPictureBoxTemplateImageTh.Name = "oPictureBoxTemplateImageTh"
        Me.oPictureBoxTemplateImageTh.ThPage = Nothing
        Me.oPictureBoxTemplateImageTh.ZoomType = DraviVo.ZoomType.ZoomFit
        '
        'PanelRecognitionConfig
        '
        Me.PanelRecognitionConfig.Controls.Add(Me.btnConfigSet)
        Me.PanelRecognitionConfig.Controls.Add(Me.btnConfigTemplate)
        Me.PanelRecognitionConfig.Controls.Add(Me.oTabConfig)
        resources.ApplyResources(Me.PanelRecognitionConfig, "PanelRecognitionConfig")
        Me.PanelRecognitionConfig.Name = "PanelRecognitionConfig"
        '
        'frmImageRecongnition
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.PanelRecognitionConfig)
        Me.Controls.Add(Me.tsConfig)
        Me.Controls.Add(Me.oPictureBoxTemplateImageTh)
        Me.Controls.Add(Me.TableLayoutPanel_OCR)
        Me.Controls.Add(Me.tsTestPage)
        Me.Controls.Add(Me.oPictureBoxTemplateFinger)
        Me.Controls.Add(Me.tsTemplate)
        Me.Controls.Add(Me.btnTemplateDelete2)
        Me.Controls.Add(Me.oPictureBoxTestFinger)
        Me.Controls.Add(Me.gbProcessing)
        Me.Name = "frmImageRecongnition"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.oTabConfig.ResumeLayout(False)
        Me.TabPageSet.ResumeLayout(False)
        Me.oTabTemplate.ResumeLayout(False)
        Me.TabPageRecognition.ResumeLayout(False)
        Me.TabPageRecognition.PerformLayout()
        CType(Me.n_GlobalBagsOfWordsMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_GlobalSimilarityMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_ColorDistributionToleranceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_GlobalZonalMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_2ndZonalMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPageNo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_GlobalOCRMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_1stZonalMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_GlobalSizeMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.n_GlobalBytesMatchingLvl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageRecognizePatterns.ResumeLayout(False)
        Me.TabPageRecognizePatterns.PerformLayout()
        CType(Me.nupFingerPrintsBoldBlocksGrow, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupFingerPrintsBoldBlocksCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageRecognizeScript.ResumeLayout(False)
        Me.TabPageRecognizeScript.PerformLayout()
        Me.PanelScript.ResumeLayout(False)
        Me.ToolStrip3.ResumeLayout(False)
        Me.ToolStrip3.PerformLayout()
        Me.TabPageRecognizeTextSimilarity.ResumeLayout(False)
        Me.TabPageRecognizeTextSimilarity.PerformLayout()
        Me.ToolStripTextSimilarityExtract.ResumeLayout(False)
        Me.ToolStripTextSimilarityExtract.PerformLayout()
        Me.ToolStripTextSimilarity.ResumeLayout(False)
        Me.ToolStripTextSimilarity.PerformLayout()
        Me.TabPageRecognizeBagsOfWords.ResumeLayout(False)
        Me.TabPageRecognizeBagsOfWords.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.nupBagsOfWordsCriteriaParam3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsCriteriaParam2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsCriteriaParam1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsErr2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsValue1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsValue2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsValue3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsErr3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupBagsOfWordsErr1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageExtraction.ResumeLayout(False)
        Me.PanelFieldExtractPick.ResumeLayout(False)
        Me.gbOCR.ResumeLayout(False)
        Me.gbOCR.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.tabOCR.ResumeLayout(False)
        Me.tabOCRCleanUp.ResumeLayout(False)
        Me.PanelCleanUpRuleList.ResumeLayout(False)
        Me.tsFieldOCRCleanUp.ResumeLayout(False)
        Me.tsFieldOCRCleanUp.PerformLayout()
        Me.PanelCleanUpRuleEdit.ResumeLayout(False)
        Me.ts_RuleEditCreate.ResumeLayout(False)
        Me.ts_RuleEditCreate.PerformLayout()
        Me.ts_RuleEditNavigate.ResumeLayout(False)
        Me.ts_RuleEditNavigate.PerformLayout()
        Me.TabOCRImageEnhance.ResumeLayout(False)
        Me.TabOCRImageEnhance.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        CType(Me.tb1OCRZoneImgFilters, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tb2OCRZoneImgFilters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabOCRScripting.ResumeLayout(False)
        Me.tsRuleScripting.ResumeLayout(False)
        Me.tsRuleScripting.PerformLayout()
        Me.tabOCRGeneral.ResumeLayout(False)
        Me.bgOCRFieldRecognition.ResumeLayout(False)
        Me.bgOCRFieldRecognition.PerformLayout()
        CType(Me.nRecognitionRulesOCR_Incidence, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip5.ResumeLayout(False)
        Me.ToolStrip5.PerformLayout()
        Me.PanelFieldExtractConfig.ResumeLayout(False)
        Me.PanelFieldExtractConfig.PerformLayout()
        Me.TabPageTemplate.ResumeLayout(False)
        Me.TabPageTemplate.PerformLayout()
        Me.PnlAutoTemplate.ResumeLayout(False)
        Me.tsConfig.ResumeLayout(False)
        Me.tsConfig.PerformLayout()
        Me.TableLayoutPanel_OCR.ResumeLayout(False)
        Me.TableLayoutPanel_OCR.PerformLayout()
        Me.tsFieldOCRCleanUpRuleCleaned.ResumeLayout(False)
        Me.tsFieldOCRCleanUpRuleCleaned.PerformLayout()
        Me.tsFieldOCRCleanUpRuleRaw.ResumeLayout(False)
        Me.tsFieldOCRCleanUpRuleRaw.PerformLayout()
        Me.gbProcessing.ResumeLayout(False)
        CType(Me.picProcessingClock, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsTestPage.ResumeLayout(False)
        Me.tsTestPage.PerformLayout()
        CType(Me.oPictureBoxTemplateFinger, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsTemplate.ResumeLayout(False)
        Me.tsTemplate.PerformLayout()
        CType(Me.oPictureBoxTestFinger, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelRecognitionConfig.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
