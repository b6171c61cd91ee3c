' Drives the configuration-engine section of the settings form: radio buttons choose which engine
' panel is shown, and buttons test, query, save or upload configuration to a Thuban server, a
' SharePoint library or the cloud list. Both uploads follow the same path. The checked child nodes
' of tvConfigEngineThubanComponents supply the file paths, and the panel's required text boxes are
' validated. The files are then zipped into DralanexConfigUpdate.zip under RootPathGet() &
' "Config\" and the zip is sent. The cloud handlers keep the list and the name, description, hash
' and tags fields in step, and they reload the list after a save or delete. Long handlers disable
' the form and re-enable it in Finally; the filter refresh handler does nothing while the form is
' disabled. Option Compare Text makes the = and <> string tests and the Select Case matches in
' this file case-insensitive.
Option Compare Text

Imports System.IO

Imports System.Xml

Imports DraviVo.ThImgOps

Imports DraviVo

Imports MelnoRo.Localizations

Imports Microsoft.SharePoint.Client
Imports Amazon.S3

Imports System.Security.Cryptography

Imports Amazon
Imports Amazon.S3.Model
Imports Functions.ckConfig

Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

#Region "Configuration Engine"
    ''' <summary>
    ''' Shows only the SharePoint panel and moves it to the cloud panel's left edge. Its width then
    ''' runs to the form's right edge: with Left = 200 and a form Width of 900, the panel becomes
    ''' 700 wide.
    ''' </summary>
    Private Sub ShowSharepointPanel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbConfigEngineSharepoint.CheckedChanged
        PanelConfigEngineThuban.Visible = False
        PanelConfigEngineFileSystem.Visible = False
        PanelConfigEngineSharepoint.Visible = True
        PanelConfigEngineSharepoint.Left = PanelConfigEngineCaptikaCloud.Left
        PanelConfigEngineSharepoint.Width = Me.Width - PanelConfigEngineSharepoint.Left
        PanelConfigEngineCaptikaCloud.Visible = False
    End Sub

    ''' <summary>
    ''' Choosing CMIS hides all four engine panels, because CMIS has no panel of its own here.
    ''' CheckedChanged also fires when the button is unchecked, so this runs on deselection too.
    ''' </summary>
    Private Sub HideAllConfigPanels(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbConfigEngineCMIS.CheckedChanged
        'Seccion de Configuracion CMIS
        PanelConfigEngineThuban.Visible = False
        PanelConfigEngineFileSystem.Visible = False
        PanelConfigEngineSharepoint.Visible = False
        PanelConfigEngineCaptikaCloud.Visible = False
    End Sub

    ''' <summary>
    ''' The cloud panel is shown whether the radio button was checked or unchecked. The list is
    ''' fetched with "ALL" only on the first check, while it is still empty, so later checks reuse
    ''' the loaded items.
    ''' </summary>
    Private Sub OnDralanexCloudChecked(sender As Object, e As EventArgs) Handles rbConfigEngineCaptikaCloud.CheckedChanged
        Try
            PanelConfigEngineCaptikaCloud.Visible = True
            If CType(sender, RadioButton).Checked Then
                Dim rErr As String = ""
                If oConfigEngineCaptikaCloudList.GetSelectedListObject.Items.Count = 0 Then
                    If Not CaptikaCloudConfigGet("ALL", rErr) Then
                        ShowMsg("DralanexCloud: " & rErr)
                    End If
                End If
            End If
            ' An empty list is hidden instead of being shown blank. This also happens when the
            ' fetch above failed.
            If oConfigEngineCaptikaCloudList.GetSelectedListObject.Items.Count = 0 Then
                oConfigEngineCaptikaCloudList.Visible = False
            Else
                oConfigEngineCaptikaCloudList.Visible = True
            End If
        Catch ex As Exception
            ShowMsg("DralanexCloud: " & ex.Message)
        Finally
            ' The other panels are hidden in Finally so that the cloud panel ends up alone even if
            ' the fetch threw.
            PanelConfigEngineThuban.Visible = False
            PanelConfigEngineFileSystem.Visible = False
            PanelConfigEngineSharepoint.Visible = False
        End Try
    End Sub

    Private Sub OnThubanVersionateCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConfigEngineThubanVersionate.CheckedChanged
        txtConfigEngineThubanItemFieldsUpdatePrevious.Visible = chkConfigEngineThubanVersionate.Checked
    End Sub

    ''' <summary>
    ''' Tests the connection with the Thuban fields as they currently stand on the form; nothing is
    ''' saved.
    ''' </summary>
    Private Sub OnThubanCheckConnectionClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnThubanConfigEngineThubanCheckConnection.Click
        ThubanConfigEngineCheckConnection()
    End Sub

    Private Sub OnSaveThubanConfigClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnThubanConfigEngineThubanSaveConfig.Click
        Dim rErr As String
        ' A ConfigSave failure is reported but does not stop the upload. Only a failure of
        ' ThubanConfigEngineSetConfig ends the handler before the success message.
        If Not ConfigSave(rErr) Then
            ShowMsg(rErr)
        End If
        If Not ThubanConfigEngineSetConfig(rErr) Then
            ShowMsg(rErr)
            Exit Sub
        End If
        ShowMsg(ckLocalizations.ThCaptikaConfigThubanConfigSave)
    End Sub

    Private Sub OnThubanQueryServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnThubanConfigEngineThubanQueryServer.Click
        Dim rErr As String

        If Not ThubanConfigQueryServer(rErr) Then
            ShowMsg(rErr)
        End If
    End Sub

    ''' <summary>
    ''' Makes a single login attempt (nAttempts = 1). rErr is appended to both the OK and the failed
    ''' message, so any detail the login returns is shown either way.
    ''' </summary>
    Public Sub ThubanConfigEngineCheckConnection()
        Dim Proxy As String = txtConfigEngineThubanProxy.Text
        Dim PreviousPage As String = txtConfigEngineThubanTruPreviousPage.Text
        Dim EndpointUrl As String = txtConfigEngineThubanEndPoint.Text
        Dim User As String = txtConfigEngineThubanUser.Text
        Dim Password As String = txtConfigEngineThubanPass.Text
        Dim rErr As String
        Dim nAttempts As Integer = 1

        If DraviVo.ThImgOps.ThGdip.ElvenixHttpLogin(Proxy, PreviousPage, EndpointUrl, User, Password, nAttempts, rErr) Then
            ShowMsg(ckLocalizations.Thuban_CheckConectionOK & rErr)
        Else
            ShowMsg(ckLocalizations.Thuban_CheckConectionFailed & rErr)
        End If

    End Sub

    ''' <summary>
    ''' Zips the checked configuration files and uploads them to a SharePoint document library. It
    ''' returns True only when the zip, the connection and the upload all succeed. Every failure
    ''' returns False with a localized prefix in errMsg, and exceptions are turned into errMsg
    ''' instead of being rethrown.
    ''' </summary>
    Public Function SharepointConfigEngineSetConfig(ByRef errMsg As String) As Boolean
        Dim bItemChecked As Boolean
        Dim oParent As TreeNode
        Dim FilePaths As New List(Of String)
        Dim TargetPaths As New List(Of String)
        Dim Folder As String = RootPathGet() & "Config\"
        Dim ZipName As String = "DralanexConfigUpdate.zip"
        Dim Extension As String = "ZIP"
        Dim oContext As ClientContext

        'get parent nodes checked treview
        Try
            'Build the FilePaths and TargetPaths lists
            For Each oParent In tvConfigEngineThubanComponents.Nodes
                ' Only direct children of the root nodes are read. Each checked child's Tag must
                ' hold a file path; a checked child with no Tag makes ToString throw, and the
                ' Catch reports it.
                For Each child As TreeNode In oParent.Nodes
                    If child.Checked Then
                        FilePaths.Add(child.Tag.ToString)
                        TargetPaths.Add(oParent.Text)
                        bItemChecked = True
                    End If
                Next
            Next
            'Check if something were selected to save
            If Not bItemChecked Then
                errMsg = ckLocalizations.ThCaptikaConfigThubanConfigNoItemsChecked
                Return False
            End If

            'Check fields
            For Each oCtrl As Control In PanelConfigEngineSharepoint.Controls
                ' Every TextBox on the SharePoint panel except the login user and password must be
                ' filled. The loop stops at the first empty box and marks it PaleVioletRed. Boxes
                ' before it are reset to white, and boxes after it keep their previous colour.
                If TypeOf oCtrl Is TextBox Then
                    Dim oTxt As TextBox = DirectCast(oCtrl, TextBox)
                    If oTxt.Name.ToString <> NameOf(txtConfigEngineSharepointLoginUser) AndAlso
                        oTxt.Name.ToString <> NameOf(txtConfigEngineSharepointLoginPassword) Then
                        If oTxt.Text <> "" Then
                            oTxt.BackColor = System.Drawing.Color.White
                        Else
                            oTxt.BackColor = System.Drawing.Color.PaleVioletRed
                            errMsg = ckLocalizations.ThCaptikaConfigThubanConfigMissingFields
                            Return False
                        End If
                    End If
                End If
            Next

            'First: zip configuration files
            If DraviVo.ThImgOps.ThGdip.DralanexCompressFiles(Folder, ZipName, FilePaths, errMsg) Then
                Dim sCMode As ThSharepointConnectionMode
                ' Forms, then Credentials, is tested. When neither radio button is checked, OAuth2
                ' is used.
                If rbConfigEngineSharepointLoginForms.Checked Then
                    sCMode = DraviVo.ThSharepointConnectionMode.Forms
                ElseIf rbConfigEngineSharepointLoginCredentials.Checked Then
                    sCMode = DraviVo.ThSharepointConnectionMode.Credentials
                Else
                    sCMode = DraviVo.ThSharepointConnectionMode.OAuth2
                End If
                If DraviVo.DllLibSharepoint.ConnectSharepoint(sCMode,
                                                                  txtConfigEngineSharepointSiteURL.Text,
                                                                  txtConfigEngineSharepointLoginUser.Text,
                                                                  txtConfigEngineSharepointLoginPassword.Text,
                                                                  oContext, 3, errMsg) Then
                    'Second: save zip configuration to Sharepoint
                    If DraviVo.DllLibSharepoint.DocumentUpload(oContext,
                                                         txtConfigEngineSharepointSiteURL.Text,
                                                         txtConfigEngineSharepointLibrary.Text,
                                                         txtConfigEngineSharepointItemName.Text & "." & Extension,
                                                         Folder & ZipName, Nothing, 3, errMsg) Then
                        Return True
                    Else
                        errMsg = ckLocalizations.Thuban_CheckConectionFailed & errMsg
                    End If
                Else
                    ' The site URL is appended after a blank line so that the message shows which
                    ' address failed.
                    errMsg = ckLocalizations.Sharepoint_ConnectionFailed & errMsg & vbNewLine & vbNewLine & "URL: " & txtConfigEngineSharepointSiteURL.Text
                End If
            Else
                errMsg = ckLocalizations.ThCaptikaConfigThubanConfigZipFailed & vbNewLine & errMsg
            End If
            Return False

        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same zip-and-validate sequence as SharepointConfigEngineSetConfig, but it sends the zip to
    ''' Thuban with ThubanHttpWebItemUpdateOrCreate. That call receives the connection fields, item
    ''' class, item name, item fields, previous-fields text, zip path and "ZIP" extension.
    ''' Exceptions are also passed to TrackEx before they become errMsg.
    ''' </summary>
    Public Function ThubanConfigEngineSetConfig(ByRef errMsg As String) As Boolean
        Dim bItemChecked As Boolean
        Dim oParent As TreeNode
        Dim FilePaths As New List(Of String)
        Dim TargetPaths As New List(Of String)
        Dim Folder As String = RootPathGet() & "Config\"
        Dim ZipName As String = "DralanexConfigUpdate.zip"
        Dim Extension As String = "ZIP"

        'get parent nodes checked treview
        Try
            'Build the FilePaths and TargetPaths lists
            For Each oParent In tvConfigEngineThubanComponents.Nodes
                For Each child As TreeNode In oParent.Nodes
                    If child.Checked Then
                        FilePaths.Add(child.Tag.ToString)
                        TargetPaths.Add(oParent.Text)
                        bItemChecked = True
                    End If
                Next
            Next
            'Check if something were selected to save
            If Not bItemChecked Then
                errMsg = ckLocalizations.ThCaptikaConfigThubanConfigNoItemsChecked
                Return False
            End If

            'Check fields
            For Each oCtrl As Control In PanelConfigEngineThuban.Controls
                If TypeOf oCtrl Is TextBox Then
                    Dim oTxt As TextBox = DirectCast(oCtrl, TextBox)
                    ' Here the optional boxes are the previous-page and proxy fields; every other
                    ' TextBox on the Thuban panel must be filled.
                    If oTxt.Name.ToString <> NameOf(txtConfigEngineThubanTruPreviousPage) AndAlso
                        oTxt.Name.ToString <> NameOf(txtConfigEngineThubanProxy) Then
                        If oTxt.Text <> "" Then
                            oTxt.BackColor = System.Drawing.Color.White
                        Else
                            oTxt.BackColor = System.Drawing.Color.PaleVioletRed
                            errMsg = ckLocalizations.ThCaptikaConfigThubanConfigMissingFields
                            Return False
                        End If
                    End If
                End If
            Next

            'First: zip configuration files
            If DraviVo.ThImgOps.ThGdip.DralanexCompressFiles(Folder, ZipName, FilePaths, errMsg) Then
                'Second: save zip configuration to Thuban
                If DraviVo.ThImgOps.ThGdip.ThubanHttpWebItemUpdateOrCreate(txtConfigEngineThubanProxy.Text, txtConfigEngineThubanTruPreviousPage.Text, txtConfigEngineThubanEndPoint.Text, txtConfigEngineThubanUser.Text, txtConfigEngineThubanPass.Text, txtConfigEngineThubanItemClass.Text, txtConfigEngineThubanItemFields.Text, True, txtConfigEngineThubanItemName.Text, txtConfigEngineThubanItemFields.Text, txtConfigEngineThubanItemFieldsUpdatePrevious.Text, Folder & ZipName, Extension, 2, errMsg) Then
                    Return True
                Else
                    errMsg = ckLocalizations.Thuban_CheckConectionFailed & errMsg
                End If
            Else
                errMsg = ckLocalizations.ThCaptikaConfigThubanConfigZipFailed & vbNewLine & errMsg
            End If
            Return False

        Catch ex As Exception
            TrackEx(ex, 1, "")
            errMsg = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Queries Thuban for stored items and shows how many child elements /searchResults has. On
    ''' either failure path no Return runs, so the function ends with its default value, False.
    ''' </summary>
    Public Function ThubanConfigQueryServer(ByRef errMsg As String) As Boolean
        Dim oXml As XmlDocument
        Dim sAttributeValue As String

