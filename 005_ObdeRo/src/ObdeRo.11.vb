' Loads a saved workset's XML file back into the desktop configuration form and then runs the
' optional workset script against the form. Elements that carry attributes become rows of the
' data-field list view. Elements without attributes are matched by name to form controls, and
' their text content fills those controls. Encrypted control values that fail to decrypt are kept
' in mWorksetUnreadSecrets and their controls are tinted MistyRose. The next load clears that tint
' first. With Option Compare Text, every string "=", Select Case and InStr in this file compares
' case-insensitively.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports DraviVo.ThImgOps

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

#Region "FORMS/Desktop Workset Configuration Get"

    ''' <summary>
    ''' Returns True only when loading finishes and the script either is switched off or succeeds.
    ''' An exception is shown in a message box and the function then ends without a Return, so it
    ''' yields False. The file path comes from cmbWorkSet.Text, not from the WorkSet argument.
    ''' </summary>
    Public Function WorksetConfigurationGet(WorkSet As String, Optional errMsg As String = "") As Boolean

        Try

            'Fields that could not be decrypted
            For Each k In mWorksetUnreadSecrets.Keys
                ' The True argument makes Find also search controls nested inside containers, so
                ' controls on tab pages are reached as well.
                Dim controls = Me.Controls.Find(k, True)
                For Each c As Control In controls
                    ' Only controls still tinted by an earlier failed decryption go back to the
                    ' normal window colour, so other custom back colours are left alone.
                    If c.BackColor = Color.MistyRose Then
                        c.BackColor = SystemColors.Window
                    End If

                Next
            Next

            WorksetConfigurationClear("")

            ' The name is appended to WorkingPath with no separator added, so WorkingPath must
            ' already end with one. For example "...\Data\" plus "Invoices" gives
            ' "...\Data\Invoices.xml".
            Dim oWorksetXmlFile As String = oThThumbs.WorkingPath & cmbWorkSet.Text & ".xml"

            Dim wText As String

            ' When the file is missing, parsing is skipped but recognition, schedule, thread and
            ' script steps below still run, so the function can still return True.
            If File.Exists(oWorksetXmlFile) Then
                ' The whole file is read into memory first, so the file handle is closed before
                ' parsing starts.
                wText = File.ReadAllText(oWorksetXmlFile)
                Using reader As New XmlTextReader(New StringReader(wText))
                    ' With no resolver, DTDs or entities that point outside the text are not
                    ' fetched while parsing.
                    reader.XmlResolver = Nothing

                    Dim oControlItem As Control
                    Dim oObjComp
                    Dim oNewListViewItem As ListViewItem


                    ' The bottom Read advances one node per pass. Control branches call Read
                    ' themselves to step onto an element's text node, and Continue While then
                    ' skips the bottom Read.
                    While (Not reader.EOF)

                        ' Get the node type and element name
                        Select Case reader.NodeType
                            ' End elements also enter this branch. They never report attributes,
                            ' so they take the control path below.
                            Case XmlNodeType.Element, XmlNodeType.EndElement
                                ' The root element is skipped whether it opens or closes. Under
                                ' Option Compare Text a root named in different case is skipped
                                ' too.
                                If Not reader.Name = "TelmerenCaptureStation" Then

                                    ' The presence of attributes decides the element's kind: with
                                    ' attributes it is a data-field definition, without attributes
                                    ' it is named after a form control.
                                    If reader.HasAttributes Then

                                        'Workset Page ------------------------------------------------------------------------------
                                        oNewListViewItem = lv_DataFields.Items.Add(reader.Name)
                                        Dim xSubResult As String = ""
                                        ' Each column's Tag holds the attribute name to read,
                                        ' starting at column 1 because column 0 is the row text.
                                        For xSub = 1 To lv_DataFields.Columns.Count - 1

                                            ' Reset per column so a missing attribute yields an
                                            ' empty subitem rather than the previous column's
                                            ' value.
                                            xSubResult = ""
                                            Dim xSubItem As ColumnHeader = lv_DataFields.Columns(xSub)

                                            Dim SubItemResult

                                            'colunas/campo
                                            SubItemResult = reader.GetAttribute(xSubItem.Tag)

                                            'existe campo no xml
                                            If Not SubItemResult Is Nothing Then

                                                Select Case lv_DataFields.Columns(xSub).Tag

                                                    ' Stored values may be in either Spanish or English,
                                                    ' and the loop picks whichever spelling the combo
                                                    ' box currently offers. For example, a stored
                                                    ' "Integer" with a Spanish combo yields "Entero", so
                                                    ' the cell matches an item the user can choose.
                                                    Case "cmb_FieldType"

                                                        Select Case reader.GetAttribute(xSubItem.Tag)
                                                            Case "Entero", "Integer"

                                                                For Each item In cmb_FieldType.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Entero" OrElse sItem = "Integer" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            Case "Decimal"

                                                                For Each item In cmb_FieldType.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Decimal" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            Case "Date"

                                                                For Each item In cmb_FieldType.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Date" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            Case "Text", "Texto"
                                                                For Each item In cmb_FieldType.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Text" OrElse sItem = "Texto" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            ' These two values are language-neutral, so the item
                                                            ' must equal the stored text. Text comparison makes
                                                            ' "listsuggest" still match "ListSuggest".
                                                            Case "ListSuggest", "ListSuggestStrict"
                                                                For Each item In cmb_FieldType.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = reader.GetAttribute(xSubItem.Tag) Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            ' An unrecognised stored type falls back to the
                                                            ' default text type in the combo's language, and no
                                                            ' log entry is written for it.
                                                            Case Else
                                                                If cmb_FieldType.Items.Contains("Texto") Then
                                                                    'default
                                                                    xSubResult = "Texto"
                                                                Else
                                                                    'default
                                                                    xSubResult = "Text"
                                                                End If
                                                        End Select

                                                        ' Reached when a recognised value has no matching
                                                        ' item in the combo box. The cell then gets the
                                                        ' English default and the stored value is logged for
                                                        ' diagnosis.
                                                        If String.IsNullOrWhiteSpace(xSubResult) Then
                                                            xSubResult = "Text"
                                                            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", 5, 5, "WorksetConfigGet.Undefined FieldType: " & reader.GetAttribute(xSubItem.Tag))
                                                        End If

                                                    ' Same two-language mapping as the field type, using
                                                    ' access levels and defaulting to write access.
                                                    Case "cmb_FieldAccess"


                                                        Select Case reader.GetAttribute(xSubItem.Tag)
                                                            Case "Escritura", "Write"
                                                                For Each item In cmb_FieldAccess.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Escritura" OrElse sItem = "Write" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Case "Lectura", "Read"
                                                                For Each item In cmb_FieldAccess.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Lectura" OrElse sItem = "Read" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Case "Sin Acceso", "No Access"
                                                                For Each item In cmb_FieldAccess.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Sin Acceso" OrElse sItem = "No Access" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Case "Obligatorio", "Mandatory"
                                                                For Each item In cmb_FieldAccess.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Obligatorio" OrElse sItem = "Mandatory" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Case Else
                                                                If cmb_FieldAccess.Items.Contains("Escritura") Then
                                                                    'default
                                                                    xSubResult = "Escritura"
                                                                Else
                                                                    'default
                                                                    xSubResult = "Write"
                                                                End If
                                                        End Select

                                                        ' Here a recognised access value had no matching
                                                        ' combo item, so the English default is used and the
                                                        ' stored value is logged.
                                                        If String.IsNullOrWhiteSpace(xSubResult) Then
                                                            xSubResult = "Write"
                                                            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", 5, 5, "WorksetConfigGet.Undefined FieldAccess: " & reader.GetAttribute(xSubItem.Tag))
                                                        End If


                                                    ' Action texts are matched as whole strings,
                                                    ' including internal spacing, so a stored text
                                                    ' differing by even one space falls to the default
                                                    ' "Ninguna"/"None".
                                                    Case "cmb_FieldAction"

                                                        Select Case reader.GetAttribute(xSubItem.Tag)
                                                            Case "Ninguna", "None"
                                                                For Each item In cmb_FieldAction.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Ninguna" OrElse sItem = "None" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            ' The Spanish text here has two spaces after the
                                                            ' colon, and a stored value must carry the same
                                                            ' spacing to match.
                                                            Case "Al detectar valor:  Cortar y conservar demás campos", "If value detected: Cut and keep other fields"
                                                                'compatibilidade
                                                                For Each item In cmb_FieldAction.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Al detectar valor:  Cortar y conservar demás campos" OrElse sItem = "If value detected: Cut and keep other fields" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            Case "Si cambia valor: Cortar y blanquear demás campos", "If value change: Cut on release batch"
                                                                For Each item In cmb_FieldAction.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Si cambia valor: Cortar y blanquear demás campos" OrElse sItem = "If value change: Cut on release batch" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            Case "Si cambia valor: Cortar y conservar demás campos", "If value change: Cut and keep other fields"
                                                                For Each item In cmb_FieldAction.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Si cambia valor: Cortar y conservar demás campos" OrElse sItem = "If value change: Cut and keep other fields" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Case "Al detectar valor: Cortar y blanquear demás campos", "If value detected: Cut and clear other fields"
                                                                For Each item In cmb_FieldAction.Items
                                                                    Dim sItem = CStr(item)
                                                                    If sItem = "Al detectar valor: Cortar y blanquear demás campos" OrElse sItem = "If value detected: Cut and clear other fields" Then
                                                                        xSubResult = sItem
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            ' Unknown action text picks the no-action item in
                                                            ' the combo's language. Items.Contains uses exact
                                                            ' object equality, not the file's text comparison.
                                                            Case Else
                                                                If cmb_FieldAction.Items.Contains("Ninguna") Then
                                                                    'default
                                                                    xSubResult = "Ninguna"
                                                                Else
                                                                    'default
                                                                    xSubResult = "None"
                                                                End If
                                                        End Select

                                                        ' Recognised action with no matching combo item: the
                                                        ' English default is used and the raw value is
                                                        ' logged.
                                                        If String.IsNullOrWhiteSpace(xSubResult) Then
                                                            xSubResult = "None"
                                                            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", 5, 5, "WorksetConfigGet.Undefined FieldAction: " & reader.GetAttribute(xSubItem.Tag))
                                                        End If
                                                    Case Else
                                                        ' Columns without special mapping copy the attribute
                                                        ' text unchanged.
                                                        xSubResult = reader.GetAttribute(xSubItem.Tag)

                                                End Select

                                            End If


                                            ' A subitem is added for every column, even an empty
                                            ' one, so subitem indexes stay aligned with column
                                            ' indexes.
                                            oNewListViewItem.SubItems.Add(xSubResult)

                                        Next

                                        ' Called once after each data-field row is complete.
                                        WorksetConfigurationFieldChanged(True)


                                    Else

                                        'Compontentes Windows ------------------------------------------------------------------------------------
                                        Dim windowsControls = Me.Controls.Find(reader.Name, True)

                                        ' Find can return several controls, matching names without
                                        ' regard to case. Only the one whose name equals the
                                        ' element name is used, and the Exit For at the end stops
                                        ' after the first such control.
                                        For Each oControlItem In windowsControls

                                            If oControlItem.Name = reader.Name Then

                                                ' Dispatch uses the exact runtime class name, so a
                                                ' control of a derived class whose name is not
                                                ' listed reaches no branch.
                                                Select Case oControlItem.GetType.Name
                                                    Case "CheckedListBox"
                                                        ' Steps onto the element's text child. An empty
                                                        ' value means the reader now sits on some other
                                                        ' node, and Continue While sends that node through
                                                        ' the loop without the bottom Read.
                                                        reader.Read()

                                                        If reader.Value = "" Then
                                                            Continue While
                                                        End If

                                                        ' Checked items are stored pipe-separated. For
                                                        ' example "A|B||C" splits into "A", "B", "" and "C",
                                                        ' and the empty entry is skipped.
                                                        Dim oValuesItems As String() = Split(reader.Value, "|")

                                                        oObjComp = oControlItem
                                                        For Each compItem As String In oValuesItems
                                                            If Not compItem = "" Then

                                                                Try

                                                                    ' IndexOf gives -1 for an item the list no longer
                                                                    ' contains, and SetItemChecked(-1) then throws. The
                                                                    ' empty Catch therefore ignores unknown items and
                                                                    ' keeps checking the rest.
                                                                    oObjComp.SetItemChecked(oObjComp.Items.IndexOf(compItem), True)

                                                                Catch ex As Exception
                                                                End Try

                                                            End If
                                                        Next
                                                        Exit For

                                                    Case "TextBox", "ComboBox", "NumericUpDown", "RichTextBox"
                                                        reader.Read()
                                                        If reader.Value = "" Then Continue While

                                                        Dim wValue As String

                                                        ' TryDecrypt writes the decrypted text into wValue
                                                        ' on success. The origin and the "Workset.<name>"
                                                        ' label are passed along with the stored text.
                                                        If Not Functions.Security.Secrets.TryDecrypt(reader.Value, Functions.Security.SecretOrigin.WorksetEcb, wValue, $"Workset.{oControlItem.Name}") Then


                                                            ' The undecryptable stored text is kept under the
                                                            ' control's name, and that name is also the key the
                                                            ' cleanup loop at the top of the function searches
                                                            ' for on the next load.
                                                            mWorksetUnreadSecrets(oControlItem.Name) = reader.Value

                                                            wValue = ""
                                                            ' The tint marks the field as needing re-entry. It
                                                            ' stays until the next load resets it.
                                                            oControlItem.BackColor = Color.MistyRose

                                                            TrackLog($"WorksetConfigurationGet: campo '{oControlItem.Name}' del workset '{cmbWorkSet.Text}' no se puede descifrar en esta máquina; se muestra vacío para poder reingresarlo y se preserva el valor original.", 1)

                                                        End If

                                                        ' Controls tagged "Decimal" have their text passed
                                                        ' through DecimalForceConversion before display. The
                                                        ' Tag comparison uses text comparison, so "decimal"
                                                        ' also matches.
                                                        If oControlItem.Tag = "Decimal" Then
                                                            oControlItem.Text = Functions.ckConfig.DecimalForceConversion(wValue)
                                                        Else
                                                            oControlItem.Text = wValue
                                                        End If
                                                        Exit For

                                                    Case "CheckBox", "RadioButton"
                                                        reader.Read()
                                                        If reader.Value = "" Then
                                                            Continue While
                                                        End If

                                                        wText = reader.Value
                                                        oObjComp = oControlItem
                                                        ' Under text comparison "true" or "TRUE" also checks
                                                        ' the box. Any other text, including "1", unchecks
                                                        ' it.
                                                        If wText = "True" Then
                                                            oObjComp.checked = True
                                                        Else
                                                            oObjComp.checked = False
                                                        End If

                                                        Exit For

                                                    Case "NumericUpDown"
                                                        reader.Read()
                                                        If reader.Value = "" Then
                                                            Continue While
                                                        End If
                                                        wText = reader.Value

                                                        oObjComp = oControlItem
                                                        oObjComp.value = wText
                                                        Exit For


                                                    Case "Button"

                                                        ' Only buttons whose names start with "color" store
                                                        ' a value. For other buttons nothing is read, and
                                                        ' the element's text node later passes through the
                                                        ' loop and is ignored as a non-element.
                                                        If Not oControlItem.Name.StartsWith("color") Then Exit For

                                                        reader.Read()
                                                        If reader.Value = "" Then
                                                            Continue While
                                                        End If

                                                        ' The text is converted implicitly to an Integer
                                                        ' ARGB value. For example "-16777216" is 0xFF000000,
                                                        ' which is opaque black.
                                                        oControlItem.BackColor = Color.FromArgb(reader.Value)

                                                    Case "ListView"

                                                        Dim iList As ListView
                                                        iList = oControlItem

                                                        reader.Read()

                                                        If reader.Value = "" Then
                                                            Continue While
                                                        End If

                                                        Dim arValues As String()
                                                        ' Rows are separated by "|" and cells by ";". For
                                                        ' example "a;1;2|b;3" adds row "a" with subitems "1"
                                                        ' and "2", then row "b" with subitem "3".
                                                        Dim arItems As String() = Split(reader.Value, "|")

                                                        For Each wValue In arItems
                                                            arValues = Split(wValue, ";")
                                                            ' The first cell becomes the item text and the rest
                                                            ' are appended in order as subitems. Rows are added
                                                            ' to whatever items the list already holds.
                                                            Dim itemList = iList.Items.Add(arValues(0))
                                                            For iv = 1 To arValues.Length - 1 ' subitems
                                                                itemList.SubItems.Add(arValues(iv))
                                                            Next
                                                        Next


                                                End Select
                                                ' Stops after the first exactly matching control, so
                                                ' later controls returned by Find are never filled.
                                                Exit For
                                            End If

                                        Next

                                    End If
                                End If
                        End Select

                        ' Advances past the node just handled. Branches that already read the text
                        ' node move on from there to the end element.
                        reader.Read()

                    End While
                End Using

            End If 'xml file exists

            ' Column widths are fitted after all rows are added, so they fit the loaded content.
            ThGdip.UiCommonAutoResizeListViewColumns(lv_DataFields)

            'reads workset well formation key
            WorksetConfigurationRecognitionGet()

            ServiceSchedule2Table()

            ' Both the setting and the token are wrapped in "|" so only a whole entry matches. For
            ' example "X|EnableMultiThreadingRecoPerPage" matches, but an entry
            ' "EnableMultiThreadingRecoPerPageOld" alone does not. Without the entry, recognition
            ' is forced to one thread.
            If InStr("|" & Functions.ckConfig.oDralanexConfig.GeneralStartupConfigs & "|", "|EnableMultiThreadingRecoPerPage|") = 0 Then
                nupRecognitionThreads.Value = 1
            End If

            'Script
            Dim nCodeset = New List(Of String)
            ' The codeset name and the object list are paired by position, so "ObdeRo" at index 0
            ' corresponds to Me at index 0.
            nCodeset.Add("ObdeRo")
            Dim oItemListvalues = New List(Of Object)
            oItemListvalues.Add(Me)
            ' The script gets the form itself under the codeset name "ObdeRo", so it can
            ' read or adjust what was just loaded. If it fails, the function returns False.
            If chkActivateCodeScript.Checked AndAlso Not Scripting_Execute(txtCodeScript.Text, "Desktop_WorksetConfigurationGet", True, nCodeset, oItemListvalues, False, errMsg, 0, 0) Then

                Exit Function
            End If

            ' Reached only when no exception occurred and the script step did not fail.
            Return True

        Catch ex As Exception
            ' The message is shown to the user. Because the Catch has no Return, the function
            ' returns False.
            ShowMsg("WorksetConfigurationGet: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try


    End Function

#End Region

End Class
