' Handles the template and test image viewers and the editing of OCR clean-up rules for a field on
' this form. Test-viewer buttons move through the pages of a document and through the documents of
' a batch. Clean-up rules exist in two views: a text box with one rule per line and a list view
' with one item per rule. Switching converts between the two, and the text box Tag keeps a
' snapshot so that edits are noticed when it loses focus. rtRuleDefinition.tag holds the list item
' being edited, and each change writes back to that item and calls FieldExtractionUpdate. The
' newer rule editor gets the field names and a getRuleStream callback that runs rules against the
' page in a viewer. Option Compare Text makes the string comparisons and Select Case tests below
' ignore case; StringCleanUp's StartsWith calls are not affected.
Option Compare Text
Imports System.Windows.Forms
Imports DraviVo.ThOCRLib
Imports Functions
Imports Dralanex.RuleEditor
Imports MelnoRo.Localizations
Imports Microsoft.SharePoint.Client
Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form


#Region "Variables"
    '**
    '    Public fields For field rules
    '*


#End Region

    ''' <summary>
    ''' Hands the template viewer's page to TemplateCreateFromViewer and assigns the variable back
    ''' to the viewer afterwards, so the viewer's page is set again once the call returns.
    ''' </summary>
    Private Sub btnTemplateNewFromTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTemplateNewFromTemplate.Click
        Dim oPagex As ThDocumentPage
        oPagex = Me.oPictureBoxTemplateImageTh.ThPage
        TemplateCreateFromViewer(oPagex, False)
        Me.oPictureBoxTemplateImageTh.ThPage = oPagex
    End Sub
    Private Sub btnTemplateChangeImageFromFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTemplateChangeImageFromFile.Click
        TemplateUpdateImageFromFile()
    End Sub
    Private Sub btnTemplateChangeImageFromTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTemplateChangeImageFromTest.Click
        TemplateUpdateImageFromTestImage()
    End Sub
    Private Sub btnTemplateImageCompare_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTemplateImageCompare.Click
        ImagesTemplateShowComparisonResults(Me.oPictureBoxTemplateImageTh.ThPage)
    End Sub

    ''' <summary>
    ''' The Finally block clears the processing indicator even when recognition throws; the
    ''' exception is swallowed with no message.
    ''' </summary>
    Private Sub btnTemplateImageCompareDatabase_Click(sender As Object, e As EventArgs) Handles btnTemplateImageCompareDatabase.Click
        Try
            ProcessingShow(Me, ckLocalizations.ThBatchManager_StateRecognizing, ckLocalizations.ThBatchManager_StateRecognizing)
            ThImgOps.ThGdip.UiCommonRecognizeDoc(oPictureBoxTemplateImageTh.ThPage, WorkingPath, oThubanFields)
        Catch ex As Exception
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub

    Private Sub btnTemplateChangeName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTemplateChangeName.Click
        TemplateRename()
    End Sub

    ''' <summary>
    ''' Moves the test viewer to the previous page only when the page belongs to a document and has
    ''' a previous page; errors are ignored.
    ''' </summary>
    Private Sub btnTestNavigatePageLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestNavigatePageLeft.Click
        Try
            If Me.oPictureBoxTestImageTh.ThPage IsNot Nothing Then
                With Me.oPictureBoxTestImageTh.ThPage
                    If .DocumentParentGet Is Nothing = False AndAlso .PageGetPrevious Is Nothing = False Then
                        ImageLoadTestImageFromCkPage(.PageGetPrevious)
                    End If
                End With
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnTestNavigatePageRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestNavigatePageRight.Click
        Try
            If Me.oPictureBoxTestImageTh.ThPage IsNot Nothing Then
                With Me.oPictureBoxTestImageTh.ThPage
                    If .DocumentParentGet Is Nothing = False AndAlso .PageGetNext Is Nothing = False Then
                        ImageLoadTestImageFromCkPage(.PageGetNext)
                    End If
                End With
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' DocumentOrder is treated as 1-based: the check order &gt; 1 lets order 3 load page 1 of
    ''' document 2, while order 1 does nothing.
    ''' </summary>
    Private Sub btnTestNavigateDocLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestNavigateDocLeft.Click
        Try
            If Me.oPictureBoxTestImageTh.ThPage IsNot Nothing Then
                With Me.oPictureBoxTestImageTh.ThPage
                    If .DocumentParentGet Is Nothing = False AndAlso .DocumentParentGet.DocumentOrder > 1 AndAlso .DocumentParentGet.BatchParentGet Is Nothing = False Then
                        ImageLoadTestImageFromCkPage(.DocumentParentGet.BatchParentGet.DocumentGet(.DocumentParentGet.DocumentOrder - 1).PageGet(1))
                    End If
                End With
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The upper bound is the batch's document count, so with 5 documents the document at order 5
    ''' stays put and order 4 loads page 1 of document 5.
    ''' </summary>
    Private Sub btnTestNavigateDocRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestNavigateDocRight.Click
        Try
            If Me.oPictureBoxTestImageTh.ThPage IsNot Nothing Then
                With Me.oPictureBoxTestImageTh.ThPage
                    If .DocumentParentGet Is Nothing = False AndAlso .DocumentParentGet.BatchParentGet Is Nothing = False AndAlso .DocumentParentGet.DocumentOrder < .DocumentParentGet.BatchParentGet.Documents.Count Then
                        ImageLoadTestImageFromCkPage(.DocumentParentGet.BatchParentGet.DocumentGet(.DocumentParentGet.DocumentOrder + 1).PageGet(1))
                    End If
                End With
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Fixed-value and no-extraction modes count as not configured, and so does an empty mode; both
    ''' literal labels and localized ones are matched, ignoring case.
    ''' </summary>
    Function FieldOcrConfigured() As Boolean
        Select Case cmbTesseractPageMode.Text
            Case "Valor fijo", "Fix value", ckLocalizations.ckRecognitionExtractionFixValue
                Return False
            Case "No extraction", "No extraer", "", ckLocalizations.ckRecognitionExtractionNone
                Return False
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' A general setting decides between the newer rule editor and the inline switch between text
    ''' and list.
    ''' </summary>
    Private Sub btnFieldOCRCleanUpEditAsText_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFieldOCRCleanUpEditAsText.Click
        If ConfigGeneralSettingsExists("PreviewNewRuleInterface") Then
            ShowNewRulesEditor()
        Else
            CleanUpRulesSwitch()
        End If
    End Sub

    ''' <summary>
    ''' If the text view is showing, its lines are pushed into the list first so the list matches
    ''' what was typed. When the editor returns rules (Nothing means cancel), the list is rebuilt
    ''' with each rule as text and Tag, extraction is rerun and the text view is regenerated.
    ''' Returns True on success and Nothing after a logged exception.
    ''' </summary>
    Function ShowNewRulesEditor()
        Try
            If rtFieldOCRCleanUp.Visible Then
                Me.CleanUpRulesSwitchText2Rules()
            End If

            ' getRuleStream is passed as a callback so the editor can trace rule execution against
            ' the current page.
            Dim res = CkRuleEditorForm.Edit(Me, OcrGetCleanUpRules, cmbFieldList.Text, getFieldList,
            rtFieldOCRCleanUpRuleSearchRaw.Text, AddressOf getRuleStream)
            If res IsNot Nothing Then
                lvFieldOCRCleanUp.Items.Clear()
                For Each item In res
                    With lvFieldOCRCleanUp.Items.Add(item)
                        .Tag = item
                    End With
                Next
                lvFieldOCRCleanUp.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                FieldExtractionUpdate()
                CleanUpRulesSwitchRules2Text()
            End If
            Return True
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty array when no fields are loaded.
    ''' </summary>
    Private Function getFieldList() As String()
        Dim res As New List(Of String)
        If oThubanFields IsNot Nothing Then
            For Each item In oThubanFields
                res.Add(item.FieldName)
            Next
        End If
        Return res.ToArray
    End Function

    ''' <summary>
    ''' Priority: the last target viewer, then the template viewer, then the test viewer; a viewer
    ''' qualifies only when it has a page loaded.
    ''' </summary>
    Private Function getViewer() As ThPageViewer
        If FieldOCRCleanUpLastTargetViewer IsNot Nothing AndAlso FieldOCRCleanUpLastTargetViewer.ThPage IsNot Nothing Then
            Return FieldOCRCleanUpLastTargetViewer
        ElseIf oPictureBoxTemplateImageTh IsNot Nothing AndAlso oPictureBoxTemplateImageTh.ThPage IsNot Nothing Then
            Return oPictureBoxTemplateImageTh
        ElseIf oPictureBoxTestImageTh IsNot Nothing AndAlso oPictureBoxTestImageTh.ThPage IsNot Nothing Then
            Return oPictureBoxTestImageTh
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Runs the given rules on fieldText against the chosen viewer's page and turns each execution
    ''' result into a trace step; returns an empty list when there is no viewer, no page or no
    ''' results.
    ''' </summary>
    Private Function getRuleStream(rules As IList(Of String), fieldText As String) As IList(Of CkTraceStep)
        Dim trace As New List(Of CkTraceStep)
        Dim cViewer = getViewer

        If cViewer Is Nothing OrElse cViewer.ThPage Is Nothing Then
            Return trace
        End If

        Dim errMsg As String = ""
        Dim warningMsg As String = ""
        Dim ruleExecResults As List(Of alreTra.ckRuleExecResult) = Nothing
        Dim textOCRCleanUpCleanLocal As String = fieldText

        ' A copy is built so that the list handed to StringCleanUp is not the caller's list
        ' object.
        Dim useRules As List(Of String) = New List(Of String)(rules)
        ' Clears any halt state before the run: through the batch when the page belongs to one,
        ' otherwise on the page's own flags.
        If cViewer.ThPage.DocumentParentGet IsNot Nothing AndAlso cViewer.ThPage.DocumentParentGet.BatchParentGet IsNot Nothing Then
            cViewer.ThPage.DocumentParentGet.BatchParentGet.ResetHalt()
        Else

            cViewer.ThPage.RecoHalt = False
            cViewer.ThPage.RecoHaltMsg = ""
        End If
        ' Works on a local copy of the field text; the error and warning messages filled in here
        ' are not used afterwards.
        StringCleanUp(textOCRCleanUpCleanLocal, "", txtFieldZonalOCR.Text, useRules, rtbRuleScripting.Text, cViewer.ThPage, errMsg, warningMsg, ruleExecResults)

        If ruleExecResults Is Nothing Then Return trace

        ' Finalized takes precedence over the status string; "NoExec" maps to Disabled, "Err" maps
        ' to Err with its message, and any other status counts as Executed.
        For Each item In ruleExecResults
            Dim res As New CkTraceStep
            If item.Finalized Then
                res.Status = CkStepStatus.Finalized
            Else
                If item.Status = "NoExec" Then
                    res.Status = CkStepStatus.Disabled
                ElseIf item.Status = "Err" Then
                    res.Status = CkStepStatus.Err
                    res.ErrMsg = item.ErrMsg
                Else
                    res.Status = CkStepStatus.Executed
                End If
            End If
            res.TextBefore = item.StreamBefore
            res.TextAfter = item.StreamAfter

            trace.Add(res)
        Next
        Return trace
    End Function

    ''' <summary>
    ''' Syncs in the direction of the current view before toggling. Toolbar buttons other than the
    ''' edit-as-text button become visible when leaving the text view and hidden when entering it.
    ''' Rule editing is stopped, and the edit panel is shown opposite to the text box.
    ''' </summary>
    Function CleanUpRulesSwitch()
        Try
            If rtFieldOCRCleanUp.Visible Then
                Me.CleanUpRulesSwitchText2Rules()
            Else
                Me.CleanUpRulesSwitchRules2Text()
            End If
            For Each btn In tsFieldOCRCleanUp.Items
                If btn Is btnFieldOCRCleanUpEditAsText Then
                    Continue For
                End If
                ' Uses the visibility from before the toggle below.
                btn.Visible = IIf(rtFieldOCRCleanUp.Visible, True, False)
            Next
            rtFieldOCRCleanUp.Visible = IIf(rtFieldOCRCleanUp.Visible, False, True)
            rtFieldOCRCleanUp.WordWrap = False
            RuleDefinitionStopEditing()
            PanelCleanUpRuleEdit.Visible = IIf(rtFieldOCRCleanUp.Visible, False, True)
        Catch ex As Exception
            ShowMsg(ex.Message, MsgBoxStyle.OkOnly, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' Bare LF is converted to CRLF before splitting; lines are trimmed and blank ones skipped. For
    ''' a line "  A&lt;ruleNewLineSeparator&gt;B ", the item shows A and B on two lines while its
    ''' Tag keeps the trimmed encoded form.
    ''' </summary>
    Function CleanUpRulesSwitchText2Rules()
        Try
            Dim rules = rtFieldOCRCleanUp.Text.Replace(vbLf, Environment.NewLine).Split({Environment.NewLine}, StringSplitOptions.None)
            lvFieldOCRCleanUp.Items.Clear()
            For Each line In rules
                If line.Trim <> "" Then
                    Dim prop = lvFieldOCRCleanUp.Items.Add(line.Trim.Replace(ruleNewLineSeparator, Environment.NewLine))
                    prop.Tag = line.Trim
                End If
            Next
            ' Snapshot used by the LostFocus handler to detect edits.
            rtFieldOCRCleanUp.Tag = rtFieldOCRCleanUp.Text
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckRecognitionForm.CleanUpRulesSwitchText2Rules", 1, 1, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The reverse of the conversion above: real newlines inside a rule are encoded with
    ''' ruleNewLineSeparator, so each rule stays on one line, and blank items are dropped. The Tag
    ''' snapshot is not refreshed here.
    ''' </summary>
    Function CleanUpRulesSwitchRules2Text()
        Try
            rtFieldOCRCleanUp.Text = ""
            For Each prop In lvFieldOCRCleanUp.Items
                If prop.text.Trim <> "" Then

                    rtFieldOCRCleanUp.AppendText(prop.text.Trim.Replace(Environment.NewLine, ruleNewLineSeparator) + Environment.NewLine)
                End If
            Next
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckRecognitionForm.CleanUpRulesSwitchText2Rules", 1, 1, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reacts only while the text view is visible and a field is selected. The object comparison
    ''' against the snapshot follows Option Compare Text, so a change in letter case alone does not
    ''' trigger FieldExtractionUpdate.
    ''' </summary>
    Private Sub rtFieldOCRCleanUp_LostFocus(sender As Object, e As EventArgs) Handles rtFieldOCRCleanUp.LostFocus
        If rtFieldOCRCleanUp.Visible = False Then
            Exit Sub
        End If
        If cmbFieldList.Text = "" Then
            Exit Sub
        End If
        If rtFieldOCRCleanUp.Tag <> rtFieldOCRCleanUp.Text Then
            FieldExtractionUpdate()
        End If
    End Sub

    Private Sub btn_ConfigOCRShowLines_Click(sender As Object, e As EventArgs) Handles btn_ConfigOCRShowLines.Click
        If btn_ConfigOCRShowLines.Checked Then
            btn_ConfigOCRShowLines.Checked = False
        Else
            btn_ConfigOCRShowLines.Checked = True
        End If
    End Sub

