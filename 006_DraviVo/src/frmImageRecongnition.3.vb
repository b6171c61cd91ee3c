' Option Compare Text makes every = and Select Case string test in this file case-insensitive, so
' template names, extraction modes and the "Face" pattern match regardless of letter case. The
' code keeps recognition configurations as XML files in WorkingPath, moves the selected template's
' settings from the config into the form's controls (TemplateGet) and back again
' (TemplatesUpdate), and stores per-field extraction rules (FieldExtractionUpdate). All of it
' works on shared state: CurrentConfig, CurrentTemplate, the combo selections and the flags
' bUpdatingTemplateUI and bUpdatingFieldsExtraction. TemplateRefreshList refills the template
' combo and then calls TemplateGet. Edits change only the in-memory config and turn btnConfigSave
' gold to mark unsaved work.
Option Compare Text

Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Xml
Imports System.Xml.Serialization
Imports MelnoRo
Imports MelnoRo.Localizations
Imports DraviVo.ThConnectors
Imports DraviVo.ThConnectors_MSSQL
Imports DraviVo.ThConnectors_ODBC
Imports DraviVo.ThConnectors_ORCL
Imports DraviVo.ThEncryption
Imports DraviVo.ThFileManagers
Imports DraviVo.ThFileManagers.ThFileManager_Sharepoint
Imports DraviVo.ThImgOps
Imports Newtonsoft.Json
Imports OpenPop.Mime

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deletes the configuration named in the combo once the user confirms, removing its XML file
    ''' and any .tif of the same base name. Nothing happens if the XML file does not exist.
    ''' </summary>
    Public Sub ConfigurationDelete()
        If File.Exists(WorkingPath & cmbConfigurationList.Text & ".xml") = True Then
            ' Only an explicit Yes deletes; No and Cancel leave both files untouched.
            If ShowMsg(ImageRecognitionConfirmDelete, vbYesNoCancel, "Dralanex Software", 0) = vbYes Then
                File.Delete(WorkingPath & cmbConfigurationList.Text & ".xml")
                If File.Exists(WorkingPath & cmbConfigurationList.Text & ".tif") Then
                    File.Delete(WorkingPath & cmbConfigurationList.Text & ".tif")
                End If
                ' Si me creo uno nuevo en limpio e inválido
                CurrentConfig = New ThImgRecognitionConfig
                ' Rebuilding from disk removes the deleted name, because the list holds only the
                ' XML files that still exist.
                ConfigurationRefreshList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refills the configuration combo from the XML files in WorkingPath. With keepSelectedConfig
    ''' the previous text is captured before Items.Clear wipes the selection, then put back.
    ''' </summary>
    Public Sub ConfigurationRefreshList(Optional keepSelectedConfig As Boolean = False)
        Dim selectedConfig As String = ""
        If keepSelectedConfig Then
            selectedConfig = cmbConfigurationList.Text
        End If
        cmbConfigurationList.Items.Clear()
        ' A missing WorkingPath leaves the combo empty and raises no error.
        If Directory.Exists(WorkingPath) Then
            For Each strFile As String In Directory.GetFiles(WorkingPath)
                ' ToUpper lets files ending in .xml, .Xml or .XML all appear, shown by base name
                ' (for example "Invoices.xml" is listed as "Invoices").
                If Path.GetExtension(strFile).ToUpper = ".XML" Then
                    cmbConfigurationList.Items.Add(Path.GetFileNameWithoutExtension(strFile))
                End If
            Next
        End If
        ' The saved name is put back as text even if its file is now gone; an empty name leaves
        ' the combo blank.
        If selectedConfig <> "" Then
            cmbConfigurationList.Text = selectedConfig
        End If
    End Sub

