' Event handlers for the image-recognition configuration form. They turn user edits into updates
' to a template or to a field's extraction settings. Template controls enable or disable their
' related inputs and then call TemplatesUpdate. Field OCR controls call FieldExtractionUpdate and
' often FieldExtractionRuleTestToSelected, so the saved settings and the rule test preview stay in
' step. The clean-up rule list and the image-enhancement filter list are reordered by removing
' items and inserting them again. Trackbar moves rewrite the numeric arguments inside the selected
' filter's text. Option Compare Text makes string comparisons here case-insensitive, including the
' Select Case on the page mode text.
Option Compare Text

Imports MelnoRo.Localizations
Imports DraviVo.SharePoint
Imports DraviVo.Utils.AzureComputerVision
Imports NTwain

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The sender is read late-bound as the checkbox. The size tolerance, height and width inputs
    ''' are editable only while per-size recognition is on. TemplatesUpdate runs in both branches,
    ''' so the template records the change whichever way the box is toggled.
    ''' </summary>
    Private Sub chkRecognizePerSize_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkRecognizePerSize.CheckedChanged
        If sender.checked Then
            n_GlobalSizeMatchingLvl.Enabled = True
            txtTemplateHeight.Enabled = True
            txtTemplateWidth.Enabled = True
        Else
            n_GlobalSizeMatchingLvl.Enabled = False
            txtTemplateHeight.Enabled = False
            txtTemplateWidth.Enabled = False
        End If
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' Same pattern as the size toggle: the OCR tolerance input follows the checkbox, then the
    ''' template is refreshed.
    ''' </summary>
    Private Sub chkRecognizePerOCR_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkRecognizePerOCR.CheckedChanged
        If sender.checked Then
            n_GlobalOCRMatchingLvl.Enabled = True
        Else
            n_GlobalOCRMatchingLvl.Enabled = False
        End If
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' The barcode name and the expected values are editable only while barcode matching is on.
    ''' </summary>
    Private Sub chkRecognizePerBarcode_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkRecognizePerBarcode.CheckedChanged
        If sender.checked Then
            cmbMatchingBarcodeName.Enabled = True
            txtMatchingBarcodeValues.Enabled = True
        Else
            cmbMatchingBarcodeName.Enabled = False
            txtMatchingBarcodeValues.Enabled = False
        End If
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' The page number box is enabled only while page-number matching is on.
    ''' </summary>
    Private Sub chkRecognizePerPageNo_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkRecognizePerPageNo.CheckedChanged
        If sender.checked Then
            txtPageNo.Enabled = True
        Else
            txtPageNo.Enabled = False
        End If
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' The dialog result is not checked, so a cancelled dialog re-applies whatever Color the dialog
    ''' already held. The colour is stored as its ARGB integer in text form, which the
    ''' CheckedChanged handler below parses back with CInt.
    ''' </summary>
    Private Sub btn_ColorPick_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_ColorPick.Click
        ColorDialog1.ShowDialog()
        btn_ColorPick.BackColor = ColorDialog1.Color
        CurrentConfig.OutputAlertColor = ColorDialog1.Color.ToArgb.ToString
    End Sub

    ''' <summary>
    ''' An empty OutputAlertColor means no alert colour. Turning the option on with nothing stored
    ''' defaults to red. Otherwise the stored ARGB string is converted back with Color.FromArgb.
    ''' Either way the save button turns gold to show there are unsaved configuration changes.
    ''' </summary>
    Private Sub chkColorImage_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkColorImage.CheckedChanged
        If chkColorImage.Checked = True Then
            btn_ColorPick.Visible = True
            If CurrentConfig.OutputAlertColor = "" Then
                CurrentConfig.OutputAlertColor = Color.Red.ToArgb.ToString
                btn_ColorPick.BackColor = Color.Red
            Else
                btn_ColorPick.BackColor = Color.FromArgb(CInt(CurrentConfig.OutputAlertColor))
            End If
        Else
            CurrentConfig.OutputAlertColor = ""
            btn_ColorPick.Visible = False
        End If
        btnConfigSave.BackColor = Color.Gold
    End Sub

    ''' <summary>
    ''' After deletion the new-template handler runs, so the editor does not keep showing the
    ''' deleted template.
    ''' </summary>
    Private Sub btnTemplateDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTemplateDelete.Click
        TemplateDelete()
        btnTemplateNew_Click(sender, e)
    End Sub

    Private Sub btnTemplateClone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTemplateClone.Click
        ' Called with an empty string argument.
        TemplateClone("")
    End Sub

    Private Sub txtTemplateWidth_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTemplateWidth.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub txtTemplateHeight_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTemplateHeight.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_GlobalSizeMatchingLvl_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles n_GlobalSizeMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_GlobalBytesMatchingLvl_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles n_GlobalBytesMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub txtTemplateKB_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTemplateKB.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_ColorDistributionToleranceLevel_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles n_ColorDistributionToleranceLevel.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_GlobalZonalMatchingLvl_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles n_GlobalZonalMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_2ndZonalMatchingLvl_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles n_2ndZonalMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub n_1stZonalMatchingLvl_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles n_1stZonalMatchingLvl.ValueChanged
        TemplatesUpdate()
    End Sub

    Private Sub txtMatchingBarcodeValues_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtMatchingBarcodeValues.TextChanged
        TemplatesUpdate()
    End Sub

    Private Sub cmbMatchingBarcodeName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbMatchingBarcodeName.SelectedIndexChanged
        TemplatesUpdate()
    End Sub

    Private Sub txtMatchingBarcodeValues_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtMatchingBarcodeValues.SelectedIndexChanged
        TemplatesUpdate()
    End Sub

    ''' <summary>
    ''' Passes True to ImagesTemplateShowFingerPrints for the current template.
    ''' </summary>
    Private Sub btnTemplateShowMatching_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTemplateShowMatching.Click
        ImagesTemplateShowFingerPrints(True)
    End Sub

    Private Sub btnTestImageLoad_Click(ByVal sender As Object, ByVal e As EventArgs)
        ImagesTestImgShowOriginal()
    End Sub

    Private Sub btnTestImageCreateTemplate_Click(ByVal sender As Object, ByVal e As EventArgs)
        TemplateCreateFromViewer(oPictureBoxTestImageTh.ThPage, False)
    End Sub

    Private Sub btnTestImageCreateTemplateSelectedZones_Click(ByVal sender As Object, ByVal e As EventArgs)
        TemplateCreateFromViewer(oPictureBoxTestImageTh.ThPage, True)
    End Sub

    Private Sub FieldOCRCleanUpSelectFieldFromRule_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only acts when exactly one rule is selected. The combo is set to that rule's text, which
        ' fires cmbFieldList_SelectedIndexChanged if the text matches an entry.
        If lvFieldOCRCleanUp.SelectedItems.Count = 1 Then
            cmbFieldList.Text = lvFieldOCRCleanUp.SelectedItems.Item(0).Text
        End If
    End Sub

    Private Sub btnTestImageCompareDatabase_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTestImageCompareDatabase.Click
        ' Any exception from recognition is caught without a message. The Finally block still
        ' closes the processing display opened just before.
        Try
            ProcessingShow(Me, ckLocalizations.ThBatchManager_StateRecognizing, ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)
            DraviVo.ThImgOps.ThGdip.UiCommonRecognizeDoc(oTestPage, WorkingPath, oThubanFields, Nothing, False)
        Catch ex As Exception

        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here. The field's extraction settings are loaded first, then both preview
    ''' boxes are cleared. The rule test runs only when FieldOcrConfigured reports OCR is set up, so
    ''' an unconfigured field is left with empty previews.
    ''' </summary>
    Private Sub cmbFieldList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbFieldList.SelectedIndexChanged
        Try
            FieldExtractionLoad()
            rtFieldOCRCleanUpRuleSearchRaw.Text = ""
            rtFieldOCRCleanUpRuleSearchCleaned.Text = ""
            If FieldOcrConfigured() Then
                FieldExtractionRuleTestToSelected()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmbFieldList_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbFieldList.SelectedValueChanged
    End Sub

    Private Sub txtFieldFixValue_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtFieldFixValue.TextChanged
        FieldExtractionUpdate()
    End Sub

    ''' <summary>
    ''' With one selected row, that row is removed directly. With several, each is removed and the
    ''' rule editor form is disposed if it is visible and showing one of them. The settings are then
    ''' saved and the rule test re-run on the remaining rules.
    ''' </summary>
    Private Sub btnFieldOCRCleanUpRuleDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFieldOCRCleanUpRuleDelete.Click
        Try
            If lvFieldOCRCleanUp.SelectedItems.Count = 1 Then
                lvFieldOCRCleanUp.SelectedItems.Item(0).Remove()
            Else
                For Each ItemCurrent As ListViewItem In lvFieldOCRCleanUp.SelectedItems
                    If Not FormRulesEdit Is Nothing AndAlso FormRulesEdit.Visible AndAlso FormRulesEdit.RuleItemBase Is ItemCurrent Then
                        FormRulesEdit.Dispose()
                    End If
                    lvFieldOCRCleanUp.Items.Remove(ItemCurrent)
                Next
            End If
            FieldExtractionUpdate()
            FieldExtractionRuleTestToSelected()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Moves the selected block one position toward index 0. The guard needs the first selected
    ''' item to be below the top. Example: rows 3 and 4 are selected, so currentIndex is 2. Both are
    ''' removed, and FieldOCRCleanUpInsertRules puts them back at 2 and 3, above the row that was at
    ''' 2.
    ''' </summary>
    Private Sub btnFieldOCRCleanUpRuleDown_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If lvFieldOCRCleanUp.SelectedItems.Count > 0 AndAlso lvFieldOCRCleanUp.SelectedItems.Item(0).Index > 0 Then
                Dim listValues As New List(Of String)
                Dim currentIndex As Integer = 0
                currentIndex = lvFieldOCRCleanUp.SelectedItems.Item(0).Index - 1

                For Each item As Object In lvFieldOCRCleanUp.SelectedItems
                    listValues.Add(item.text)
                    item.Remove()
                Next
                FieldOCRCleanUpInsertRules(currentIndex, listValues)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Moves the selected block one position toward the end. The guard needs the last selected item
    ''' to be above the bottom. The target index is taken after the removals. Example with six rows
    ''' and rows 3 and 4 selected: 4 + 2 - 2 = 4. After removal four rows remain, and inserting at 4
    ''' and 5 places the block after the row that was last.
    ''' </summary>
    Private Sub btnFieldOCRCleanUpRuleUp_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If lvFieldOCRCleanUp.SelectedItems.Count > 0 AndAlso lvFieldOCRCleanUp.SelectedItems.Item(lvFieldOCRCleanUp.SelectedItems.Count - 1).Index < lvFieldOCRCleanUp.Items.Count - 1 Then
                Dim listValues As New List(Of String)
                Dim currentIndex As Integer = 0
                currentIndex = lvFieldOCRCleanUp.SelectedItems.Item(lvFieldOCRCleanUp.SelectedItems.Count - 1).Index + 2 - lvFieldOCRCleanUp.SelectedItems.Count

                For Each item As Object In lvFieldOCRCleanUp.SelectedItems
                    listValues.Add(item.text)
                    item.Remove()
                Next
                FieldOCRCleanUpInsertRules(currentIndex, listValues)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the rules one after another starting at indexInsert; an indexInsert equal to the
    ''' item count appends them. Each new row is selected and its Tag holds the rule text. The
    ''' result is True whenever no exception occurs, including when the guard skips everything; it
    ''' is False only on an exception. A single inserted rule is opened in the rule definition
    ''' editor; a batch ends any editing in progress.
    ''' </summary>
    Public Function FieldOCRCleanUpInsertRules(indexInsert As Integer, listRules As List(Of String)) As Boolean
        Dim item As ListViewItem = Nothing
        Dim x As Integer
        Try
            If listRules IsNot Nothing AndAlso listRules.Count > 0 AndAlso indexInsert <= lvFieldOCRCleanUp.Items.Count Then
                x = 0
                For Each strRule As String In listRules
                    item = lvFieldOCRCleanUp.Items.Insert(indexInsert + x, strRule)
                    item.Selected = True
                    x = x + 1
                    item.Tag = strRule
                Next
                ' The column is resized to fit the longest inserted text before the settings are
                ' saved and the rule test re-run.
                lvFieldOCRCleanUp.Columns.Item(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                FieldExtractionUpdate()
                FieldExtractionRuleTestToSelected()

                If item IsNot Nothing AndAlso listRules.Count = 1 Then
                    RuleDefinitionSetItem(item.Index)
                Else
                    RuleDefinitionStopEditing()
                End If

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub lvFieldOCRCleanUp_AfterLabelEdit(ByVal sender As Object, ByVal e As LabelEditEventArgs) Handles lvFieldOCRCleanUp.AfterLabelEdit
        ' An empty or cancelled label is ignored. In WinForms the item still holds its old text
        ' during AfterLabelEdit, so the new text is copied in explicitly. That way
        ' FieldExtractionUpdate and the rule test see the edited rule rather than the old one.
        If e.Label <> "" Then
            lvFieldOCRCleanUp.SelectedItems.Item(0).Text = e.Label
            FieldExtractionUpdate()
            FieldExtractionRuleTestToSelected()
            FieldOCRCleanUpAutoResizeColumns()
        End If
    End Sub

    Private Sub FieldOCRCleanUpAutoResizeColumns()
        DraviVo.ThImgOps.ThGdip.UiCommonAutoResizeListViewColumns(lvFieldOCRCleanUp)
    End Sub


    ''' <summary>
    ''' The settings are saved before the layout changes. The Select then shows or hides the
    ''' controls for the chosen extraction mode. Modes with no OCR hide the OCR group. The
    ''' fixed-value mode shows only the value box. PDF layer, rule-based, Excel and Word modes hide
    ''' zone controls. The listed cloud services and zonal PDF layer show zone controls but no
    ''' language selection. Any other text is treated as Tesseract and shows the language, config
    ''' files and image-enhancement tab.
    ''' </summary>
    Private Sub cmbTesseractPageMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbTesseractPageMode.SelectedIndexChanged
        FieldExtractionUpdate()
        Select Case cmbTesseractPageMode.Text
            Case "", ckLocalizations.ckRecognitionExtractionNone
                txtFieldFixValue.Visible = False
                btnFixIndexValueLabel.Visible = False
                cmbTesseractLanguage.Visible = False
                gbOCR.Visible = False
            Case ckLocalizations.ckRecognitionExtractionFixValue
                btnFixIndexValueLabel.Visible = True
                txtFieldFixValue.Visible = True
                cmbTesseractLanguage.Visible = False
                gbOCR.Visible = False
            Case "PDFSmartLayerZonal"
                btn_ConfigOCRZone.Visible = True
                btnConfigOCRZoneAdv.Visible = True
                txtFieldZonalOCR.Visible = True
                cmbTesseractLanguage.Visible = False
                lblOCRConfigFiles.Visible = False
                lvTesseractConfigFiles.Visible = False
                TabOCRImageEnhance.Enabled = False
                tabOCRGeneral.Visible = False
                ' Zone preview is switched off in every mode that disables the image-enhancement
                ' tab.
                chkPreviewZone.Checked = False
                gbOCR.Visible = True
            Case "AmazonTextract", "AmazonTextractTables", "AmazonTextractTablesForms", "AmazonTextractForms", "AmazonTextractSignatures", "AmazonRekognitionFaces", "AmazonRekognitionLabels", "GoogleVision", "AzureComputerVision"
                btn_ConfigOCRZone.Visible = True
                btnConfigOCRZoneAdv.Visible = True
                txtFieldZonalOCR.Visible = True
                cmbTesseractLanguage.Visible = False
                lblOCRConfigFiles.Visible = False
                lvTesseractConfigFiles.Visible = False
                TabOCRImageEnhance.Enabled = False
                tabOCRGeneral.Visible = False
                chkPreviewZone.Checked = False
                gbOCR.Visible = True
            Case "PDFSmartLayer", "PDFSmartLayerSorted", "PDFLayer", "PDFLayerRaw", "iPDFLayer", ckLocalizations.ckRecognitionExtractionWithRules, "ExcelDoc", "WordDoc"
                btn_ConfigOCRZone.Visible = False
                btnConfigOCRZoneAdv.Visible = False
                txtFieldZonalOCR.Visible = False
                cmbTesseractLanguage.Visible = False
                lblOCRConfigFiles.Visible = False
                lvTesseractConfigFiles.Visible = False
                TabOCRImageEnhance.Enabled = False
                tabOCRGeneral.Visible = False
                chkPreviewZone.Checked = False
                gbOCR.Visible = True
            Case Else
                btn_ConfigOCRZone.Visible = True
                btnConfigOCRZoneAdv.Visible = True
                txtFieldZonalOCR.Visible = True
                cmbTesseractLanguage.Visible = True
                ' An empty language is filled with the library default, so Tesseract mode always
                ' has a language.
                If cmbTesseractLanguage.Text = "" Then
                    cmbTesseractLanguage.Text = ThOCRLib.TesseractDefaultLibrary
                End If
                tabOCRGeneral.Visible = True
                lblOCRConfigFiles.Visible = True
                lvTesseractConfigFiles.Visible = True
                TabOCRImageEnhance.Enabled = True
                gbOCR.Visible = True
        End Select
        ' The page mode combo shares a row with the language combo. It takes the full width of the
        ' field list combo and gives up the language combo's width when that combo is shown.
        If cmbTesseractLanguage.Visible Then
            cmbTesseractPageMode.Width = cmbFieldList.Width - cmbTesseractLanguage.Width
        Else
            cmbTesseractPageMode.Width = cmbFieldList.Width
        End If
    End Sub


    Private Sub cmbTesseractLanguage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbTesseractLanguage.SelectedIndexChanged
        FieldExtractionUpdate()
    End Sub

    Private Sub lvTesseractConfigFiles_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvTesseractConfigFiles.DoubleClick
        ' Opens the config file named by the first selected entry, if any.
        If lvTesseractConfigFiles.SelectedItems IsNot Nothing AndAlso lvTesseractConfigFiles.SelectedItems.Count > 0 Then
            ThOCRLib.OpenConfigFile(lvTesseractConfigFiles.SelectedItems.Item(0).Text)
        End If
    End Sub

    Private Sub lvTesseractConfigFiles_ItemChecked(ByVal sender As Object, ByVal e As ItemCheckedEventArgs) Handles lvTesseractConfigFiles.ItemChecked
        FieldExtractionUpdate()
    End Sub

    Private Sub btnFieldOCREnhanceImgAddRule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFieldOCREnhanceImgAddRule.Click
        Dim rulesToAdd As New List(Of String)
        ' Blank or whitespace-only filter text is not added. After adding, the combo is cleared,
        ' the zone preview is refreshed and the filter list is saved with the field settings.
        If Trim(cmbOCRZoneImgFilters.Text) <> "" Then
            lvOCREnhanceImageList.Items.Add(cmbOCRZoneImgFilters.Text)
            cmbOCRZoneImgFilters.Text = ""
            OcrPreviewEnhancedZone()
            OcrPreviewEnhancedZone()
            FieldExtractionUpdate()
        End If
    End Sub

    Private Sub btnFieldOCREnhanceImgRuleUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFieldOCREnhanceImgRuleUp.Click
        ' Moves a single selected filter one place toward index 0 by removing it and inserting it
        ' again. Filters run in list order, so this changes the processing sequence. The preview
        ' and the save run even when nothing moved.
        If lvOCREnhanceImageList.SelectedItems.Count = 1 Then
            Dim item As ListViewItem
            Dim intIndex As Integer
            Dim intCount As Integer
            item = lvOCREnhanceImageList.SelectedItems.Item(0)
            intIndex = item.Index
            intCount = lvOCREnhanceImageList.Items.Count
            If intIndex > 0 Then
                lvOCREnhanceImageList.Items.Remove(item)
                lvOCREnhanceImageList.Items.Insert(intIndex - 1, item)
                item.EnsureVisible()
            End If
        End If
        OcrPreviewEnhancedZone()
        FieldExtractionUpdate()
    End Sub

    Private Sub btnFieldOCREnhanceImgRuleDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFieldOCREnhanceImgRuleDelete.Click
        If lvOCREnhanceImageList.SelectedItems.Count = 1 Then
            ' Only a single selected filter is removed; multiple selections are left untouched.
            lvOCREnhanceImageList.SelectedItems.Item(0).Remove()
        End If
        OcrPreviewEnhancedZone()
        FieldExtractionUpdate()
    End Sub

    Private Sub btnFieldOCREnhanceImgRuleDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFieldOCREnhanceImgRuleDown.Click
        ' Moves a single selected filter one place toward the end. The guard stops the last item
        ' from being moved past the bottom.
        If lvOCREnhanceImageList.SelectedItems.Count = 1 Then
            Dim item As ListViewItem
            Dim intIndex As Integer
            Dim intCount As Integer
            item = lvOCREnhanceImageList.SelectedItems.Item(0)
            intIndex = item.Index
            intCount = lvOCREnhanceImageList.Items.Count
            If intIndex <> intCount - 1 Then
                lvOCREnhanceImageList.Items.Remove(item)
                lvOCREnhanceImageList.Items.Insert(intIndex + 1, item)
                item.EnsureVisible()
            End If

        End If
        OcrPreviewEnhancedZone()
        FieldExtractionUpdate()
    End Sub


    Private Sub btnTemplateImageZoomIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTemplateImageZoomIn.Click
        ' The template viewer is made visible first, so zooming shows a result even while it is
        ' hidden.
        If oPictureBoxTemplateImageTh.Visible = False Then oPictureBoxTemplateImageTh.Visible = True
        oPictureBoxTemplateImageTh.ImageZoomIn()
    End Sub

    Private Sub btnImageZoomOut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImageZoomOut.Click
        If oPictureBoxTemplateImageTh.Visible = False Then oPictureBoxTemplateImageTh.Visible = True
        oPictureBoxTemplateImageTh.ImageZoomOut()
    End Sub

    Private Sub btnTemplateImageZoomBestFit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTemplateImageZoomBestFit.Click
        If oPictureBoxTemplateImageTh.Visible = False Then oPictureBoxTemplateImageTh.Visible = True
        oPictureBoxTemplateImageTh.ImageFit()
    End Sub

    Private Sub chkFieldZonalOCR_UseInPageRecognition_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFieldZonalOCR_UseInPageRecognition.CheckedChanged
        ' The group of OCR-based recognition rules is shown only while the field takes part in
        ' page recognition.
        If sender.checked Then
            bgOCRFieldRecognition.Visible = True
        Else
            bgOCRFieldRecognition.Visible = False
        End If
        FieldExtractionUpdate()
    End Sub

    Private Sub cmbRecognitionRulesOCR_Operator_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbRecognitionRulesOCR_Operator.SelectedIndexChanged
        FieldExtractionUpdate()
    End Sub

    Private Sub txtRecognitionRulesOCR_FieldValue_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtRecognitionRulesOCR_FieldValue.TextChanged
        FieldExtractionUpdate()
    End Sub

    Private Sub nRecognitionRulesOCR_Incidence_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nRecognitionRulesOCR_Incidence.ValueChanged
        FieldExtractionUpdate()
    End Sub


    Private Sub cmbOCRZoneImgFilters_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOCRZoneImgFilters.SelectedIndexChanged
        ' Reconfigures the filter trackbars from the chosen filter text.
        OCRFXPrepareScrolls(sender.text)
    End Sub

    Private Sub tb1OCRZoneImgFilters_Scroll(sender As Object, e As EventArgs) Handles tb1OCRZoneImgFilters.Scroll
        ' Trackbar 1 writes the first argument of the filter in the combo.
        OcrFxReplaceValue(1, tb1OCRZoneImgFilters.Value)
    End Sub

    Private Sub tb2OCRZoneImgFilters_Scroll(sender As Object, e As EventArgs) Handles tb2OCRZoneImgFilters.Scroll
        ' Trackbar 2 writes the second argument.
        OcrFxReplaceValue(2, tb2OCRZoneImgFilters.Value)
    End Sub
    Private Sub lvOCREnhanceImageList_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvOCREnhanceImageList.ItemSelectionChanged
        ' Copies the selected filter into the combo and prepares its trackbars, so later trackbar
        ' moves edit that filter's text.
        If lvOCREnhanceImageList.SelectedItems.Count > 0 Then
            cmbOCRZoneImgFilters.Text = lvOCREnhanceImageList.SelectedItems(0).Text
            OCRFXPrepareScrolls(cmbOCRZoneImgFilters.Text)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites one argument of a filter written as a name followed by comma-separated arguments in
    ''' parentheses. Example: "Func(10,20)" with param 2 and value 35. The name is "Func" and the
    ''' text after "(" is "10,20)". Removing ")" and splitting gives {"10","20"}. Slot 1 becomes
    ''' "35", and the combo text becomes "Func (10,35)" with a space before the parenthesis. Text
    ''' without both parentheses leaves strArray Nothing, so nothing changes and True is returned. A
    ''' param beyond the argument count raises an exception and returns False.
    ''' </summary>
    Public Function OcrFxReplaceValue(param As Integer, value As Integer) As Boolean
        Dim strFilter As String
        Dim strFunc As String = ""
        Dim strParams As String
        Dim strArray As String()
        Dim listIniPaths As List(Of String)
        Dim strCurrFilter As String = ""
        listIniPaths = New List(Of String)
        Dim intIniPath As Integer
        Dim bchange As Boolean
        intIniPath = 0
        strArray = Nothing
        Try
            strFilter = cmbOCRZoneImgFilters.Text
            ' Everything after the first "(" is kept, and every ")" in it is dropped before
            ' splitting.
            If InStr(strFilter, "(") > 0 AndAlso InStr(strFilter, ")") > 0 Then
                strFunc = Trim(Mid(strFilter, 1, InStr(strFilter, "(") - 1))
                strParams = Mid(strFilter, InStr(strFilter, "(") + 1)
                strArray = Split(Replace(strParams, ")", ""), ",")
                strArray(param - 1) = value
            End If

            strParams = ""
            If strArray IsNot Nothing Then
                For x As Integer = 0 To strArray.Count - 1
                    ' Joins the arguments with commas, starting with the opening parenthesis. The
                    ' closing one is added when the text is written back.
                    strParams = IIf(strParams = "", "(", strParams & ",") & strArray(x)
                Next
                cmbOCRZoneImgFilters.Text = strFunc & " " & strParams & ")"
                ' The preview is refreshed only when the filter text was actually rebuilt.
                OCRPreviewEnhancedZoneConsideringCombo()
            End If

            Return True
        Catch ex As Exception
            Return False

        End Try
    End Function

End Class
