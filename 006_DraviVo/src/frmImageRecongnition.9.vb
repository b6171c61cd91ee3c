' Part of the recognition form: it previews OCR image filters on a selected zone, toggles
' configuration flags, lists bold-block fingerprints and barcode positions for the template and
' test pages, manages a copy buffer of OCR clean-up rules, runs rule tests, and searches rule text
' in rich text boxes. Option Compare Text makes every plain = , <> and InStr string comparison
' here case-insensitive, including zone names and list item texts. Many handlers finish by calling
' shared form routines such as TemplatesUpdate, FieldExtractionUpdate or OcrTestZone, so those
' must tolerate being called after any single control change. Handlers that edit CurrentConfig
' turn the save button gold to flag an unsaved change.
Option Compare Text

Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Drawing.Drawing2D
Imports System.Management
Imports System.Net.Mail
Imports System.Net.Security

Imports MelnoRo
Imports MelnoRo.DralanexEnums
Imports MelnoRo.cOthers
Imports MelnoRo.ThWebBrowser
Imports DraviVo.ThDocPrinter
Imports DraviVo.ThImgControlsMM

Imports DraviVo.ThImgOps
Imports FUN.Fun
Imports FunOps.Fun
Imports Microsoft.SharePoint.Client
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NTwain.Data
Imports OpenPop
Imports PDFsharp
Imports SoftekBarcodeNet

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Previews the OCR zone with the filter list plus the filter in the combo. It returns False
    ''' when the combo is unusable, the zone text is empty, preview is off or loading fails, and
    ''' True only when nothing could be copied from the selection; a completed preview reaches the
    ''' end and returns the Boolean default, False.
    ''' </summary>
    Public Function OCRPreviewEnhancedZoneConsideringCombo() As Boolean
        Dim Continuar As Boolean = True

        ' A filter with arguments has the form Name(a,b,...); without parentheses the whole text
        ' is the filter name.
        Dim Con As String = cmbOCRZoneImgFilters.Text  'Configuration tiene muchos opcionales, por ejemplo ByWords(2,3,4).
        Dim Index As String
        Dim VectorParams() As String
        Dim lNum As Integer
        If InStr(Con, "(") > 0 AndAlso InStr(Con, ")") > 0 Then
            ' Index is the name before "(", used below to find an already listed filter of the
            ' same kind.
            Index = Trim(Mid(Con, 1, InStr(Con, "(") - 1))

            ' Everything after "(" with ")" removed is split on commas, so "ByWords(2,3,4)" gives
            ' Index "ByWords" and parameters "2","3","4".
            VectorParams = Split(Replace(Mid(Con, InStr(Con, "(") + 1), ")", ""), ",")

            ' Any argument whose Val is 0 stops the preview: "X(2,0)" fails, as does "X()", since
            ' Split returns one empty string and Val("") is 0; text that is not a number also
            ' gives 0.
            For lNum = 0 To VectorParams.Count - 1
                If Val(VectorParams(lNum)) = 0 Then
                    Continuar = False
                End If
            Next

        Else
            Index = Con
                If Con <> "" Then
                    Continuar = True
                Else
                    Continuar = False
                End If
        End If

        If Continuar Then
            If Me.txtFieldZonalOCR.Text <> "" Then

                Dim Encontro As Boolean

                ' When the selected list entry is the same filter kind, it is replaced in place
                ' with the combo text and the extraction settings are refreshed, instead of adding
                ' a second copy.
                If Me.lvOCREnhanceImageList.SelectedItems.Count > 0 AndAlso lvOCREnhanceImageList.SelectedItems.Item(0).Text.StartsWith(Index) Then  ' Si el último elemento es un filtro igual, lo debemos de reemplazar
                    lvOCREnhanceImageList.SelectedItems.Item(0).Text = cmbOCRZoneImgFilters.Text
                    FieldExtractionUpdate()
                    Encontro = True

                End If

                Dim oitem As Object
                Dim Lista As New List(Of String)
                ' Lista is built after the possible replacement, so it already holds the edited
                ' entry.
                For Each oitem In lvOCREnhanceImageList.Items
                    Lista.Add(oitem.text)
                Next

                ' A new filter kind is only appended to the preview list, not to the list view, so
                ' it is tried without being saved.
                If Not Encontro Then
                    Lista.Add(cmbOCRZoneImgFilters.Text)
                End If

            If Not chkPreviewZone.Checked Then
                Return False
            End If

            If Not oPictureBoxTemplateImageTh.Visible Then
                    ImagesTemplateShowOriginal()
                End If

                ' Marks the zone from its text form on the template image with a translucent
                ' colour, so SelectionCopyImage below copies exactly that zone.
                oPictureBoxTemplateImageTh.SelectionSetFromString(Me.txtFieldZonalOCR.Text, Color.FromArgb(40, 251, 23, 255))

                Dim cError As String
                ' The old preview is closed first, so a failed copy leaves an empty viewer rather
                ' than a stale image.
                ThPageViewer_OCRPreview.ImageClose()

                Dim oBitmap As Bitmap
                oBitmap = oPictureBoxTemplateImageTh.SelectionCopyImage(errMsg:="")

                If oBitmap Is Nothing Then
                    ThPageViewer_OCRPreview.ImageClose()
                    Return True
                End If

                ThPageViewer_OCRPreview.LoadImageFromBitmap(oBitmap, cError)

                If cError <> "" Then
                    ShowMsg(cError, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    Return False
                End If

                ' Filters are applied in list order to the copied zone bitmap inside the preview
                ' viewer.
                ThPageViewer_OCRPreview.ImageApplyFilterList(Lista, cError)
            End If
        End If
    End Function

    ''' <summary>
    ''' Shows zero, one or two parameter controls for a filter configuration and stores each raw
    ''' argument text in the matching control's Tag; there is no Return, so callers always get
    ''' False.
    ''' </summary>
    Public Function OCRFXPrepareScrolls(ByVal Configuration As String) As Boolean
        If InStr(Configuration, "(") > 0 AndAlso InStr(Configuration, ")") > 0 Then
            ' Same parsing as above: "Blur(3)" gives one argument and "ByWords(2,3)" two; three or
            ' more arguments change no control.
            Dim VectorParams() As String = Split(Replace(Mid(Configuration, InStr(Configuration, "(") + 1), ")", ""), ",")

            If VectorParams.Count = 0 Then
                Me.tb1OCRZoneImgFilters.Visible = False
                Me.tb2OCRZoneImgFilters.Visible = False
                OCRPreviewEnhancedZoneConsideringCombo()
            ElseIf VectorParams.Count = 1 Then
                Me.tb1OCRZoneImgFilters.Visible = True
                Me.tb1OCRZoneImgFilters.Tag = VectorParams(0)
                ' A single argument gets the first control at twice the second's width, taking the
                ' space of the hidden second control.
                Me.tb1OCRZoneImgFilters.Width = Me.tb2OCRZoneImgFilters.Width * 2

                Me.tb2OCRZoneImgFilters.Visible = False
            ElseIf VectorParams.Count = 2 Then
                Me.tb1OCRZoneImgFilters.Visible = True
                Me.tb1OCRZoneImgFilters.Tag = VectorParams(0)
                Me.tb1OCRZoneImgFilters.Width = Me.tb2OCRZoneImgFilters.Width

                Me.tb2OCRZoneImgFilters.Visible = True
                Me.tb2OCRZoneImgFilters.Tag = VectorParams(1)

            End If

        Else
            ' Filters without arguments need no controls, so the preview is refreshed at once;
            ' argument branches above do not refresh here.
            Me.tb1OCRZoneImgFilters.Visible = False
            Me.tb2OCRZoneImgFilters.Visible = False
            OCRPreviewEnhancedZoneConsideringCombo()
        End If
    End Function

    ''' <summary>
    ''' Flips CurrentConfig.ConfigEnabled and keeps the button image in step with the new value.
    ''' </summary>
    Private Sub btnConfigOnOFF_Click(sender As Object, e As EventArgs) Handles btnConfigOnOFF.Click
        If CurrentConfig.ConfigEnabled Then
            btnConfigOnOFF.Image = My.Resources.btnOff
            CurrentConfig.ConfigEnabled = False
        Else
            btnConfigOnOFF.Image = My.Resources.btnOn
            CurrentConfig.ConfigEnabled = True
        End If

        btnConfigSave.BackColor = Color.Gold

    End Sub

    Private Sub btnRecognizePatternsDetectFaces_Click1(sender As Object, e As EventArgs)
        Me.oPictureBoxTemplateImageTh.RecognitionDetectFaces()
    End Sub


    Private Sub btnRecognizePatternsDetectFacesTest_Click(sender As Object, e As EventArgs)
        Me.oPictureBoxTestImageTh.RecognitionDetectFaces()
    End Sub

    ''' <summary>
    ''' Face detection runs only on picture boxes that already hold an image, so either side may be
    ''' empty.
    ''' </summary>
    Private Sub btnRecognizePatternsDetectFaces_Click(sender As Object, e As EventArgs) Handles btnRecognizePatternsDetectFaces.Click
        If Me.oPictureBoxTemplateImageTh.oThPictureBox.Image IsNot Nothing Then Me.oPictureBoxTemplateImageTh.RecognitionDetectFaces()
        If Me.oPictureBoxTestImageTh.oThPictureBox.Image IsNot Nothing Then Me.oPictureBoxTestImageTh.RecognitionDetectFaces()
    End Sub

    ''' <summary>
    ''' Recognition settings handlers pass a Nothing template to TemplatesUpdate so the new control
    ''' state is written through the shared update routine.
    ''' </summary>
    Private Sub chkRecognizePatternsCheckFaces_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePatternsCheckFaces.CheckedChanged
        Dim Template As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(Template)
    End Sub

    Private Sub txtRecognizePatternsFacesMinNeighbors_TextChanged(sender As Object, e As EventArgs)
        Dim Template As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(Template)
    End Sub

    Private Sub hiddendoctmp(sender As Object, e As EventArgs) Handles chkHiddenDoc.CheckedChanged
        If chkHiddenDoc.Checked Then
            CurrentConfig.PageHiddenSeparator = True
        Else
            CurrentConfig.PageHiddenSeparator = False
        End If

        btnConfigSave.BackColor = Color.Gold


    End Sub
    Private Sub chkUseAlternativeStream_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseAlternativeStream.CheckedChanged

        If chkUseAlternativeStream.Checked Then
            CurrentConfig.UseAlternativeStream = True
        Else
            CurrentConfig.UseAlternativeStream = False
        End If
        btnConfigSave.BackColor = Color.Gold

    End Sub
    Private Sub chkAlertIfNotFirstPage_CheckedChanged(sender As Object, e As EventArgs) Handles chkAlertIfNotFirstPage.CheckedChanged

        If chkAlertIfNotFirstPage.Checked Then
            CurrentConfig.AlertIfNotFirstPage = True
        Else
            CurrentConfig.AlertIfNotFirstPage = False
        End If

    End Sub

    Private Sub chkRecognizePerField_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePerField.CheckedChanged

        ' sender is late bound; the field-name and values controls are usable only while matching
        ' by field is checked.
        If sender.checked Then
            Me.cmbMatchingFieldName.Enabled = True
            Me.txtMatchingFieldValues.Enabled = True

        Else
            Me.cmbMatchingFieldName.Enabled = False
            Me.txtMatchingFieldValues.Enabled = False

        End If

        Dim Template As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(Template)

    End Sub

    Private Sub cmbMatchingFieldName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbMatchingFieldName.SelectedIndexChanged
        Dim Template As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(Template)
    End Sub

    Private Sub txtMatchingFieldValues_TextChanged(sender As Object, e As EventArgs) Handles txtMatchingFieldValues.TextChanged

        Dim Template As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(Template)

    End Sub


    Private Sub chkRecognizePerScripting_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePerScripting.CheckedChanged
        If sender.checked Then
            ' An empty script box is handed to the base-script button handler, called directly
            ' with Nothing arguments, before the editor is enabled.
            If rtRecognizePerScripting.Text = "" Then
                btnRecognizePerScriptingBase_Click(Nothing, Nothing)
            End If
            Me.rtRecognizePerScripting.Enabled = True
        Else
            Me.rtRecognizePerScripting.Enabled = False
        End If


        Dim Template As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(Template)

    End Sub

    ''' <summary>
    ''' Builds a list whose rows hold a name, the template coordinates in column 1 and the test
    ''' coordinates in column 2, in the "Per,x,y,w,h" text that SelectionSetFromString reads in
    ''' lvFingerPrintBoldBlocks_Click.
    ''' </summary>
    Private Sub btnFingerPrintsBoldBlocks_Click(sender As Object, e As EventArgs) Handles btnFingerPrintsBoldBlocks.Click


        Try  'Exception allows to avoid annoying runtime errors

            Dim oListViewItem As ListViewItem

            Dim FreqZones As New List(Of ImageZone)
            Dim TestFreqZones As New List(Of ImageZone)

            If oPictureBoxTemplateImageTh.ThPage IsNot Nothing Then
                ' Each page is read into a read-only bitmap, its boldest blocks are computed with
                ' the grow and count settings, the resulting zones are read back from the page,
                ' and the bitmap is disposed.
                Dim oBitmap As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(oPictureBoxTemplateImageTh.ThPage.PagePath$, "FromStream")
                oPictureBoxTemplateImageTh.ThPage.FingerPrintGetBoldestBlocks(Me.nupFingerPrintsBoldBlocksGrow.Value, oBitmap, nupFingerPrintsBoldBlocksCount.Value)
                FreqZones = oPictureBoxTemplateImageTh.ThPage.oImageZones
                oBitmap.Dispose()
            End If

            If oPictureBoxTestImageTh.ThPage IsNot Nothing Then
                Dim TestoBitmap As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(oPictureBoxTestImageTh.ThPage.PagePath$, "FromStream")
                oPictureBoxTestImageTh.ThPage.FingerPrintGetBoldestBlocks(Me.nupFingerPrintsBoldBlocksGrow.Value, TestoBitmap, nupFingerPrintsBoldBlocksCount.Value)
                TestFreqZones = oPictureBoxTestImageTh.ThPage.oImageZones
                TestoBitmap.Dispose()
            End If

            Me.lvFingerPrintBoldBlocks.Items.Clear()

            ' Returning here also skips the barcode rows below.
            If FreqZones.Count = 0 AndAlso TestFreqZones.Count = 0 Then
                Exit Sub
            End If

            If FreqZones.Count > 0 Then

                ' Template zones drive the rows; a test zone is added only when its name matches
                ' (case-insensitive), so unmatched test zones are not shown in this branch.
                For Each oZone As ImageZone In FreqZones
                    oListViewItem = Me.lvFingerPrintBoldBlocks.Items.Add(oZone.Name)
                    oListViewItem.SubItems.Add("Per," & oZone.x & "," & oZone.y & "," & oZone.Width & "," & oZone.Height)

                    If FreqZones.Count > 0 Then
                        For Each oTestZone As ImageZone In TestFreqZones
                            If oZone.Name = oTestZone.Name Then
                                oListViewItem.SubItems.Add("Per," & oTestZone.x & "," & oTestZone.y & "," & oTestZone.Width & "," & oTestZone.Height)
                            End If
                        Next
                    End If
                Next
            ElseIf TestFreqZones.Count > 0 Then

                ' With no template zones, column 1 is left blank so test coordinates still land in
                ' column 2.
                For Each oTestZone As ImageZone In TestFreqZones
                    oListViewItem = Me.lvFingerPrintBoldBlocks.Items.Add(oTestZone.Name)
                    oListViewItem.SubItems.Add("")
                    oListViewItem.SubItems.Add("Per," & oTestZone.x & "," & oTestZone.y & "," & oTestZone.Width & "," & oTestZone.Height)
                Next
            End If

            Dim errString As String
            If oPictureBoxTemplateImageTh.ThPage IsNot Nothing Then
            With oPictureBoxTemplateImageTh.ThPage
                ' Barcodes read from the template page become "Barcode:" rows with their source
                ' coordinates in column 1.
                .ExtractDataFromBarcodes(oThubanFields, errString, Nothing)
                For Each oFV As ThFieldValue In .Fields
                    If oFV.FieldSource = "Barcode" Then
                        oListViewItem = Me.lvFingerPrintBoldBlocks.Items.Add("Barcode:" & oFV.FieldName)
                        oListViewItem.SubItems.Add("Per," & oFV.FieldSourceCoordinates)
                    End If
                Next
            End With
            End If

            Dim Notfound As Boolean = True
            ' No Nothing check on the test page here: if it is missing, the exception ends the
            ' handler in the catch-all, after the rows above are already listed.
            With oPictureBoxTestImageTh.ThPage
                .ExtractDataFromBarcodes(oThubanFields, errString, Nothing)
                For Each oFV As ThFieldValue In .Fields
                    Notfound = True
                    If oFV.FieldSource = "Barcode" Then
                        ' A test barcode reuses the row of a template barcode with the same field
                        ' name; otherwise a new row gets a blank column 1 so its coordinates still
                        ' go to column 2.
                        For Each oListViewItem In Me.lvFingerPrintBoldBlocks.Items
                            If oListViewItem.Text = "Barcode:" & oFV.FieldName Then
                                Notfound = False
                                Exit For
                            End If
                        Next

                        If Notfound Then
                            oListViewItem = Me.lvFingerPrintBoldBlocks.Items.Add("Barcode:" & oFV.FieldName)
                            oListViewItem.SubItems.Add("")
                        End If

                        oListViewItem.SubItems.Add("Per," & oFV.FieldSourceCoordinates)

                    End If
                Next
            End With

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Highlights the selected row's zones: column 1 on the template image and column 2, when
    ''' present and not empty, on the test image.
    ''' </summary>
    Private Sub lvFingerPrintBoldBlocks_Click(sender As Object, e As EventArgs) Handles lvFingerPrintBoldBlocks.Click

        Try

            If lvFingerPrintBoldBlocks.SelectedItems.Count = 1 Then

                If oPictureBoxTemplateImageTh.ThPage IsNot Nothing AndAlso lvFingerPrintBoldBlocks.SelectedItems(0).SubItems(1).Text <> "" Then
                    oPictureBoxTemplateImageTh.SelectionSetFromString(lvFingerPrintBoldBlocks.SelectedItems(0).SubItems(1).Text, Color.FromArgb(100, 100, 23, 255))
                End If

                If oPictureBoxTestImageTh.ThPage IsNot Nothing AndAlso lvFingerPrintBoldBlocks.SelectedItems(0).SubItems.Count > 2 AndAlso lvFingerPrintBoldBlocks.SelectedItems(0).SubItems(2).Text <> "" Then
                    oPictureBoxTestImageTh.SelectionSetFromString(lvFingerPrintBoldBlocks.SelectedItems(0).SubItems(2).Text, Color.FromArgb(100, 100, 23, 255))
                End If

            End If

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Refreshes the enhanced zone preview, then shows or hides the preview viewer to match the
    ''' checkbox.
    ''' </summary>
    Private Sub chkPreviewZone_CheckedChanged(sender As Object, e As EventArgs) Handles chkPreviewZone.CheckedChanged

        OcrPreviewEnhancedZone()
        ThPageViewer_OCRPreview.Visible = chkPreviewZone.Checked


    End Sub


    ''' <summary>
    ''' Runs the full zone test only when FieldOCRSplit is positive and ToolStripButton1 is checked;
    ''' other handlers call it directly to re-test.
    ''' </summary>
    Private Sub btnTestImageCompare_Click() Handles btnTestImageCompare.Click

        If FieldOCRSplit > 0 AndAlso ToolStripButton1.Checked Then

            OcrTestZone(FieldOCRCleanUpLastTargetViewer, False, Nothing)

        End If

    End Sub

    Public Sub FieldExtractionRuleTestToSelected()
        Try  'Excepton avoids runtime errors
            If lvFieldOCRCleanUp.SelectedItems.Count = 1 Then
                ' With exactly one rule selected, that list item is passed to OcrTestZone; no
                ' selection or several selections fall back to the full test, which passes
                ' Nothing.
                OcrTestZone(FieldOCRCleanUpLastTargetViewer, False, lvFieldOCRCleanUp.SelectedItems.Item(0))
            Else
                btnTestImageCompare_Click()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form's rule buffer: all rules when none are selected, otherwise only the selected
    ''' rule texts in selection order.
    ''' </summary>
    Private Sub btnFieldOCRCleanUpCopy_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpCopy.Click

        Try
            If lvFieldOCRCleanUp.SelectedItems.Count = 0 Then
                FieldOCRCleanUpRulesClipboard = OcrGetCleanUpRules()
            Else
                Dim Lista As New List(Of String)

                For Each oitem In lvFieldOCRCleanUp.SelectedItems
                    Lista.Add(oitem.text)
                Next
                FieldOCRCleanUpRulesClipboard = Lista
            End If


        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnFieldOCRCleanUpPaste_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpPaste.Click

        Try
            If FieldOCRCleanUpRulesClipboard IsNot Nothing Then

                ' Pasted rules are appended at the end with Tag holding the rule text, then
                ' extraction settings are updated and the zone re-tested.
                For Each rule In FieldOCRCleanUpRulesClipboard
                    lvFieldOCRCleanUp.Items.Add(rule).Tag = rule
                Next
                lvFieldOCRCleanUp.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                FieldExtractionUpdate()
                btnTestImageCompare_Click()
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnFieldOCRCleanUpInsert_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpInsert.Click
        ' Insertion needs a buffer and exactly one selected rule, whose index is the insert
        ' position.
        If FieldOCRCleanUpRulesClipboard IsNot Nothing AndAlso lvFieldOCRCleanUp.SelectedItems.Count = 1 Then
            FieldOCRCleanUpInsertRules(lvFieldOCRCleanUp.SelectedItems.Item(0).Index, FieldOCRCleanUpRulesClipboard)
        End If


    End Sub
    Private Sub btnFieldOCRTestToHere_Click(sender As Object, e As EventArgs) Handles btnFieldOCRTestToHere.Click
        FieldExtractionRuleTestToSelected()
    End Sub


    ''' <summary>
    ''' Tests only the selected clean-up rules together with the scripting text, using every image
    ''' filter in the list.
    ''' </summary>
    Private Sub btnFieldOCRTestSelected_Click(sender As Object, e As EventArgs) Handles btnFieldOCRTestSelected.Click


        Try  'Excepton avoids runtime errors

            Dim Message As String = ""



            Dim Items As New List(Of String)
            For Each item In lvFieldOCRCleanUp.SelectedItems
                Items.Add(item.Text)
            Next


            ' Missing zone, language and page mode are filled with defaults, but only when
            ' FieldOcrConfigured reports the field as set up for OCR.
            If txtFieldZonalOCR.Text = "" AndAlso FieldOcrConfigured() Then
                txtFieldZonalOCR.Text = "Per,0,0,10000,10000"
            End If

            If Me.cmbTesseractLanguage.Text = "" AndAlso FieldOcrConfigured() Then
                Me.cmbTesseractLanguage.Text = ThOCRLib.TesseractDefaultLibrary
            End If

            If Me.cmbTesseractPageMode.Text = "" AndAlso FieldOcrConfigured() Then
            Me.cmbTesseractPageMode.Text = "3- Fully automatic page segmentation, but no OSD. (Default)"
            End If

        Dim selectedConfigs As String = OcrGetTesseractSelectedConfigs()
            Dim ocrImgTransformers As New List(Of String)
            For Each oitem As Object In lvOCREnhanceImageList.Items
                ocrImgTransformers.Add(oitem.text)
            Next
            ' The message returned by OcrTestZoneParams is not shown here.
            OcrTestZoneParams(FieldOCRCleanUpLastTargetViewer, Me.txtFieldZonalOCR.Text, Me.cmbTesseractLanguage.Text, Me.cmbTesseractPageMode.Text, selectedConfigs, ocrImgTransformers, Items, rtbRuleScripting.Text, Message, False)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Updates extraction settings first, so the full test runs with the current rules.
    ''' </summary>
    Private Sub btnFieldOCRTestAll_Click(sender As Object, e As EventArgs) Handles btnFieldOCRTestAll.Click
        FieldExtractionUpdate()
        btnTestImageCompare_Click()

    End Sub


    Private Sub btnFieldOCRCleanUpRuleSearchRawMatches_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpRuleSearchRawMatches.Click

        ToolbarTxtRuleSearchNext(txtFieldOCRCleanUpRuleSearchRaw, rtFieldOCRCleanUpRuleSearchRaw, btnFieldOCRCleanUpRuleSearchRawMatches)

    End Sub

    Private Sub btnFieldOCRCleanUpRuleSearchCleanedMatches_Click(sender As Object, e As EventArgs) Handles btnFieldOCRCleanUpRuleSearchCleanedMatches.Click
        ToolbarTxtRuleSearchNext(txtFieldOCRCleanUpRuleSearchCleaned, rtFieldOCRCleanUpRuleSearchCleaned, btnFieldOCRCleanUpRuleSearchCleanedMatches)

    End Sub

    Private Sub txtFieldOCRCleanUpRuleSearchRaw_TextChanged(sender As Object, e As EventArgs) Handles txtFieldOCRCleanUpRuleSearchRaw.TextChanged
        ToolbarTxtRuleSearch(txtFieldOCRCleanUpRuleSearchRaw, rtFieldOCRCleanUpRuleSearchRaw, btnFieldOCRCleanUpRuleSearchRawMatches)
    End Sub

    Private Sub txtFieldOCRCleanUpRuleSearchCleaned_TextChanged(sender As Object, e As EventArgs) Handles txtFieldOCRCleanUpRuleSearchCleaned.TextChanged

        ToolbarTxtRuleSearch(txtFieldOCRCleanUpRuleSearchCleaned, rtFieldOCRCleanUpRuleSearchCleaned, btnFieldOCRCleanUpRuleSearchCleanedMatches)

    End Sub

    ''' <summary>
    ''' Counts matches of the search text in the rich text box, selects the first one and writes the
    ''' count on the button, stopping at 100.
    ''' </summary>
    Private Function ToolbarTxtRuleSearch(txt As ToolStripTextBox, rtDesplegado As RichTextBox, btnFieldOCRCleanUpRuleFind As ToolStripButton) As Boolean

        Dim Found As Integer = 0
        Dim MaxSearches As Integer = 100

        Dim lastPointer As Integer = 0

        Try
            If txt.Text.Length > 0 Then
            ' Find without MatchCase ignores case; each search restarts just past the previous
            ' match, so "aXaXa" searched for "a" finds positions 0, 2 and 4 and gives "3
            ' Encuentros".
            Dim texto As Integer = rtDesplegado.Find(txt.Text, lastPointer, RichTextBoxFinds.None)
            Do While texto >= 0 AndAlso Found < MaxSearches
                Found = Found + 1
                    If Found = 1 Then
                        rtDesplegado.Select(texto, Len(txt.Text))
                        rtDesplegado.Refresh()
                        lastPointer = texto + Len(txt.Text)
                    End If
                    lastPointer = texto + Len(txt.Text)
                    texto = rtDesplegado.Find(txt.Text, lastPointer, RichTextBoxFinds.None)
                Loop
            End If
            ' Reaching the cap gives "100+ Encuentros"; empty search text gives "0 Encuentros".
            btnFieldOCRCleanUpRuleFind.Text = Found & IIf(Found = MaxSearches, "+", "") & " Encuentros"

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Selects the next match after the current selection, wrapping to the start of the text once
    ''' when nothing follows.
    ''' </summary>
    Private Function ToolbarTxtRuleSearchNext(txt As ToolStripTextBox, rtDesplegado As RichTextBox, btnFieldOCRCleanUpRuleFind As ToolStripButton) As Boolean

        Dim Encontro As Boolean = False
        ' Searching starts at the end of the current selection, so repeated clicks step from one
        ' match to the next.
        Dim LastPointer As Integer = rtDesplegado.SelectionStart + rtDesplegado.SelectionLength

        Try
            Do
                If txt.Text.Length > 0 Then
                    Dim texto As Integer = rtDesplegado.Find(txt.Text, LastPointer, RichTextBoxFinds.None)
                    If texto >= 0 Then
                        rtDesplegado.Select(texto, Len(txt.Text))
                        rtDesplegado.Refresh()
                        Encontro = True
                    End If
                End If
                ' The first miss sets Encontro and resets the start to 0, so the second pass
                ' searches from the top and the loop always ends after at most two passes; with no
                ' match anywhere, the selection stays as it was.
                If Encontro Then
                    Exit Do
                Else
                    Encontro = True
                    LastPointer = 0
                End If
            Loop

            rtDesplegado.Focus()

        Catch ex As Exception

        End Try

    End Function
End Class