#Region "Templates"

    ''' <summary>
    ''' Looks up the template in CurrentConfig whose name is the current text of the template combo.
    ''' </summary>
    Public Function TemplateGetSelected() As ThImgRecognitionTemplate
        Return CurrentConfig.TemplateGetByName(cmbTemplatesList.Text)
    End Function

    ''' <summary>
    ''' Loads the selected template into the form: fingerprint thumbnail, page viewer, every
    ''' recognizer checkbox and numeric, and then the field extraction rules. It returns True on
    ''' success or when the template is already loaded, and False after showing the error.
    ''' bUpdatingTemplateUI stays set for the whole call, so control-change handlers that reach
    ''' TemplatesUpdate exit early and do not write half-loaded values back into the template.
    ''' </summary>
    Public Function TemplateGet() As Boolean
        Dim cTempThPage As New ThDocumentPage
        Dim sDummyError As String = ""
        'set que impide la recursividad debido a los rebotes y regresos en los micro refrescos de pantalla al cambiar los estados de los controles en este procedimiento
        bUpdatingTemplateUI = True
        ' The Finally block clears bUpdatingTemplateUI on every exit, including the early Return
        ' and the error path.
        Try
            ' Skips the reload when the template and configuration named in the combos are the
            ' ones already held in CurrentTemplate and CurrentConfig. The comparison ignores case
            ' under Option Compare Text.
            If CurrentConfig Is Nothing = False AndAlso CurrentTemplate Is Nothing = False AndAlso cmbTemplatesList.Text = CurrentTemplate.TemplateName AndAlso cmbConfigurationList.Text = CurrentConfig.ConfigName Then
                Return True
            End If
            ' An empty template name takes the Else branch, which resets the form to a blank
            ' template.
            If cmbTemplatesList.Text <> "" Then
                'Get selected template
                Dim CurrentTemplate_ As ThImgRecognitionTemplate = TemplateGetSelected()
                'Update Fingerprint pic
                If oPictureBoxTemplateFinger.Image Is Nothing = False Then oPictureBoxTemplateFinger.Image.Dispose()
                ' Fingerprint zones and fingerprints are stored as strings in the template;
                ' TemplatesUpdate converts these arrays back with ImgOpsArrayToString.
                ImgFingerprintZones = ThGdip.ImgOpsStringToArray(CurrentTemplate_.TemplateFingerprintsZones)
                ' The fingerprint array lives in the picture box Tag, so TemplatesUpdate reads it
                ' from there when it saves.
                oPictureBoxTemplateFinger.Tag = ThGdip.ImgOpsStringToArray(CurrentTemplate_.TemplateFingerprints)
                ' The template image is opened read-only and reduced to a FingerDimensionX by
                ' FingerDimensionY thumbnail for the fingerprint preview.
                oPictureBoxTemplateFinger.Image = ThGdip.ImgOpsGetThumbnailFromBitmap(False, ThGdip.ImgOpsGetReadOnlyBitmapFromFile(CurrentTemplate_.TemplateImagePath, "FromStream"), FingerDimensionX, FingerDimensionY)
                ' Template file paths are checked before they are copied into the temporary page
                ' that the viewer displays.
                CurrentConfig.ConfigCheckTemplatesFilePaths(CurrentTemplate_)
                cTempThPage.PagePath = CurrentTemplate_.TemplateImagePath
                cTempThPage.PagePDFPath = CurrentTemplate_.TemplatePDFPath
                ' Any error text from building the page batch is written to sDummyError and never
                ' read, so a failure here does not stop the load.
                ImageCreateThBatchForPage(cTempThPage, sDummyError)
                ' The previous page is closed before the new ThPage is assigned and fitted to the
                ' viewer.
                oPictureBoxTemplateImageTh.ImageClose()
                oPictureBoxTemplateImageTh.ThPage = cTempThPage
                oPictureBoxTemplateImageTh.ImageFit()
                oPictureBoxTemplateImageTh.Visible = True
                oPictureBoxTemplateFinger.Visible = True
                'Recognizers
                If CurrentTemplate_.FirstZonalMatchingLvl > 0 Then
                    ' A zonal first level above zero is what marks form recognition as enabled;
                    ' TemplatesUpdate writes zeros when the box is unchecked, so the two methods
                    ' round-trip.
                    chk_RecognizePerForms.Checked = True
                    n_1stZonalMatchingLvl.Value = CurrentTemplate_.FirstZonalMatchingLvl
                    n_2ndZonalMatchingLvl.Value = CurrentTemplate_.SecondZonalMatchingLvl
                    n_GlobalZonalMatchingLvl.Value = CurrentTemplate_.GlobalZonalMatchingLvl
                    n_ColorDistributionToleranceLevel.Value = CurrentTemplate_.ColorDistributionToleranceLevel
                Else
                    chk_RecognizePerForms.Checked = False
                End If
                ' The bytes parameter is shown even when byte matching is off, so it survives
                ' being switched off and on again.
                txtTemplateKB.Text = CurrentTemplate_.GlobalBytesMatchingParameter
                If CurrentTemplate_.GlobalBytesMatchingLvl > 0 Then
                    chkRecognizePerBytes.Checked = True
                    n_GlobalBytesMatchingLvl.Value = CurrentTemplate_.GlobalBytesMatchingLvl
                Else
                    chkRecognizePerBytes.Checked = False
                End If
                ' The size parameter is stored as "width,height" by TemplatesUpdate; for example
                ' "2480,3508" fills width 2480 and height 3508.
                Dim aDimsSplitted() As String = Split(CurrentTemplate_.GlobalSizeMatchingParameter, ",")
                txtTemplateWidth.Text = aDimsSplitted(0)
                txtTemplateHeight.Text = aDimsSplitted(1)
                If CurrentTemplate_.GlobalSizeMatchingLvl > 0 Then
                    chkRecognizePerSize.Checked = True
                    n_GlobalSizeMatchingLvl.Value = CurrentTemplate_.GlobalSizeMatchingLvl
                Else
                    chkRecognizePerSize.Checked = False
                End If
                If CurrentTemplate_.GlobalOCRMatchingLvl > 0 Then
                    chkRecognizePerOCR.Checked = True
                    n_GlobalOCRMatchingLvl.Value = CurrentTemplate_.GlobalOCRMatchingLvl
                Else
                    chkRecognizePerOCR.Checked = False
                End If
                If CurrentTemplate_.PageNumberMatching > 0 Then
                    chkRecognizePerPageNo.Checked = True
                    ' A positive page number means page matching is on, and the number goes into
                    ' the page numeric.
                    txtPageNo.Value = CurrentTemplate_.PageNumberMatching
                Else
                    chkRecognizePerPageNo.Checked = False
                    ' The minimum is lowered to 0 first so that 0, the stored "disabled" value, is
                    ' accepted by the control.
                    txtPageNo.Minimum = 0
                    txtPageNo.Value = 0
                End If
                If CurrentTemplate_.BarcodeMatchingFieldName <> "" Then
                    chkRecognizePerBarcode.Checked = True
                    cmbMatchingBarcodeName.Text = CurrentTemplate_.BarcodeMatchingFieldName
                    txtMatchingBarcodeValues.Text = CurrentTemplate_.BarcodeMatchingFieldValues
                Else
                    chkRecognizePerBarcode.Checked = False
                    cmbMatchingBarcodeName.Text = ""
                    txtMatchingBarcodeValues.Text = ""
                End If
                If CurrentTemplate_.FieldMatchingFieldName <> "" Then
                    chkRecognizePerField.Checked = True
                    cmbMatchingFieldName.Text = CurrentTemplate_.FieldMatchingFieldName
                    txtMatchingFieldValues.Text = CurrentTemplate_.FieldMatchingFieldValues
                Else
                    chkRecognizePerField.Checked = False
                    cmbMatchingFieldName.Text = ""
                    txtMatchingFieldValues.Text = ""
                End If
                ' A template with no pattern list gets an empty one, so the Count and loop below
                ' can run.
                If CurrentTemplate_.PatternMatching Is Nothing Then CurrentTemplate_.PatternMatching = New List(Of String)
                chkRecognizePerScripting.Checked = CurrentTemplate_.ScriptingMatchingEnabled
                rtRecognizePerScripting.Text = CurrentTemplate_.ScriptingMatchingCode
                If CurrentTemplate_.PatternMatching.Count > 0 Then
                    chkRecognizePerPatterns.Checked = True
                    ' Only "Face" maps to a control; a "Custom" entry is accepted but changes
                    ' nothing here.
                    For Each patternMatchingItem As String In CurrentTemplate_.PatternMatching
                        If patternMatchingItem = "Face" Then
                            chkRecognizePatternsCheckFaces.Checked = True
                        ElseIf patternMatchingItem = "Custom" Then
                        End If
                    Next
                Else
                    chkRecognizePerPatterns.Checked = False
                    chkRecognizePatternsCheckFaces.Checked = False
                End If
                'Similarity
                If CurrentTemplate_.SimilarityMatchingLvl > 0 Then
                    chkRecognizePerSimilarity.Checked = True
                    n_GlobalSimilarityMatchingLvl.Value = CurrentTemplate_.SimilarityMatchingLvl
                Else
                    chkRecognizePerSimilarity.Checked = False
                End If
                rtTextSimilarityBase.Text = CurrentTemplate_.SimilarityMatchingWords
                cmbTestSimilarityExtractMode.Text = CurrentTemplate_.SimilarityMatchingExtractMode
                cmbTestSimilarityExtractLang.Text = CurrentTemplate_.SimilarityMatchingExtractLanguage
                'Bags of words
                If CurrentTemplate_.BagsOfWordsMatchingLvl > 0 Then
                    chkRecognizePerBagsOfWords.Checked = True
                    ' A stored level above 100 is capped at 100 on the template itself before it
                    ' reaches the numeric.
                    If CurrentTemplate_.BagsOfWordsMatchingLvl > 100 Then CurrentTemplate_.BagsOfWordsMatchingLvl = 100
                    n_GlobalBagsOfWordsMatchingLvl.Value = CurrentTemplate_.BagsOfWordsMatchingLvl
                Else
                    chkRecognizePerBagsOfWords.Checked = False
                End If


                ' Bag texts, values, error margins and criteria load whether or not bag-of-words
                ' matching is enabled, just as TemplatesUpdate always saves them.
                cmbBagsOfWordsExtractionConfig.Text = CurrentTemplate_.BagsOfWordsMatchingExtractMode
                cmbBagsOfWordsExtractionLanguage.Text = CurrentTemplate_.BagsOfWordsMatchingExtractLanguage
                rtBagsOfWords1.Text = CurrentTemplate_.BagsOfWordsMatchingBag1
                rtBagsOfWords2.Text = CurrentTemplate_.BagsOfWordsMatchingBag2
                rtBagsOfWords3.Text = CurrentTemplate_.BagsOfWordsMatchingBag3
                nupBagsOfWordsValue1.Value = CurrentTemplate_.BagsOfWordsMatchingBag1Value
                nupBagsOfWordsValue2.Value = CurrentTemplate_.BagsOfWordsMatchingBag2Value
                nupBagsOfWordsValue3.Value = CurrentTemplate_.BagsOfWordsMatchingBag3Value
                nupBagsOfWordsErr1.Value = CurrentTemplate_.BagsOfWordsMatchingBag1Error
                nupBagsOfWordsErr2.Value = CurrentTemplate_.BagsOfWordsMatchingBag2Error
                nupBagsOfWordsErr3.Value = CurrentTemplate_.BagsOfWordsMatchingBag3Error
                cmbBagsOfWordsCriteria1.Text = CurrentTemplate_.BagsOfWordsMatchingBag1Criteria
                cmbBagsOfWordsCriteria2.Text = CurrentTemplate_.BagsOfWordsMatchingBag2Criteria
                cmbBagsOfWordsCriteria3.Text = CurrentTemplate_.BagsOfWordsMatchingBag3Criteria
                nupBagsOfWordsCriteriaParam1.Value = CurrentTemplate_.BagsOfWordsMatchingBag1CriteriaParam
                nupBagsOfWordsCriteriaParam2.Value = CurrentTemplate_.BagsOfWordsMatchingBag2CriteriaParam
                nupBagsOfWordsCriteriaParam3.Value = CurrentTemplate_.BagsOfWordsMatchingBag3CriteriaParam
                oTabTemplate.Visible = True
                ' CurrentTemplate is set only after all controls are filled, so the early-return
                ' check at the top matches on the next call.
                CurrentTemplate = CurrentTemplate_
                ' Field extraction rules are loaded last, for the template that is now current.
                FieldExtractionLoad()
                Return True
            Else
                ' With no template selected the previews are cleared and hidden, and a new empty
                ' template becomes current so later code does not dereference Nothing.
                oPictureBoxTemplateFinger.Tag = ""
                oPictureBoxTemplateFinger.Image = Nothing
                oPictureBoxTemplateImageTh.ImageClose()
                oPictureBoxTemplateImageTh.Visible = False
                ImagesTemplateHideFingerPrints()
                oTabTemplate.Visible = False
                CurrentTemplate = New ThImgRecognitionTemplate
                FieldExtractionLoad()
                ' The selection-changed handler is called directly with Nothing arguments to bring
                ' dependent controls in line with the empty selection.
                cmbTemplatesList_SelectedIndexChanged(Nothing, Nothing)
                Me.Refresh()
                Return True
            End If
        Catch ex As Exception
            ' Errors are shown to the user and reported as False; bUpdatingTemplateUI is still
            ' cleared by Finally.
            ShowMsg("TemplateGet: " & ex.Message, vbOKCancel, "Dralanex Software", 0)
            Return False
        Finally
            bUpdatingTemplateUI = False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current template under a name asked from the user, selects the copy and loads it.
    ''' errMsg gets the exception text on failure. It returns True when no configuration or template
    ''' is selected and False when the name prompt fails.
    ''' </summary>
    Public Function TemplateClone(ByRef errMsg As String) As Boolean
        Try
            ' The form stays disabled during the clone so no other action can change the
            ' selection; Finally turns it back on for every path.
            Me.Enabled = False

            If cmbConfigurationList.Text <> "" AndAlso cmbTemplatesList.Text <> "" Then
                Dim sNewTemplateName As String = ""
                If Not TemplateRequestName(sNewTemplateName) Then
                    Return False
                End If
                ' The copy is made in memory only; it reaches disk only when the configuration is
                ' saved.
                CurrentConfig.TemplateClone(CurrentTemplate.TemplateName, sNewTemplateName)
                TemplateRefreshList()
                ' The new name must be in the refreshed list before TemplateGet can look it up by
                ' the combo text.
                cmbTemplatesList.Text = sNewTemplateName
                TemplateGet()
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        Finally
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Deletes the selected template from CurrentConfig once the user confirms, then refreshes the
    ''' list.
    ''' </summary>
    Public Function TemplateDelete()
        Try
            If cmbTemplatesList.Text <> "" Then
                If ShowMsg("TEMPLATE: " & cmbTemplatesList.Text & vbCrLf & ImageRecognitionConfirmDeleteTemplate, vbYesNoCancel, "Dralanex Software", 0) = vbYes Then
                    CurrentConfig.TemplateDeleteByName(cmbTemplatesList.Text)
                    ' Clearing the combo text lets TemplateRefreshList fall back to the first
                    ' remaining template.
                    cmbTemplatesList.Text = ""
                End If
                ' The list is refreshed even when the user declines, which reloads the current
                ' template through TemplateGet.
                TemplateRefreshList()
            End If
            Return True
        Catch ex As Exception
            ' Exceptions are swallowed; the caller sees only False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the template combo from CurrentConfig, picks a template, and loads it with
    ''' TemplateGet. The count label is updated in Finally, so it reflects the config even after an
    ''' error.
    ''' </summary>
    Public Function TemplateRefreshList(Optional keepSelectedTemplate As Boolean = False)
        Try
            ' With no configuration the combo is emptied and disabled, and the label shows zero
            ' templates.
            If CurrentConfig Is Nothing Then
                cmbTemplatesList.Items.Clear()
                cmbTemplatesList.Text = ""
                cmbTemplatesList.Enabled = False
                lblTemplatesCount.Text = "0 Templates:"
            Else
                ' Items.Clear may clear the combo text, so the old selection is read first.
                Dim sOldValue As String = cmbTemplatesList.Text
                cmbTemplatesList.Enabled = True
                cmbTemplatesList.Items.Clear()
                For Each oTemplate As ThImgRecognitionTemplate In CurrentConfig.TemplateList
                    cmbTemplatesList.Items.Add(oTemplate.TemplateName)
                Next
                ' When asked to keep the selection and the old name still exists, it is restored
                ' and the method returns without calling TemplateGet.
                If keepSelectedTemplate AndAlso String.IsNullOrEmpty(sOldValue) = False AndAlso cmbTemplatesList.Items.Contains(sOldValue) Then
                    cmbTemplatesList.Text = sOldValue
                    Return True
                End If
                ' An empty selection falls back to the first template, for example after a delete
                ' clears the combo text.
                If cmbTemplatesList.Text = "" AndAlso cmbTemplatesList.Items.Count > 0 Then
                    cmbTemplatesList.Text = cmbTemplatesList.Items(0).ToString
                ElseIf cmbTemplatesList.Items.Count = 0 Then
                    cmbTemplatesList.Text = ""
                    ' The field-list handler is called directly so field controls reset when no
                    ' templates remain.
                    cmbFieldList_SelectedIndexChanged(Nothing, Nothing)
                    cmbTemplatesList.Enabled = False
                End If
                ' TemplateGet does nothing if this template is already loaded, and otherwise fills
                ' the form with it.
                TemplateGet()
            End If
            Return True
        Catch ex As Exception
            ShowMsg("TemplateRefreshList: " & ex.Message, vbOKCancel, "Dralanex Software", 0)
            Return False
        Finally
            If CurrentConfig IsNot Nothing Then
                lblTemplatesCount.Text = CurrentConfig.TemplateList.Count.ToString & " Templates:"
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies the recognizer controls back into a template, by default the selected one, and marks
    ''' the configuration as unsaved. It exits at once when no template is selected or while
    ''' TemplateGet is filling the controls, which prevents a partly filled form from overwriting
    ''' stored values.
    ''' </summary>
    Private Function TemplatesUpdate(Optional ByRef cmbTemplate As ThImgRecognitionTemplate = Nothing)
        If cmbTemplatesList.Text = "" OrElse bUpdatingTemplateUI Then Exit Function
        ' A template passed by the caller is updated instead of the selected one; because the
        ' parameter is ByRef, a looked-up template is also returned to the caller.
        If cmbTemplate Is Nothing Then
            cmbTemplate = TemplateGetSelected()
        End If

        With cmbTemplate
            ' Reads the fingerprint array kept in the picture box Tag and the zones array, and
            ' stores them back as strings.
            .TemplateFingerprints = ThGdip.ImgOpsArrayToString(oPictureBoxTemplateFinger.Tag)
            .TemplateFingerprintsZones = ThGdip.ImgOpsArrayToString(ImgFingerprintZones)
            ' An unchecked recognizer is saved as level 0, which TemplateGet reads back as
            ' disabled.
            If chk_RecognizePerForms.Checked Then
                .FirstZonalMatchingLvl = n_1stZonalMatchingLvl.Value
                .SecondZonalMatchingLvl = n_2ndZonalMatchingLvl.Value
                .GlobalZonalMatchingLvl = n_GlobalZonalMatchingLvl.Value
                .ColorDistributionToleranceLevel = n_ColorDistributionToleranceLevel.Value
            Else
                .FirstZonalMatchingLvl = 0
                .SecondZonalMatchingLvl = 0
                .GlobalZonalMatchingLvl = 0
                .ColorDistributionToleranceLevel = 0
            End If
            .GlobalBytesMatchingParameter = txtTemplateKB.Text
            If chkRecognizePerBytes.Checked Then
                .GlobalBytesMatchingLvl = n_GlobalBytesMatchingLvl.Value
            Else
                .GlobalBytesMatchingLvl = 0
            End If
            ' Rebuilds the "width,height" string that TemplateGet splits; width "2480" and height
            ' "3508" are stored as "2480,3508".
            .GlobalSizeMatchingParameter = txtTemplateWidth.Text & "," & txtTemplateHeight.Text
            If chkRecognizePerSize.Checked Then
                .GlobalSizeMatchingLvl = n_GlobalSizeMatchingLvl.Value
            Else
                .GlobalSizeMatchingLvl = 0
            End If
            If chkRecognizePerOCR.Checked Then
                .GlobalOCRMatchingLvl = n_GlobalOCRMatchingLvl.Value
            Else
                .GlobalOCRMatchingLvl = 0
            End If
            If chkRecognizePerPageNo.Checked Then
                ' The page number text is converted on assignment; 0 means page matching is off.
                .PageNumberMatching = txtPageNo.Text
            Else
                .PageNumberMatching = 0
            End If
            If chkRecognizePerBarcode.Checked Then
                .BarcodeMatchingFieldName = cmbMatchingBarcodeName.Text
                .BarcodeMatchingFieldValues = txtMatchingBarcodeValues.Text
            Else
                .BarcodeMatchingFieldName = ""
                .BarcodeMatchingFieldValues = ""
            End If
            If chkRecognizePerField.Checked Then
                .FieldMatchingFieldName = cmbMatchingFieldName.Text
                .FieldMatchingFieldValues = txtMatchingFieldValues.Text
            Else
                .FieldMatchingFieldName = ""
                .FieldMatchingFieldValues = ""
            End If
            .ScriptingMatchingEnabled = chkRecognizePerScripting.Checked
            .ScriptingMatchingCode = rtRecognizePerScripting.Text
            If .PatternMatching Is Nothing Then .PatternMatching = New List(Of String)
            ' The pattern list is rebuilt from the checkboxes each time, so unchecking removes
            ' "Face" and no duplicates can build up.
            .PatternMatching.Clear()
            If chkRecognizePerPatterns.Checked AndAlso chkRecognizePatternsCheckFaces.Checked Then
                .PatternMatching.Add("Face")
            End If
            'Similarity
            If chkRecognizePerSimilarity.Checked Then
                .SimilarityMatchingLvl = n_GlobalSimilarityMatchingLvl.Value
            Else
                .SimilarityMatchingLvl = 0
            End If
            .SimilarityMatchingWords = rtTextSimilarityBase.Text
            .SimilarityMatchingExtractMode = cmbTestSimilarityExtractMode.Text
            .SimilarityMatchingExtractLanguage = cmbTestSimilarityExtractLang.Text
            'Bags of words
            If chkRecognizePerBagsOfWords.Checked Then
                .BagsOfWordsMatchingLvl = n_GlobalBagsOfWordsMatchingLvl.Value
            Else
                .BagsOfWordsMatchingLvl = 0
            End If
            .BagsOfWordsMatchingExtractMode = cmbBagsOfWordsExtractionConfig.Text
            .BagsOfWordsMatchingExtractLanguage = cmbBagsOfWordsExtractionLanguage.Text
            .BagsOfWordsMatchingBag1 = rtBagsOfWords1.Text
            .BagsOfWordsMatchingBag2 = rtBagsOfWords2.Text
            .BagsOfWordsMatchingBag3 = rtBagsOfWords3.Text
            .BagsOfWordsMatchingBag1Value = nupBagsOfWordsValue1.Value
            .BagsOfWordsMatchingBag2Value = nupBagsOfWordsValue2.Value
            .BagsOfWordsMatchingBag3Value = nupBagsOfWordsValue3.Value
            .BagsOfWordsMatchingBag1Error = nupBagsOfWordsErr1.Value
            .BagsOfWordsMatchingBag2Error = nupBagsOfWordsErr2.Value
            .BagsOfWordsMatchingBag3Error = nupBagsOfWordsErr3.Value
            .BagsOfWordsMatchingBag1Criteria = cmbBagsOfWordsCriteria1.Text
            .BagsOfWordsMatchingBag2Criteria = cmbBagsOfWordsCriteria2.Text
            .BagsOfWordsMatchingBag3Criteria = cmbBagsOfWordsCriteria3.Text
            .BagsOfWordsMatchingBag1CriteriaParam = nupBagsOfWordsCriteriaParam1.Value
            .BagsOfWordsMatchingBag2CriteriaParam = nupBagsOfWordsCriteriaParam2.Value
            .BagsOfWordsMatchingBag3CriteriaParam = nupBagsOfWordsCriteriaParam3.Value
        End With

        ' Gold on the save button marks changes that are not yet saved to disk.
        btnConfigSave.BackColor = Color.Gold

    End Function