#Region "Rules Edition"
    ''' <summary>
    ''' Shows the 1-based number of the edited item only while that item is still in the list.
    ''' </summary>
    Function RuleDefinitionUpdateIndex()
        lblRuleNo.Text = ""
        If rtRuleDefinition.tag Is Nothing = False Then
            For n = 0 To lvFieldOCRCleanUp.Items.Count - 1
                If lvFieldOCRCleanUp.Items(n) Is rtRuleDefinition.tag Then
                    lblRuleNo.Text = rtRuleDefinition.tag.index + 1
                End If
            Next
        End If
    End Function
    Function RuleDefinitionStopEditing()
        rtRuleDefinition.tag = Nothing
        rtRuleDefinition.Text = ""
        rtRuleDefinition.Visible = False
        lblRuleNo.Text = ""
    End Function
    ''' <summary>
    ''' Clamps the index to the range from 0 to Count - 1; with 3 items, 5 becomes 2 and -1 becomes
    ''' 0.
    ''' </summary>
    Function RuleDefinitionSetItem(itemIndex As Integer)
        Try
            If itemIndex > lvFieldOCRCleanUp.Items.Count - 1 Then
                itemIndex = lvFieldOCRCleanUp.Items.Count - 1
            End If

            If itemIndex < 0 Then
                itemIndex = 0
            End If

            ' Rebinds only when the target item differs from the one being edited. The Tag is set
            ' before Text, so the TextChanged event raised by the load writes the same text back
            ' and reruns extraction.
            If rtRuleDefinition.tag Is lvFieldOCRCleanUp.Items(itemIndex) = False Then
                For Each prop As ListViewItem In lvFieldOCRCleanUp.Items
                    prop.Selected = False
                Next
                rtRuleDefinition.tag = lvFieldOCRCleanUp.Items(itemIndex)
                rtRuleDefinition.Text = rtRuleDefinition.tag.Text
                rtRuleDefinition.tag.Selected = True
                rtRuleDefinition.tag.EnsureVisible()
                lblRuleNo.Text = itemIndex + 1
            End If

            ' The editor is shown even when the item was already bound.
            rtRuleDefinition.Visible = True
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckRecognitionForm.RuleDefinitionSetItem", 1, 1, ex.Message)
        End Try

    End Function

    Private Sub btnRuleFirst_Click(sender As Object, e As EventArgs) Handles btnRuleFirst.Click
        RuleDefinitionSetItem(0)
    End Sub

    ''' <summary>
    ''' At the first item the index -1 is clamped back to 0 by RuleDefinitionSetItem.
    ''' </summary>
    Private Sub btnRulePrev_Click(sender As Object, e As EventArgs) Handles btnRulePrev.Click
        If rtRuleDefinition.tag Is Nothing Then Exit Sub
        RuleDefinitionSetItem(rtRuleDefinition.tag.Index - 1)
    End Sub

    ''' <summary>
    ''' Past the last item the index is clamped back to the last one.
    ''' </summary>
    Private Sub btnRuleNext_Click(sender As Object, e As EventArgs) Handles btnRuleNext.Click
        If rtRuleDefinition.tag Is Nothing Then Exit Sub
        RuleDefinitionSetItem(rtRuleDefinition.tag.Index + 1)
    End Sub

    ''' <summary>
    ''' Picks the item just before the first item with empty text, which is not necessarily the
    ''' list's final item.
    ''' </summary>
    Private Sub btnRuleLast_Click(sender As Object, e As EventArgs) Handles btnRuleLast.Click
        Dim lastItem As ListViewItem = Nothing
        For Each prop As ListViewItem In lvFieldOCRCleanUp.Items
            If prop.text = "" Then
                Exit For
            Else
                lastItem = prop
            End If
        Next

        If lastItem Is Nothing = False Then
            RuleDefinitionSetItem(lastItem.Index)
        End If
    End Sub

    ''' <summary>
    ''' After removal the saved index points to the following item, or it is clamped to the new last
    ''' item: deleting index 2 of 3 items leaves 2 items, and the editor moves to index 1.
    ''' </summary>
    Private Sub btnRuleDelete_Click(sender As Object, e As EventArgs) Handles btnRuleDelete.Click
        If rtRuleDefinition.tag Is Nothing Then Exit Sub
        Dim ind = rtRuleDefinition.tag.Index
        lvFieldOCRCleanUp.Items.Remove(rtRuleDefinition.tag)
        If lvFieldOCRCleanUp.Items.Count = 0 Then
            RuleDefinitionStopEditing()
        Else
            RuleDefinitionSetItem(ind)
        End If
    End Sub

    ''' <summary>
    ''' Every keystroke updates both the text and the Tag of the bound item and reruns extraction.
    ''' </summary>
    Private Sub rtRuleDefinition_TextChanged(sender As Object, e As EventArgs) Handles rtRuleDefinition.TextChanged
        If rtRuleDefinition.tag Is Nothing = False Then
            rtRuleDefinition.tag.Text = rtRuleDefinition.Text
            rtRuleDefinition.tag.Tag = rtRuleDefinition.Text
            lvFieldOCRCleanUp.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            FieldExtractionUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Ignores empty entries and entries starting with "&lt;---".
    ''' </summary>
    Private Sub btnRuleInsert2_Click(sender As Object, e As EventArgs) Handles btnRuleInsert2.Click
        If Trim(cmbFieldOCRCleanUpRule.Text) = "" OrElse cmbFieldOCRCleanUpRule.Text.StartsWith("<---") Then Exit Sub
        ' With an empty list or no item being edited, the rule is appended, the text view is
        ' regenerated, and only the new item is selected before the double-click handler is
        ' invoked with Nothing arguments.
        If lvFieldOCRCleanUp.Items.Count = 0 OrElse rtRuleDefinition.tag Is Nothing Then
            Dim prop = lvFieldOCRCleanUp.Items.Add(cmbFieldOCRCleanUpRule.Text)
            prop.Tag = cmbFieldOCRCleanUpRule.Text

            lvFieldOCRCleanUp.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            FieldExtractionUpdate()
            CleanUpRulesSwitchRules2Text()

            For Each item As ListViewItem In lvFieldOCRCleanUp.Items
                item.Selected = False
            Next

            prop.Selected = True
            lvFieldOCRCleanUp_DoubleClick(Nothing, Nothing)

        Else
            ' Otherwise the rule is inserted right after the edited item. Binding it through
            ' RuleDefinitionSetItem raises TextChanged, which runs FieldExtractionUpdate.
            Dim prop = New Windows.Forms.ListViewItem
            prop.text = cmbFieldOCRCleanUpRule.Text
            prop.Tag = cmbFieldOCRCleanUpRule.Text
            lvFieldOCRCleanUp.Items.Insert(rtRuleDefinition.tag.Index + 1, prop)
            RuleDefinitionSetItem(prop.Index)

        End If
    End Sub

    ''' <summary>
    ''' Replaces the edited rule by setting the editor text; TextChanged then passes the text on to
    ''' the bound item.
    ''' </summary>
    Private Sub btnRuleReplace_Click(sender As Object, e As EventArgs) Handles btnRuleReplace.Click
        If cmbFieldOCRCleanUpRule.Text <> "" AndAlso cmbFieldOCRCleanUpRule.Text.StartsWith("<---") = False Then
            rtRuleDefinition.Text = cmbFieldOCRCleanUpRule.Text
        End If
    End Sub
    ''' <summary>
    ''' Removes all selected items and reinserts their texts one position above the first selected
    ''' item, so selections at indexes 3 and 4 go back in starting at index 2. Only the texts are
    ''' carried over.
    ''' </summary>
    Private Sub btnRuleUp_Click(sender As Object, e As EventArgs) Handles btnRuleUp.Click

        If lvFieldOCRCleanUp.SelectedItems.Count > 0 AndAlso lvFieldOCRCleanUp.SelectedItems(0).Index > 0 Then
            Dim lines As New List(Of String)
            Dim firstIndex = lvFieldOCRCleanUp.SelectedItems(0).Index - 1


            For Each item In lvFieldOCRCleanUp.SelectedItems
                lines.Add(item.text)
                item.Remove()
            Next

            FieldOCRCleanUpInsertRules(firstIndex, lines)
        End If
    End Sub
#End Region
End Class
