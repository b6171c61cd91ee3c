' Runs and displays OCR tests for a zone of an image. OcrTestZone reads the zone, language, page
' mode, config files, image filters, clean-up rules and script from the form's controls, or keeps
' built-in defaults, and passes them to OcrTestZoneParams. OcrTestZoneParams picks a viewer that
' has an image, runs the page's ExtractData and writes the raw and cleaned text into the two
' rich-text boxes. OcrTestPaintRules then colours each clean-up rule item from the per-rule
' execution results, matched by position. The other handlers keep CurrentConfig in step with its
' controls, use a gold save button as the unsaved-changes flag and offer to save on close.
Option Compare Text

Imports System.IO

Partial Public Class frmImageRecongnition
    Inherits Form

#Region "     VARIABLES"
#End Region

#Region "     CONTROLS"
#End Region

#Region "   GENERAL"

    ''' <summary>
    ''' With useDefaultCaptureConfig, the controls are not read: the defaults below are used, with
    ''' no filters, rules or script. Passing any toRule stops rule collection at the list's selected
    ''' item, so the test shows the stream up to that rule.
    ''' </summary>
    Function OcrTestZone(targetViewer As ThPageViewer, Optional useDefaultCaptureConfig As Boolean = False, Optional toRule As Object = Nothing) As Boolean
        ' Passed ByRef to OcrTestZoneParams, which resets it before extraction.
        Dim errMsg As String = ""

        Try
            'Guarda los valores originales de la configuración básica de OCR
            Dim CaptureOcrZone As String = "Per,1,1,10000,10000"
            Dim CaptureTesseractLang As String = ""
            ThOCRLib.GetDefaultLanguage(CaptureTesseractLang)
            Dim CaptureTesseractPageMode As String = "PDFSmartLayerSorted+OCR"
            Dim CaptureTesseractConfigFiles As String = ""
            Dim CaptureEnhanceFilters = New List(Of String)
            Dim CaptureCleanUpRules = New List(Of String)
            Dim CaptureCleanUpRulesScripting As String = ""

            ' Set when the loop reaches the selected rule; also passed on as Paint2ThisRule, so
            ' the whole rule list gets painted.
            Dim chanseToSwapRules As Boolean = False

            If useDefaultCaptureConfig = False Then
                ' In each of these three blocks, an empty control is filled with the default only
                ' when FieldOcrConfigured() holds, and any non-empty control value then replaces
                ' the default.
                If txtFieldZonalOCR.Text = "" Then
                    If FieldOcrConfigured() Then
                        txtFieldZonalOCR.Text = CaptureOcrZone
                    End If
                End If
                If txtFieldZonalOCR.Text <> "" Then
                    CaptureOcrZone = txtFieldZonalOCR.Text
                End If

                If cmbTesseractLanguage.Text = "" Then
                    If FieldOcrConfigured() Then
                        cmbTesseractLanguage.Text = CaptureTesseractLang
                    End If
                End If
                If cmbTesseractLanguage.Text <> "" Then
                    CaptureTesseractLang = cmbTesseractLanguage.Text
                End If

                If cmbTesseractPageMode.Text = "" Then
                    If FieldOcrConfigured() Then
                        cmbTesseractPageMode.Text = CaptureTesseractPageMode
                    End If
                End If
                If cmbTesseractPageMode.Text <> "" Then
                    CaptureTesseractPageMode = cmbTesseractPageMode.Text
                End If

                CaptureTesseractConfigFiles = OcrGetTesseractSelectedConfigs()

                For Each lvImageFilters In lvOCREnhanceImageList.Items
                    CaptureEnhanceFilters.Add(lvImageFilters.text)
                Next

                'Traspasar el control de JUMP a la lista
                If rtFieldOCRCleanUp.Visible Then
                    CleanUpRulesSwitchText2Rules() 'Solo si se están editando desde el rich y no desde el control con numeros 
                End If
                ' Jump targets are computed over the full list of rule Tags, so an If rule can
                ' point past the selected rule even though the capture loop below may stop early.
                Dim vJumpIndex As Integer = 0
                Dim ocrCleanUpRuleLines As New List(Of String)
                For Each oLvItem As ListViewItem In lvFieldOCRCleanUp.Items
                    ocrCleanUpRuleLines.Add(oLvItem.Tag)
                Next

                For Each lvImageFilters As ListViewItem In lvFieldOCRCleanUp.Items
                    ' Spaces are removed before matching, so "If (" and "If(" both count as one of
                    ' the four conditional prefixes.
                    If lvImageFilters.Text.Replace(" ", "").StartsWith("If(") OrElse lvImageFilters.Text.Replace(" ", "").StartsWith("Si(") OrElse lvImageFilters.Text.Replace(" ", "").StartsWith("IfError(") OrElse lvImageFilters.Text.Replace(" ", "").StartsWith("SiError(") Then
                        ThOCRLib.StringCleanUPCalculateIfJump(ocrCleanUpRuleLines, lvImageFilters.Index, vJumpIndex, errMsg)
                    End If
                    ' The rule is added before the stop test, so the selected rule itself is
                    ' always included.
                    CaptureCleanUpRules.Add(lvImageFilters.Tag)
                    If toRule IsNot Nothing Then
                        If lvImageFilters Is lvFieldOCRCleanUp.SelectedItems(0) Then
                            chanseToSwapRules = True
                        End If
                    End If

                    ' Example: five rules with rule 2 selected and no conditionals: vJumpIndex
                    ' stays 0 and rules 0–2 are sent. If rule 1 is a conditional and vJumpIndex
                    ' becomes 4, indexes 2 and 3 are below 4, so the loop runs on and rules 0–4
                    ' are sent.
                    If chanseToSwapRules AndAlso (vJumpIndex = 0 OrElse lvImageFilters.Index >= vJumpIndex) Then
                        Exit For
                    End If
                Next
                CaptureCleanUpRulesScripting = rtbRuleScripting.Text
            End If
            Return OcrTestZoneParams(targetViewer, CaptureOcrZone, CaptureTesseractLang, CaptureTesseractPageMode, CaptureTesseractConfigFiles, CaptureEnhanceFilters, CaptureCleanUpRules, CaptureCleanUpRulesScripting, errMsg, chanseToSwapRules)


        Catch ex As Exception
            ' The error is shown in a message box and False is returned; Finally ends the
            ' processing indicator on every path.
            ShowMsg("OCR_TestZone: " & ex.Message, , "Dralanex Software")
            Return False
        Finally
            ProcessingEnd(Me)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when no viewer has an image or when an exception occurs. Returns True
    ''' otherwise, even if extraction reports errors; those errors are written into the cleaned-text
    ''' box.
    ''' </summary>
    Function OcrTestZoneParams(ByVal targetViewer As ThPageViewer, Optional ByVal ocrZone As String = "", Optional ByVal ocrLang As String = "", Optional ByVal ocrPageMode As String = "", Optional ByVal ocrConfigFiles As String = "", Optional ByVal ocrEnhanceFilters As List(Of String) = Nothing, Optional ByVal ocrCleanUpRules As List(Of String) = Nothing, Optional ByVal ocrScripting As String = "", Optional ByRef errMsg As String = "", Optional Paint2ThisRule As Boolean = False) As Boolean

        Try
            ' Fallback order: the given viewer, then the test image, then the template image.
            If targetViewer Is Nothing OrElse targetViewer.oThPictureBox.Image Is Nothing Then
                If oPictureBoxTestImageTh.oThPictureBox.Image IsNot Nothing Then
                    targetViewer = oPictureBoxTestImageTh
                ElseIf oPictureBoxTemplateImageTh.oThPictureBox.Image IsNot Nothing Then
                    targetViewer = oPictureBoxTemplateImageTh
                Else
                    Return False
                End If
            End If
            ' Remembers which viewer was used; the button label shows whether it was the test
            ' image or the template.
            FieldOCRCleanUpLastTargetViewer = targetViewer
            If targetViewer Is oPictureBoxTestImageTh Then
                btnFieldOCRTestTarget.Text = "TestImg"
            Else
                btnFieldOCRTestTarget.Text = "Template"
            End If

            ' Starts the processing indicator, which Finally ends.
            ProcessingShow(Me, MelnoRo.Localizations.ckLocalizations.ThBatchManager_StateRecognizing, MelnoRo.Localizations.ckLocalizations.ThBatchManager_StateRecognizing)

            rtFieldOCRCleanUpRuleSearchRaw.Text = ""
            rtFieldOCRCleanUpRuleSearchCleaned.Text = ""

            ' Option Compare Text makes these checks case-insensitive. A hidden zone textbox also
            ' means no zone is used.
            If ocrZone = "Per,0,0,10000,10000" OrElse ocrZone = "Per,1,1,10000,10000" OrElse txtFieldZonalOCR.Visible = False Then
                ocrZone = ""
            End If
            ' The zone is drawn as a selection in a colour with alpha 40 of 255.
            targetViewer.SelectionSetFromString(ocrZone, Color.FromArgb(40, 251, 23, 255))

            If ocrCleanUpRules Is Nothing Then
                ocrCleanUpRules = New List(Of String)
            End If

            ' Clears OCR lines and rule colours left by the previous run.
            targetViewer.oThPictureBox.OcrLinesClear(True)
            errMsg = ""

            rtFieldOCRCleanUpRuleSearchCleaned.Text = ""

            For i As Integer = 0 To lvFieldOCRCleanUp.Items.Count - 1
                lvFieldOCRCleanUp.Items(i).BackColor = Color.Transparent
            Next

            targetViewer.ThPage.RecoStateClean()

            Dim OcrResult As String = ""
            Dim ocrCleanedResult As String = ""
            Dim oExecutionResult As New List(Of alreTra.ckRuleExecResult)

            ' Resets the halt through the batch when the page has a document and a batch;
            ' otherwise the page's own halt flag and message are cleared. This keeps an earlier
            ' halt from stopping this run.
            If targetViewer.ThPage.DocumentParentGet IsNot Nothing AndAlso targetViewer.ThPage.DocumentParentGet.BatchParentGet IsNot Nothing Then
                targetViewer.ThPage.DocumentParentGet.BatchParentGet.ResetHalt()
            Else
                targetViewer.ThPage.RecoHalt = False
                targetViewer.ThPage.RecoHaltMsg = ""
            End If

            ' The run counts as failed if ExtractData returns False or leaves any text in errMsg.
            If targetViewer.ThPage.ExtractData(ocrZone, ocrLang, ocrPageMode, ocrConfigFiles, ocrEnhanceFilters, ocrCleanUpRules, ocrScripting, ocrCleanedResult, OcrResult, errMsg:=errMsg, CleanUpRuleExecResults:=oExecutionResult) = False OrElse errMsg <> "" Then
                rtFieldOCRCleanUpRuleSearchRaw.Text = ""
                rtFieldOCRCleanUpRuleSearchCleaned.Text = "ERRORS ==================" & Environment.NewLine & errMsg
                rtFieldOCRCleanUpRuleSearchCleaned.BackColor = Color.LightSalmon
                ' A FieldOCRSplit of zero is set to 50, both here and after the results are
                ' written.
                If FieldOCRSplit = 0 Then FieldOCRSplit = 50
                ' The header is added now so the cleaned text appended at the end appears below
                ' the errors.
                rtFieldOCRCleanUpRuleSearchCleaned.AppendText(Environment.NewLine & "Cleaned Text===============" & Environment.NewLine)
            Else
                rtFieldOCRCleanUpRuleSearchCleaned.BackColor = Color.PaleTurquoise
            End If

            OcrTestPaintRules(ocrCleanUpRules, oExecutionResult, Paint2ThisRule)

            'Genera la versión per para poder mostrar las líneas como fueron reconocidas
            Try
                ' Rebuilds the raw text from the recognised lines, so the raw box shows the lines
                ' as they were recognised.
                If OcrResult IsNot Nothing AndAlso OcrResult <> "" Then
                    Dim linesTXT As String = ""
                    Dim oRecoPageAre As New CkRecoPage
                    oRecoPageAre.LoadFromTextPer(OcrResult, targetViewer.ThPage.PageWidth, targetViewer.ThPage.PageHeight, errMsg)
                    ' PostRotation 3, 2 and 1 rotate the page by 90, 180 and 270; any other value
                    ' leaves it as it is.
                    Select Case targetViewer.ThPage.PostRotation
                        Case 3
                            oRecoPageAre = oRecoPageAre.GetRotatedPage(90)
                        Case 2
                            oRecoPageAre = oRecoPageAre.GetRotatedPage(180)
                        Case 1
                            oRecoPageAre = oRecoPageAre.GetRotatedPage(270)
                    End Select
                    ' The rectangle comes from txtFieldZonalOCR.Text, not from ocrZone, so the
                    ' lines are cut to the zone typed in the textbox.
                    linesTXT = oRecoPageAre.GetLines2TXTFromZone(ThImgOps.ThGdip.DralanexStringToRectangle(txtFieldZonalOCR.Text))

                    ' When no lines were built, the raw output of ExtractData is kept.
                    If oRecoPageAre.PageLines.Count > 0 Then
                        OcrResult = linesTXT
                    End If
                    If btn_ConfigOCRShowLines.Checked Then
                        ' Draws the recognised lines on the viewer only when the show-lines button
                        ' is checked.
                        targetViewer.oThPictureBox.setDralanexRecoPage(oRecoPageAre, True, False, 0, 0, errMsg)
                    End If

                End If
            Catch ex2 As Exception
                'por ahora no reportamos el error
            End Try

            ' If the line rebuild failed and was swallowed above, the unchanged ExtractData output
            ' is shown here.
            rtFieldOCRCleanUpRuleSearchRaw.Text = OcrResult
            rtFieldOCRCleanUpRuleSearchCleaned.AppendText(ocrCleanedResult)
            If FieldOCRSplit = 0 Then FieldOCRSplit = 50

            Return True

        Catch ex As Exception
            ShowMsg("OCR_TestZone: " & ex.Message, , "Dralanex Software")
            Return False
        Finally
            ProcessingEnd(Me)
        End Try
    End Function

    ''' <summary>
    ''' Rules and results are matched by position only: result i colours the i-th item painted.
    ''' </summary>
    Function OcrTestPaintRules(ocrCleanUpRules As List(Of String), oExecutionResult As List(Of alreTra.ckRuleExecResult), Paint2ThisRule As Boolean)
        Try
            Dim toProcess As Object
            ' All items are painted when the rules are missing, when their count equals the list's
            ' item count, or when Paint2ThisRule is set; otherwise only the selected items are
            ' painted. Example: five items, three results and Paint2ThisRule set: items 0–2 take
            ' colours from results 0–2, and items 3–4 go transparent with no tooltip.
            If ocrCleanUpRules Is Nothing OrElse ocrCleanUpRules.Count = lvFieldOCRCleanUp.Items.Count OrElse Paint2ThisRule Then '- Paint2ThisRule siempre debe pintar el item solicitado
                toProcess = lvFieldOCRCleanUp.Items
            Else
                toProcess = lvFieldOCRCleanUp.SelectedItems
            End If
            Dim i As Integer = 0
            For Each rule As ListViewItem In toProcess
                If oExecutionResult Is Nothing OrElse i > oExecutionResult.Count - 1 Then
                    rule.BackColor = Color.Transparent
                    rule.ToolTipText = ""
                Else
                    Dim oResult As alreTra.ckRuleExecResult = oExecutionResult(i)
                    ' Checks are made in order: error, then not executed, then finalized, then
                    ' normal. A result with more than one flag set takes the first colour that
                    ' matches.
                    If oResult.IsError Then
                        rule.BackColor = Color.LightSalmon
                        rule.ToolTipText = oResult.ErrMsg
                    ElseIf oResult.NotExecuted Then
                        rule.BackColor = Color.LightGray
                        rule.ToolTipText = "No se ejecuta: la condición anterior no se cumplió"
                    ElseIf oResult.Finalized Then
                        rule.BackColor = Color.Khaki
                        rule.ToolTipText = "Corta acá. Las reglas siguientes no se ejecutan." & Environment.NewLine & "Resultado: " & oResult.StreamAfter
                    Else
                        rule.BackColor = Color.PaleTurquoise
                        rule.ToolTipText = oResult.StreamAfter
                    End If
                End If
                i += 1
            Next
        Catch ex As Exception
            ' Exceptions are logged through TrackEx and not shown to the user.
            Functions.ckConfig.TrackEx(ex, 1, "", "OcrTestPaintRules", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\Forms\frmImageRecognition.vb")
        End Try

    End Function

    ''' <summary>
    ''' Previews the template's zone with the enhancement filters applied. Returns False only when
    ''' loading the image or applying the filters reports an error.
    ''' </summary>
    Function OcrPreviewEnhancedZone() As Boolean
        Dim vAux As String
        Dim vAux2 As New List(Of String)

        If txtFieldZonalOCR.Text <> "" AndAlso chkPreviewZone.Checked Then
            ' The template is shown first because the selection is copied from it.
            If oPictureBoxTemplateImageTh.Visible = False Then
                ImagesTemplateShowOriginal()
            End If
            oPictureBoxTemplateImageTh.SelectionSetFromString(txtFieldZonalOCR.Text, Color.FromArgb(40, 251, 23, 255))
            ThPageViewer_OCRPreview.ImageClose()
            Dim oImgPreview As Bitmap = oPictureBoxTemplateImageTh.SelectionCopyImage()
            ' When nothing can be copied, the preview stays closed and True is returned.
            If oImgPreview Is Nothing Then
                ThPageViewer_OCRPreview.ImageClose()
                GoTo salir
            End If
            ThPageViewer_OCRPreview.LoadImageFromBitmap(oImgPreview, vAux)
            If vAux <> "" Then
                ShowMsg(vAux, , "Dralanex Software")
                Return False
            End If

            'Aplica las reglas de OCR que no sean Zonal
            For Each lvImageFilters In lvOCREnhanceImageList.Items
                vAux2.Add(lvImageFilters.text)
            Next
            ' Uses the same filter list that OcrTestZone sends as enhancement filters.
            ThPageViewer_OCRPreview.ImageApplyFilterList(vAux2, vAux)
            If vAux <> "" Then
                ShowMsg(vAux, , "Dralanex Software")
                Return False
            End If

        Else
            ThPageViewer_OCRPreview.ImageClose()
        End If
salir:
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Joins the names of the checked items and puts a bar at each end. Example: checked "a" and
    ''' "b" give "|a|b|"; no checked items give "".
    ''' </summary>
    Function OcrGetTesseractSelectedConfigs() As String
        Dim vAux As String = ""
        For Each item In lvTesseractConfigFiles.Items
            If item IsNot Nothing AndAlso item.checked Then
                vAux &= IIf(vAux = "", "", "|") & item.text
            End If
        Next
        If vAux <> "" Then
            vAux = "|" & vAux & "|"
        End If
        Return vAux
    End Function

    ''' <summary>
    ''' Returns the Tag of every rule item in list order, the same values OcrTestZone collects when
    ''' it has no selected-rule limit.
    ''' </summary>
    Function OcrGetCleanUpRules() As List(Of String)
        Dim vRet As New List(Of String)
        For Each rule In lvFieldOCRCleanUp.Items
            vRet.Add(rule.tag)
        Next
        Return vRet
    End Function

    ''' <summary>
    ''' Gold marks unsaved changes; FormClosing reads this colour before it offers to save.
    ''' </summary>
    Private Sub chkAutogenarateTemplates_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutogenarateTemplates.CheckedChanged
        CurrentConfig.AutoGenarateTemplates = chkAutogenarateTemplates.Checked
        btnConfigSave.BackColor = Color.Gold
    End Sub
    Private Sub cmbRecognitionTime_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRecognitionTime.SelectedIndexChanged
        CurrentConfig.RecognitionTime = cmbRecognitionTime.Text
        btnConfigSave.BackColor = Color.Gold
    End Sub
    ''' <summary>
    ''' A checked autogenerate box maps to "MANUAL", and an unchecked box maps to "AUTO".
    ''' </summary>
    Private Sub ConfigCheckAutogeneratePreviewMode()
        Try
            If chkAutogenarateTemplates.Checked Then
                CurrentConfig.ConfigType = "MANUAL"
            Else
                CurrentConfig.ConfigType = "AUTO"
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub frmRecognition_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim vAnswer As String = ""
            ' Because AndAlso short-circuits, a save is tried only when a configuration is
            ' selected and the save button is gold. Closing is cancelled only when the save
            ' returns False with the answer "CANCEL".
            If cmbConfigurationList.Text <> "" AndAlso btnConfigSave.BackColor = Color.Gold AndAlso ConfigurationSave(vAnswer) = False AndAlso vAnswer = "CANCEL" Then
                e.Cancel = True
                Exit Sub
            End If
            ' Disposes the fingerprint images and closes both viewers. Exceptions are swallowed,
            ' so the form still closes.
            If oPictureBoxTemplateFinger.Image IsNot Nothing Then
                oPictureBoxTemplateFinger.Image.Dispose()
            End If
            oPictureBoxTemplateImageTh.ImageClose()
            If oPictureBoxTestFinger.Image IsNot Nothing Then
                oPictureBoxTestFinger.Image.Dispose()
            End If
            oPictureBoxTestImageTh.ImageClose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmRecognition_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Each viewer is added and then brought to the front so it is drawn above the controls
            ' it overlaps.
            Me.Controls.Add(Me.oPictureBoxTemplateImageTh)
            oPictureBoxTemplateImageTh.BringToFront()

            Me.Controls.Add(Me.oPictureBoxTestImageTh)
            oPictureBoxTestImageTh.BringToFront()
            ' Creates WorkingPath if it does not exist yet.
            If Directory.Exists(WorkingPath) = False Then
                Directory.CreateDirectory(WorkingPath)
            End If
            chkRecognizePerPatterns.Visible = False
            chkRecognizePatternsCheckFaces.Visible = False
            btnRecognizePatternsDetectFaces.Visible = False
            ConfigurationRefreshList(True)
            ' Calls the resize handler with empty arguments to do the first layout.
            frmImageRecongnition_ParentResize(Nothing, Nothing)
        Catch ex As Exception
            ' Any failure shows a message and skips the remaining load steps.
            ShowMsg("Problems loading RecognitionForm", MsgBoxStyle.Information, "Dralanex Software")
            Exit Sub
        End Try
    End Sub

End Class
