' Clears, saves and snapshots the workset settings held in the form's controls.
' WorksetConfigurationSave walks each tab page of TabConfigWorksetConfig and hands each control,
' and the children of plain Panels, to WorksetConfigurationSaveObj, which writes one XML element
' per supported control type into a staging file that MoveFileWithRetry then copies over the
' workset XML. BuildSettingsDictionary and CollectControlValues instead read every named control
' in the whole form into a name-to-text map, which WorksetConfigurationGetReleaseInstructions
' passes to ckWorksetConfig with the field list from lv_DataFields. Option Compare Text makes the
' string comparisons and Select Case matches below case-insensitive.
Option Compare Text

Imports DraviVo.ThImgOps
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports DraviVo
Imports Functions

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Resets one control to its empty state, or does nothing when filterByName is non-empty and is
    ''' not a case-insensitive substring of the control's name; for example, filter "ocr" still
    ''' clears "txtOcrLang". Control types not listed are left untouched.
    ''' </summary>
    Public Function WorksetConfigurationClearObj(ByVal oObjetoData As Object, filterByName As String)
        Try
            If oObjetoData Is Nothing Then Exit Function

            If filterByName <> "" Then
                If Not InStr(oObjetoData.name, filterByName, vbTextCompare) > 0 Then Exit Function
            End If
            Select Case oObjetoData.GetType.Name
                ' Option Compare Text makes this label match the type name "CheckedListBox"
                ' despite its different casing.
                Case "CheckedListbox"
                    For zi = 0 To oObjetoData.items.count - 1
                        oObjetoData.SetItemChecked(zi, False)
                    Next
                Case "TextBox"
                    oObjetoData.text = ""
                Case "RichTextBox"
                    oObjetoData.text = ""
                Case "ComboBox"
                    Dim objComboBox As ComboBox = oObjetoData
                    ' A DropDownList combo cannot take free text, so it is emptied by deselecting;
                    ' editable combos are emptied through Text instead.
                    If objComboBox.DropDownStyle = ComboBoxStyle.DropDownList Then
                        objComboBox.SelectedIndex = -1
                        objComboBox.Refresh()
                    Else
                        objComboBox.Text = ""
                    End If
                Case "CheckBox"
                    oObjetoData.checked = False
                Case "RadioButton"
                    oObjetoData.checked = False
                Case "NumericUpDown"
                    Try
                        If Not oObjetoData.tag Is Nothing Then
                            ' The Tag holds the default value; Tag "10" gives 10, while
                            ' non-numeric text gives 0 through Val. A value outside
                            ' Minimum..Maximum throws, and only that control's reset is logged and
                            ' skipped.
                            oObjetoData.value = Val(oObjetoData.tag)
                        End If
                    Catch ex As Exception
                        TrackLog($"WorksetConfigurationClearObj: setting object: {oObjetoData.name} Err: {ex.Message}", 1)
                    End Try
                Case "ListView"
                    oObjetoData.Items.Clear()
            End Select
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function


    ''' <summary>
    ''' Returns True only after the XML has reached the target file. Any failure restores the change
    ''' log and returns False after showing a message.
    ''' </summary>
    Public Function WorksetConfigurationSave(Optional ByVal versionComment As String = "") As Boolean
        Dim previousVersion = txtWorkstepVersion.Text
        Dim previousChangeLog = rtWorkstepChangeLog.Text
        Dim targetPath As String = $"{oThThumbs.WorkingPath}{cmbWorkSet.Text}.xml"
        Dim stagePath As String = targetPath & ".tmp"
        Dim stagingCommitted As Boolean = False
        Try
            ' Each save stamps a new GUID as the workstep version; it is written into the XML
            ' along with the other TextBoxes.
            txtWorkstepVersion.Text = Guid.NewGuid.ToString
            If versionComment <> "" Then
                ' The new entry is prepended, so the change log reads newest first.
                rtWorkstepChangeLog.Text = "Date: " & Today & vbCrLf &
                                           $"User: {oUserCredentials.UserName}" & vbCrLf &
                                           $"Comment: {versionComment}" & vbCrLf & vbCrLf & vbCrLf &
                                           rtWorkstepChangeLog.Text
            End If
            Dim xmlSettings As New Xml.XmlWriterSettings
            ' Writing to the ".tmp" sibling first means a failure partway through leaves the
            ' existing workset XML intact.
            Using w As Xml.XmlWriter = Xml.XmlWriter.Create(stagePath, xmlSettings)
                Dim clearTabs As String = ""
                w.WriteStartDocument()
                w.WriteStartElement("TelmerenCaptureStation")
                For x As Integer = 0 To TabConfigWorksetConfig.TabPages.Count - 1
                    Dim TabSel As TabPage = TabConfigWorksetConfig.TabPages(x)
                    If TabSel IsNot Nothing Then
                        w.WriteStartElement(TabSel.Name)
                        For Each c As Control In TabSel.Controls
                            Dim recContainer As Boolean
                            ' Only an exact Panel type is descended into, and only one level deep.
                            ' Other containers go straight to WorksetConfigurationSaveObj, which
                            ' writes nothing for types it does not handle.
                            If c.GetType.FullName = "System.Windows.Forms.Panel" Then
                                recContainer = True
                            Else
                                recContainer = False
                            End If
                            If Not recContainer Then
                                ' WorksetConfigurationSaveObj returns False when it caught an
                                ' exception, so a single unwritable control aborts the whole save.
                                If Not WorksetConfigurationSaveObj(w, c, clearTabs) Then
                                    Throw New InvalidOperationException($"Control '{c.Name}' could not be written.")
                                End If
                            Else
                                For Each oItemObjeto As Object In c.Controls
                                    If Not WorksetConfigurationSaveObj(w, oItemObjeto, clearTabs) Then
                                        Throw New InvalidOperationException($"Control '{oItemObjeto.Name}' could not be written.")
                                    End If
                                Next
                            End If
                        Next
                        w.WriteEndElement()
                    End If
                Next
                w.WriteEndElement()
                w.WriteEndDocument()
                w.Flush()
            End Using
            ' Set only after the writer is closed, so a failed move keeps the finished staging
            ' file instead of deleting it.
            stagingCommitted = True
            MoveFileWithRetry(stagePath, targetPath)
            Return True

        Catch ex As Exception

            ' The earlier version is restored only when there was one; if it was empty, the new
            ' GUID remains in the box.
            If previousVersion <> "" Then txtWorkstepVersion.Text = previousVersion
            rtWorkstepChangeLog.Text = previousChangeLog
            If Not stagingCommitted Then
                Try
                    If IO.File.Exists(stagePath) Then IO.File.Delete(stagePath)
                Catch
                    ' Best-effort cleanup: a leftover .tmp is overwritten by the next save.
                End Try
            End If
            ShowMsg($"WorksetConfigurationSave: {ex.Message}", MessageBoxButtons.OK, "Captika Software", 1)
        End Try
    End Function

    ' Attempts a few Overwrite-true moves so a transient handle on the
    ' target (transient OneDrive/Defender/indexer locks) doesn't surface
    ' straight away as a save failure.
    '
    Private Sub MoveFileWithRetry(stagePath As String, targetPath As String)
        ' Makes up to three tries. Only IOException is retried, after sleeps of 150, 300 and 450
        ' ms; any other exception propagates at once.
        Dim lastError As System.Exception = Nothing
        Dim attempt As Integer = 1
        Do While attempt <= 3
            Try
                ' net48 has no File.Move with overwrite: the copy replaces an existing target, then the stage goes.
                IO.File.Copy(stagePath, targetPath, True) : IO.File.Delete(stagePath)
                Exit Sub
            Catch ex As IO.IOException
                ' If the target is held open, the new content stays in stagePath;
                ' the caller skips its cleanup because staging was committed.
                lastError = ex
                Threading.Thread.Sleep(150 * attempt)
            End Try
            attempt += 1
        Loop
        ' The inner exception is the last IOException seen, and the message tells the user where
        ' the new content was left.
        Throw New IO.IOException($"No se pudo reemplazar '{targetPath}' después de 3 intentos: hay un handle abierto sobre el " &
                                 $"archivo. El contenido nuevo quedó guardado en '{stagePath}'.", lastError)
    End Sub

    ''' <summary>
    ''' Writes at most one element per control, named after the control. Controls whose name
    ''' contains "_Field" are skipped. Returns True on success and False, after logging, when
    ''' anything throws; errMsg is not set.
    ''' </summary>
    Public Function WorksetConfigurationSaveObj(oXMLWriter As Xml.XmlWriter, ByVal oObjetoData As Object, ByRef errMsg As String) As Boolean
        Dim oObject As Object
        Try
            Dim wr = oXMLWriter
            If oObjetoData IsNot Nothing AndAlso
                InStr(oObjetoData.Name, "_Field", CompareMethod.Text) = 0 Then
                Select Case oObjetoData.GetType.Name
                    Case "CheckedListBox"
                        oObject = oObjetoData
                        Dim ItemsSel As String = ""
                        ' Checked items are joined with "|"; for example, items "A" and "C"
                        ' checked give "A|C". When nothing is checked, no element is written at
                        ' all.
                        For Each oitem In oObject.CheckedItems
                            ItemsSel = ItemsSel & IIf(ItemsSel = "", "", "|") & oitem
                        Next
                        If ItemsSel > "" Then
                            wr.WriteStartElement(oObjetoData.Name)
                            wr.WriteValue(ItemsSel)
                            wr.WriteEndElement()
                        End If
                    Case "TextBox"
                        Dim objTextBox As TextBox = oObjetoData
                        Dim tbText As String = objTextBox.Text
                        wr.WriteStartElement(objTextBox.Name)

                        If IsSecretTextBox(objTextBox) Then
                            Dim cachedValue As String = Nothing
                            ' An empty secret box whose name has an entry in mWorksetUnreadSecrets
                            ' writes that entry, so an empty box does not overwrite the stored
                            ' secret.
                            If mWorksetUnreadSecrets.TryGetValue(objTextBox.Name, cachedValue) AndAlso tbText.Length = 0 Then
                                wr.WriteValue(cachedValue)
                            ElseIf Functions.Security.Secrets.IsProtected(tbText) Then
                                ' Value is already protected; it is saved as is.
                                wr.WriteValue(tbText)
                            Else
                                ' The purpose string includes the control name, so each secret
                                ' field is protected under its own label.
                                wr.WriteValue(Functions.Security.Secrets.Protect(tbText, $"Workset.{objTextBox.Name}"))
                            End If
                        Else
                            wr.WriteValue(tbText)
                        End If

                        wr.WriteEndElement()
                    Case "ComboBox", "NumericUpDown", "RichTextBox"
                        wr.WriteStartElement(oObjetoData.Name)
                        wr.WriteString(oObjetoData.text)
                        wr.WriteEndElement()
                    Case "CheckBox", "RadioButton"
                        oObject = oObjetoData
                        wr.WriteStartElement(oObjetoData.Name)
                        ' The Boolean is written through late binding as "True" or "False".
                        wr.WriteString(oObject.checked)
                        wr.WriteEndElement()
                    Case "ListView"                        'lvInputScanCapabilityList
                        oObject = oObjetoData
                        If oObject.name = "lv_DataFields" Then
                            ' Each row becomes an element named by its first-column text, with one
                            ' attribute per column. The attribute name comes from the column's Tag
                            ' and the value from the subitem at that column's index.
                            For Each oitem In lv_DataFields.items
                                wr.WriteStartElement(oitem.text)
                                For Each ofld In lv_DataFields.Columns
                                    wr.WriteStartAttribute(ofld.tag)

                                    wr.WriteString(oitem.SubItems(ofld.Index).Text)
                                    wr.WriteEndAttribute()
                                Next
                                wr.WriteEndElement()
                            Next
                        ElseIf oObject.name = "lvInputScanCapabilityList" Then
                            Dim LV As ListView = oObject
                            Dim dataConfig As String = ""
                            ' SubItems includes the item's own first column. Rows are joined with
                            ' "|" and cells with ";"; for example, rows (x, y) and (z, w) trace to
                            ' "x", "x;y", "x;y|", "x;y|z" and then "x;y|z;w".
                            For Each oitem In oObject.items
                                dataConfig = dataConfig & IIf(dataConfig <> "", "|", "")
                                For Each osbitem In oitem.subitems
                                    If dataConfig = "" Then
                                        dataConfig = osbitem.text
                                    Else
                                        ' When the text ends in the "|" just added for a new row,
                                        ' no ";" is inserted before that row's first cell.
                                        dataConfig = dataConfig & IIf(Mid(dataConfig, Len(dataConfig), 1) <> "|", ";", "") & osbitem.text
                                    End If

                                Next
                            Next
                            wr.WriteStartElement(oObjetoData.Name)
                            wr.WriteString(dataConfig)
                            wr.WriteEndElement()
                        End If
                    Case "Button"
                        If oObjetoData.Name.StartsWith("color") Then
                            wr.WriteStartElement(oObjetoData.Name)
                            ' Only buttons whose names start with "color" are stored, as their
                            ' back colour's ARGB integer in text form.
                            wr.WriteValue(oObjetoData.BackColor.ToArgb.ToString)
                            wr.WriteEndElement()
                        End If
                End Select
            End If
            wr = Nothing
            Return True

        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    Private Function BuildSettingsDictionary() As Dictionary(Of String, String)
        ' Keys ignore case, and a later control with the same name overwrites an earlier one.
        Dim snapshot As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        CollectControlValues(Me, snapshot)
        ' Set after collection, so it overrides whatever the control of that name held; invariant
        ' culture keeps the decimal point independent of the user's locale.
        snapshot("txt_DeleteBlankPagesCriteria") = oThThumbs.dDeleteBlankPagesBytesPerPixel.ToString(Globalization.CultureInfo.InvariantCulture)
        Return snapshot
    End Function

    ''' <summary>
    ''' Walks the control tree depth first. A control without a name contributes no value, but its
    ''' children are still visited.
    ''' </summary>
    Private Sub CollectControlValues(container As Control, snapshot As Dictionary(Of String, String))
        For Each ctl As Control In container.Controls
            If ctl.Name <> "" Then

                '--------------------------------------------------
                '            VALOR CONFIGURADO
                '--------------------------------------------------
                Select Case True
                    Case TypeOf ctl Is CheckBox
                        snapshot(ctl.Name) = CType(ctl, CheckBox).Checked.ToString
                    Case TypeOf ctl Is RadioButton
                        snapshot(ctl.Name) = CType(ctl, RadioButton).Checked.ToString
                    Case TypeOf ctl Is NumericUpDown
                        ' Invariant formatting gives "1.5" rather than "1,5" on comma-decimal
                        ' systems.
                        snapshot(ctl.Name) = CType(ctl, NumericUpDown).Value.ToString(Globalization.CultureInfo.InvariantCulture)
                    Case TypeOf ctl Is CheckedListBox
                        Dim selected As New List(Of String)
                        For Each item In CType(ctl, CheckedListBox).CheckedItems
                            selected.Add(Convert.ToString(item))
                        Next
                        ' Uses the same "|" joining as the XML save, and gives an empty string
                        ' when nothing is checked.
                        snapshot(ctl.Name) = String.Join("|", selected)
                    Case TypeOf ctl Is ComboBox
                        snapshot(ctl.Name) = CType(ctl, ComboBox).Text
                    Case TypeOf ctl Is RichTextBox
                        snapshot(ctl.Name) = CType(ctl, RichTextBox).Text
                    Case TypeOf ctl Is TextBox
                        snapshot(ctl.Name) = CType(ctl, TextBox).Text
                End Select
            End If

            '--------------------------------------------------
            '               CONTINUAR CON CONTROLES HIJOS
            '--------------------------------------------------
            If ctl.HasChildren Then
                CollectControlValues(ctl, snapshot)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates ckWorksetConfig object to be joined to workstep instructions(ThUserCredentials).
    ''' </summary>
    Public Function WorksetConfigurationGetReleaseInstructions() As ckWorksetConfig
        ' Every failure path logs and returns Nothing, so callers must check for Nothing rather
        ' than catch.
        Try
            Dim errMsg As String = ""
            Dim listOfWorksetFields As New List(Of ThField)

            ' The field list is taken from lv_DataFields before any settings are read, and a
            ' failure there stops the build.
            If Not ThGdip.DralanexGetFieldsListFromListview(lv_DataFields, listOfWorksetFields, errMsg) Then
                ckConfig.TrackLog("CAPTIKA", "WorksetConfig", 1, 1, $"FieldCollectionFailed: {errMsg}")
                Return Nothing
            End If

            Dim NewWorkSetConfig As New ckWorksetConfig
            NewWorkSetConfig.FieldsList = listOfWorksetFields
            ' Settings and secret values are collected from the form's controls.
            If Not NewWorkSetConfig.GetInstructions(BuildSettingsDictionary(), Nothing, errMsg) Then
                ckConfig.TrackLog("CAPTIKA", "WorksetConfig", 1, 1, $"WorksetConfigurationGetReleaseInstructions: {errMsg}")
                Return Nothing
            End If
            Return NewWorkSetConfig
        Catch ex As Exception
            ckConfig.TrackLog("CAPTIKA", "WorksetConfig", 1, 1, $"Ex: {ex.Message}")
            Return Nothing
        End Try
    End Function

End Class
