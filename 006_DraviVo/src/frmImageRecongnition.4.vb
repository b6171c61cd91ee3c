' Sets up the image-recognition form: it resets and reloads the field-extraction panel for the
' selected template and field, and creates, renames and re-images templates from files or a viewer
' page. Long operations are wrapped by ProcessingShow, which disables the form and centres a busy
' panel on it, and ProcessingEnd, which enables the form again. Most callers put ProcessingEnd in
' a Finally block, so the form comes back on early returns and on exceptions. PDF input goes
' through ExtractImagesFromFilePath, which replaces the caller's paths with the first page's image
' before the configuration sees them. Option Compare Text makes the plain string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports SoftekBarcodeNet
Imports MelnoRo.Localizations

Partial Public Class frmImageRecongnition
    Inherits Form

    ''' <summary>
    ''' Resets every field-extraction control to its default, refills the Tesseract language and
    ''' config-file lists, and closes the OCR preview. FieldExtractionLoad calls it first, so
    ''' controls left empty here stay empty for modes that do not fill them.
    ''' </summary>
    Private Sub Image_ClearForm()
        Me.cmbFieldOCRCleanUpRule.Text = ""
        Me.txtFieldZonalOCR.Text = ""
        Me.txtFieldFixValue.Text = ""
        Me.chkFieldZonalOCR_UseInPageRecognition.Checked = False
        Me.nRecognitionRulesOCR_Incidence.Value = 100
        Me.cmbRecognitionRulesOCR_Operator.Text = ""
        Me.txtRecognitionRulesOCR_FieldValue.Text = ""

        'cleanup rules
        Me.rtFieldOCRCleanUp.Text = ""
        ' CleanUpRulesSwitch is called only while the rich-text cleanup editor is visible. When
        ' that editor is hidden, the call is skipped.
        If Me.rtFieldOCRCleanUp.Visible Then CleanUpRulesSwitch()
        ' Any rules edit form that is still open is disposed when the panel resets.
        If Not Me.FormRulesEdit Is Nothing Then Me.FormRulesEdit.Dispose()

        Dim arrList As List(Of String)
        arrList = ThOCRLib.GetAvailableDictionaries
        Me.cmbTesseractLanguage.Items.Clear()
        For Each item As String In arrList
            cmbTesseractLanguage.Items.Add(item)
        Next

        ' When there is exactly one template, it is selected and the combo is locked. With zero or
        ' several templates, the combo stays enabled and its text is left as is.
        If Me.cmbTemplatesList.Items.Count = 1 Then
            Me.cmbTemplatesList.Text = cmbTemplatesList.Items(0)
            Me.cmbTemplatesList.Enabled = False
        Else
            Me.cmbTemplatesList.Enabled = True
        End If

        'list config files
        arrList = ThOCRLib.GetAvailableConfigFiles

        ' Config files are listed as checkable items. FieldExtractionLoad later checks the items
        ' named in the stored zone config.
        Me.lvTesseractConfigFiles.Items.Clear()
        For Each item As String In arrList
            Me.lvTesseractConfigFiles.Items.Add(item)
        Next
        ' The OCR group stays hidden until a ZONALOCR field is loaded.
        Me.gbOCR.Visible = False

        ThPageViewer_OCRPreview.ImageClose()


        'clear imagePreprocessList
        Me.lvOCREnhanceImageList.Items.Clear()

        'clean up rules listing
        Me.lvFieldOCRCleanUp.Items.Clear()
        ' Cleared a second time, after the optional switch above has run.
        Me.rtFieldOCRCleanUp.Text = ""

        'If returns COULD not be saved and were automatically cancelled the dictionary might be damaged (e.g. app was closed or crashed in previous execution)
        RuleDefinitionStopEditing()

    End Sub

    ''' <summary>
    ''' Runs on form Load. It fills the panel from the stored extraction rules of the selected
    ''' template and field, choosing which controls to fill from the stored mode.
    ''' </summary>
    Private Sub FieldExtractionLoad() Handles MyBase.Load
        Dim sMode As String = ""
        Dim sFixValue As String = ""
        Dim sZoneCoord As String = ""
        Dim bUseRules As Boolean
        Dim arrImgPreprocessList As New List(Of String)
        Dim arrFieldCleanUpList As New List(Of String)

        Dim sScript As String = ""
        Dim sLanguage As String = ""
        Dim sPageMode As String = ""
        Dim sZoneConfig As String = ""
        Dim sZoneConfigList As String = ""

        Dim nRecognitionRulesOCR_Incidence As Integer
        Dim sRecognitionRulesOCR_Operator As String = ""
        Dim sRecognitionRulesOCR_FieldValue As String = ""

        ' The busy panel is shown before the Try block. ProcessingEnd in Finally still runs on the
        ' early Exit Sub below and on any exception.
        ProcessingShow(Me, ckLocalizations.ImageRecognitionLoadingConfig, ckLocalizations.ImageRecognitionLoadingConfig)

        Try
            ' Stays True for the whole load and is cleared in Finally on every exit path.
            bUpdatingFieldsExtraction = True

            Image_ClearForm()

            If CurrentTemplate Is Nothing Then Exit Sub

            ' With no field selected, every sibling control except the field combo is hidden.
            ' Otherwise all siblings are shown again.
            If Me.cmbFieldList.Text = "" Then
                For Each item In Me.cmbFieldList.Parent.Controls
                    If item.name <> Me.cmbFieldList.Name Then item.visible = False
                Next
            Else
                For Each item In Me.cmbFieldList.Parent.Controls
                    item.visible = True

                Next

                ' Reads the stored rules for the selected template and field into the locals
                ' passed here; the Select and the selection setup below read these locals.
                CurrentConfig.GetFieldExtractionRules(Me.cmbTemplatesList.Text, Me.cmbFieldList.Text, sMode, sFixValue, sZoneCoord, arrImgPreprocessList, arrFieldCleanUpList, sScript, sLanguage, sPageMode, sZoneConfig, sZoneConfigList, bUseRules,
                                                nRecognitionRulesOCR_Incidence, sRecognitionRulesOCR_Operator, sRecognitionRulesOCR_FieldValue)

                ' Under Option Compare Text, "fixvalue" also matches FIXVALUE. Any other value,
                ' including an empty one, falls to Case Else.
                Select Case sMode
                    Case "FIXVALUE"
                        Me.cmbTesseractPageMode.Text = ckLocalizations.ckRecognitionExtractionFixValue
                        Me.txtFieldFixValue.Text = sFixValue
                    Case "ZONALOCR"
                        Me.txtFieldZonalOCR.Text = sZoneCoord

                        Me.txtFieldZonalOCR.Items.Clear()
                        ' The zone dropdown is filled with the distinct, non-empty zones of every
                        ' extraction rule in the template, so a zone from another field can be
                        ' picked. The Contains test keeps duplicates out.
                        For Each ThRuleOCR In CurrentTemplate.FieldExtractionRules
                            If ThRuleOCR.OCR_Zone IsNot Nothing AndAlso Not ThRuleOCR.OCR_Zone = "" AndAlso Not Me.txtFieldZonalOCR.Items.Contains(ThRuleOCR.OCR_Zone) Then Me.txtFieldZonalOCR.Items.Add(ThRuleOCR.OCR_Zone)
                        Next

                        For Each sRule As String In arrImgPreprocessList
                            Me.lvOCREnhanceImageList.Items.Add(sRule)
                        Next

                        ' The column is sized again after the rows are added; only that second
                        ' resize fits the loaded content.
                        Me.lvFieldOCRCleanUp.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)

                        For Each rule In arrFieldCleanUpList
                            ' Each item keeps the rule string in its Tag as well as its text.
                            Me.lvFieldOCRCleanUp.Items.Add(rule).Tag = rule
                        Next

                        Me.lvFieldOCRCleanUp.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)

                        Me.rtbRuleScripting.Text = sScript

                        Me.cmbTesseractLanguage.Text = sLanguage
                        ' A stored mode of "None" is shown as the localized extract-with-rules
                        ' label.
                        If sPageMode = "None" Then sPageMode = ckLocalizations.ckRecognitionExtractionWithRules
                        ' If the stored label is not in the combo, for example because it was
                        ' saved under the other UI language, the known English and Spanish labels
                        ' are swapped for the current localized ones. Replace works on substrings,
                        ' so "Extraer por reglas" becomes the localized with-rules text.
                        If Not Me.cmbTesseractPageMode.Items.Contains(sPageMode) Then
                            'get localized equivalent
                            sPageMode = sPageMode.Replace("Valor fijo", ckLocalizations.ckRecognitionExtractionFixValue)
                            sPageMode = sPageMode.Replace("Fix value", ckLocalizations.ckRecognitionExtractionFixValue)
                            sPageMode = sPageMode.Replace("No extraction", ckLocalizations.ckRecognitionExtractionNone)
                            sPageMode = sPageMode.Replace("No extraer", ckLocalizations.ckRecognitionExtractionNone)
                            sPageMode = sPageMode.Replace("Extract with rules", ckLocalizations.ckRecognitionExtractionWithRules)
                            sPageMode = sPageMode.Replace("Extraer por reglas", ckLocalizations.ckRecognitionExtractionWithRules)
                            sPageMode = sPageMode.Replace("None", ckLocalizations.ckRecognitionExtractionWithRules)

                            ' An unknown mode is reported and logged, but it is still put into the
                            ' combo text below.
                            If Not Me.cmbTesseractPageMode.Items.Contains(sPageMode) Then
                                ShowMsg("Unexpected extraction mode " & sPageMode, MsgBoxStyle.OkCancel, "Dralanex Software")
                                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckRecognitionForm", 1, 1, "Unexpected extraction mode " & sPageMode)
                            End If
                        End If
                        Me.cmbTesseractPageMode.Text = sPageMode

                        ' The stored config is a pipe-delimited list. For "|a.cfg|b.cfg|", both
                        ' a.cfg and b.cfg get checked. Each name must have a pipe on both sides,
                        ' so the first entry needs a leading pipe.
                        If sZoneConfig <> "" Then
                            For Each item In Me.lvTesseractConfigFiles.Items
                                If InStr(sZoneConfig, "|" & item.text & "|") > 0 Then
                                    item.checked = True
                                End If
                            Next
                        End If

                        ' Called only after the stored configs have been checked, so it runs
                        ' against the loaded selection.
                        Me.OcrGetTesseractSelectedConfigs()
                        ' An incidence of 0 means the zone is not used in page recognition. Any
                        ' other value is assigned to the NumericUpDown, which throws if the value
                        ' is outside its Minimum–Maximum range; the Catch below reports that.
                        If nRecognitionRulesOCR_Incidence = 0 Then
                            Me.chkFieldZonalOCR_UseInPageRecognition.Checked = False
                        Else
                            Me.chkFieldZonalOCR_UseInPageRecognition.Checked = True
                            Me.nRecognitionRulesOCR_Incidence.Value = nRecognitionRulesOCR_Incidence
                        End If

                        Me.cmbRecognitionRulesOCR_Operator.Text = sRecognitionRulesOCR_Operator
                        Me.txtRecognitionRulesOCR_FieldValue.Text = sRecognitionRulesOCR_FieldValue

                        Me.gbOCR.Visible = True
                        ' The preview runs last, once language, configs, preprocessing and cleanup
                        ' rules are all loaded.
                        OcrPreviewEnhancedZone()
                    Case Else
                        Me.cmbTesseractPageMode.Text = ckLocalizations.ckRecognitionExtractionNone
                        Me.txtFieldFixValue.Visible = False
                        Me.btnFixIndexValueLabel.Visible = False
                        Me.gbOCR.Visible = False
                        Me.gbOCR.Visible = False
                End Select
            End If

            ' The zone text is only filled in the ZONALOCR case, so the selection is drawn only
            ' for zonal fields. It uses a translucent colour with alpha 40 and is tied to
            ' txtFieldZonalOCR.
            If Not Me.txtFieldZonalOCR.Text = "" Then
                Me.oPictureBoxTemplateImageTh.SelectionSetFromString(Me.txtFieldZonalOCR.Text, Color.FromArgb(40, 251, 23, 255))
                Me.oPictureBoxTemplateImageTh.SelectionStartUserSelection("COORDINATES_TO_FIELD", sLanguage, sPageMode, sZoneConfig, arrImgPreprocessList, arrFieldCleanUpList, Me.txtFieldZonalOCR)
            End If

        Catch oExcept As Exception
            ShowMsg("FieldExtractionGet: " & oExcept.Message)
        Finally
            bUpdatingFieldsExtraction = False

            ProcessingEnd(Me)

        End Try
    End Sub

    ''' <summary>
    ''' Disables oForm, centres the busy panel on it, and sets the title and action labels. Because
    ''' oForm is late-bound, any object with Enabled, Width and Height works. No value is returned.
    ''' </summary>
    Public Function ProcessingShow(ByVal oForm As Object, ByVal Title As String, ByVal Action As String,
                          Optional ByVal ProgressBarValue As Integer = 0,
                          Optional ByVal ProgressBarMax As Integer = 0)

        oForm.Enabled = False
        Me.gbProcessing.BringToFront()
        Me.gbProcessing.Left = (oForm.Width / 2) - (Me.gbProcessing.Width / 2)
        Me.gbProcessing.Top = (oForm.Height / 2) - (Me.gbProcessing.Height / 2)
        Me.lblAction.Text = Title
        Me.lblProcesing.Text = Action
        Me.gbProcessing.Visible = True
        ' Refresh paints the panel at once, before the long work that follows on the same thread.
        Me.gbProcessing.Refresh()

        ' The progress bar is shown only when both numbers are non-zero. For example, (0, 10)
        ' hides it, while (3, 10) shows it at 3 of 10. Maximum is set before Value so that Value
        ' never exceeds it.
        If ProgressBarValue = 0 OrElse ProgressBarMax = 0 Then
            Me.pbProcessing.Visible = False
        Else
            Me.pbProcessing.Visible = True
            Me.pbProcessing.Maximum = ProgressBarMax
            Me.pbProcessing.Value = ProgressBarValue
        End If
    End Function

    ''' <summary>
    ''' Enables oForm again and hides the busy panel. It is safe to call even when ProcessingShow
    ''' was not.
    ''' </summary>
    Public Function ProcessingEnd(ByVal oForm As Object)
        oForm.Enabled = True
        Me.gbProcessing.Visible = False
    End Function

    ''' <summary>
    ''' Asks for a new template name, lets the user pick an image or PDF, converts a PDF to its
    ''' first page, and adds the template. The new template is then selected in the list. There is
    ''' no Catch, so exceptions reach the caller once Finally has enabled the form again. A failed
    ''' add falls through and returns False.
    ''' </summary>
    Public Function TemplateCreateFromImage(Optional ByVal errMsg As String = "") As Boolean
        ImagesTemplateHideFingerPrints()

        Try
            Dim sErr As String = ""
            Dim sImagrFilePath As String = ""
            Dim sPDFFilePath As String = ""
            Dim sName As String = ""

            If Not TemplateRequestName(sName) Then Return False

            Me.OpenFileDialog1.Filter = "pdf|*.pdf|tif|*.tif|Png|*.png|Bmp|*.bmp|Gif|*.gif|jpg|*.jpg|Ico|*.ico"
            Me.OpenFileDialog1.FileName = ""
            Me.OpenFileDialog1.ShowDialog()

            If Me.OpenFileDialog1.FileName = "" _
                OrElse Not File.Exists(Me.OpenFileDialog1.FileName) Then Return False

            sImagrFilePath = Me.OpenFileDialog1.FileName
            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing)

            ' For a PDF, both paths are replaced by the extracted first-page image and its PDF
            ' path. Other files keep their path, and the PDF path stays empty.
            If Not ExtractImagesFromFilePath(sImagrFilePath, sPDFFilePath, sErr) Then
                ShowMsg(sErr)
                Return False
            End If

            If CurrentConfig.TemplateAddFromImage2(sName,
                                                  False,
                                                  sImagrFilePath,
                                                  sPDFFilePath,
                                                  Nothing, Nothing, sErr) Then

                TemplateRefreshList()
                Me.cmbTemplatesList.Text = sName
                Return True
            Else
                ShowMsg(sErr)
            End If

        Finally
            ProcessingEnd(Me)
        End Try
    End Function

    ''' <summary>
    ''' Builds a template from a page already loaded in a viewer. When withTemplateClone is True,
    ''' CurrentTemplate is passed along as the template to clone. Any exception is shown and turned
    ''' into False.
    ''' </summary>
    Public Function TemplateCreateFromViewer(ByRef ckPage As ThDocumentPage, withTemplateClone As Boolean) As Boolean
        Dim sErr As String
        Try
            If ckPage Is Nothing OrElse Not IO.File.Exists(ckPage.PagePath) Then
                sErr = "No image/document loaded to generate template"
                ShowMsg(sErr)
                Return False
            End If

            Dim sName As String = ""

            If Not TemplateRequestName(sName) Then Return False

            Try
                If CurrentConfig.TemplateAddFromImage2(sName,
                                                          False,
                                                          ckPage.PagePath,
                                                          ckPage.PagePDFPath,
                                                          If(withTemplateClone,
                                                                     CurrentTemplate,
                                                          Nothing), Nothing, sErr) Then

                    TemplateRefreshList()
                    Me.cmbTemplatesList.Text = sName
                    Return True
                Else
                    ShowMsg(sErr)
                    Return False
                End If

            Finally
                ' Only enables the form again; no busy panel was shown in this method.
                ProcessingEnd(Me)
            End Try
        Catch ex As Exception
            ShowMsg("Error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False and shows a message when the prompt is cancelled (x set), the name is empty,
    ''' the name is not valid for the file system, or it is already used.
    ''' </summary>
    Public Function TemplateRequestName(ByRef templateName As String)
        Dim x As Boolean = False

        templateName = Functions.ckConfig.UiShowPrompt(ckLocalizations.ImageRecognitionTemplateNameRequest, "Dralanex Software", x)
        If x = True Then
            Return False 'canceled
        End If

        If templateName = "" Then
            ShowMsg(ckLocalizations.ImageRecognitionTemplateNameInvalid)
            Return False
        End If

        If Not ThImgOps.ThGdip.DataValidateTextForFileSystem(templateName) Then
            ShowMsg(ckLocalizations.ValidationText09)
            Return False
        End If


        ' Option Compare Text makes this check case-insensitive, so "Invoice" and "INVOICE" count
        ' as the same name.
        For Each ckTemplate In CurrentConfig.TemplateList
            If ckTemplate.TemplateName = templateName Then
                ShowMsg(ckLocalizations.ImageRecognitionTemplateNameAlreadyUsed)
                Return False
            End If
        Next
        Return True

    End Function

    Public Function TemplateRename() As Boolean
        Dim sMsg As String = ""
        Try

            Dim sTemplateNewName As String = ""
            ' Return Nothing in a Boolean function returns False.
            If Not TemplateRequestName(sTemplateNewName) Then Return Nothing

            ' On failure or exception, control falls through and the function returns False.
            If CurrentConfig.TemplateRename(cmbTemplatesList.Text, sTemplateNewName, sMsg) Then
                TemplateRefreshList()
                cmbTemplatesList.Text = sTemplateNewName
                Return True
            Else
                ShowMsg(sMsg)
            End If
        Catch ex As Exception
            ShowMsg(ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software")
        End Try
    End Function

    ''' <summary>
    ''' Converts a PDF to its first-page image if needed, then swaps the selected template's image.
    ''' </summary>
    Public Function TemplateUpdateImage(imageFilePath As String, pdfFilePath As String, ByRef sErr As String) As Boolean
        Try
            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing)

            If Not ExtractImagesFromFilePath(imageFilePath, pdfFilePath, sErr) Then
                ShowMsg(sErr)
                Return False
            End If

            If Not CurrentConfig.TemplateUpdateImage(Me.cmbTemplatesList.Text, imageFilePath, pdfFilePath, sErr) Then
                ShowMsg(sErr)
            Else
                ' CurrentTemplate is cleared before TemplateGet, so the template is read again
                ' with its new image.
                CurrentTemplate = Nothing
                TemplateGet()
            End If

        Catch ex As Exception
            ShowMsg(ex.Message)
        Finally

            ProcessingEnd(Me)
        End Try
    End Function

    ''' <summary>
    ''' Runs only when oTestPage is set; the paths come from the page in the test image viewer.
    ''' </summary>
    Public Sub TemplateUpdateImageFromTestImage()
        Try
            If oTestPage IsNot Nothing Then
                Dim sErr As String = ""
                TemplateUpdateImage(Me.oPictureBoxTestImageTh.ThPage.PagePath,
                         Me.oPictureBoxTestImageTh.ThPage.PagePDFPath, sErr)

            End If
            Return
        Catch ex As Exception
            ShowMsg(ex.Message)
        Finally

            ProcessingEnd(Me)
        End Try
    End Sub

    Public Sub TemplateUpdateImageFromFile()
        Try
            ImagesTemplateHideFingerPrints()

            Me.OpenFileDialog1.Filter = "pdf|*.pdf|tif|*.tif|Png|*.png|Bmp|*.bmp|Gif|*.gif|jpg|*.jpg|Ico|*.ico"
            Me.OpenFileDialog1.FileName = ""
            Me.OpenFileDialog1.ShowDialog()

            If Me.OpenFileDialog1.FileName = "" _
                OrElse Not File.Exists(Me.OpenFileDialog1.FileName) Then Return

            Dim sErr As String = ""
            ' The PDF path starts empty. ExtractImagesFromFilePath fills it when a PDF was chosen.
            TemplateUpdateImage(Me.OpenFileDialog1.FileName, "", sErr)

        Catch ex As Exception
            ShowMsg(ex.Message)
        Finally

            ProcessingEnd(Me)
        End Try
    End Sub


    ''' <summary>
    ''' Lets the user pick a test image and loads it. A cancelled dialog also returns True. Load
    ''' errors are shown, and only an exception returns False, without a message.
    ''' </summary>
    Public Function ImageLoadTestImage()
        Try

            Dim sErr As String = ""
            ImagesTemplateHideFingerPrints()

            Me.OpenFileDialog1.Filter = "tif|*.tif|Png|*.png|Bmp|*.bmp|Gif|*.gif|jpg|*.jpg|Ico|*.ico|PDF|*.pdf"
            Me.OpenFileDialog1.FileName = ""
            Me.OpenFileDialog1.ShowDialog()

            If Me.OpenFileDialog1.FileName = "" _
                OrElse Not File.Exists(Me.OpenFileDialog1.FileName) Then Return True

            ProcessingShow(Me, "Please wait", ckLocalizations.ThBatchManager_StateRecognizing)

            If Not ImageLoadTestImageFromFilePath(Me.OpenFileDialog1.FileName, sErr) Then ShowMsg(sErr)

            Return True
        Catch ex As Exception
            Return False
        Finally

            ProcessingEnd(Me)
        End Try
    End Function

    ''' <summary>
    ''' Checks that the file exists. For a PDF, it renders the first page into a new temporary batch
    ''' and replaces the caller's filePath and pdfPath with that page's image and PDF paths. Other
    ''' files are left unchanged and return True.
    ''' </summary>
    Public Function ExtractImagesFromFilePath(ByRef filePath As String, ByRef pdfPath As String, Optional ByRef errMsg As String = "") As Boolean
        Try

            If Not File.Exists(filePath) Then
                errMsg = filePath & " not found!"
                Return False
            End If


            'pdf procesing
            'if extension is pdf then extract image from pdf
            If UCase(IO.Path.GetExtension(filePath)) = ".PDF" Then

                Dim batch As New ThBatch
                batch.bPreventSaving = True

                ' A new GUID folder under Temp\ImageReco keeps each extraction's files apart from
                ' earlier ones. bPreventSaving is set on the batch.
                batch.WorkingPath = Functions.ckConfig.RootPathGet & "\Temp\ImageReco\" & Guid.NewGuid.ToString
                IO.Directory.CreateDirectory(batch.WorkingPath)

                Dim ckPageFromPdf As ThDocumentPage
                If Not batch _
                        .AddImagesFromPDF(Me.OpenFileDialog1.FileName, 1, "PNG200", True, ckPageFromPdf, 0, False, 0, False, False, errMsg) Then
                    ShowMsg("ImageRecogntion.Image_LoadTestImage: " & errMsg)
                    Return False
                End If

                ' The first page of the first document must exist and its image must be on disk
                ' before the paths are used.
                If batch.DocumentGet(1) Is Nothing _
                        OrElse batch.DocumentGet(1).PageGet(1) Is Nothing _
                        OrElse Not IO.File.Exists(batch.DocumentGet(1).PageGet(1).PagePath) Then
                    ShowMsg("ImageRecogntion.Image_LoadTestImage: PDF first page could not be captured from file " & Me.OpenFileDialog1.FileName)
                    Return False
                End If

                filePath = batch.DocumentGet(1).PageGet(1).PagePath
                pdfPath = batch.DocumentGet(1).PageGet(1).PagePDFPath

            End If

            Return True
        Catch ex As Exception
            ' The exception message is appended straight after the method name, with no separator.
            errMsg = "ExtractImagesFromFilePath" & ex.Message
            Return False
        End Try
    End Function
End Class
