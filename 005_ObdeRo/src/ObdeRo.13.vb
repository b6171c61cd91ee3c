' Manages the data-field list of a workset configuration form. In that ListView the first column
' holds the field name, and every other column's Tag names the editor control that supplies its
' value. Adding copies the editors into a row, getting copies a selected row back into the
' editors, and deleting removes a row by name. After a change, the field-name choices in other
' combo boxes and the PDF metadata checklist are rebuilt from the rows. Template fields can be
' merged in from a batch started on the selected workset, and that workset's recognition configs
' are listed with their extractors. Option Compare Text makes plain = and <> string comparisons
' here case-insensitive.
Option Compare Text

Imports MelnoRo.Localizations
Imports Functions
Imports Functions.ckConfig
Imports DraviVo

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Validates the trimmed name through DataValidateField, fills blank editors with defaults,
    ''' then looks for a row with the same name. If ValidateFields passes, it either adds a new row
    ''' or reuses the matching row, clearing its subitems so they can be appended again in column
    ''' order.
    ''' </summary>
    Function WorkSetConfigurationFieldAdd()
        Dim Ctrl As Control
        Dim xItem As ListViewItem
        Dim FieldType As String
        Dim bExists As Boolean
        Dim sItemValue As String
        Dim sInvalidData As String

        txt_FieldName.Text = txt_FieldName.Text.Trim
        If ThImgOps.ThGdip.DataValidateField(txt_FieldName, "Nombre campo", True, True, True, sInvalidData) Then
            If cmb_FieldScope.Text = "" Then
                cmb_FieldScope.Text = "Document"
            End If
            ' Both localized names are tried in turn, so when both exist in the list the one set
            ' last wins: Spanish for access and type, but English for action.
            If cmb_FieldAccess.Text = "" Then
                If cmb_FieldAccess.Items.Contains("Write") Then
                    cmb_FieldAccess.Text = "Write"
                End If
                If cmb_FieldAccess.Items.Contains("Escritura") Then
                    cmb_FieldAccess.Text = "Escritura"
                End If
            End If

            If cmb_FieldType.Text = "" Then
                If cmb_FieldType.Items.Contains("Text") Then
                    cmb_FieldType.Text = "Text"
                End If
                If cmb_FieldType.Items.Contains("Texto") Then
                    cmb_FieldType.Text = "Texto"
                End If
            End If

            ' Any scope other than Document (English or Spanish) forces the action back to none,
            ' even if the user picked one; a blank action gets the same default.
            If cmb_FieldAction.Text = "" OrElse (cmb_FieldScope.Text <> "Document" AndAlso cmb_FieldScope.Text <> "Documento") Then
                If cmb_FieldAction.Items.Contains("Ninguna") Then
                    cmb_FieldAction.Text = "Ninguna"
                End If

                If cmb_FieldAction.Items.Contains("None") Then
                    cmb_FieldAction.Text = "None"
                End If
            End If

            ' When a match is found, the loop exits with xItem still pointing at that row, which
            ' is then overwritten instead of duplicated. Under Option Compare Text, "Invoice" and
            ' "INVOICE" count as the same name.
            For Each xItem In lv_DataFields.Items
                If xItem.Text = txt_FieldName.Text Then
                    bExists = True
                    Exit For
                End If
            Next

            If ValidateFields() Then
                If bExists = False Then
                    xItem = lv_DataFields.Items.Add(txt_FieldName.Text)
                    ' Only a new name changes the dependent lists, so only this branch rebuilds
                    ' them; checked metadata fields are kept.
                    WorksetConfigurationFieldChanged(True)
                Else
                    xItem.SubItems.Clear()
                    xItem.Text = txt_FieldName.Text
                End If

                Dim oSelectedCtrl
                ' Column 0 is the name. For each later column whose control is found and has a
                ' supported type, one subitem is appended in column order, so subitem J lines up
                ' with column J, which WorksetConfigurationFieldGet relies on.
                For J As Integer = 1 To lv_DataFields.Columns.Count - 1
                    bExists = False

                    ' Find with True also searches nested containers. The exact name check leaves
                    ' Ctrl set to the matching control for the branch below.
                    For Each Ctrl In Me.Controls.Find(lv_DataFields.Columns(J).Tag, True)
                        If Ctrl.Name = lv_DataFields.Columns(J).Tag Then
                            bExists = True
                            Exit For
                        End If
                    Next

                    If bExists Then
                        'CheckedListBox
                        'TextBox
                        'ComboBox
                        'CheckBox RadioButton
                        'NumericUpDown

                        FieldType = Ctrl.GetType.Name
                        If FieldType = "CheckedListBox" Then
                            Dim FieldCtrl As CheckedListBox = Ctrl
                            For Each Itm In FieldCtrl.CheckedItems
                                ' Checked items are joined with commas; for example, checking "A"
                                ' and "B" gives "A,B". WorksetConfigurationFieldGet splits on the
                                ' same separator.
                                sItemValue = IIf(sItemValue = "", "", sItemValue & ",") & Itm
                            Next
                            xItem.SubItems.Add(sItemValue)

                        ElseIf FieldType = "TextBox" OrElse FieldType = "ComboBox" Then
                            xItem.SubItems.Add(Ctrl.Text)

                        ElseIf FieldType = "CheckBox" OrElse FieldType = "RadioButton" Then
                            ' oSelectedCtrl is an untyped Object, so Checked and Value are reached
                            ' by late binding. Checked is stored as its text form, "True" or
                            ' "False".
                            oSelectedCtrl = Ctrl
                            xItem.SubItems.Add(oSelectedCtrl.checked)

                        ElseIf FieldType = "NumericUpDown" Then
                            oSelectedCtrl = Ctrl
                            xItem.SubItems.Add(oSelectedCtrl.value)

                        Else
                            ' A control type with no branch gets a message naming that type and
                            ' adds no subitem.
                            ShowMsg(ckLocalizations.TelmerenScanDesktopText23 & Ctrl.GetType.Name)
                        End If
                    Else
                        ShowMsg(ckLocalizations.TelmerenScanDesktopText24)
                    End If
                Next
                ' After the row is filled, it is scrolled into view and the columns are resized.
                ' The editors whose names carry "_Field" are then cleared for the next entry.
                xItem.EnsureVisible()
                'Asegurarnos que cada columna se vea bien.
                ThImgOps.ThGdip.UiCommonAutoResizeListViewColumns(lv_DataFields)
                WorksetConfigurationClear("_Field")
            End If
        End If
    End Function

    ''' <summary>
    ''' Collects the names already present, starts a ThBatch for the selected workset, then walks
    ''' each recognition config, its templates and their extraction rules. Each field name not yet
    ''' listed gets a row with default column values. Adding it to globalFieldList means a field
    ''' shared by several templates is added once. List.Contains uses the default, case-sensitive
    ''' string comparer, unlike = under Option Compare Text. Any exception returns False and puts
    ''' the message in errMsg.
    ''' </summary>
    Function WorksetConfigurationFieldsGetFromTemplate(ByVal fieldScope As String, ByVal fieldAccess As String, ByRef errMsg As String) As Boolean
        Try
            Dim globalFieldList As New List(Of String)

            For Each itm In lv_DataFields.Items
                globalFieldList.Add(itm.text)
            Next

            Dim batch As New ThBatch
            batch.BatchStartup(cmbWorkSet.Text, , , )

            For Each recoConfig In batch.oImageRecognitionLibrary
                For Each recoTemplate In recoConfig.TemplateList
                    For Each fieldToExtract In recoTemplate.FieldExtractionRules
                        If Not globalFieldList.Contains(fieldToExtract.FieldName) Then
                            Dim xItem As ListViewItem = lv_DataFields.Items.Add(fieldToExtract.FieldName)

                            For J As Integer = 1 To lv_DataFields.Columns.Count - 1
                                Dim Ctrl As Control

                                For Each Ctrl In Me.Controls.Find(lv_DataFields.Columns(J).Tag, True)
                                    ' Defaults are chosen by the column's Tag: the scope and
                                    ' access passed in, type "Text", action "None", sizes "0", and
                                    ' empty for anything else.
                                    Select Case lv_DataFields.Columns(J).Tag
                                        Case "cmb_FieldScope"
                                            xItem.SubItems.Add(fieldScope)

                                        Case "cmb_FieldAccess"
                                            xItem.SubItems.Add(fieldAccess)

                                        Case "cmb_FieldType"
                                            xItem.SubItems.Add("Text")

                                        Case "cmb_FieldAction"
                                            xItem.SubItems.Add("None")

                                        Case "txt_FieldMinSize"
                                            xItem.SubItems.Add("0")

                                        Case "txt_FieldMaxSize"
                                            xItem.SubItems.Add("0")

                                        Case Else
                                            xItem.SubItems.Add("")
                                    End Select
                                Next
                            Next

                            globalFieldList.Add(fieldToExtract.FieldName)
                        End If
                    Next
                Next
            Next

            Return True
        Catch ex As Exception
            ' Any exception yields False with its message in errMsg.
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses WorksetConfigurationFieldAdd. It clears the editors, then, only when exactly one
    ''' row is selected, writes the row's name and each subitem J into the control named by column
    ''' J's Tag, converting by control type. Errors are shown prefixed with the method name.
    ''' </summary>
    Function WorksetConfigurationFieldGet()
        Try
            WorksetConfigurationClear("_Field")
            If lv_DataFields.SelectedItems.Count = 1 Then
                Dim Ctrl As Control
                Dim xItem As ListViewItem
                Dim oSelectedCtrl
                xItem = lv_DataFields.SelectedItems(0)
                txt_FieldName.Text = xItem.Text
                'CheckedListBox
                'TextBox
                'ComboBox
                'CheckBox RadioButton
                'NumericUpDown
                For J As Integer = 1 To lv_DataFields.Columns.Count - 1
                    For Each Ctrl In Me.Controls.Find(lv_DataFields.Columns(J).Tag, True)
                        If Ctrl.Name = lv_DataFields.Columns(J).Tag Then
                            Select Case Ctrl.GetType.Name
                                Case "CheckedListBox"
                                    oSelectedCtrl = Ctrl
                                    ' The comma list written on add is split, and each non-empty
                                    ' entry is checked by its position in the control's items.
                                    For Each Itm In Split(xItem.SubItems(J).Text, ",")
                                        If Itm <> "" Then
                                            oSelectedCtrl.SetItemChecked(oSelectedCtrl.Items.IndexOf(Itm), True)
                                        End If
                                    Next

                                Case "TextBox"
                                    Ctrl.Text = xItem.SubItems(J).Text

                                Case "ComboBox"
                                    oSelectedCtrl = Ctrl
                                    ' Clearing the selection first means the shown text comes from
                                    ' the stored value rather than from an earlier selection.
                                    oSelectedCtrl.SelectedIndex = -1
                                    oSelectedCtrl.Text = xItem.SubItems(J).Text
                                    oSelectedCtrl.Refresh()

                                Case "CheckBox", "RadioButton"
                                    oSelectedCtrl = Ctrl
                                    ' The stored "True" or "False" text is converted to Boolean by
                                    ' late binding.
                                    oSelectedCtrl.checked = xItem.SubItems(J).Text

                                Case "NumericUpDown"
                                    oSelectedCtrl = Ctrl
                                    ' A blank stored value loads as 0 rather than being converted.
                                    If xItem.SubItems(J).Text = "" Then
                                        oSelectedCtrl.value = 0
                                    Else
                                        oSelectedCtrl.value = xItem.SubItems(J).Text
                                    End If
                            End Select
                            Exit For
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ShowMsg("WorksetConfigurationFieldGet: " & ex.Message)
        End Try
    End Function

    Function WorksetConfigurationFieldDelete()
        Dim xItem As ListViewItem

        ' Asks for confirmation with the field name, then removes the first row whose name matches
        ' (case-insensitive) and clears the editors.
        If ShowMsg(ckLocalizations.TelmerenScanDesktopText25 & " " & txt_FieldName.Text & "?", MessageBoxButtons.YesNo) = vbYes Then
            For Each xItem In lv_DataFields.Items
                If xItem.Text = txt_FieldName.Text Then
                    xItem.Remove()
                    WorksetConfigurationClear("_Field")
                    Exit For
                End If
            Next
        End If
        ' Runs whether or not the user confirmed, so the dependent lists are rebuilt on every
        ' call.
        WorksetConfigurationFieldChanged(True)
    End Function


    ''' <summary>
    ''' Rebuilds every list that offers field names from the rows, in row order. With KeepChecked,
    ''' the previously checked metadata names are remembered and re-checked if still present; with
    ''' False, every name comes back unchecked. For example, a row "Invoice" adds "[Invoice]" to the
    ''' frame label, input name and path, and reorder lists, and "Invoice" to the owner, IDU and QA
    ''' filter lists.
    ''' </summary>
    Function WorksetConfigurationFieldChanged(KeepChecked As Boolean)
        Dim xItem
        Dim aList As List(Of String) = New List(Of String)
        Dim fullItem
        Dim aFound As Boolean
        If KeepChecked Then
            For Each fullItem In clb_SaveAsPDF_MetaDataFields.CheckedItems
                aList.Add(CStr(fullItem))
            Next
        End If

        cmbFrameLabelName.Items.Clear()
        cmbInputFieldName.Items.Clear()
        cmbInputFieldPath.Items.Clear()
        cmbThubanInputFieldIDU.Items.Clear()
        cmbInputFieldOwner.Items.Clear()
        cmbExportReorderDocCriteria.Items.Clear()
        cmbExportReorderPageCriteria.Items.Clear()
        clb_SaveAsPDF_MetaDataFields.Items.Clear()
        cmbValidateQAShowFieldNameFilter.Items.Clear()
        For Each xItem In lv_DataFields.Items
            aFound = False
            For Each fullItem In aList
                ' The late-bound comparison still follows Option Compare Text, so a case
                ' difference does not lose a checked mark.
                If fullItem = xItem.text Then
                    aFound = True
                End If
            Next
            clb_SaveAsPDF_MetaDataFields.Items.Add(xItem.text, aFound)
            cmbFrameLabelName.Items.Add("[" & xItem.Text & "]")
            cmbInputFieldName.Items.Add("[" & xItem.Text & "]")
            cmbInputFieldPath.Items.Add("[" & xItem.Text & "]")
            cmbExportReorderDocCriteria.Items.Add("[" & xItem.Text & "]")
            cmbExportReorderPageCriteria.Items.Add("[" & xItem.Text & "]")

            cmbThubanInputFieldIDU.Items.Add(xItem.Text)
            cmbInputFieldOwner.Items.Add(xItem.text)

            cmbValidateQAShowFieldNameFilter.Items.Add(xItem.Text)
        Next
    End Function

    Function WorksetConfigurationRecognitionShow()
        ' Opens the workset's recognition window on its template folder, RootPath plus
        ' ImageTemplates\ and the workset name, and passes the field list from the current batch's
        ' release instructions.
        Dim recoWindow As Object = ThImgOps.ThGdip.GetFormRecognition(cmbWorkSet.Text)
        recoWindow.ShowForm(RootPath & "ImageTemplates\" & cmbWorkSet.Text & "\", oThThumbs.oThBatch.oThBatchReleaseInstructions.FieldsList)
    End Function

    ''' <summary>
    ''' Clears the config list and loads the recognition configs from the workset's template folder,
    ''' showing the error and returning False if loading fails. Each config becomes a row with its
    ''' template count, order, recognition time and enabled flag. Disabled configs are drawn in
    ''' gray.
    ''' </summary>
    Function WorksetConfigurationRecognitionGet()
        Try
            'Cargar configuraciones de extraccion de datos.
            Dim sRecoErrMsg As String = ""
            Dim sTemplatesPath As String = RootPath & "ImageTemplates\" & cmbWorkSet.Text & "\"
            Dim oRecoConfigList As List(Of ThImgRecognitionConfig)
            lvConfigureDataExtraction.Items.Clear()

            If ThImgOps.ThGdip.RecoLoadLibraryFromPath(sTemplatesPath, oRecoConfigList, sRecoErrMsg) = False Then
                'Error on loading recognition config list.
                ShowMsg(sRecoErrMsg)
                Return False
            End If

            Dim oAllExtractors As Dictionary(Of String, String)
            Dim oDummyRecoConfig As New ThImgRecognitionConfig()
            ' An empty config is used only to gather every OCR extractor under the folder into a
            ' dictionary.
            oDummyRecoConfig.AllConfigsOcrExtractionsGet(sTemplatesPath, oAllExtractors, sRecoErrMsg)

            ' Returns False without a message when no config list was produced.
            If oRecoConfigList Is Nothing Then
                'No recognition config has been detected.
                Return False
            Else
                For Each oRecoConfig In oRecoConfigList
                    With lvConfigureDataExtraction.Items.Add(oRecoConfig.ConfigName)
                        .SubItems.Add(oRecoConfig.TemplateList.Count)
                        .SubItems.Add(oRecoConfig.ConfigOrder)
                        .SubItems.Add(oRecoConfig.RecognitionTime)
                        .SubItems.Add(oRecoConfig.ConfigEnabled)

                        If oRecoConfig.ConfigEnabled = False Then
                            .ForeColor = Color.DimGray
                        End If

                        Dim sFieldList As String = ""
                        If oAllExtractors.Count > 0 Then
                            For Each extractorData As KeyValuePair(Of String, String) In oAllExtractors
                                ' Each extractor value holds a config name and a description
                                ' separated by the first "|". For example, Key "Total" with Value
                                ' "Invoices|Zone1" gives the name "Invoices" and the text "Total /
                                ' Zone1". InStr is 1-based, so subtracting 1 gives the prefix
                                ' length.
                                Dim sExtractorName As String = extractorData.Value.Substring(0, InStr(extractorData.Value, "|", CompareMethod.Text) - 1)
                                Dim sExtractorText As String = extractorData.Key & " / " & extractorData.Value.Substring(InStr(extractorData.Value, "|", CompareMethod.Text))

                                If .Text = sExtractorName Then
                                    sFieldList = sFieldList & " " & sExtractorText
                                End If
                            Next
                        End If

                        ' The extractor column is added only when at least one extractor matches,
                        ' so rows without extractors have one subitem fewer.
                        If sFieldList <> "" Then
                            .SubItems.Add(sFieldList)
                        End If
                    End With
                Next

                'Asegurarnos que cada columna se vea bien.
                ThImgOps.ThGdip.UiCommonAutoResizeListViewColumns(lvConfigureDataExtraction)
                Return True
            End If
        Catch ex As Exception
            ' Any exception is logged through TrackEx and the method returns False.
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function
End Class