#End Region

#Region "Update field data"

    ''' <summary>
    ''' Collects the extraction settings for the selected field of the current template and stores
    ''' them in CurrentConfig with AddFieldExtractionRules. Then it marks the configuration unsaved
    ''' unless processing is visible. The mode combo decides which values are collected: a fixed
    ''' value, nothing, or zonal OCR with its image enhancements, cleanups, script, language, page
    ''' mode, Tesseract config and rule incidence.
    ''' </summary>
    Public Sub FieldExtractionUpdate()
        Try
            ' Extraction options per field
            Dim extractionMode As String
            Dim extractionFixValue As String
            Dim extractionZonalOCR As String
            Dim extractionEnhanceImage As New List(Of String) 'Processing options to apply to an image before extraction
            Dim extractionOCRCleanups As New List(Of String)  'Cleanups to apply to the extracted value
            Dim OCR_ScriptCode As String
            Dim extractionOCRLanguage As String
            Dim extractionOCRTesseractPageMode As String
            Dim extractionTesseractConfig As String
            Dim stRecognitionRulesOCR_Incidence As String
            Dim stRecognitionRulesOCR_Operator As String
            Dim stRecognitionRulesOCR_FieldValue As String

            If Not bUpdatingFieldsExtraction Then            'Solo actualiza los parámetros de configuración si no se están actualizando los campos disponibles
                ' A configuration without templates leaves CurrentTemplate Nothing: no rules to store.
                If CurrentTemplate Is Nothing Then Return
                ' Rules are stored only when both a template name and a field are selected.
                If CurrentTemplate.TemplateName <> "" AndAlso cmbFieldList.Text <> "" Then
                    ' The page-mode combo also chooses the extraction mode; the fixed-value and
                    ' no-extraction entries match their Spanish, English or localized captions,
                    ' case-insensitively.
                    Select Case cmbTesseractPageMode.Text
                        Case "Valor fijo", "Fix value", ckRecognitionExtractionFixValue
                            extractionMode = "FIXVALUE"
                            extractionFixValue = txtFieldFixValue.Text
                        ' An empty mode string means the field is not extracted.
                        Case "No extraction", "No extraer", "", ckRecognitionExtractionNone
                            extractionMode = ""
                        Case Else
                            'Bucle para cada imagen sin tratamiento OCR
                            extractionMode = "ZONALOCR"
                            ' Any other combo value counts as a Tesseract page mode, so the field
                            ' is read by zonal OCR.
                            extractionZonalOCR = txtFieldZonalOCR.Text

                            ' Enhancement steps are kept in list order, the order they are to be
                            ' applied to the image.
                            If lvOCREnhanceImageList.Items.Count > 0 Then
                                For j As Integer = 0 To lvOCREnhanceImageList.Items.Count - 1
                                    extractionEnhanceImage.Add(lvOCREnhanceImageList.Items(j).Text)
                                Next
                            End If

                            'OCR Cleanups are saved on lvFieldOCRCleanUp
                            If rtFieldOCRCleanUp.Visible Then
                                ' While the text editor for cleanups is visible, its text is
                                ' turned into list rules first so that unapplied edits are not
                                ' lost.
                                CleanUpRulesSwitchText2Rules()
                            End If

                            ' Each cleanup rule is stored in the item's Tag; items without a Tag
                            ' are skipped.
                            If lvFieldOCRCleanUp.Items.Count > 0 Then
                                For j As Integer = 0 To lvFieldOCRCleanUp.Items.Count - 1
                                    If lvFieldOCRCleanUp.Items(j).Tag IsNot Nothing Then
                                        extractionOCRCleanups.Add(lvFieldOCRCleanUp.Items(j).Tag.ToString)
                                        Dim nTwoLvLength As Integer = lvFieldOCRCleanUp.Items(j).Text.Length
                                        Dim nOcrOneLength As Integer = lvFieldOCRCleanUp.Items(j).Tag.ToString.Length
                                    End If
                                Next
                            End If

                            'Assign scripting rule
                            OCR_ScriptCode = rtbRuleScripting.Text
                            extractionOCRLanguage = cmbTesseractLanguage.Text
                            extractionOCRTesseractPageMode = cmbTesseractPageMode.Text
                            ' The selected Tesseract options are gathered into one config value by
                            ' OcrGetTesseractSelectedConfigs.
                            extractionTesseractConfig = OcrGetTesseractSelectedConfigs()
                            ' When the field is not used in page recognition its incidence is
                            ' stored as 0; otherwise the numeric value is used.
                            If chkFieldZonalOCR_UseInPageRecognition.Checked = False Then
                                stRecognitionRulesOCR_Incidence = 0
                            Else
                                stRecognitionRulesOCR_Incidence = nRecognitionRulesOCR_Incidence.Value
                            End If
                            stRecognitionRulesOCR_Operator = cmbRecognitionRulesOCR_Operator.Text
                            stRecognitionRulesOCR_FieldValue = txtRecognitionRulesOCR_FieldValue.Text
                    End Select

                    ' Rules are keyed by template name and field name in CurrentConfig, and the
                    ' trailing arguments are passed as empty, False or Nothing.
                    CurrentConfig.AddFieldExtractionRules(cmbTemplatesList.Text, cmbFieldList.Text, extractionMode, extractionFixValue, extractionZonalOCR, extractionEnhanceImage, extractionOCRCleanups, OCR_ScriptCode, extractionOCRLanguage, extractionOCRTesseractPageMode, extractionTesseractConfig, "", False, stRecognitionRulesOCR_Incidence, stRecognitionRulesOCR_Operator, stRecognitionRulesOCR_FieldValue, Nothing, Nothing, Nothing, Nothing)
                End If
            End If

            '' marcar en el UI que hay elementos sin guardar
            If Not gbProcessing.Visible Then
                ' The unsaved marker is skipped while processing is visible, and is also set when
                ' field updates are suppressed.
                btnConfigSave.BackColor = Color.Gold
            End If

        Catch ex As Exception
            ' Errors are shown to the user and the method returns normally.
            ShowMsg("FieldExtractionUpdate: " & ex.Message, vbOKCancel, "Dralanex Software", 0)
        End Try

    End Sub

#End Region

End Class
