' Lays out the recognition-configuration form whenever it is resized, and routes toolbar,
' combo-box and checkbox events to configuration, template and fingerprint routines kept elsewhere
' in this partial class. The resize handler places the configuration panel and its tabs on the
' left, fits the OCR clean-up panels inside tabOCR, and arranges two equal columns of picture
' boxes (template and test) to the right of the panel. FieldOCRSplit takes a percentage of that
' height away from the picture boxes and gives it to the OCR table below them. Fingerprint zones
' are Labels inside oPictureBoxTemplateFinger tagged "x,y"; the context menu and double-click set
' cells of ImgFingerprintZones to 0 or 1 and then re-serialize the whole grid into
' CurrentTemplate.TemplateFingerprintsZones. Option Compare Text makes string comparisons here,
' such as the empty-text checks, case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports Captura
Imports MelnoRo
Imports DralanexOCR
Imports Newtonsoft.Json
Imports DraviVo.ThImgOps.ThTypes

Partial Public Class frmImageRecongnition
    Inherits Form


    ''' <summary>
    ''' Recomputes the whole layout on each resize; every exception is swallowed, so a failure
    ''' partway through leaves the later controls at their previous bounds.
    ''' </summary>
    Private Sub frmImageRecongnition_ParentResize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            PanelRecognitionConfig.Top = tsConfig.Height
            ' Math.Abs keeps the height non-negative on a very small form, e.g. form height 100
            ' and top 70 give |100-70-40| = 10 rather than -10.
            PanelRecognitionConfig.Height = Math.Abs(Me.Height - PanelRecognitionConfig.Top - 40)

            PanelRecognitionConfig.AutoScroll = False 'Required
            PanelRecognitionConfig.HorizontalScroll.Visible = False
            PanelRecognitionConfig.VerticalScroll.Visible = False

            tsConfig.Width = PanelRecognitionConfig.Width
            btnConfigSet.Top = 0
            btnConfigTemplate.Top = 0

            oTabConfig.Top = 30
            ' The two buttons each take half the panel width and sit side by side; the Double
            ' result is rounded when assigned, e.g. width 301 gives 150.5, which becomes 150.
            btnConfigSet.Width = PanelRecognitionConfig.Width / 2
            btnConfigSet.Left = 0
            btnConfigTemplate.Width = PanelRecognitionConfig.Width / 2
            btnConfigTemplate.Left = btnConfigTemplate.Width
            ' Overrides the Top of 30 set above, so the tab control overlaps the button row by 25
            ' pixels, e.g. buttons 30 high at top 0 put the tabs at 5.
            oTabConfig.Top = Math.Abs(btnConfigTemplate.Top + btnConfigTemplate.Height - 25)

            oTabConfig.Width = PanelRecognitionConfig.Width
            oTabConfig.Height = Math.Abs(PanelRecognitionConfig.Height - oTabConfig.Top)
            oTabConfig.Visible = True

            ' Pages are typed as Object, so AutoScroll is set through late binding.
            For Each tp As Object In oTabConfig.TabPages
                tp.AutoScroll = True
            Next
            For Each tp As Object In oTabTemplate.TabPages
                tp.AutoScroll = True
            Next

            'Template OCR size define
            gbOCR.Top = 45
            tabOCR.Top = 0
            ' The preview viewer fills the first configuration page below its own top and is
            ' skipped while it has not been created.
            If ThPageViewer_OCRPreview IsNot Nothing Then ThPageViewer_OCRPreview.Height = Math.Abs(oTabConfig.TabPages(0).Height - ThPageViewer_OCRPreview.Top)

            Dim lngHeight As Integer = Math.Abs(oTabTemplate.DisplayRectangle.Height - gbOCR.top)
            ' The OCR group box never gets shorter than 500 pixels, e.g. a display height of 420
            ' less a top of 45 gives 375, so 500 is used.
            If lngHeight > 500 Then gbOCR.Height = lngHeight Else gbOCR.Height = 500
            tabOCR.Dock = DockStyle.None
            tabOCR.Height = gbOCR.Height - tabOCR.Top
            '------------------------------------------------------------------------------------

            tabOCRCleanUp.Controls.Add(PanelCleanUpRuleListToolbar)

            PanelCleanUpRuleListToolbar.Visible = True
            PanelCleanUpRuleListToolbar.Height = tsFieldOCRCleanUp.Height
            PanelCleanUpRuleListToolbar.Dock = DockStyle.Top
            ' The parent check stops the clean-up toolstrip from being added again on every resize
            ' once it is already inside the toolbar panel.
            If PanelCleanUpRuleListToolbar IsNot tsFieldOCRCleanUp.Parent Then PanelCleanUpRuleListToolbar.Controls.Add(tsFieldOCRCleanUp)
            tsFieldOCRCleanUp.Dock = DockStyle.Top

            PanelCleanUpRuleList.Top = PanelCleanUpRuleListToolbar.Height
            PanelCleanUpRuleList.Dock = DockStyle.None

            ' Space left for the rule list is the tab height less a 60-pixel margin, the toolbar
            ' and the scripting strip, and the list gets 60% of it, e.g. 560-60-25-25 = 450,
            ' giving 270.
            lngHeight = Math.Abs(tabOCR.Height - 60 - PanelCleanUpRuleListToolbar.Height - tsRuleScripting.Height)
            PanelCleanUpRuleList.Height = lngHeight * 0.6
            ' The list view copies PanelCleanUpRuleEdit's top and height as they are before that
            ' panel is moved below, so it takes the values from the previous layout pass.
            lvFieldOCRCleanUp.Top = PanelCleanUpRuleEdit.Top
            lvFieldOCRCleanUp.Height = PanelCleanUpRuleEdit.Height
            lvFieldOCRCleanUp.Scrollable = True
            lvFieldOCRCleanUp.FullRowSelect = True

            rtFieldOCRCleanUp.Top = lvFieldOCRCleanUp.Top
            rtFieldOCRCleanUp.Height = lvFieldOCRCleanUp.Height
            rtFieldOCRCleanUp.Width = lvFieldOCRCleanUp.Width
            rtFieldOCRCleanUp.Left = 0

            ' The edit panel starts right under the rule list and takes the rest of the tab height
            ' after the same 60-pixel margin.
            PanelCleanUpRuleEdit.Top = PanelCleanUpRuleList.Top + PanelCleanUpRuleList.Height
            PanelCleanUpRuleEdit.Dock = DockStyle.None
            PanelCleanUpRuleEdit.Height = Math.Abs(tabOCR.Height - 60 - PanelCleanUpRuleList.Height)
            rtRuleDefinition.Dock = DockStyle.None
            rtRuleDefinition.Top = cmbFieldOCRCleanUpRule.Top + cmbFieldOCRCleanUpRule.Height
            ' The rule definition box height is measured against the scripting box's top, leaving
            ' 50 pixels spare.
            rtRuleDefinition.Height = Math.Abs(PanelCleanUpRuleEdit.Height - 50 - rtbRuleScripting.Top)

            tsRuleScripting.Dock = DockStyle.Top
            tsRuleScripting.AutoSize = False
            tsRuleScripting.Width = tabOCR.TabPages(0).Width

            rtbRuleScripting.Height = Math.Abs(tabOCR.Height - 60 - tsRuleScripting.Height)

            'lvTesseractConfigFiles
            lvTesseractConfigFiles.Height = Math.Abs(tabOCR.TabPages(0).Height - lvTesseractConfigFiles.Top)
            'Template Panels
            oPictureBoxTemplateFinger.Top = tsTemplate.Height
            oPictureBoxTemplateImageTh.Top = tsTemplate.Height

            oPictureBoxTemplateFinger.Left = PanelRecognitionConfig.Width
            ' The template column takes half of the width to the right of the configuration panel
            ' after a 20-pixel margin, e.g. form 1220 and panel 300 give (1220-20-300)/2 = 450.
            oPictureBoxTemplateFinger.Width = Math.Abs(Me.Width - 20 - oPictureBoxTemplateFinger.Left) / 2
            ' FieldOCRSplit is the percentage of height handed to the OCR table, e.g. split 30,
            ' form 800 and toolstrip 25 give 0.7*|800-25-10-25| = 518.
            oPictureBoxTemplateFinger.Height = CInt(Math.Abs(1 - FieldOCRSplit / 100) * Math.Abs(Me.Height - oPictureBoxTemplateFinger.Top - 10 - tsTemplate.Height))

            oPictureBoxTemplateFinger.SizeMode = PictureBoxSizeMode.StretchImage

            ' A split of zero hides the OCR table, and the picture boxes then use the full height.
            If FieldOCRSplit = 0 Then
                TableLayoutPanel_OCR.Visible = False
            Else
                TableLayoutPanel_OCR.Visible = True
                ' The table sits directly under the fingerprint box; its width is computed from
                ' its old Left before Left is moved to the column start.
                TableLayoutPanel_OCR.Top = oPictureBoxTemplateFinger.Height + oPictureBoxTemplateFinger.Top
                TableLayoutPanel_OCR.Width = Math.Abs(Me.Width - TableLayoutPanel_OCR.Left - 10)
                TableLayoutPanel_OCR.Height = Math.Abs(Me.Height - TableLayoutPanel_OCR.Top - 40)
                TableLayoutPanel_OCR.Left = oPictureBoxTemplateFinger.Left
            End If

            ' The thresholded template image occupies the same rectangle as the fingerprint box.
            oPictureBoxTemplateImageTh.Left = oPictureBoxTemplateFinger.Left
            oPictureBoxTemplateImageTh.Width = oPictureBoxTemplateFinger.Width
            oPictureBoxTemplateImageTh.Height = oPictureBoxTemplateFinger.Height

            'Test Panels
            oPictureBoxTestFinger.Left = oPictureBoxTemplateFinger.Left + oPictureBoxTemplateFinger.Width + 10
            oPictureBoxTestFinger.Width = oPictureBoxTemplateFinger.Width
            oPictureBoxTestFinger.Height = oPictureBoxTemplateFinger.Height
            oPictureBoxTestFinger.SizeMode = PictureBoxSizeMode.StretchImage

            ' The test image hangs under the test toolstrip, while the template boxes use
            ' tsTemplate's height as their top.
            oPictureBoxTestImageTh.Top = tsTestPage.Top + tsTestPage.Height
            oPictureBoxTestImageTh.Left = oPictureBoxTestFinger.Left
            oPictureBoxTestImageTh.Width = oPictureBoxTemplateFinger.Width
            oPictureBoxTestImageTh.Height = oPictureBoxTemplateFinger.Height
            ' Each toolstrip spans the column it controls.
            tsTemplate.Left = oPictureBoxTemplateFinger.Left
            tsTemplate.Width = oPictureBoxTemplateFinger.Width
            tsTestPage.Left = oPictureBoxTestFinger.Left
            tsTestPage.Width = oPictureBoxTestFinger.Width

        Catch ex As Exception
            'Nope
        End Try
    End Sub

    Private Sub ImageLoadTestImage_Click(sender As Object, e As EventArgs) Handles btnTestImageLoad.Click
        ImageLoadTestImage()
    End Sub

    Private Sub ShowComparisonResults_Click(sender As Object, e As EventArgs) Handles btnTestImageCompare.Click
        ImagesTemplateShowComparisonResults(oPictureBoxTestImageTh.ThPage)
    End Sub

    ''' <summary>
    ''' An empty FingerprintTxt is read as "nothing shown", so the button shows the fingerprints;
    ''' otherwise it hides them.
    ''' </summary>
    Private Sub ShowTemplateFingerPrints_Click(sender As Object, e As EventArgs)
        If FingerprintTxt.Count = 0 Then
            ImagesTemplateShowFingerPrints(False)
        Else
            ImagesTemplateHideFingerPrints()
        End If
    End Sub

    Private Sub ShowTemplateImage_Click(sender As Object, e As EventArgs)
        ImagesTemplateShowOriginal()
    End Sub

    Private Sub btnConfigSave_Click(sender As Object, e As EventArgs) Handles btnConfigSave.Click
        Dim savedconfig As String = ""
        ' The saved configuration text returned into savedconfig is not used here.
        ConfigurationSave(savedconfig)
    End Sub

    Private Sub btnConfigNew_Click(sender As Object, e As EventArgs) Handles btnConfigNew.Click
        ConfigurationCreate()
    End Sub

    Private Sub btnConfigDelete_Click(sender As Object, e As EventArgs) Handles btnConfigDelete.Click
        ConfigurationDelete()
        ' Re-runs the selection handler so visibility and the loaded configuration follow whatever
        ' the combo shows after the delete.
        cmbConfigurationList_SelectedIndexChanged(sender, e)
    End Sub

    Private Sub ToolStripMenuItem_Ignore_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_Ignore.Click
        ' The zone's Tag "x,y" is split into the grid indexes; 0 marks the cell as ignored, shown
        ' in pink.
        If SelectedZone IsNot Nothing Then
            SelectedZone.BackColor = Color.LightPink
            Dim coord As Object = Split(SelectedZone.Tag.ToString, ",")
            ImgFingerprintZones(coord(0), coord(1)) = 0
            CurrentTemplate.TemplateFingerprintsZones = ThImgOps.ThGdip.ImgOpsArrayToString(ImgFingerprintZones)
        End If
    End Sub

    Private Sub ToolStripMenuItem_Evaluate_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_Evaluate.Click
        ' 1 marks the cell as evaluated again, shown as transparent.
        If SelectedZone IsNot Nothing Then
            SelectedZone.BackColor = Color.Transparent
            Dim coord As Object = Split(SelectedZone.Tag.ToString, ",")
            ImgFingerprintZones(coord(0), coord(1)) = 1
            CurrentTemplate.TemplateFingerprintsZones = ThImgOps.ThGdip.ImgOpsArrayToString(ImgFingerprintZones)
        End If
    End Sub

    Private Sub ThImageZone_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Right Then
            SelectedZone = CType(sender, Label)
            ' The menu position is the fingerprint box's left plus the label's left plus the click
            ' X, and the label's top plus the click Y.
            ContextMenuStrip1.Show(New Point(oPictureBoxTemplateFinger.Left + sender.Left + e.X, sender.Top + e.Y))
        End If
    End Sub

    ''' <summary>
    ''' Toggles the 3x3 block around the clicked cell according to the clicked cell's current
    ''' colour: transparent sets the block to ignored (0), and any other colour sets it to evaluated
    ''' (1).
    ''' </summary>
    Private Sub ThImageZone_DoubleClick(sender As Object, e As MouseEventArgs)
        SelectedZone = CType(sender, Label)
        Dim coord As Object
        If SelectedZone.BackColor = Color.Transparent Then
            coord = Split(SelectedZone.Tag.ToString, ",")
            For tx As Integer = -1 To 1
                For ty As Integer = -1 To 1
                    ' Tag parts are strings, so "+" converts them to numbers; the bounds test
                    ' drops neighbours outside the grid, e.g. a click on "0,0" changes only (0,0),
                    ' (0,1), (1,0) and (1,1).
                    If coord(0) + tx >= 0 And coord(0) + tx < FingerDimensionX And coord(1) + ty >= 0 And coord(1) + ty < FingerDimensionY Then
                        Me.GetFingerprintPb(coord(0) + tx, coord(1) + ty).BackColor = Color.LightPink
                        ImgFingerprintZones(coord(0) + tx, coord(1) + ty) = 0
                    End If
                Next
            Next
        Else
            coord = Split(SelectedZone.Tag.ToString, ",")
            For tx As Integer = -1 To 1
                For ty As Integer = -1 To 1
                    If coord(0) + tx >= 0 And coord(0) + tx < FingerDimensionX And coord(1) + ty >= 0 And coord(1) + ty < FingerDimensionY Then
                        Me.GetFingerprintPb(coord(0) + tx, coord(1) + ty).BackColor = Color.Transparent
                        ImgFingerprintZones(coord(0) + tx, coord(1) + ty) = 1
                    End If
                Next
            Next
        End If
        ' The whole grid is re-serialized after each change, so the template string always matches
        ' ImgFingerprintZones.
        CurrentTemplate.TemplateFingerprintsZones = ThImgOps.ThGdip.ImgOpsArrayToString(ImgFingerprintZones)
    End Sub

    ''' <summary>
    ''' Linear scan over the box's child controls for the Tag "x,y"; returns Nothing when no zone
    ''' carries that tag.
    ''' </summary>
    Private Function GetFingerprintPb(x As Integer, y As Integer) As Label
        For Each oFingerPrintZone As Object In oPictureBoxTemplateFinger.Controls
            If oFingerPrintZone.tag IsNot Nothing AndAlso oFingerPrintZone.tag.ToString = x.ToString + "," + y.ToString Then
                Return oFingerPrintZone
            End If
        Next
        Return Nothing
    End Function

    Private Sub cmbConfigurationList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConfigurationList.SelectedIndexChanged
        ' An empty combo text hides all controls that depend on a configuration, and
        ' ConfigurationGet runs only when there is text.
        Dim configurationSelected As Boolean = If(cmbConfigurationList.Text = "", False, True)
        tsTemplate.Enabled = configurationSelected : tsTestPage.Enabled = configurationSelected
        cmbRecognitionTime.Visible = configurationSelected
        chkAutogenarateTemplates.Visible = configurationSelected
        oTabConfig.Visible = configurationSelected
        oPictureBoxTemplateImageTh.Visible = configurationSelected
        oPictureBoxTemplateFinger.Visible = configurationSelected
        oPictureBoxTestFinger.Visible = configurationSelected : oPictureBoxTestImageTh.Visible = configurationSelected
        lblRecognitionTime.Visible = configurationSelected
        cmbRecognitionTime.Visible = configurationSelected
        If configurationSelected Then ConfigurationGet()
    End Sub

    ''' <summary>
    ''' Also handles TextChanged, so typing a name toggles the template buttons as well.
    ''' </summary>
    Private Sub cmbTemplatesList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTemplatesList.SelectedIndexChanged, cmbTemplatesList.TextChanged

        Dim templateSelected As Boolean = True
        If cmbTemplatesList.Text = "" Then templateSelected = False
        btnTemplateClone.Visible = templateSelected : btnTemplateDelete.Visible = templateSelected : btnTemplateChangeImage.Visible = templateSelected
        btnTemplateChangeName.Visible = templateSelected
        btnTemplateImageCompare.Visible = templateSelected : btnTemplateImageCompareDatabase.Visible = templateSelected
        btnImageZoomOut.Visible = templateSelected : btnTemplateImageZoomIn.Visible = templateSelected : btnTemplateImageZoomBestFit.Visible = templateSelected
        btnTemplateClone.Visible = templateSelected
        oTabTemplate.Visible = templateSelected

        ' TemplateGet is skipped while bUpdatingTemplateUI is set.
        If templateSelected AndAlso Not bUpdatingTemplateUI Then TemplateGet()

    End Sub

    Private Sub chkRecognizePerPatterns_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePerPatterns.CheckedChanged
        Dim oTemplate As ThImgRecognitionTemplate = Nothing
        ' Each template setting change calls TemplatesUpdate with an unset template variable.
        TemplatesUpdate(oTemplate)
    End Sub

    Private Sub chk_RecognizePerForms_CheckedChanged(sender As Object, e As EventArgs) Handles chk_RecognizePerForms.CheckedChanged
        ' The zonal and colour tolerance levels can be edited only while per-form recognition is
        ' checked; Checked is read through late binding on sender.
        If CBool(sender.checked) = True Then
            n_1stZonalMatchingLvl.Enabled = True
            n_2ndZonalMatchingLvl.Enabled = True
            n_GlobalZonalMatchingLvl.Enabled = True
            n_ColorDistributionToleranceLevel.Enabled = True
        Else
            n_1stZonalMatchingLvl.Enabled = False
            n_2ndZonalMatchingLvl.Enabled = False
            n_GlobalZonalMatchingLvl.Enabled = False
            n_ColorDistributionToleranceLevel.Enabled = False
        End If

        Dim oTemplate As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(oTemplate)
    End Sub

    Private Sub txtPageNo_ValueChanged(sender As Object, e As EventArgs) Handles txtPageNo.ValueChanged
        Dim oTemplate As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(oTemplate)
    End Sub

    Private Sub chkRecognizePerBytes_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecognizePerBytes.CheckedChanged
        ' The byte-matching level and template size box can be edited only while per-byte
        ' recognition is checked.
        If CBool(sender.checked) = True Then
            n_GlobalBytesMatchingLvl.Enabled = True
            txtTemplateKB.Enabled = True
        Else
            n_GlobalBytesMatchingLvl.Enabled = False
            txtTemplateKB.Enabled = False
        End If

        Dim oTemplate As ThImgRecognitionTemplate = Nothing
        TemplatesUpdate(oTemplate)
    End Sub

End Class
