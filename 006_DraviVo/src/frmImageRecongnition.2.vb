' Provides the editor for image recognition configurations that are stored as XML files under
' WorkingPath and named after each configuration. The constructor applies visual styling and shows
' or hides features from the pipe-separated startup flags. ShowForm then fills the configuration
' list and field lists, optionally preselects a configuration and template, loads a test image and
' opens the form modally. ConfigurationCreate asks for a name, saves an empty configuration and
' reloads it through ConfigurationGet, which replaces the shared CurrentConfig. ConfigurationSave
' fills in missing template fingerprints and auto fields before writing. Option Compare Text makes
' every = and Select Case string comparison here case-insensitive.
Option Compare Text

Imports DraviVo.ThImgOps
Imports MelnoRo
Imports MelnoRo.Localizations
Imports System.Buffer
Imports System.IO

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The configuration being edited; ConfigurationGet replaces it whole, and its ConfigName
    ''' decides whether a selection needs reloading.
    ''' </summary>
    Dim CurrentConfig As New ThImgRecognitionConfig
    ''' <summary>
    ''' ConfigurationGet sets this to Nothing whenever another configuration is loaded, so no
    ''' template from the previous configuration stays current.
    ''' </summary>
    Dim CurrentTemplate As New ThImgRecognitionTemplate

    ''' <summary>
    ''' Viewer for the test image; when it holds a page, ConfigurationCreate builds the first
    ''' template of a new configuration from that page.
    ''' </summary>
    Dim WithEvents oPictureBoxTestImageTh As New ThPageViewer
    Dim oTestPage As New ThDocumentPage

    ''' <summary>
    ''' These 20 by 20 dimensions match the literal grid size that ConfigurationSave passes to
    ''' ImgOpsFingerPrintSet.
    ''' </summary>
    Dim FingerDimensionX As Integer = 20
    Dim FingerDimensionY As Integer = 20
    Dim FingerprintTxt As New List(Of System.Windows.Forms.Label)

    Sub New(defaultWorkset As Object)
        InitializeComponent()
        Try
            Dim sMsg As String = ""

            ' Stored before the styling calls so that it is set even if a later step throws.
            DefaultWorksetName = defaultWorkset

            Dim oVisualTemplate As ThDralanexConfigVisualTemplate = Nothing
            Dim errorMsg As String = ""
            ' A styling failure is only reported, and construction continues with the default
            ' look.
            If Not DralanexVisualCustomizationGet(oVisualTemplate, errorMsg, sMsg) Then
                ShowMsg(sMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            End If
            If Not DralanexVisualCustomizationStylingFromTemplate("", Me, oVisualTemplate, sMsg) Then ShowMsg(sMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)


            ' The flags string is wrapped in pipes so that only whole tokens match; for
            ' "A|RecognitionShowLines" the test searches "|A|RecognitionShowLines|", while a token
            ' such as "RecognitionShowLinesX" would not match.
            If InStr("|" & ckConfig.oDralanexConfig.GeneralStartupConfigs & "|", "|RecognitionEnableAutoTemplate|", CompareMethod.Text) > 0 Then PnlAutoTemplate.Visible = True
            If InStr("|" & ckConfig.oDralanexConfig.GeneralStartupConfigs & "|", "|RecognitionShowLines|", CompareMethod.Text) > 0 Then btn_ConfigOCRShowLines.Enabled = True
            If InStr("|" & ckConfig.oDralanexConfig.GeneralStartupConfigs & "|", "|RecognitionShowZones|", CompareMethod.Text) > 0 Then btnConfigOCRZoneAdv.Enabled = True
            ' This flag works the other way round: the image enhancement tab is removed unless the
            ' flag is present.
            If InStr("|" & ckConfig.oDralanexConfig.GeneralStartupConfigs & "|", "|RecognitionOCRImageEnhance|", CompareMethod.Text) = 0 Then
                For Each oTab In tabOCR.TabPages
                    If oTab.name = "TabOCRImageEnhance" Then tabOCR.TabPages.Remove(oTab)
                Next
            End If

            ' Both language combos receive the same dictionary list in the same order.
            Dim oDictionaryList = ThOCRLib.GetAvailableDictionaries()

            cmbBagsOfWordsExtractionLanguage.Items.Clear()
            cmbTestSimilarityExtractLang.Items.Clear()
            For Each sLanguage In oDictionaryList
                cmbTestSimilarityExtractLang.Items.Add(sLanguage)
                cmbBagsOfWordsExtractionLanguage.Items.Add(sLanguage)
            Next

            UiCleanUpRules(cmbFieldOCRCleanUpRule)
            ' The pattern recognition tab is removed in every case, not under a flag.
            For Each oTab In oTabTemplate.TabPages
                If oTab.name = "TabPageRecognizePatterns" Then oTabTemplate.TabPages.Remove(oTab)
            Next

            UiCommonTabIndexForm(Me)

            ' Buttons that test against the template get the single-arrow icon, and those that
            ' test against the test image get the double-arrow icon.
            btnRecognizePerScriptingTestTemplate.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnRecognizePerScriptingTestTemplate.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-3.ico"))

            btnRecognizePerScriptingTestImage.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnRecognizePerScriptingTestImage.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-double-3.ico"))


            btnTextSimilarityClear.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnTextSimilarityClear.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton borrar.png"))

            btnTextSimilarityGetFromTemplate.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnTextSimilarityGetFromTemplate.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton notas.png"))

            btnTextSimilarityGetFromTest.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnTextSimilarityGetFromTest.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton notas.png"))

            btnTestSimilarityTestTemplate.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnTestSimilarityTestTemplate.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-3.ico"))

            btnTestSimilarityTestTest.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnTestSimilarityTestTest.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-double-3.ico"))

            btnBagsOfWordsClear.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnBagsOfWordsClear.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton borrar.png"))

            btnBagsOfWordsTestOnTemplate.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnBagsOfWordsTestOnTemplate.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-3.ico"))

            btnBagsOfWordsTestOnTestImage.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnBagsOfWordsTestOnTestImage.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-double-3.ico"))


            btn_ConfigOCRZone.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btn_ConfigOCRZone.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("btnSendToBack.png"))

            btnConfigOCRZoneAdv.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnConfigOCRZoneAdv.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton engranaje.png"))

            btn_ConfigOCRReadTemplate.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btn_ConfigOCRReadTemplate.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-3.ico"))
            btn_ConfigOCRReadTest.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btn_ConfigOCRReadTest.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("arrow-right-double-3.ico"))

            btnFieldOCRCleanUpCopy.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnFieldOCRCleanUpCopy.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("btnCopyAllPages.png"))
            btnFieldOCRCleanUpPaste.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnFieldOCRCleanUpPaste.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("btnMerge.png"))
            btnFieldOCRCleanUpRuleDelete.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnFieldOCRCleanUpRuleDelete.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton eliminar lote 2.png"))

            btnFieldOCRTestAll.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnFieldOCRTestAll.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton digitalizar 3.png"))
            btnFieldOCRTestToHere.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnFieldOCRTestToHere.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton digitalizar 2.png"))
            btnFieldOCRTestSelected.ImageScaling = ToolStripItemImageScaling.SizeToFit
            btnFieldOCRTestSelected.Image = ImageList1.Images(ImageList1.Images.IndexOfKey("Boton digitalizar.png"))

            ' Only the Tesseract page mode combo is filled with both extra options turned on.
            SetComboCaptureStrategies(cmbTestSimilarityExtractMode, False, False, False)
            SetComboCaptureStrategies(cmbBagsOfWordsExtractionConfig, False, False, False)
            SetComboCaptureStrategies(cmbTesseractPageMode, False, True, True)

            ' The toolbar is docked to the top and the list fills the space that is left.
            tsFieldOCRCleanUp.Dock = DockStyle.Top
            lvFieldOCRCleanUp.Dock = DockStyle.Fill
        Catch ex As Exception
            ' Any failure during setup is reported with this prefix, but the form is still
            ' constructed.
            ShowMsg("ImageRecognitionVisualCustomization: " & ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
        End Try
    End Sub
    Private _FieldOCRSplit As Integer = 0
    ''' <summary>
    ''' Setting this value calls the resize handler with no arguments, so the layout is recomputed
    ''' at once rather than on the next resize.
    ''' </summary>
    Public Property FieldOCRSplit As Integer
        Get
            Return _FieldOCRSplit
        End Get
        Set(value As Integer)
            _FieldOCRSplit = value
            frmImageRecongnition_ParentResize(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' ASCII record separator character, held as an Object.
    ''' </summary>
    Dim ruleNewLineSeparator As Object = ChrW(30)

    ''' <summary>
    ''' Returns False without showing anything when a given test image path does not exist. Returns
    ''' True only after the modal dialog has closed, and False if any step throws.
    ''' </summary>
    Public Function ShowForm(libraryRecognitionPath As String, oThFields As List(Of ThField), Optional configurationName As String = "", Optional templateName As String = "", Optional sImageTestPath As String = "", Optional ByVal oDralanexPageTest As ThDocumentPage = Nothing) As Boolean
        Try
            Dim sMsg As String = ""

            WorkingPath = libraryRecognitionPath
            If sImageTestPath <> "" Then
                If Not File.Exists(sImageTestPath) Then
                    Return False
                End If
            End If

            ' The list must be refreshed before a name is selected, so that ConfigurationGet can
            ' load that name from its XML file.
            ConfigurationRefreshList(False)

            If configurationName <> "" Then
                cmbConfigurationList.Text = configurationName
                ConfigurationGet()
            End If
            ' The template is selected only after the configuration has been loaded.
            If templateName <> "" Then
                cmbTemplatesList.Text = templateName
                TemplateGet()
            End If

            cmbMatchingBarcodeName.Items.Clear()

            cmbFieldList.Items.Clear()
            For Each oField In oThFields
                ' Only fields whose scope is "Page", "Page Inherit" or "Page Temp" go to the
                ' barcode name combo. For example, a field with scope "Document" still appears in
                ' the auto-template list, the field list and the matching field list.
                Select Case oField.FieldScope
                    Case "Page", "Page Inherit", "Page Temp"
                        cmbMatchingBarcodeName.Items.Add(oField.FieldName)
                        lv_AutoTemplateFields.Items.Add(oField.FieldName)
                    Case Else
                        lv_AutoTemplateFields.Items.Add(oField.FieldName)
                End Select

                cmbFieldList.Items.Add(oField.FieldName)
                cmbMatchingFieldName.Items.Add(oField.FieldName)
            Next
            lv_AutoTemplateFields.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            ' A page object takes precedence over a file path. If loading from the path fails, a
            ' message is shown and the form still opens.
            If oDralanexPageTest IsNot Nothing Then
                ImageLoadTestImageFromCkPage(oDralanexPageTest)
            Else
                If sImageTestPath <> "" Then
                    If Not ImageLoadTestImageFromFilePath(sImageTestPath, sMsg) Then
                        ShowMsg(sMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    End If
                End If
            End If

            oThubanFields = oThFields

            ' Blocks until the user closes the form.
            MyBase.ShowDialog()
            Return True


        Catch ex As Exception
            ShowMsg("DralanexRecoForm.ShowForm: " & ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so the Boolean comes back boxed as an Object. The name is
    ''' returned through configName. Cancel or an empty name, a name unfit for the file system, or a
    ''' name whose XML file already exists all give False.
    ''' </summary>
    Function ConfigurationRequestName(ByRef configName As String)
        Dim cancel As Boolean = False
        configName = ckConfig.UiShowPrompt(ckLocalizations.ImageRecognitionConfigName, "Dralanex Software", cancel)
        If cancel OrElse configName = "" Then Return (False)
        If Not ThGdip.DataValidateTextForFileSystem(configName) Then
            ShowMsg(ckLocalizations.ValidationText09, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            Return (False)
        End If
        ' WorkingPath and the name are joined without a separator; for example, "Reco\" and
        ' "Invoices" check "Reco\Invoices.XML".
        If File.Exists(WorkingPath & configName & ".XML") Then
            ShowMsg(ckLocalizations.ImageRecognitionConfigAlreadyExists, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            Return (False)
        End If

        Return (True)
    End Function
    ''' <summary>
    ''' Returns True whether or not a name was accepted, so a caller cannot detect cancellation from
    ''' the result.
    ''' </summary>
    Function ConfigurationCreate() As Boolean
        Dim configName = ""
        If ConfigurationRequestName(configName) Then
            Dim oConfig As New ThImgRecognitionConfig
            oConfig.ConfigName = configName
            oConfig.ConfigXMLPath = WorkingPath
            ' The file is saved first, because ConfigurationGet reads the configuration back from
            ' WorkingPath plus the name plus ".xml".
            oConfig.ConfigSave()

            ConfigurationRefreshList(False)
            cmbConfigurationList.Text = oConfig.ConfigName
            ConfigurationGet()

            If oPictureBoxTestImageTh.ThPage IsNot Nothing Then TemplateCreateFromViewer(oPictureBoxTestImageTh.ThPage, False)
        End If


        Return True



    End Function

    ''' <summary>
    ''' On Cancel, errMsg is set to "CANCEL" so that a caller can tell it apart from No, which
    ''' returns False with errMsg left unchanged.
    ''' </summary>
    Function ConfigurationSave(Optional ByRef errMsg As String = "") As Boolean
        Try
            If cmbConfigurationList.Text = "" Then
                ShowMsg(ckLocalizations.ImageRecognitionConfigSelectBeforeSave, MsgBoxStyle.Information, "Dralanex Software", 0)
                Return False
            End If

            Select Case ShowMsg(ckLocalizations.ImageRecognitionConfirmConfigSave, MsgBoxStyle.YesNoCancel, "Dralanex Software", 0)
                Case MsgBoxResult.Cancel
                    errMsg = "CANCEL"
                    Return False
                Case MsgBoxResult.No
                    Return False
            End Select

            ' A limit of zero or less disables this check. With a limit of 3 and three
            ' configurations listed, saving "A", which is already listed, goes ahead, while a new
            ' name "D" is blocked. The match is case-insensitive.
            If iMaxImgRecognitionTemplates > 0 AndAlso cmbConfigurationList.Items.Count >= iMaxImgRecognitionTemplates Then
                Dim oCurrentConfig As Boolean = False
                For Each oValue As Object In cmbConfigurationList.Items
                    If oValue = cmbConfigurationList.Text Then
                        oCurrentConfig = True
                        Exit For
                    End If
                Next
                If Not oCurrentConfig Then
                    ShowMsg(ckLocalizations.LProcessingLimitCrossed_RecogTemplates, MsgBoxStyle.Information, "Dralanex Software", 0)
                    Return False
                End If
            End If

            FieldExtractionUpdate()
            ' Templates without color distribution fingerprints get them from their image file on
            ' a 20 by 20 grid. Templates whose image file is missing are saved without
            ' fingerprints.
            For Each oTemplate In CurrentConfig.TemplateList
                If oTemplate.TemplateFingerprintsColorDistribution Is Nothing Then
                    If File.Exists(oTemplate.TemplateImagePath) Then
                        Dim oTestBitmap As Bitmap = ThGdip.ImgOpsGetReadOnlyBitmapFromFile(oTemplate.TemplateImagePath, "FromStream")
                        Dim oThPageTest As ThDocumentPage = Nothing
                        ThGdip.ImgOpsFingerPrintSet(oTestBitmap, 20, 20, 2, oTemplate, oThPageTest)
                        ' The bitmap is released right away so that the template image file is not
                        ' held open.
                        oTestBitmap.Dispose()
                    End If
                End If
            Next

            FieldExtractionUpdate()

            ' AutoFields is rebuilt from the checked list items, and only when auto-generation is
            ' on; otherwise it is saved empty.
            CurrentConfig.AutoFields.Clear()
            If CurrentConfig.AutoGenarateTemplates Then
                For Each oItem In lv_AutoTemplateFields.Items
                    Dim oField = New ThFieldValue
                    oField.FieldName = oItem.text
                    If oItem.checked Then CurrentConfig.AutoFields.Add(oField)
                Next
            End If

            CurrentConfig.ConfigSave()
            ' The transparent back color marks the save button as having nothing pending;
            ' ConfigurationGet resets it the same way after a load.
            btnConfigSave.BackColor = Color.Transparent
            Return True
        Catch ex As Exception
            ShowMsg("ConfigurationSave: " & ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads only when the selected name is not empty and differs, ignoring case, from the current
    ''' configuration. Selecting the same name again therefore keeps unsaved edits. Always returns
    ''' True unless an exception is thrown.
    ''' </summary>
    Function ConfigurationGet() As Object
        Dim sMsg As String = ""
        Dim newConfig As New ThImgRecognitionConfig
        Try
            If cmbConfigurationList.Text <> "" AndAlso cmbConfigurationList.Text <> CurrentConfig.ConfigName Then
                ProcessingShow(Me, ckLocalizations.ImageRecognitionLoadingConfig, ckLocalizations.ImageRecognitionLoadingConfig, 0, 0)


                oTabConfig.Enabled = True

                ' The file is parsed into a fresh object, so CurrentConfig is replaced only after
                ' a successful load.
                If ThGdip.ImgOpsCreateObjectFromXml(WorkingPath & cmbConfigurationList.Text & ".xml", newConfig, sMsg) Then
                    newConfig.ConfigXMLPath = WorkingPath
                    newConfig.ConfigName = cmbConfigurationList.Text

                    ' Each template's file paths are checked before the configuration becomes
                    ' current.
                    For Each oTemplate In newConfig.TemplateList
                        newConfig.ConfigCheckTemplatesFilePaths(oTemplate)
                    Next
                    CurrentConfig = newConfig
                    If CurrentConfig.ConfigEnabled Then
                        btnConfigOnOFF.Image = My.Resources.btnOn
                    Else
                        btnConfigOnOFF.Image = My.Resources.btnOff
                    End If
                    ' When auto-generation is on, each field in the list is checked only if a
                    ' field of the same name exists in AutoFields.
                    If Not CurrentConfig.AutoGenarateTemplates Then
                        chkAutogenarateTemplates.Checked = False
                    Else
                        chkAutogenarateTemplates.Checked = True
                        For Each oItem In lv_AutoTemplateFields.Items
                            oItem.checked = False
                            For Each oField In CurrentConfig.AutoFields
                                If oField.FieldName = oItem.text Then oItem.checked = True
                            Next
                        Next
                    End If

                    ' An empty string means no alert color. Otherwise the string is converted to
                    ' an ARGB integer; for example, "-65536" gives opaque red.
                    If CurrentConfig.OutputAlertColor = "" Then
                        chkColorImage.Checked = False
                    Else
                        btn_ColorPick.BackColor = Color.FromArgb(CurrentConfig.OutputAlertColor)
                        chkColorImage.Checked = True
                    End If

                    chkHiddenDoc.Checked = CurrentConfig.PageHiddenSeparator
                    ' A missing or empty recognition time is shown as "OnCapture".
                    If CurrentConfig.RecognitionTime = Nothing OrElse CurrentConfig.RecognitionTime = "" Then
                        cmbRecognitionTime.Text = "OnCapture"
                    Else
                        cmbRecognitionTime.Text = CurrentConfig.RecognitionTime
                    End If

                    chkUseAlternativeStream.Checked = CurrentConfig.UseAlternativeStream

                    TemplateRefreshList(False)
                    ' The previous template is dropped, and TemplateGet loads a new one only if
                    ' the refreshed template combo already shows a name.
                    CurrentTemplate = Nothing
                    If cmbTemplatesList.Items.Count > 0 Then
                        cmbTemplatesList.Enabled = True
                        If cmbTemplatesList.Text <> "" Then TemplateGet()
                    End If
                Else
                    ' On a load failure the form falls back to an empty configuration, disables
                    ' the configuration tab and clears the templates and image before showing the
                    ' parser's message.
                    CurrentConfig = New ThImgRecognitionConfig
                    oTabConfig.Enabled = False

                    cmbTemplatesList.Items.Clear()
                    TemplateRefreshList(False)
                    Image_ClearForm()
                    ShowMsg(sMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)

                End If
            End If

            btnConfigSave.BackColor = Color.Transparent
            Return True
        Catch ex As Exception
            ShowMsg("ConfigurationGet: " & ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            Return False
        Finally
            ' Runs on every path, including those where no processing indicator was shown.
            ProcessingEnd(Me)
        End Try
    End Function
End Class
