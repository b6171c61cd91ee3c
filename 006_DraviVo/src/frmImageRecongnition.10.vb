' Event handlers for the image recognition form's configuration screens live here, and `Option
' Compare Text` makes every `=` and `<>` string test in them case-insensitive. Most edits to
' recognition settings (scripting text, similarity base text, bags-of-words words, criteria and
' levels) feed straight into `TemplatesUpdate`, and edits to field clean-up rules feed
' `FieldExtractionUpdate`, so the current template follows the controls. The test buttons run
' scripting, text-similarity or bags-of-words recognition against the page in either the template
' viewer or the test viewer, then report through `ShowMsg`. The longer tests open the busy display
' with `ProcessingShow` and close it with `ProcessingEnd` in a `Finally`. Exceptions are caught
' and dropped throughout, so a failing test shows nothing.
Option Compare Text

Imports MelnoRo.Localizations
Imports System.Drawing.Printing
Imports System.Resources
Imports DralanexOcrTypes
Imports MelnoRo
Imports DraviVo.ThImgOps
Imports DraviVo.ThSmartCaptureDoc
Imports DraviVo.ThScripting
Imports DraviVo.ThBarcode

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Toggles the split between 50 and 100, and any other value also becomes 50. Starting from the
    ''' 0 that the mid-view button sets, successive clicks give 0 → 50 → 100 → 50.
    ''' </summary>
    Private Sub FieldOCRCleanUpRuleMaximize_Click(sender As Object, e As EventArgs) Handles FieldOCRCleanUpRuleMaximize.Click
        Try
            If FieldOCRSplit = 50 Then
                FieldOCRSplit = 100
            Else
                FieldOCRSplit = 50
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the split to 0, which the maximize toggle then treats like any value other than 50 (its
    ''' next click gives 50).
    ''' </summary>
    Private Sub FieldOCRCleanUpRuleMidView_Click(sender As Object, e As EventArgs) Handles FieldOCRCleanUpRuleMidView.Click
        Try
            FieldOCRSplit = 0
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each zoom button first makes the test viewer visible, so zooming also reveals a hidden
    ''' viewer.
    ''' </summary>
    Private Sub btnTestImageZoomBestFit_Click(sender As Object, e As EventArgs) Handles btnTestImageZoomBestFit.Click
        If oPictureBoxTestImageTh.Visible = False Then oPictureBoxTestImageTh.Visible = True
        oPictureBoxTestImageTh.ImageFit()

    End Sub

    Private Sub btnTestImageZoomIn_Click(sender As Object, e As EventArgs) Handles btnTestImageZoomIn.Click
        If oPictureBoxTestImageTh.Visible = False Then oPictureBoxTestImageTh.Visible = True
        oPictureBoxTestImageTh.ImageZoomIn()

    End Sub

    Private Sub btnTestImageZoomOut_Click(sender As Object, e As EventArgs) Handles btnTestImageZoomOut.Click
        If oPictureBoxTestImageTh.Visible = False Then oPictureBoxTestImageTh.Visible = True
        oPictureBoxTestImageTh.ImageZoomOut()
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: it updates field extraction from the rule list, then rebuilds the
    ''' rule text, then resizes the columns to fit the new content.
    ''' </summary>
    Private Sub lvFieldOCRCleanUp_TextChanged(sender As Object, e As EventArgs) Handles lvFieldOCRCleanUp.TextChanged
        FieldExtractionUpdate()
        CleanUpRulesSwitchRules2Text()
        FieldOCRCleanUpAutoResizeColumns()
    End Sub

    ''' <summary>
    ''' Scans every tab page and selects the one named `TabPageSet`. The name test is
    ''' case-insensitive under `Option Compare Text`, and if several pages matched, the last one
    ''' would stay selected.
    ''' </summary>
    Private Sub btnConfigTemplate_Click(sender As Object, e As EventArgs) Handles btnConfigTemplate.Click
        For Each TabPage In oTabConfig.TabPages
            If TabPage.name = "TabPageSet" Then
                oTabConfig.SelectedTab = TabPage
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same scan as the other config button, but it selects the page named `TabPageTemplate`.
    ''' </summary>
    Private Sub btnConfigSet_Click(sender As Object, e As EventArgs) Handles btnConfigSet.Click
        For Each TabPage In oTabConfig.TabPages
            If TabPage.name = "TabPageTemplate" Then
                oTabConfig.SelectedTab = TabPage
            End If
        Next
    End Sub

    Private Sub TabPageExtraction_Click(sender As Object, e As EventArgs) Handles TabPageExtraction.Click
        lblFieldCapture.Show()
    End Sub

    ''' <summary>
    ''' `Paint` fires on every repaint of the page, so the capture label is shown again whenever the
    ''' extraction page is drawn, not only when it is clicked.
    ''' </summary>
    Private Sub TabPageExtraction_Paint(sender As Object, e As PaintEventArgs) Handles TabPageExtraction.Paint
        lblFieldCapture.Show()
    End Sub

    ''' <summary>
    ''' Any edit to the recognition script pushes the script text into the template through
    ''' `TemplatesUpdate`.
    ''' </summary>
    Private Sub rtRecognizePerScripting_TextChanged(sender As Object, e As EventArgs) Handles rtRecognizePerScripting.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub btnRecognizePerScriptingBase_Click(sender As Object, e As EventArgs) Handles btnRecognizePerScriptingBase.Click
        ' The VB, C# and DLL buttons all load into the same editor under the same base name,
        ' differing only in language or source. The editor's `TextChanged` handler then carries
        ' the new text into the template.
        ThImgOps.ThGdip.UiScriptingLoad(rtRecognizePerScripting, "DralanexScriptBaseTemplate", "vb")
    End Sub

    Private Sub btnRecognizePerScriptingC_Click(sender As Object, e As EventArgs) Handles btnRecognizePerScriptingC.Click
        ThImgOps.ThGdip.UiScriptingLoad(rtRecognizePerScripting, "DralanexScriptBaseTemplate", "c#")
    End Sub

    Private Sub btnRecognizePerScriptingDll_Click(sender As Object, e As EventArgs) Handles btnRecognizePerScriptingDll.Click
        ThImgOps.ThGdip.UiScriptingLoadDll(OpenFileDialog1, rtRecognizePerScripting, "DralanexScriptBaseTemplate")
    End Sub

    ''' <summary>
    ''' Runs the editor's script against the template viewer's page, using the `TemplateRecognize`
    ''' entry and the current template. Nothing happens when no page is loaded or when
    ''' `ScriptingExecute` returns `False`.
    ''' </summary>
    Private Sub btnRecognizePerScriptingTestTemplate_Click(sender As Object, e As EventArgs) Handles btnRecognizePerScriptingTestTemplate.Click
        Dim result As Boolean
        Try
            Dim ErrorMessage As String = ""
            If Not oPictureBoxTemplateImageTh.ThPage Is Nothing Then

                If oPictureBoxTemplateImageTh.ThPage.ScriptingExecute(rtRecognizePerScripting.Text, "TemplateRecognize", True, Nothing, CurrentTemplate, rtRecognizePerScripting, result, ErrorMessage) = True Then
                    ' A `True` result is reported as "NO match" and `False` as "MATCH". The
                    ' `ErrorMessage` the script produced is appended as detail in both cases.
                    If result = True Then
                        ShowMsg("Scripting NO match!" + vbCrLf + "Detail: " + ErrorMessage, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    Else
                        ShowMsg("Scripting MATCH!" + vbCrLf + "Detail: " + ErrorMessage, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Same script test as the template button, but run against the page loaded in the test viewer.
    ''' </summary>
    Private Sub btnRecognizePerScriptingTestImage_Click(sender As Object, e As EventArgs) Handles btnRecognizePerScriptingTestImage.Click
        Dim result As Boolean
        Try
            Dim ErrorMessage As String = ""
            If Not oPictureBoxTestImageTh.ThPage Is Nothing Then

                ' As in the template test, this call's return value is checked before result
                ' is read.
                If oPictureBoxTestImageTh.ThPage.ScriptingExecute(rtRecognizePerScripting.Text, "TemplateRecognize", True, Nothing, CurrentTemplate, rtRecognizePerScripting, result, ErrorMessage) = True Then
                    If result = True Then
                        ShowMsg("Scripting NO match!" + vbCrLf + "Detail: " + ErrorMessage, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    Else
                        ShowMsg("Scripting MATCH!" + vbCrLf + "Detail: " + ErrorMessage, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub n_GlobalSimilarityMatchingLvl_ValueChanged(sender As Object, e As EventArgs) Handles n_GlobalSimilarityMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_GlobalOCRMatchingLvl_ValueChanged(sender As Object, e As EventArgs) Handles n_GlobalOCRMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' The similarity level box is editable only while similarity recognition is checked, and the
    ''' template is updated to the new state either way.
    ''' </summary>
    Private Sub chkRecognizePerSimilarity_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePerSimilarity.CheckedChanged
        n_GlobalSimilarityMatchingLvl.Enabled = chkRecognizePerSimilarity.Checked
        TemplatesUpdate()
    End Sub

    Private Sub btnTextSimilarityClear_Click(sender As Object, e As EventArgs) Handles btnTextSimilarityClear.Click
        rtTextSimilarityBase.Clear()
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' Reads the template page's text to use as the similarity base text. Empty mode and language
    ''' boxes are filled with defaults first, and those assignments raise their `TextChanged`
    ''' handlers, which call `TemplatesUpdate`.
    ''' </summary>
    Private Sub btnTextSimilarityGetFromTemplate_Click(sender As Object, e As EventArgs) Handles btnTextSimilarityGetFromTemplate.Click
        Try
            Dim OCRText As String = ""
            Dim OCRText_XY As String = ""
            Dim ErrorDescription As String = ""
            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)
            If Not oPictureBoxTemplateImageTh Is Nothing Then
                If cmbTestSimilarityExtractMode.Text = "" Then cmbTestSimilarityExtractMode.Text = "PDFSmartLayerSorted+OCR"
                If cmbTestSimilarityExtractLang.Text = "" Then cmbTestSimilarityExtractLang.Text = "eng"
                ' Extraction always uses the literal `PDFSmartLayerSorted+OCR` mode and only the
                ' language box's value. On failure the error is shown, but the code still goes on
                ' to the escape step with whatever `OCRText` holds.
                If oPictureBoxTemplateImageTh.ThPage.ExtractData("", cmbTestSimilarityExtractLang.Text, "PDFSmartLayerSorted+OCR", "", Nothing, Nothing, "", OCRText, OCRText_XY, "", Nothing, ErrorDescription, "", Nothing) = False Then
                    ShowMsg(ErrorDescription, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                End If
                ' The base text is replaced only when `EscapeXmlCharacters` returns `True`.
                ' Setting it raises `rtTextSimilarityBase_TextChanged`, so `TemplatesUpdate` runs
                ' there and again on the next line.
                If ThImgOps.ThGdip.EscapeXmlCharacters(OCRText) Then
                    rtTextSimilarityBase.Text = OCRText
                End If
                TemplatesUpdate()
            End If
        Catch ex As Exception
        Finally
            ' Because this runs in `Finally`, the busy display opened above is closed even when
            ' extraction throws and the exception is swallowed.
            ProcessingEnd(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the template version, but the base text is taken from the test viewer's page. This
    ''' one checks `ThPage` itself before extracting.
    ''' </summary>
    Private Sub btnTextSimilarityGetFromTest_Click(sender As Object, e As EventArgs) Handles btnTextSimilarityGetFromTest.Click
        Try
            Dim OCRText As String = ""
            Dim OCRText_XY As String = ""
            Dim ErrorDescription As String = ""
            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)
            If Not oPictureBoxTestImageTh.ThPage Is Nothing Then
                If cmbTestSimilarityExtractMode.Text = "" Then cmbTestSimilarityExtractMode.Text = "PDFSmartLayerSorted+OCR"
                If cmbTestSimilarityExtractLang.Text = "" Then cmbTestSimilarityExtractLang.Text = "eng"
                If oPictureBoxTestImageTh.ThPage.ExtractData("", cmbTestSimilarityExtractLang.Text, "PDFSmartLayerSorted+OCR", "", Nothing, Nothing, "", OCRText, OCRText_XY, "", Nothing, ErrorDescription, "", Nothing) = False Then
                    ShowMsg(ErrorDescription, MsgBoxStyle.OkCancel, "Dralanex Software", 0)

                End If
                If ThImgOps.ThGdip.EscapeXmlCharacters(OCRText) Then
                    rtTextSimilarityBase.Text = OCRText
                End If
                TemplatesUpdate()
            End If
        Catch ex As Exception
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the template page's text with the base text box. The zone parameters are applied
    ''' first, using the language and mode boxes (defaulted when empty). On success the message
    ''' returned by `RecognizePageWithTextSimilarity` is shown; on failure the OCR text is shown.
    ''' The `Similarity` value and `ImageOut` are not displayed.
    ''' </summary>
    Private Sub btnTestSimilarityTestTemplate_Click(sender As Object, e As EventArgs) Handles btnTestSimilarityTestTemplate.Click
        Try
            Dim OcrText As String = ""
            Dim Similarity As Decimal
            Dim ErrorMessage As String = ""
            Dim ImageOut As Drawing.Bitmap = Nothing
            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)

            If Not oPictureBoxTemplateImageTh Is Nothing Then
                If cmbTestSimilarityExtractMode.Text = "" Then cmbTestSimilarityExtractMode.Text = "PDFSmartLayerSorted+OCR"
                If cmbTestSimilarityExtractLang.Text = "" Then cmbTestSimilarityExtractLang.Text = "eng"
                OcrTestZoneParams(oPictureBoxTemplateImageTh, "", cmbTestSimilarityExtractLang.Text, cmbTestSimilarityExtractMode.Text, "", Nothing, Nothing, "", "", False)
                If Not oPictureBoxTemplateImageTh.ThPage Is Nothing Then
                    If oPictureBoxTemplateImageTh.ThPage.RecognizePageWithTextSimilarity(cmbTestSimilarityExtractMode.Text, cmbTestSimilarityExtractLang.Text, rtTextSimilarityBase.Text, Similarity, ErrorMessage, ImageOut, OcrText) Then
                        ShowMsg(ErrorMessage, MsgBoxStyle.OkCancel, "Similarity Check Result", 0)
                    Else
                        ShowMsg("Error Similarity Check!" + vbCrLf + OcrText, MsgBoxStyle.OkCancel, "Similarity Check Result", 0)
                    End If
                End If
            End If
        Catch ex As Exception
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Same similarity test, run on the test viewer's page, with the `ThPage` check made before the
    ''' defaults and zone parameters.
    ''' </summary>
    Private Sub btnTestSimilarityTestTest_Click(sender As Object, e As EventArgs) Handles btnTestSimilarityTestTest.Click
        Try
            Dim OcrText As String = ""
            Dim Similarity As Decimal
            Dim ErrorMessage As String = ""
            Dim ImageOut As Drawing.Bitmap = Nothing
            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)

            If Not oPictureBoxTestImageTh.ThPage Is Nothing Then
                If cmbTestSimilarityExtractMode.Text = "" Then cmbTestSimilarityExtractMode.Text = "PDFSmartLayerSorted+OCR"
                If cmbTestSimilarityExtractLang.Text = "" Then cmbTestSimilarityExtractLang.Text = "eng"
                OcrTestZoneParams(oPictureBoxTestImageTh, "", cmbTestSimilarityExtractLang.Text, cmbTestSimilarityExtractMode.Text, "", Nothing, Nothing, "", "", False)
                If oPictureBoxTestImageTh.ThPage.RecognizePageWithTextSimilarity(cmbTestSimilarityExtractMode.Text, cmbTestSimilarityExtractLang.Text, rtTextSimilarityBase.Text, Similarity, ErrorMessage, ImageOut, OcrText) Then
                    ShowMsg(ErrorMessage, MsgBoxStyle.OkCancel, "Similarity Check Result", 0)
                Else
                    ShowMsg("Error Similarity Check!" + vbCrLf + OcrText, MsgBoxStyle.OkCancel, "Similarity Check Result", 0)
                End If
            End If
        Catch ex As Exception
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    Private Sub rtTextSimilarityBase_TextChanged(sender As Object, e As EventArgs) Handles rtTextSimilarityBase.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub cmbTestSimilarityExtractMode_TextChanged(sender As Object, e As EventArgs) Handles cmbTestSimilarityExtractMode.TextChanged, cmbTestSimilarityExtractLang.TextChanged
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' Tests bags-of-words recognition on the template page. `TempTemplate` starts as `Nothing` and
    ''' is used right after `TemplatesUpdate(TempTemplate)`, so that call has to hand back a
    ''' template. If it stays `Nothing`, `Clone` throws, the `Catch` drops it, and `ProcessingEnd`
    ''' still runs.
    ''' </summary>
    Private Sub btnBagsOfWordsTestOnTemplate_Click(sender As Object, e As EventArgs) Handles btnBagsOfWordsTestOnTemplate.Click
        Dim TempTemplate As ThImgRecognitionTemplate = Nothing
        Try
            If Not (oPictureBoxTemplateImageTh) Is Nothing Then
                Dim OcrText As String = ""
                Dim Similarity As Decimal = 0
                Dim ErrorMessage As String = ""
                ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)

                TemplatesUpdate(TempTemplate)
                Dim TempTemplateClone As ThImgRecognitionTemplate = TempTemplate.Clone
                ' A clone of the freshly built template is passed here, rather than `TempTemplate`
                ' itself. The returned `Similarity` is not shown; only `ErrorMessage` is reported
                ' below.
                oPictureBoxTemplateImageTh.ThPage.RecognizePageWithBagsOfWords(TempTemplateClone, Similarity, ErrorMessage, True, Nothing, OcrText)
                OcrTestZoneParams(oPictureBoxTemplateImageTh, "", cmbBagsOfWordsExtractionLanguage.Text, cmbBagsOfWordsExtractionConfig.Text, "", Nothing, Nothing, "", "", False)
                ShowMsg(ErrorMessage, MsgBoxStyle.OkCancel, "Bags of words Test Result", 0)

            End If
        Catch ex As Exception
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Test-image counterpart of the template bags-of-words test. It passes `TempTemplate`
    ''' directly, and shows the message before applying the zone parameters, where the template
    ''' version applies them first.
    ''' </summary>
    Private Sub btnBagsOfWordsTestOnTestImage_Click(sender As Object, e As EventArgs) Handles btnBagsOfWordsTestOnTestImage.Click
        Dim TempTemplate As ThImgRecognitionTemplate = Nothing
        Try
            If Not (oPictureBoxTestImageTh.ThPage) Is Nothing Then
                Dim OcrText As String = ""
                Dim Similarity As Decimal = 0
                Dim ErrorMessage As String = ""
                ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)

                TemplatesUpdate(TempTemplate)
                ' Overwrites the matching level on this test copy with 100000 before recognition,
                ' replacing the value `TemplatesUpdate` put there.
                TempTemplate.BagsOfWordsMatchingLvl = 100000
                oPictureBoxTestImageTh.ThPage.RecognizePageWithBagsOfWords(TempTemplate, Similarity, ErrorMessage, True, Nothing, OcrText)
                ShowMsg(ErrorMessage, MsgBoxStyle.OkCancel, "Bags of words Test Result", 0)
                OcrTestZoneParams(oPictureBoxTestImageTh, "", cmbBagsOfWordsExtractionLanguage.Text, cmbBagsOfWordsExtractionConfig.Text, "", Nothing, Nothing, "", "", False)
            End If
        Catch ex As Exception
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    Private Sub cmbBagsOfWordsExtractionLanguage_TextChanged(sender As Object, e As EventArgs) Handles cmbBagsOfWordsExtractionLanguage.TextChanged, cmbBagsOfWordsExtractionConfig.TextChanged
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' Enables the bags-of-words level box only while that recognition is checked, mirroring the
    ''' similarity checkbox.
    ''' </summary>
    Private Sub chkRecognizePerBagsOfWords_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePerBagsOfWords.CheckedChanged
        n_GlobalBagsOfWordsMatchingLvl.Enabled = chkRecognizePerBagsOfWords.Checked
        TemplatesUpdate()
    End Sub

    Private Sub n_GlobalBagsOfWordsMatchingLvl_ValueChanged(sender As Object, e As EventArgs) Handles n_GlobalBagsOfWordsMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' One handler serves all three word boxes, and the next one serves all six error and value
    ''' spinners. Any change in these rebuilds the template.
    ''' </summary>
    Private Sub rtBagsOfWords1_TextChanged(sender As Object, e As EventArgs) Handles rtBagsOfWords1.TextChanged, rtBagsOfWords2.TextChanged, rtBagsOfWords3.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub nupBagsOfWordsErr1_ValueChanged(sender As Object, e As EventArgs) Handles nupBagsOfWordsErr1.ValueChanged, nupBagsOfWordsErr2.ValueChanged, nupBagsOfWordsErr3.ValueChanged, nupBagsOfWordsValue1.ValueChanged, nupBagsOfWordsValue2.ValueChanged, nupBagsOfWordsValue3.ValueChanged
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' After updating the template, the criterion's parameter box is shown for any choice other
    ''' than empty or `AllText` (compared case-insensitively). These three handlers only ever show
    ''' the box and never hide it.
    ''' </summary>
    Private Sub cmbBagsOfWordsCriteria1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBagsOfWordsCriteria1.SelectedIndexChanged
        TemplatesUpdate()
        ' `sender.text` is resolved late-bound. `And` evaluates both comparisons, which is
        ' harmless here since neither has side effects.
        If sender.text <> "" And sender.text <> "AllText" Then
            nupBagsOfWordsCriteriaParam1.Visible = True
        End If
    End Sub

    Private Sub cmbBagsOfWordsCriteria2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBagsOfWordsCriteria2.SelectedIndexChanged
        TemplatesUpdate()
        If sender.text <> "" And sender.text <> "AllText" Then
            nupBagsOfWordsCriteriaParam2.Visible = True
        End If
    End Sub

    Private Sub cmbBagsOfWordsCriteria3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBagsOfWordsCriteria3.SelectedIndexChanged
        TemplatesUpdate()
        If sender.text <> "" And sender.text <> "AllText" Then
            nupBagsOfWordsCriteriaParam3.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Applies the one zone text to both viewers, so the same OCR zone appears on the template and
    ''' the test image.
    ''' </summary>
    Private Sub btn_ConfigOCRZone_Click(sender As Object, e As EventArgs) Handles btn_ConfigOCRZone.Click
        OcrSetZone(txtFieldZonalOCR, oPictureBoxTemplateImageTh)
        OcrSetZone(txtFieldZonalOCR, oPictureBoxTestImageTh)
    End Sub

    Private Sub btn_ConfigOCRReadTemplate_Click(sender As Object, e As EventArgs) Handles btn_ConfigOCRReadTemplate.Click
        OcrTestZone(oPictureBoxTemplateImageTh, False, Nothing)
    End Sub

    Private Sub btn_ConfigOCRReadTest_Click(sender As Object, e As EventArgs) Handles btn_ConfigOCRReadTest.Click
        OcrTestZone(oPictureBoxTestImageTh, False, Nothing)
    End Sub

    ''' <summary>
    ''' Pushes the zone change into field extraction first, then refreshes the enhanced zone
    ''' preview.
    ''' </summary>
    Private Sub txtFieldZonalOCR_TextChanged(sender As Object, e As EventArgs) Handles txtFieldZonalOCR.TextChanged
        FieldExtractionUpdate()
        OcrPreviewEnhancedZone()
    End Sub

    ''' <summary>
    ''' The coordinate dialog opens only when a template page is loaded and `Startup` accepts the
    ''' zone box, page and field list. The form is disposed in every case, because a form shown with
    ''' `ShowDialog` is not disposed when it closes.
    ''' </summary>
    Private Sub btnConfigOCRZoneAdv_Click(sender As Object, e As EventArgs) Handles btnConfigOCRZoneAdv.Click
        Dim oCoordinateSelect As New frmCoordinatesConfig

        If Not oPictureBoxTemplateImageTh.ThPage Is Nothing Then
            If oCoordinateSelect.Startup(txtFieldZonalOCR, oPictureBoxTemplateImageTh.ThPage, oThubanFields) = True Then
                oCoordinateSelect.ShowDialog()
            End If

        End If
        oCoordinateSelect.Dispose()

    End Sub

    ''' <summary>
    ''' After loading the VB base script, the `TextChanged` handler is called directly so
    ''' `FieldExtractionUpdate` runs at once. The handler ignores its arguments, so passing
    ''' `Nothing` is fine. The DLL button below makes no such direct call.
    ''' </summary>
    Private Sub btnFieldOCRCleanUpScriptingVB_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpScriptingVB.Click
        ThImgOps.ThGdip.UiScriptingLoad(rtbRuleScripting, "DralanexScriptBaseCleanUpRules", "vb")
        rtbRuleScripting_TextChanged(Nothing, Nothing)

    End Sub

    Private Sub btnFieldOCRCleanUpScriptingC_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpScriptingC.Click
        ThImgOps.ThGdip.UiScriptingLoad(rtbRuleScripting, "DralanexScriptBaseCleanUpRules", "c#")
        rtbRuleScripting_TextChanged(Nothing, Nothing)
    End Sub

    Private Sub btnFieldOCRCleanUpScriptingDll_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpScriptingDll.Click
        ThImgOps.ThGdip.UiScriptingLoadDll(OpenFileDialog1, rtbRuleScripting, "DralanexScriptBaseCleanUpRules")

    End Sub

    Private Sub rtbRuleScripting_TextChanged(sender As Object, e As EventArgs) Handles rtbRuleScripting.TextChanged
        FieldExtractionUpdate()
    End Sub

    ''' <summary>
    ''' Nothing happens if the name prompt returns `False`. After a successful rename the list is
    ''' refreshed before the combo text is set to the new name, so the combo shows the renamed
    ''' entry. A failed rename shows the returned error instead.
    ''' </summary>
    Private Sub btnConfigRename_Click(sender As Object, e As EventArgs) Handles btnConfigRename.Click
        Dim ErrorMessage As String = ""
        Dim NewName As String = ""
        If ConfigurationRequestName(NewName) Then
            If CurrentConfig.Rename(NewName, ErrorMessage) = True Then
                ConfigurationRefreshList(False)
                cmbConfigurationList.Text = NewName
            Else
                ShowMsg(ErrorMessage, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the rule definition only when exactly one rule is selected, passing its list index.
    ''' </summary>
    Private Sub lvFieldOCRCleanUp_DoubleClick(sender As Object, e As EventArgs) Handles lvFieldOCRCleanUp.DoubleClick
        If lvFieldOCRCleanUp.SelectedItems.Count = 1 Then
            Dim item As ListViewItem
            item = lvFieldOCRCleanUp.SelectedItems(0)
            RuleDefinitionSetItem(item.Index)
        End If
    End Sub

    ''' <summary>
    ''' Owner-draws each field name in a colour taken from the first extraction rule with that name.
    ''' Green means the rule has clean-up steps, which wins over blue for a fixed value. Black
    ''' covers every other case, including fields with no rule. Index -1, raised when there is no
    ''' item, draws nothing.
    ''' </summary>
    Private Sub cmbFieldList_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles cmbFieldList.DrawItem
        If e.Index >= 0 Then
            Dim sCmbItemText = cmbFieldList.Items(e.Index).ToString
            Dim BackColorItem As Color = Color.Black
            Dim FoundRule = CurrentTemplate.FieldExtractionRules.FirstOrDefault(Function(x) x.FieldName = sCmbItemText)
            If Not FoundRule Is Nothing Then
                If FoundRule.OCR_FieldCleanUp.Count > 0 Then
                    BackColorItem = Color.Green
                ElseIf FoundRule.FieldFixValue <> "" Then
                    BackColorItem = Color.Blue
                End If
            End If
            ' The brush is created per item and released by `Using` once the text is drawn.
            Using ItemBrush As New SolidBrush(BackColorItem)
                e.Graphics.DrawString(sCmbItemText, cmbFieldList.Font, ItemBrush, e.Bounds)
            End Using
        End If
    End Sub

    Private Sub btnTemplateNew_Click(sender As Object, e As EventArgs) Handles btnTemplateNew.Click
        ' As a new configuration does, the template is made from the test image when one is loaded,
        ' otherwise from an image file.
        If oPictureBoxTestImageTh.ThPage IsNot Nothing Then
            TemplateCreateFromViewer(oPictureBoxTestImageTh.ThPage, False)
        Else
            TemplateCreateFromImage("")
        End If
    End Sub

    ''' <summary>
    ''' Always builds the new template from an image file, whether or not a test image is loaded.
    ''' </summary>
    Private Sub btnTemplateNewFromFile_Click(sender As Object, e As EventArgs) Handles btnTemplateNewFromFile.Click
        TemplateCreateFromImage("")
    End Sub

    ''' <summary>
    ''' Unlike `btnTemplateNew`, this handler hands the test viewer's page to
    ''' `TemplateCreateFromViewer` without first checking it for `Nothing`.
    ''' </summary>
    Private Sub btnTemplateNewFromTest_Click(sender As Object, e As EventArgs) Handles btnTemplateNewFromTest.Click
        TemplateCreateFromViewer(oPictureBoxTestImageTh.ThPage, False)
    End Sub
End Class
