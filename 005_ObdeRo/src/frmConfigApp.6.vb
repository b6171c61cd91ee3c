' Handlers for one part of the configuration form: the customize-template list, authentication
' options (Windows domain groups, internal users, API clients), the connection test and the
' storage-engine panels. With Option Compare Text, every string "=" and "<>" in this file ignores
' case. That includes the mode names, the user match in RemoveInternalUser and the workset
' lambdas. User and API-client edits are held in list views: column subitems carry the fields and
' the Tag carries the password or secret hash. _sPendingApiSecretHash carries a freshly generated
' secret from GenerateApiSecret to SaveApiClient. ResetApiClientFields, LoadApiClientForEdit and a
' successful save discard it.
Option Compare Text

Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports DraviVo
Imports MelnoRo.Localizations
Imports MelnoRo.Localizations.ckLocalizations
Imports Functions

Partial Public Class frmConfigApp
    Inherits Form


    ''' <summary>
    ''' Rebuilds the template combo from the .xml files in RootPath\Customize and keeps the text the
    ''' user already had. If the folder is missing, it returns True with an empty list. On any
    ''' exception it logs through TrackEx and returns False.
    ''' </summary>
    Public Function ConfigTemplateRefresh(errMsg As String) As Boolean
        Dim tmpTemplate As String
        Try
            ' The current text is saved first because Items.Clear would otherwise leave the combo
            ' without the chosen template.
            tmpTemplate = cmbVisualCustomizationTemplateName.Text
            cmbVisualCustomizationTemplateName.Items.Clear()
            If My.Computer.FileSystem.DirectoryExists(ckConfig.RootPathGet + "\Customize\") Then
                For Each tmpFD As String In My.Computer.FileSystem.GetFiles(ckConfig.RootPathGet + "\Customize\")
                    Dim oFI As FileInfo = My.Computer.FileSystem.GetFileInfo(tmpFD)
                    If oFI.Extension.ToUpper = ".XML" Then
                        ' This drops the last four characters, which is exactly ".xml", so
                        ' "Default.XML" is listed as "Default".
                        cmbVisualCustomizationTemplateName.Items.Add(oFI.Name.Substring(0, Len(oFI.Name) - 4))
                    End If
                Next
            End If

            ' The saved text is restored even when no matching file remains, so a template name
            ' typed earlier is not lost.
            cmbVisualCustomizationTemplateName.Text = tmpTemplate

            Return True
        Catch ex As Exception
            errMsg = "ConfigTemplateRefresh: " + ex.Message
            ckConfig.TrackEx(ex, 1, "")
            Return False
        End Try
    End Function

    Private Sub ConfigTreeAfterCheck(sender As Object, e As TreeViewEventArgs) Handles tvConfigEngineThubanComponents.AfterCheck
        ' The component colours are recomputed after every check change so they always match the
        ' tree's current check states.
        Call ConfigTreeCheckedColors()
    End Sub

    Private Sub BrowseRootPath(sender As Object, e As EventArgs) Handles btnGeneralRootPath.Click
        Try
            ' The dialog opens at the label's path. If the user cancels, SelectedPath still holds
            ' that value, so the label ends up unchanged.
            FolderBrowserDialog1.SelectedPath = lblGeneralRootPath.Text
            FolderBrowserDialog1.ShowDialog()

            ' An empty selection is ignored. Any exception is caught and dropped, so the label
            ' keeps its previous text.
            If FolderBrowserDialog1.SelectedPath <> "" Then
                lblGeneralRootPath.Text = FolderBrowserDialog1.SelectedPath
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ShowLicences(sender As Object, e As EventArgs) Handles btnGeneralChangeLicense.Click
        ThCrypto.ShowLicencesForm("", False)
    End Sub

    Private Sub UpdateAuthenticationPanels(sender As Object, e As EventArgs) Handles cmbAuthenticationMode.SelectedIndexChanged
        ' Each group box is visible only when the combo text matches its mode, ignoring case. Any
        ' other text hides all three boxes.
        gbAuthenticationWindows.Visible = IIf(cmbAuthenticationMode.Text = "Windows", True, False)
        gbAuthenticationCaptika.Visible = IIf(cmbAuthenticationMode.Text = "Internal", True, False)
        gbAuthenticationThuban.Visible = IIf(cmbAuthenticationMode.Text = "Thuban", True, False)
    End Sub

    ''' <summary>
    ''' Binds to the domain over LDAP with the typed credentials and looks up that same user by
    ''' samAccountName. It reads the user's memberOf list and fills both group lists from it,
    ''' pre-checking the groups already stored in the configuration.
    ''' </summary>
    Private Sub LoadDomainGroups(sender As Object, e As EventArgs) Handles btnAuthenticateDomainRefresh.Click
        ' Obtengo el nombre del dominio
        Dim domainName As String
        Dim userName As String
        Dim userPass As String

        Dim OUGroup As String
        Dim StartOUPos As Integer
        Dim EndOUPos As Integer

        Dim domainRoots As DirectoryServices.DirectoryEntry

        domainName = txtAuthenticateDomainName.Text

        Try

            userName = txtAuthenticateDomainUserID.Text
            userPass = txtAuthenticateDomainUserPass.Text


            domainRoots = New DirectoryServices.DirectoryEntry("LDAP://" + domainName, userName, userPass)


            Dim searcher As New DirectoryServices.DirectorySearcher(domainRoots)
            ' Escapes the LDAP filter metacharacters so a typed name cannot change the filter.
            ' Backslash is replaced first so the later escapes are not escaped again; for example,
            ' a*b becomes a\2ab.
            Dim ldapUserName As String = userName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")
            searcher.Filter = "(samAccountName=" & ldapUserName & ")"


            ' FindOne returns Nothing when no account matches, which the next branch reports as a
            ' connection problem for the domain.
            Dim result As System.DirectoryServices.SearchResult = searcher.FindOne()


            If result Is Nothing Then
                ShowMsg(ThCaptikaConfigAuthenticationWindowsDomainConnect + domainName, MessageBoxButtons.OK, "Dralanex Software", 0)
            Else
                Dim lvResultEntry As DirectoryServices.DirectoryEntry = result.GetDirectoryEntry()
                Dim groupCount As Integer = result.Properties("memberOf").Count
                Dim group As String
                clbAuthenticateDomainAdminGroups.Items.Clear()
                clbAuthenticateDomainUserGroups.Items.Clear()

                Dim i As Integer
                ' memberOf holds one distinguished name per group, and each one becomes one entry
                ' in both lists.
                For i = 0 To CInt(groupCount - 1)
                    group = result.Properties("memberOf")(i)
                    ' Both searches start at index 1, so they find the first "=" and the first ","
                    ' of the first RDN. For CN=Admins,OU=Groups: Start=2, End=9, and the substring
                    ' taken at 117 is "Admins".
                    StartOUPos = group.IndexOf("=", 1)
                    EndOUPos = group.IndexOf(",", 1)
                    ' A value without "=" only shows the error message; the loop then continues to
                    ' the substring step.
                    If StartOUPos = -1 Then
                        ShowMsg(ThCaptikaConfigAuthenticationWindowsDomainErrors, MessageBoxButtons.OK, "Dralanex Software", 0)
                    End If

                    OUGroup = group.Substring(StartOUPos + 1, EndOUPos - StartOUPos - 1)
                    ' The lookup wraps the name in pipes so "Admins" does not match inside
                    ' "|DomainAdmins|". This relies on the stored value having the "|A|B|" shape
                    ' that SyncGroupsText builds.
                    clbAuthenticateDomainAdminGroups.Items.Add(OUGroup, (oCaptikaConfig.AuthenticationDomainAdminGroups.Contains("|" + OUGroup + "|") = True))
                    clbAuthenticateDomainUserGroups.Items.Add(OUGroup, (oCaptikaConfig.AuthenticationDomainUserGroups.Contains("|" + OUGroup + "|") = True))
                Next

            End If
        Catch ex As Exception
            ' Any failure (bind, search or parse) is shown with the domain name and the exception
            ' text.
            ShowMsg(ThCaptikaConfigAuthenticationWindowsDomainConnect + domainName + vbCrLf + "Err: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    Private Sub UserGroupsItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbAuthenticateDomainUserGroups.ItemCheck
        Call SyncGroupsText(clbAuthenticateDomainUserGroups, e, txtAuthenticateDomainUserGroups)
    End Sub

    Private Sub AdminGroupsItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbAuthenticateDomainAdminGroups.ItemCheck
        Call SyncGroupsText(clbAuthenticateDomainAdminGroups, e, txtAuthenticateDomainAdminGroups)
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so GetItemChecked still reports the old
    ''' value for e.Index. The list is therefore rebuilt from the other checked items plus
    ''' e.NewValue for the changing one. For example, with A checked, checking C produces "|A|C|".
    ''' </summary>
    Private Sub SyncGroupsText(chkList As CheckedListBox, e As ItemCheckEventArgs, groupsTextBox As TextBox)
        Dim Separator As String

        Separator = "|"
        groupsTextBox.Clear()
        For i As Integer = 0 To chkList.Items.Count - 1
            ' tomo las otras opciones marcadas, tanto al marcar como al desmarcar
            If (chkList.GetItemChecked(i)) And i <> e.Index Then
                ' Each name is prefixed with the separator, so the text always starts with "|".
                groupsTextBox.Text = groupsTextBox.Text + Separator + chkList.Items.Item(i).ToString
            ElseIf i = e.Index And e.NewValue = 1 Then
                ' si estoy modificando el item, le tengo que sumar este a la lista de seleccionados
                groupsTextBox.Text = groupsTextBox.Text + Separator + chkList.Items.Item(i).ToString
            End If
        Next i

        ' The closing pipe is added only when something is checked, so unchecking everything
        ' leaves the box empty instead of "|".
        If groupsTextBox.TextLength > 0 Then
            If CStr(groupsTextBox.Text.Last) <> Separator Then
                groupsTextBox.Text += Separator
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a new internal user or updates an existing one. The user ID is matched after trimming
    ''' and ignoring case, and the password is stored only as a hash in the row's Tag.
    ''' </summary>
    Private Sub AddInternalUser(sender As Object, e As EventArgs) Handles btnAuthenticateInternalUserAdd.Click
        Try
            Dim oNewItem As ListViewItem = Nothing
            Dim bExists As Boolean = False

            If Trim(txtAuthenticateInternalUserID.Text) = "" Then
                ShowMsg("Ingrese un nombre de usuario.", MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            For Each item As ListViewItem In lvAuthenticateInternalUsersList.Items
                If String.Equals(item.Text.Trim(), txtAuthenticateInternalUserID.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    bExists = True
                    oNewItem = item
                    Exit For
                End If
            Next

            If Not bExists Then
                ' A new row is added before validation; each rejection path below removes it again
                ' so no half-filled user remains.
                oNewItem = lvAuthenticateInternalUsersList.Items.Add(txtAuthenticateInternalUserID.Text.Trim())
            End If

            ' Contraseña: dejar el campo vacio conserva la actual; al cambiarla
            ' se valida y se guarda el hash, nunca el valor en claro.
            If txtAuthenticateInternalUserPassword.Text <> "" Then
                ' A non-Nothing result is the message that explains why the password is refused.
                Dim pwdMsg As String = Functions.Security.PasswordHasher.ValidateNewPassword(txtAuthenticateInternalUserPassword.Text)
                If pwdMsg IsNot Nothing Then
                    ShowMsg(pwdMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                    ' Only a row created by this call is removed; an existing user's row is left
                    ' untouched.
                    If Not bExists Then oNewItem.Remove()
                    Exit Sub
                End If
                ' A new hash replaces the Tag only when a password was typed, so existing users
                ' keep their stored hash otherwise.
                oNewItem.Tag = Functions.Security.PasswordHasher.Hash(txtAuthenticateInternalUserPassword.Text)
            ElseIf Not bExists Then
                ' A new user cannot be created without a password, because the Tag would have no
                ' hash.
                ShowMsg("Ingrese una contraseña para el usuario nuevo.", MessageBoxButtons.OK, "Dralanex Software", 0)
                oNewItem.Remove()
                Exit Sub
            End If

            ' Subitems are cleared only once the password is accepted and added again here, so
            ' column 1 stays the name and column 2 the admin flag, and a refused edit leaves the
            ' row as it was.
            oNewItem.SubItems.Clear()
            ' The trimmed ID is rewritten, so editing an existing user can also change the case of
            ' its name.
            oNewItem.Text = txtAuthenticateInternalUserID.Text.Trim()
            oNewItem.SubItems.Add(txtAuthenticateInternalUserName.Text)
            oNewItem.SubItems.Add(chkAuthenticateInternalUserAdmin.Checked.ToString())

            ' The fields are cleared only on success, so after a refusal the typed values stay for
            ' correction.
            Call ClearInternalUserFields()
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            ShowMsg("No se pudo guardar el usuario: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the edit fields from the single selected row. Subitem 1 holds the display name and
    ''' subitem 2 holds the admin flag as "True"/"False", which CBool turns back into a Boolean.
    ''' </summary>
    Private Sub LoadInternalUserForEdit(sender As Object, e As EventArgs) Handles lvAuthenticateInternalUsersList.SelectedIndexChanged
        If lvAuthenticateInternalUsersList.SelectedItems.Count = 1 Then
            Dim oItem = lvAuthenticateInternalUsersList.SelectedItems(0)

            txtAuthenticateInternalUserID.Text = oItem.Text
            ' No se conserva ni se muestra la contraseña actual: el almacenamiento
            ' es un hash. Dejarla vacia al guardar indica "no la cambio".
            txtAuthenticateInternalUserPassword.Text = ""
            ' The password box is always masked here, even though it starts empty.
            txtAuthenticateInternalUserPassword.UseSystemPasswordChar = True

            Dim tmpPassString As String = CStr(oItem.Tag)
            Dim tmpIsLegacy = Functions.Security.PasswordHasher.IsLegacy(tmpPassString)

            txtAuthenticateInternalUserName.Text = oItem.SubItems(1).Text
            chkAuthenticateInternalUserAdmin.Checked = CBool(oItem.SubItems(2).Text)
        End If

    End Sub

    ''' <summary>
    ''' Removes the row whose text equals the typed ID, ignoring case because of Option Compare
    ''' Text. Unlike AddInternalUser, the ID is not trimmed before comparing. When no row matches,
    ''' only the fields are cleared.
    ''' </summary>
    Private Sub RemoveInternalUser(sender As Object, e As EventArgs) Handles btnAuthenticateInternalDelete.Click
        Dim oListViewItem As ListViewItem
        Dim bExists As Boolean = False

        ' busco el usuario a eliminar
        For Each oListViewItem In lvAuthenticateInternalUsersList.Items
            ' The matched row is remembered and the loop stops; the row is removed after the For
            ' Each because removing it inside the loop would change the collection being
            ' enumerated.
            If oListViewItem.Text = txtAuthenticateInternalUserID.Text Then
                bExists = True
                oListViewItem.SubItems.Clear()
                Exit For
            End If
        Next oListViewItem

        If bExists Then
            ' After Exit For, oListViewItem still refers to the matched row, which is why bExists
            ' guards the removal.
            oListViewItem.Remove()
        End If

        Call ClearInternalUserFields()
    End Sub

    Private Sub ClearInternalUserFields()
        txtAuthenticateInternalUserID.Text = ""
        txtAuthenticateInternalUserName.Text = ""
        txtAuthenticateInternalUserPassword.Text = ""
        chkAuthenticateInternalUserAdmin.Checked = False
    End Sub

#Region "Clientes API (Autenticación de servicios)"

    ''' <summary>
    ''' Puts the API-client editor back to its defaults: enabled, no expiry, the picker set one year
    ''' ahead, and all worksets. Clearing _sPendingApiSecretHash here discards any generated but
    ''' unsaved secret.
    ''' </summary>
    Private Sub ResetApiClientFields()
        txtAPIClientId.Text = ""
        txtAPIClientDescription.Text = ""
        chkAPIClientEnabled.Checked = True
        chkAPIClientNoExpiry.Checked = True
        dtpAPIClientExpires.Value = Date.Today.AddYears(1)
        chkAPIClientAllWorksets.Checked = True
        txtAPIClientSecret.Text = ""
        gbAPIClientSecret.Visible = False
        _sPendingApiSecretHash = ""
        FillApiClientWorksets("")
    End Sub

    ' Carga el checklist con los worksets del nodo, marcando los del cliente
    ' (lista separada por pipes, vacio = todos).
    Private Sub FillApiClientWorksets(worksetsCsv As String)
        ' A pipe list such as "A||B " gives the assigned set A and B; empty or blank entries are
        ' skipped.
        Dim assignedWorksets As New List(Of String)
        If worksetsCsv IsNot Nothing Then
            For Each worksetName As String In worksetsCsv.Split("|"c)
                If worksetName.Trim() <> "" Then assignedWorksets.Add(worksetName.Trim())
            Next
        End If

        Dim availableWorksets As New List(Of String)

        Try
            ' The available worksets come from the shared user credential. If that lookup throws,
            ' the failure is logged and only the assigned names are offered.
            Dim oCredential As ThUserCredentials = DraviVo.ThImgOps.ThGdip.oUserCredential
            If oCredential IsNot Nothing Then
                Dim nodeWorksets As List(Of String) = oCredential.WorksetsGetList(False, False)
                If nodeWorksets IsNot Nothing Then availableWorksets.AddRange(nodeWorksets)
            End If
        Catch ex As Exception
            ckConfig.TrackLog("DRALANEX", 3, "APIClientWorksetsFill: no se pudo enumerar los worksets del nodo (" & ex.GetType().Name & "). Solo se muestran los ya asignados.")
        End Try

        For Each worksetName As String In assignedWorksets
            ' Assigned worksets that the node does not report are still added, so they stay
            ' visible and checked and a later save does not silently drop them.
            If Not availableWorksets.Any(Function(p) p = worksetName) Then availableWorksets.Add(worksetName)
        Next
        availableWorksets.Sort()

        clbAPIClientWorksets.Items.Clear()
        For Each worksetName As String In availableWorksets
            ' An item starts checked only if it appears in the client's list. An empty list checks
            ' nothing; "all worksets" is expressed through chkAPIClientAllWorksets instead.
            clbAPIClientWorksets.Items.Add(worksetName, assignedWorksets.Any(Function(p) p = worksetName))
        Next
    End Sub

    ''' <summary>
    ''' Returns "" when all worksets are allowed; otherwise it joins the checked names with pipes
    ''' and no outer pipes, so A and B give "A|B". LoadApiClientForEdit reads an empty value back as
    ''' all worksets.
    ''' </summary>
    Private Function BuildWorksetsValue() As String
        If chkAPIClientAllWorksets.Checked Then Return ""

        Dim markedWorksets As New List(Of String)
        For Each checkedItem As Object In clbAPIClientWorksets.CheckedItems
            markedWorksets.Add(CStr(checkedItem))
        Next
        Return String.Join("|", markedWorksets)
    End Function

    Private Sub NewApiClient(sender As Object, e As EventArgs) Handles btnAPIClientNew.Click
        ' Clearing the selection first means the next selection change does not reload an old
        ' client over the blank fields; LoadApiClientForEdit ignores a selection count of zero.
        lvAPIClientsList.SelectedItems.Clear()
        ResetApiClientFields()
        ' Prefijo sugerido para llegar rápido al primer cliente
        txtAPIClientId.Text = "svc-"
        txtAPIClientId.Focus()
        ' The caret is placed after the "svc-" prefix so typing continues the suggested ID.
        txtAPIClientId.SelectionStart = txtAPIClientId.Text.Length
    End Sub

    ''' <summary>
    ''' Creates a new token and keeps only its hash in _sPendingApiSecretHash until SaveApiClient
    ''' moves it into the row's Tag. The plain token exists only in the secret text box, which is
    ''' cleared on save, reset or reselection.
    ''' </summary>
    Private Sub GenerateApiSecret(sender As Object, e As EventArgs) Handles btnAPIClientGenerate.Click
        Try
            Dim plainKey As String = Functions.Security.ApiKeyHasher.NewToken()
            _sPendingApiSecretHash = Functions.Security.ApiKeyHasher.Hash(plainKey)
            txtAPIClientSecret.Text = plainKey
            gbAPIClientSecret.Visible = True

            ' Seleccionado para llegar a Ctrl+C directo
            txtAPIClientSecret.Focus()
            ' The text is selected so it can be copied right away.
            txtAPIClientSecret.SelectAll()

            ShowMsg("API token generado. Copialo ahora: es la única vez que se muestra." & vbCrLf & vbCrLf &
                    "Se usa directo en el header de cada llamada:" & vbCrLf &
                    "    Authorization: Bearer " & plainKey.Substring(0, 12) & "..." & vbCrLf & vbCrLf &
                    "Todavía NO está guardado; hay que apretar Guardar y después Aplicar.", MessageBoxButtons.OK, "Dralanex Software", 0)
        Catch ex As Exception
            ' On failure the pending hash is cleared so Save cannot attach a secret that was never
            ' shown.
            _sPendingApiSecretHash = ""
            ShowMsg("No se pudo generar el secreto: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try
    End Sub

    Private Sub CopyApiSecret(sender As Object, e As EventArgs) Handles btnAPIClientCopySecret.Click
        Try
            ' An empty box is skipped; clipboard errors are only logged, not shown.
            If txtAPIClientSecret.Text <> "" Then Clipboard.SetText(txtAPIClientSecret.Text)
        Catch ex As Exception
            ckConfig.TrackLog("DRALANEX", 3, "No se pudo copiar al portapapeles: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the ID, adds or updates the client row and attaches a pending secret hash. The row
    ''' columns are: 0 ID, 1 description, 2 worksets, 3 expiry, 4 enabled, and 5 creation time
    ''' (written only for new rows). Nothing is persisted until the configuration is applied.
    ''' </summary>
    Private Sub SaveApiClient(sender As Object, e As EventArgs) Handles btnAPIClientSave.Click
        Try
            Dim sClientId As String = txtAPIClientId.Text.Trim()

            If sClientId = "" Then
                ShowMsg("Ingrese un identificador de cliente.", MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            ' The trimmed ID must match API_CLIENT_ID_PATTERN before any list is searched.
            If Not System.Text.RegularExpressions.Regex.IsMatch(sClientId, API_CLIENT_ID_PATTERN) Then
                ShowMsg("El identificador solo admite letras, números, punto, guion y guion bajo, hasta 64 caracteres.", MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            ' IDs are compared to internal users after trimming and ignoring case, so "Ana" is
            ' refused if "ana" already exists as a user.
            For Each userItem As ListViewItem In lvAuthenticateInternalUsersList.Items
                If String.Equals(userItem.Text.Trim(), sClientId, StringComparison.OrdinalIgnoreCase) Then
                    ShowMsg("Ya existe un usuario interno con el identificador '" & sClientId &
                            "'. Los clientes API se verifican antes que los usuarios, así que este nombre le impediría entrar a esa persona. Elegí otro.", MessageBoxButtons.OK, "Dralanex Software", 0)
                    Exit Sub
                End If
            Next

            Dim oNewItem As ListViewItem = Nothing
            Dim bExists As Boolean = False

            For Each clientItem As ListViewItem In lvAPIClientsList.Items
                If String.Equals(clientItem.Text.Trim(), sClientId, StringComparison.OrdinalIgnoreCase) Then
                    bExists = True
                    oNewItem = clientItem
                    Exit For
                End If
            Next

            ' El secreto solo se genera y muestra acá, nadie lo guarda en claro.
            ' Un cliente existente conserva el suyo siempre que no se genere uno nuevo.
            If Not bExists AndAlso _sPendingApiSecretHash = "" Then
                ShowMsg("Generá el secreto antes de guardar el cliente nuevo.", MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            Dim sExpires As String = ""
            If Not chkAPIClientNoExpiry.Checked Then
                ' The expiry is the last second of the picked day in local time, converted to UTC
                ' and written in round-trip "o" format. For example, day D becomes D 23:59:59
                ' local, which is the next day 02:59:59Z at UTC-3. No expiry is stored as "".
                sExpires = dtpAPIClientExpires.Value.Date.AddDays(1).AddSeconds(-1).ToUniversalTime().ToString("o")
            End If

            If Not bExists Then
                ' Subitems are added in column order 1 to 5, and the update branch below relies on
                ' those indexes.
                oNewItem = lvAPIClientsList.Items.Add(sClientId)
                oNewItem.SubItems.Add(txtAPIClientDescription.Text.Trim())
                oNewItem.SubItems.Add(BuildWorksetsValue())
                oNewItem.SubItems.Add(sExpires)
                oNewItem.SubItems.Add(chkAPIClientEnabled.Checked.ToString())
                oNewItem.SubItems.Add(Date.UtcNow.ToString("o"))
            Else
                ' The update keeps the creation time in column 5 and rewrites the ID, so only its
                ' case can change, since matching ignored case.
                oNewItem.Text = sClientId
                oNewItem.SubItems(1).Text = txtAPIClientDescription.Text.Trim()
                oNewItem.SubItems(2).Text = BuildWorksetsValue()
                oNewItem.SubItems(3).Text = sExpires
                oNewItem.SubItems(4).Text = chkAPIClientEnabled.Checked.ToString()
            End If

            ' El secreto vive hasheado en el Tag; se persiste al aplicar la config.
            If _sPendingApiSecretHash <> "" Then
                ' The Tag changes only when a new secret was generated, so an existing client
                ' keeps its hash through ordinary edits.
                oNewItem.Tag = _sPendingApiSecretHash
            End If

            ' The pending hash and the visible token are cleared after saving, so the same secret
            ' cannot be attached to another client.
            _sPendingApiSecretHash = ""
            txtAPIClientSecret.Text = ""
            gbAPIClientSecret.Visible = False

            ShowMsg("Cliente guardado en la lista. Apretá Aplicar para persistirlo.", MessageBoxButtons.OK, "Dralanex Software", 0)
        Catch ex As Exception
            ShowMsg("No se pudo guardar el cliente API: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Revoking only sets column 4 to "False" and unchecks the editor box. The row and its hash
    ''' stay, so setting Enabled again and saving reactivates the client.
    ''' </summary>
    Private Sub RevokeApiClient(sender As Object, e As EventArgs) Handles btnAPIClientRevoke.Click
        If lvAPIClientsList.SelectedItems.Count <> 1 Then
            ShowMsg("Seleccioná el cliente que querés revocar.", MessageBoxButtons.OK, "Dralanex Software", 0)
            Exit Sub
        End If

        Dim oItem As ListViewItem = lvAPIClientsList.SelectedItems(0)
        Dim dlgRes As DialogResult = ShowMsg("Revocar '" & oItem.Text & "'?" & vbCrLf & vbCrLf &
                                            "El secreto deja de servir. Los tokens que ya tenga siguen válidos hasta que venzan (APITokenLifetime).",
                                            MessageBoxButtons.YesNo, "Dralanex Software", 0)

        If dlgRes = DialogResult.Yes Then
            oItem.SubItems(4).Text = False.ToString()
            chkAPIClientEnabled.Checked = False
            ShowMsg("Cliente revocado en la lista. Apretá Aplicar para persistirlo.", MessageBoxButtons.OK, "Dralanex Software", 0)
        End If
    End Sub

    ''' <summary>
    ''' Deleting removes the row together with its Tag hash after confirmation, then resets the
    ''' editor.
    ''' </summary>
    Private Sub DeleteApiClient(sender As Object, e As EventArgs) Handles btnAPIClientDelete.Click
        If lvAPIClientsList.SelectedItems.Count <> 1 Then
            ShowMsg("Seleccioná el cliente que querés eliminar.", MessageBoxButtons.OK, "Dralanex Software", 0)
            Exit Sub
        End If

        Dim oItem As ListViewItem = lvAPIClientsList.SelectedItems(0)
        Dim dlgRes As DialogResult = ShowMsg("Eliminar '" & oItem.Text & "' definitivamente?" & vbCrLf & vbCrLf &
                                            "Si solo querés cortarle el acceso, usá Revocar: deja el registro visible y se puede reactivar.",
                                            MessageBoxButtons.YesNo, "Dralanex Software", 0)

        If dlgRes = DialogResult.Yes Then
            oItem.Remove()
            ResetApiClientFields()
        End If
    End Sub

    ''' <summary>
    ''' Reverses SaveApiClient for the single selected row. An empty worksets value turns on "all
    ''' worksets", and an empty expiry turns on "no expiry".
    ''' </summary>
    Private Sub LoadApiClientForEdit(sender As Object, e As EventArgs) Handles lvAPIClientsList.SelectedIndexChanged
        If lvAPIClientsList.SelectedItems.Count = 1 Then
            Dim oItem As ListViewItem = lvAPIClientsList.SelectedItems(0)

            txtAPIClientId.Text = oItem.Text
            txtAPIClientDescription.Text = oItem.SubItems(1).Text

            Dim sWorksets As String = oItem.SubItems(2).Text
            chkAPIClientAllWorksets.Checked = (sWorksets.Trim() = "")
            FillApiClientWorksets(sWorksets)

            Dim sExpires As String = oItem.SubItems(3).Text
            chkAPIClientNoExpiry.Checked = (sExpires.Trim() = "")
            Dim dtExpires As Date
            ' Date.TryParse converts the stored UTC "o" value to local time, so .Date returns the
            ' day that was picked. If the value does not parse, the picker keeps its previous
            ' date.
            If sExpires.Trim() <> "" AndAlso Date.TryParse(sExpires, dtExpires) Then
                dtpAPIClientExpires.Value = dtExpires.ToLocalTime().Date
            End If

            ' Column 4 holds Boolean.ToString output, so CBool reads it back directly.
            chkAPIClientEnabled.Checked = CBool(oItem.SubItems(4).Text)

            ' Selecting a row discards any generated secret that was not saved; a new one must be
            ' generated.
            _sPendingApiSecretHash = ""
            txtAPIClientSecret.Text = ""
            gbAPIClientSecret.Visible = False
        End If
    End Sub

    Private Sub ToggleApiExpiry(sender As Object, e As EventArgs) Handles chkAPIClientNoExpiry.CheckedChanged
        ' The date picker is usable only when an expiry applies.
        dtpAPIClientExpires.Enabled = Not chkAPIClientNoExpiry.Checked
    End Sub

    Private Sub ToggleApiWorksets(sender As Object, e As EventArgs) Handles chkAPIClientAllWorksets.CheckedChanged
        ' The workset list is usable only when specific worksets are chosen.
        clbAPIClientWorksets.Enabled = Not chkAPIClientAllWorksets.Checked
    End Sub

#End Region

    Private Sub CheckThubanConnection(sender As Object, e As EventArgs) Handles btnAuthenticateThubanCheckConnection.Click
        Dim errorMsg As String
        ' Tests the Thuban connection with the values typed in the form rather than saved
        ' settings.
        Dim bRet As Boolean = ThImgOps.ThGdip.oUserCredential.ElvenixConnect(txtAuthenticateThubanProxyServer.Text, txtAuthenticateThubanTruPreviousPage.Text, txtAuthenticateThubanEndPoint.Text,
                                                   txtAuthenticateThubanUser.Text, txtAuthenticateThubanPass.Text, errorMsg)

        If bRet Then
            ' errorMsg is appended to both the success and failure messages, so any detail from
            ' the connect call is shown either way.
            ShowMsg(ckLocalizations.Thuban_CheckConectionOK + errorMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
        Else
            ShowMsg(ckLocalizations.Thuban_CheckConectionFailed + errorMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
        End If
    End Sub

    Private Sub ShowThubanPanel(sender As Object, e As EventArgs) Handles rbConfigEngineThuban.CheckedChanged
        ' This runs on every CheckedChanged, both when the button is checked and when it is
        ' unchecked. It places the Thuban panel at the cloud panel's left edge, stretches it to
        ' the form's width, and hides the other three panels.
        PanelConfigEngineThuban.Visible = True
        PanelConfigEngineThuban.Left = PanelConfigEngineCaptikaCloud.Left
        PanelConfigEngineThuban.Width = Width - PanelConfigEngineThuban.Left
        PanelConfigEngineCaptikaCloud.Visible = False
        PanelConfigEngineFileSystem.Visible = False
        PanelConfigEngineSharepoint.Visible = False
    End Sub

    ''' <summary>
    ''' The FTP option has no panel of its own, so all four engine panels are hidden.
    ''' </summary>
    Private Sub HideAllEnginePanels(sender As Object, e As EventArgs) Handles rbConfigEngineFTP.CheckedChanged
        PanelConfigEngineThuban.Visible = False
        PanelConfigEngineFileSystem.Visible = False
        PanelConfigEngineSharepoint.Visible = False
        PanelConfigEngineCaptikaCloud.Visible = False
    End Sub

    Private Sub ShowFileSystemPanel(sender As Object, e As EventArgs) Handles rbConfigEngineFileSystem.CheckedChanged
        PanelConfigEngineThuban.Visible = False
        PanelConfigEngineFileSystem.Visible = True
        ' Uses the same position and width as the Thuban panel, so whichever engine panel is shown
        ' fills the same area.
        PanelConfigEngineFileSystem.Left = PanelConfigEngineCaptikaCloud.Left
        PanelConfigEngineFileSystem.Width = Width - PanelConfigEngineFileSystem.Left
        PanelConfigEngineSharepoint.Visible = False
        PanelConfigEngineCaptikaCloud.Visible = False
    End Sub

    Private Sub ResetEnginePanels(sender As Object, e As EventArgs) Handles rbConfigEngineNone.CheckedChanged
        ' With no engine selected, no settings panel is shown.
        PanelConfigEngineThuban.Visible = False
        PanelConfigEngineFileSystem.Visible = False
        PanelConfigEngineSharepoint.Visible = False
        PanelConfigEngineCaptikaCloud.Visible = False
    End Sub
End Class