#Region "Try"
        Try
            ' Takes the text before the first "=" in the item fields, so "Name=Prod" gives "Name".
            ' With no "=", InStr returns 0 and Mid gets a length of -1, which throws. The Catch
            ' then reports it.
            sAttributeValue = Mid(txtConfigEngineThubanItemFields.Text, 1, InStr(txtConfigEngineThubanItemFields.Text, "=") - 1)

            If DraviVo.ThImgOps.ThGdip.ElvenixHttpItemsQuery(txtConfigEngineThubanProxy.Text,
                                                               txtConfigEngineThubanTruPreviousPage.Text,
                                                               txtConfigEngineThubanEndPoint.Text,
                                                               txtConfigEngineThubanUser.Text,
                                                               txtConfigEngineThubanPass.Text,
                                                               txtConfigEngineThubanItemClass.Text,
                                                               sAttributeValue,
                                                               txtConfigEngineThubanItemFields.Text,
                                                               oXml, 3, errMsg) Then
                ShowMsg(CStr(oXml.SelectNodes("/searchResults/*").Count) & " Configuración(es) encontrada(s)! " & vbNewLine)
                Return True

            Else
                errMsg = ckLocalizations.Thuban_CheckConectionFailed & errMsg
            End If
        Catch ex As Exception
            TrackEx(ex, 1, "")
            errMsg = ckLocalizations.Thuban_CheckConectionFailed & ex.Message
        End Try
