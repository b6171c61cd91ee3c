' Edits the rule strings held in a ListView that belongs to the image-recognition form, one item
' at a time. Each item keeps its rule text in both Text and Tag, and every edit in the rich text
' box is written straight back to the current item. The main form then refreshes its field
' extraction. LoadForm must run before any handler, because each one dereferences the stored form,
' list and item. Navigation, insert and delete all go through SetItem, which picks the new current
' item.
Option Compare Text

Public Class frmRuleEdit
    Public RuleMainForm As frmImageRecongnition
    Public RuleListView As ListView
    Public RuleItemBase As ListViewItem

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Appending the Tag raises TextChanged, which writes the same text back into the item and
    ''' refreshes the main form before the picker is filled.
    ''' </summary>
    Public Function LoadForm(ByVal ruleForm As frmImageRecongnition, ByVal ruleList As ListView, ByVal ruleItem As ListViewItem)
        Me.RuleMainForm = ruleForm
        Me.RuleListView = ruleList
        Me.RuleItemBase = ruleItem
        Me.rtRuleDefinition.AppendText(RuleItemBase.Tag.ToString)
        ThImgOps.ThGdip.UiCleanUpRules(cmbRulePicketer)
    End Function

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        Me.RuleItemBase.Tag = Me.rtRuleDefinition.Text
        Me.RuleItemBase.Text = Me.rtRuleDefinition.Text
        Me.Close()
    End Sub

    Public Function SetItem(itemIndex As Integer)
        Try
            ' Clamps the index into range. For example, 7 with five items becomes 4, and -1
            ' becomes 0. With an empty list, Items(0) throws, the empty Catch swallows it, and the
            ' current item stays as it was.
            If itemIndex > Me.RuleListView.Items.Count - 1 Then itemIndex = Me.RuleListView.Items.Count - 1
            If itemIndex < 0 Then itemIndex = 0
            ' Nothing happens when the target is already current, so First and Last at the ends do
            ' nothing. Setting the editor text below fires TextChanged, which writes that text
            ' back to the new item.
            If Me.RuleItemBase IsNot Me.RuleListView.Items(itemIndex) Then
                For Each lItem As ListViewItem In Me.RuleListView.Items
                    lItem.Selected = False
                Next
                Me.RuleItemBase = Me.RuleListView.Items(itemIndex)
                Me.rtRuleDefinition.Text = Me.RuleItemBase.Text
                Me.RuleItemBase.Selected = True
                Me.RuleItemBase.EnsureVisible()
            End If
        Catch ex As Exception

        End Try
    End Function

    Private Sub btnRuleReplace_Click(sender As Object, e As EventArgs) Handles btnRuleReplace.Click
        If Me.cmbRulePicketer.Text <> "" Then
            rtRuleDefinition.Text = Me.cmbRulePicketer.Text
        End If
    End Sub

    Private Sub btnRuleFirst_Click(sender As Object, e As EventArgs) Handles btnRuleFirst.Click
        Me.SetItem(0)
    End Sub

    Private Sub btnRulePrev_Click(sender As Object, e As EventArgs) Handles btnRulePrev.Click
        Me.SetItem(Me.RuleItemBase.Index - 1)
    End Sub

    Private Sub btnRuleNext_Click(sender As Object, e As EventArgs) Handles btnRuleNext.Click
        Me.SetItem(Me.RuleItemBase.Index + 1)
    End Sub

    Private Sub btnRuleLast_Click(sender As Object, e As EventArgs) Handles btnRuleLast.Click
        Dim lastItemRule As ListViewItem = Nothing
        For Each lItem As ListViewItem In Me.RuleListView.Items
            ' The scan stops at the first item with empty text, so Last lands on the item before
            ' that gap and not always on the list's end.
            If lItem.Text = "" Then Exit For
            lastItemRule = lItem
        Next
        If lastItemRule IsNot Nothing Then SetItem(lastItemRule.Index)
    End Sub

    Private Sub btnRuleDelete_Click(sender As Object, e As EventArgs) Handles btnRuleDelete.Click
        ' The index is read before removal, so afterwards it points to the following item, or
        ' SetItem clamps it to the new last item.
        Dim ldx As Integer = Me.RuleItemBase.Index
        Me.RuleListView.Items.Remove(Me.RuleItemBase)
        SetItem(ldx)
    End Sub

    Private Sub rtRuleDefinition_TextChanged(sender As Object, e As EventArgs) Handles rtRuleDefinition.TextChanged
        Me.RuleItemBase.Text = Me.rtRuleDefinition.Text
        Me.RuleItemBase.Tag = Me.rtRuleDefinition.Text
        Me.RuleListView.Columns.Item(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        Me.RuleMainForm.FieldExtractionUpdate()
    End Sub

    Private Sub btnRulePlay_Click(sender As Object, e As EventArgs) Handles btnRulePlay.Click
        Me.RuleMainForm.FieldExtractionRuleTestToSelected()
    End Sub

    Private Sub btnRuleInsert_Click(sender As Object, e As EventArgs) Handles btnRuleInsert2.Click
        If Me.cmbRulePicketer.Text <> "" Then
            Dim newItem As New ListViewItem
            newItem.Text = Me.cmbRulePicketer.Text
            newItem.Tag = Me.cmbRulePicketer.Text
            ' The new item goes directly after the current one, and SetItem then makes it current
            ' and loads its text into the editor.
            Me.RuleListView.Items.Insert(Me.RuleItemBase.Index + 1, newItem)
            SetItem(newItem.Index)
        End If
    End Sub

    Private Sub frmRuleEdit_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        Try
            ' Max keeps the sizes non-negative. For example, panel 300 and strip 120 give left 180
            ' and combo width 180.
            Me.ToolStrip_RuleEdit.Left = Math.Max(0, Me.Panel5.Width - Me.ToolStrip_RuleEdit.Width)
            Me.cmbRulePicketer.Width = Math.Max(0, Me.Panel5.Width - Me.ToolStrip_RuleEdit.Width)
            Me.rtRuleDefinition.Width = Me.Panel5.Width
            Me.rtRuleDefinition.Height = Math.Max(0, Me.Panel5.Height - Me.rtRuleDefinition.Top)
        Catch ex As Exception

        End Try
    End Sub
End Class