#End Region

    End Function

    Private Sub OnBrowseFolderClick(sender As Object, e As EventArgs) Handles btnThubanConfigEngineFSMasterPath.Click
        ' Starts the browser at the current path. Only a confirmed pick changes the textbox.
        If txtConfigEngineFSMasterPath.Text <> "" Then
            FolderBrowserDialog1.SelectedPath = txtConfigEngineFSMasterPath.Text
        End If
        If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then
            txtConfigEngineFSMasterPath.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Reloads the cloud list for the typed or selected filter, and a blank filter means "ALL". The
    ''' Me.Enabled check skips the reload while another handler has the form disabled, for example
    ''' while OnDralanexCloudPanelLoad clears this combo.
    ''' </summary>
    Private Sub OnDralanexCloudRefreshClick(sender As Object, e As EventArgs) Handles cmbConfigEngineCaptikaCloudFilter.SelectedIndexChanged
        If Me.Enabled Then
            Dim rErr As String = ""
            Dim DralanexCloudConfigName As String
            If cmbConfigEngineCaptikaCloudFilter.Text = "" Then
                DralanexCloudConfigName = "ALL"
            Else
                DralanexCloudConfigName = cmbConfigEngineCaptikaCloudFilter.Text
            End If

            If Not CaptikaCloudConfigGet(DralanexCloudConfigName, rErr) Then
                ShowMsg(rErr)
            End If
        End If
    End Sub

    Private Sub OnDralanexCloudPanelLoad(sender As Object, e As EventArgs) Handles cmbConfigEngineCaptikaCloudServerFilter.SelectedIndexChanged
        Dim rErr As String = ""
        Try
            Me.Enabled = False
            ' The list is loaded when the saved engine is not FileSystem, or when the cloud radio
            ' button is checked.
            If oCaptikaConfig.ConfigurationEngine <> ConfigurationEngine.FileSystem OrElse rbConfigEngineCaptikaCloud.Checked() Then
                Dim DralanexCloudConfigName As String
                Select Case cmbConfigEngineCaptikaCloudServerFilter.Text
                    Case "Cloud"
                        btnConfigEngineCaptikaCloudDelete.Visible = True
                        btnConfigEngineCaptikaCloudSave.Visible = True
                        btnConfigEngineCaptikaCloudNew.Visible = True
                    Case "CloudDemos"
                        ' Demo configurations can be edited only when the startup configs text
                        ' contains the marker |ManageDemoConfigCloudInterface|. The match ignores
                        ' case.
                        Dim bViewDemoSelect As Boolean = IIf(InStr(txtGeneralStartupConfigs.Text, "|ManageDemoConfigCloudInterface|", CompareMethod.Text) > 0, True, False)
                        btnConfigEngineCaptikaCloudDelete.Visible = bViewDemoSelect
                        btnConfigEngineCaptikaCloudSave.Visible = bViewDemoSelect
                        btnConfigEngineCaptikaCloudNew.Visible = bViewDemoSelect
                    Case Else
                        ' For any other server, the delete button follows the user's config-delete
                        ' right. Save and New both follow the config-add right.
                        btnConfigEngineCaptikaCloudDelete.Visible = ThGdip.oUserCredential.bAdminConfigDel
                        btnConfigEngineCaptikaCloudSave.Visible = ThGdip.oUserCredential.bAdminConfigAdd
                        btnConfigEngineCaptikaCloudNew.Visible = ThGdip.oUserCredential.bAdminConfigAdd
                End Select
                ' Clearing the filter means the reload below always asks for "ALL". Because the
                ' form is already disabled, any change event this raises on the filter combo is
                ' ignored by OnDralanexCloudRefreshClick.
                cmbConfigEngineCaptikaCloudFilter.Text = ""
                If cmbConfigEngineCaptikaCloudFilter.Text = "" Then
                    DralanexCloudConfigName = "ALL"
                Else
                    DralanexCloudConfigName = cmbConfigEngineCaptikaCloudFilter.Text
                End If
                If Not CaptikaCloudConfigGet(DralanexCloudConfigName, rErr) Then
                    ShowMsg(rErr)
                End If
            End If
        Catch ex As Exception
        Finally
            ' Exceptions above are swallowed, but the form is still re-enabled here.
            Me.Enabled = True
        End Try
    End Sub

    Private Sub OnDralanexCloudSaveClick(sender As Object, e As EventArgs) Handles btnConfigEngineCaptikaCloudSave.Click
        Dim rErr As String = ""
        Try
            Me.Enabled = False
            ' Asks for confirmation before saving. Answering No leaves everything unchanged.
            If ShowMsg(ckLocalizations.ThCaptikaConfigCaptikaCloudConfigSaveConfirm & " " & txtConfigEngineCaptikaCloudName.Text,
                        MessageBoxButtons.YesNo,
                        "Dralanex Software", MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                If Not ConfigSave(rErr) Then
                    ShowMsg(rErr)
                End If
                If Not CaptikaCloudConfigSet(rErr) Then
                    ShowMsg(rErr)
                Else
                    ShowMsg(txtConfigEngineCaptikaCloudName.Text & " " & ckLocalizations.ThCaptikaConfigThubanConfigSave)
                    ' The list is refreshed with the tags text exactly as it is. A blank tag is
                    ' passed as "", whereas the delete handler maps a blank tag to "ALL".
                    CaptikaCloudConfigGet(cmbConfigEngineCaptikaCloudTags.Text, rErr)
                End If
            End If

        Catch ex As Exception
            ShowMsg("ConfigEngineDralanexCloudSave: " & ex.Message)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    Private Sub OnDralanexCloudDownloadClick(sender As Object, e As EventArgs) Handles btnConfigEngineCaptikaCloudDownload.Click
        Dim rErr As String = ""
        Dim sDralanexConfig As String
        Dim hash As String
        Dim FilePaths As List(Of String)

        Try
            ' Maps the server filter to the configuration source used by the sync call. Any
            ' unrecognised value resets the combo to "Cloud" and uses the cloud source.
            Select Case cmbConfigEngineCaptikaCloudServerFilter.Text
                Case "Cloud"
                    sDralanexConfig = "ThubanCloud"
                Case "CloudDemos"
                    sDralanexConfig = "ThubanCloudDemos"
                Case "Thuban"
                    sDralanexConfig = "ThubanIntegrated"
                Case Else
                    cmbConfigEngineCaptikaCloudServerFilter.Text = "Cloud"
                    sDralanexConfig = "ThubanCloud"
            End Select

            If txtConfigEngineCaptikaCloudName.Text = "" Then
                ShowMsg(ckLocalizations.CaptikaConfigSelectOne)
                Exit Sub
            End If
            ' The hash is read before synchronizing. It then decides whether the tree is re-ticked
            ' from that hash's content list.
            hash = txtConfigEngineCaptikaCloudHash.Text
            If Not DraviVo.ThImgOps.ThGdip.DralanexConfigSyncronizeDralanexCloud(sDralanexConfig, txtConfigEngineCaptikaCloudName.Text, "", True, rErr) Then
                ' A failed sync that returns no message exits without telling the user anything.
                If rErr <> "" Then
                    ShowMsg(rErr)
                End If
                Exit Sub
            End If
            oMainDesk.WorkSetRefreshList()

            'First step update tree components
            If Not ConfigTreeRefresh(rErr) Then
                ShowMsg(rErr)
            End If

            'Second step update Directory paths checked components
            If hash <> "" Then
                DraviVo.ThImgOps.ThGdip.DralanexConfigSyncronizeGetContentList(hash, FilePaths, rErr)
                ConfigTreeCheck(FilePaths)
            End If
            ShowMsg(ckLocalizations.ThCaptikaConfigCaptikaCloudConfigDownloadedOK)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Resets the form for a new cloud entry. The tree is refreshed and the name, description and
    ''' hash are cleared. With no hash, a later download skips re-ticking the tree.
    ''' </summary>
    Private Sub OnDralanexCloudNewClick(sender As Object, e As EventArgs) Handles btnConfigEngineCaptikaCloudNew.Click
        Try
            Dim rErr As String = ""
            ConfigTreeRefresh(rErr)

            txtConfigEngineCaptikaCloudDesc.Text = ""
            txtConfigEngineCaptikaCloudName.Text = ""
            txtConfigEngineCaptikaCloudHash.Text = ""
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnDralanexCloudDeleteClick(sender As Object, e As EventArgs) Handles btnConfigEngineCaptikaCloudDelete.Click
        Dim rErr As String = ""
        Try
            Me.Enabled = False
            ' Exit Sub inside the Try still runs Finally, so the form is re-enabled.
            If txtConfigEngineCaptikaCloudName.Text = "" Then
                ShowMsg(ckLocalizations.ThCaptikaConfigCaptikaCloudConfigSelect)
                Exit Sub
            End If
            If ShowMsg(ckLocalizations.ThCaptikaConfigCaptikaCloudConfigDeleteConfirm & txtConfigEngineCaptikaCloudName.Text,
                        MessageBoxButtons.YesNo,
                        "Dralanex Software", MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                If Not CaptikaCloudConfigDel(rErr) Then
                    ShowMsg(rErr)
                Else
                    Dim sFilter As String
                    ' After a successful delete, the list reloads with the current tag, or with
                    ' "ALL" when no tag is set.
                    If cmbConfigEngineCaptikaCloudTags.Text = "" Then
                        sFilter = "ALL"
                    Else
                        sFilter = cmbConfigEngineCaptikaCloudTags.Text
                    End If
                    CaptikaCloudConfigGet(sFilter, rErr)
                    ShowMsg(ckLocalizations.ThCaptikaConfigCaptikaCloudConfigDeleted)
                End If
            End If

        Catch ex As Exception
            ShowMsg("btnConfigEngineCaptikaCloudDelete:" & ex.Message)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Copies the clicked or selected list item into the edit fields and ticks its files in the
    ''' tree. Subitems are read by position: 0 name, 1 description, 4 hash, 5 paths, 6 tags. An item
    ''' with fewer subitems throws partway, and the fields already set stay filled.
    ''' </summary>
    Private Sub LoadDralanexCloudItem(oItem As ListViewItem) Handles oConfigEngineCaptikaCloudList.ItemClicked,
                                                                    oConfigEngineCaptikaCloudList.ItemSelectionChanged
        Dim rErr As String = ""
        Dim FilePaths As New List(Of String)
        Dim subItems As String()
        Dim subItemPath As String
        Dim sCloudPath As String
        Try
            txtConfigEngineCaptikaCloudName.Text = oItem.SubItems(0).Text
            txtConfigEngineCaptikaCloudDesc.Text = oItem.SubItems(1).Text
            txtConfigEngineCaptikaCloudHash.Text = oItem.SubItems(4).Text
            sCloudPath = oItem.SubItems(5).Text

            'First step update tree components
            If sCloudPath <> "" Then
                ' The paths column holds relative paths separated by ";", and each one is prefixed
                ' with RootPathGet(). For example, "Config\a.xml;Config\b.xml" becomes two full
                ' paths under the root.
                subItems = Split(sCloudPath, ";")
                For Each subItemPath In subItems
                    FilePaths.Add(RootPathGet() & subItemPath)
                Next
                ConfigTreeCheck(FilePaths)
            Else
                ' With no stored paths, the file list is taken from the content list for the
                ' item's hash. When there is no hash either, the tree is left as it was.
                If txtConfigEngineCaptikaCloudHash.Text <> "" Then
                    DraviVo.ThImgOps.ThGdip.DralanexConfigSyncronizeGetContentList(txtConfigEngineCaptikaCloudHash.Text, FilePaths, rErr)
                    ConfigTreeCheck(FilePaths)
                End If
            End If

            'Second step update tags
            cmbConfigEngineCaptikaCloudTags.Text = oItem.SubItems(6).Text

        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
