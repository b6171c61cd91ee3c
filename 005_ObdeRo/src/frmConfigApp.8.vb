' Backs two tabs of the configuration form: one lists, publishes and deletes cloud configuration
' packages, and one previews visual customization images, fonts and colors. CaptikaCloudConfigGet
' builds a stored-procedure command from the server filter combo, runs it through
' oConfigEngineCaptikaCloudList and re-checks the rows saved in
' ConfigurationEngineDralanexCloudNames. While it does this, bCaptikaCloudListViewDrawing is
' raised so that OnCloudListItemChecked does not write those checks back. CaptikaCloudConfigSet
' zips the checked component tree nodes and registers the package with the server picked by the
' same combo. CaptikaCloudConfigDel marks the selected row as deleted on that server. Option
' Compare Text makes every String "=" and Select Case match in the file ignore case.
Option Compare Text
Imports Microsoft.Win32
Imports DraviVo.ThImgOps.ThGdip
Imports DraviVo.Extensiones
Imports DraviVo
Imports System.IO
Imports Functions.ckConfig
Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' True only while CaptikaCloudConfigGet fills the list and restores checks, and cleared in its
    ''' Finally block; during that window OnCloudListItemChecked ignores check events, so restored
    ''' checks are not added again to the saved names.
    ''' </summary>
    Public bCaptikaCloudListViewDrawing As Boolean

    ''' <summary>
    ''' Runs the stored procedure and hosts the resulting grid; its ListView is taken as
    ''' oCaptikaCloudListView, and its selected row supplies the ID that CaptikaCloudConfigDel
    ''' sends.
    ''' </summary>
    Friend WithEvents oConfigEngineCaptikaCloudList As ThMonitorStep
    Friend WithEvents txtConfigEngineCaptikaCloudName As System.Windows.Forms.TextBox
    Friend WithEvents txtConfigEngineCaptikaCloudDesc As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Declared WithEvents, so assigning a new ListView in CaptikaCloudConfigGet moves the
    ''' ItemChecked handler onto that new object.
    ''' </summary>
    Public WithEvents oCaptikaCloudListView As System.Windows.Forms.ListView

#Region "CaptikaCloudConfigsConfig"

    ''' <summary>
    ''' Mirrors a cloud row's check state into ConfigurationEngineDralanexCloudNames, except while
    ''' bCaptikaCloudListViewDrawing is set. With Option Compare Text the name match ignores case.
    ''' </summary>
    Private Sub OnCloudListItemChecked(sender As System.Object, e As System.Windows.Forms.ItemCheckedEventArgs) Handles oCaptikaCloudListView.ItemChecked
        If Not Me.bCaptikaCloudListViewDrawing Then
            Dim ListItem As ListViewItem = e.Item
            If ListItem.Checked Then
                ' A checked row is added only when no saved name matches it. For example, with
                ' saved names {"Alpha"}, checking a row titled "ALPHA" finds a match, and nothing
                ' is added.
                Dim FoundOnNames As Boolean = False
                For Each ConfigItem As String In Me.oCaptikaConfig.ConfigurationEngineDralanexCloudNames
                    If ConfigItem = ListItem.Text Then
                        If Not ListItem.Checked Then
                            ListItem.Checked = True
                        End If
                        FoundOnNames = True
                        Exit For
                    End If
                Next
                If Not FoundOnNames Then
                    Me.oCaptikaConfig.ConfigurationEngineDralanexCloudNames.Add(ListItem.Text)
                End If
            Else        'UnChecked
                ' Only the first matching name is removed. The loop exits right after Remove, so
                ' the collection is not enumerated again after it has changed.
                For Each ConfigItem As String In Me.oCaptikaConfig.ConfigurationEngineDralanexCloudNames
                    If ConfigItem = ListItem.Text Then
                        Me.oCaptikaConfig.ConfigurationEngineDralanexCloudNames.Remove(ConfigItem)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the package listing into the grid and returns True on success, including when the
    ''' listing is empty, and False with errMsg set on failure. ComponentShow is passed into the
    ''' query, and the value "ALL" selects the unfiltered cloud procedure.
    ''' </summary>
    Public Function CaptikaCloudConfigGet(ByVal ComponentShow As String, ByRef errMsg As String) As Boolean
        Dim _previusmonitorenabled As Boolean = False
        Try
            Dim IsCloud As Boolean = False
            ' Remembers whether the form was enabled on entry, so that Finally re-enables it only
            ' in that case; a form the caller had already disabled stays disabled.
            If Me.Enabled Then
                _previusmonitorenabled = True
                Me.Enabled = False
            End If
            Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLConnectionType = "ThubanExecSp"
            Dim LastFilterCaption As String

            ' "Thuban" lists on-premise configs with the grid checkboxes off, while "Cloud",
            ' "CloudDemos" and blank list the store with checkboxes on. Any other text matches no
            ' Case, so the connection string and command keep their previous values and IsCloud
            ' stays False.
            Select Case cmbConfigEngineCaptikaCloudServerFilter.Text
                Case "Thuban"
                    Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLConnectionString = "ThubanIntegrated"
                    ' In Oracle notation the parameter has no "@" and an extra ResultSet parameter
                    ' is added. For ComponentShow "X" the params become
                    ' "(ConfigType,string,X|ResultSet,ResultSet,X)".
                    If oUserCredential.ElvenixHTTPSPUseOracleNotation Then
                        Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLCommand = "StoredProcedureName=(ISP_CK_GETCONFIG)" &
                        " StoredProcedureParams=(ConfigType,string," & ComponentShow & "|" &
                        "ResultSet,ResultSet," & ComponentShow & ")"
                    Else
                        Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLCommand = "StoredProcedureName=(ISP_CK_GETCONFIG)" &
                        " StoredProcedureParams=(@ConfigType,string," & ComponentShow & ")"
                    End If
                    IsCloud = False
                Case "Cloud", "CloudDemos", ""
                    Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLConnectionString = "ThubanCloud"
                    ' The user ID is the hex form of ThCrypto.IaiaGet, or the literal "CloudDemos"
                    ' for the demos filter. These are the same values CaptikaCloudConfigSet writes
                    ' as C_LICENCIA, so a package published under one filter is listed under the
                    ' same filter.
                    Dim IDUser As String = StringToHex(ThCrypto.IaiaGet)
                    If cmbConfigEngineCaptikaCloudServerFilter.Text = "CloudDemos" Then
                        IDUser = "CloudDemos"
                    End If
                    If ComponentShow = "ALL" Then
                        Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLCommand = "StoredProcedureName=(ISP_CK_GETCAPTIKASTORE)" &
                                                " StoredProcedureParams=(@IDUSER,string," & IDUser & ")"
                    Else
                        ' For ComponentShow "Scan" the params become
                        ' "(@IDUSER,string,<id>|@COMPONENTFILER,string,Scan)".
                        Me.oConfigEngineCaptikaCloudList.sMonitorStepSQLCommand = "StoredProcedureName=(ISP_CK_GETCAPTIKASTORE_COMPONENT)" &
                                                " StoredProcedureParams=(@IDUSER,string," & IDUser & "|@COMPONENTFILER,string," & ComponentShow & ")"
                    End If
                    IsCloud = True
            End Select
            Me.oConfigEngineCaptikaCloudList.sMonitorStepShow = "Grid"

            Me.oConfigEngineCaptikaCloudList.sMonitorStepShow = "Grid"
            ' The ListView is taken and configured, and the drawing flag raised, before
            ' MonitorExec runs, so any check events fired while rows load are already ignored.
            Me.oCaptikaCloudListView = Me.oConfigEngineCaptikaCloudList.GetSelectedListObject


            Me.oCaptikaCloudListView.CheckBoxes = IsCloud
            Me.bCaptikaCloudListViewDrawing = True
            ' On failure errMsg holds MonitorExec's reason and the list is hidden; Finally still
            ' clears the flag and restores the form.
            If Not Me.oConfigEngineCaptikaCloudList.MonitorExec(errMsg) Then
                Me.oConfigEngineCaptikaCloudList.Visible = False
                Return False
            End If

            ' No rows, or fewer than seven columns, counts as an empty listing rather than an error:
            ' the list is hidden and True returned.
            If Me.oCaptikaCloudListView.Items.Count = 0 OrElse Me.oCaptikaCloudListView.Columns.Count < 7 Then
                Me.oConfigEngineCaptikaCloudList.Visible = False
                Return True
            End If

            Me.oConfigEngineCaptikaCloudList.MonitorShowHideToolbar(False)

            'Locate seleted configs on CloudList
            For Each ConfigEngineCaptikaCloudConfig As String In Me.oCaptikaConfig.ConfigurationEngineDralanexCloudNames
                ' Each saved name is compared with every row, so all rows with matching text get
                ' checked, not just the first one.
                For Each ListItem As System.Windows.Forms.ListViewItem In Me.oCaptikaCloudListView.Items
                    If ListItem.Text = ConfigEngineCaptikaCloudConfig Then
                        ListItem.Checked = True
                    End If
                Next
            Next

            ' The filter text is saved before the items are rebuilt and put back at the end, so
            ' the user's current filter survives a refresh.
            LastFilterCaption = cmbConfigEngineCaptikaCloudFilter.Text


            cmbConfigEngineCaptikaCloudFilter.Items.Clear()

            For Each ListItem As System.Windows.Forms.ListViewItem In Me.oCaptikaCloudListView.Items
                ' Column 6 feeds the filter combo with one entry per distinct value; the
                ' column-count check above guarantees that a seventh column exists.
                If Not cmbConfigEngineCaptikaCloudFilter.Items.Contains(ListItem.SubItems(6).Text) Then
                    cmbConfigEngineCaptikaCloudFilter.Items.Add(ListItem.SubItems(6).Text)
                End If
            Next
            ' A blank entry is always added, and setting Sorted afterwards sorts every entry,
            ' placing the blank first.
            cmbConfigEngineCaptikaCloudFilter.Items.Add("")
            cmbConfigEngineCaptikaCloudFilter.Text = LastFilterCaption
            cmbConfigEngineCaptikaCloudFilter.Sorted = True
            ' Columns 2 to 5 are hidden by zero width but keep their data; CaptikaCloudConfigDel
            ' reads column 3 of the selected row as the item ID.
            Me.oCaptikaCloudListView.Columns(2).Width = 0 'content
            Me.oCaptikaCloudListView.Columns(3).Width = 0 'store_tag
            Me.oCaptikaCloudListView.Columns(4).Width = 0 'Relaive Path)
            Me.oCaptikaCloudListView.Columns(5).Width = 0 '_type 
            Me.oCaptikaCloudListView.Visible = True
            Me.oConfigEngineCaptikaCloudList.Visible = True
            Return True
        Catch ex As Exception
            ' Exception messages are prefixed with the function name, unlike MonitorExec errors,
            ' which pass through unchanged.
            errMsg = "CaptikaCloudConfigGet: " & ex.Message
            Return False
        Finally
            ' Finally runs on every Return inside Try, so the flag is cleared and the form
            ' restored on success, failure and exception alike.
            Me.bCaptikaCloudListViewDrawing = False
            If _previusmonitorenabled Then
                Me.Enabled = True
            End If
        End Try
    End Function


    ''' <summary>
    ''' Validates the form, zips the checked components into the Config folder and registers the
    ''' package with the server chosen by the server filter. It returns False at the first failing
    ''' step, with errMsg set.
    ''' </summary>
    Public Function CaptikaCloudConfigSet(ByRef errMsg As String) As Boolean
        Dim CaptikaCloudConfigSelectedComponents As New List(Of String)
        Dim CaptikaCloudConfigSelectedComponentsFriendly As String = ""
        Dim ConfigPath As String = Functions.ckConfig.RootPathGet() & "Config\"
        ' A fresh GUID serves both as the zip file name and as the C_HASH value sent to the
        ' server, which ties the record to the uploaded file.
        Dim CaptikaCloudConfigSelectedComponentsZipedContentHash As String = System.Guid.NewGuid().ToString()
        Dim CaptikaCloudConfigSelectedComponentsZipFriendlyName As String = "ZIP"

        Try
            ' The Cloud branches overwrite this credential string; the Thuban branch keeps it, and
            ' it is passed as is.
            Dim _Credentials As String = "AUTO-DEFAULTCREDENTIALS-BUFFER"
            Dim _AdditionalServerField1 As String = ""
            Dim _AdditionalServerField2 As String = ""
            Dim _Estado As String = "E_ESTADO=HISTORICO"

            Dim _CloudHTTPServerURL As String
            Dim _CloudHTTPEndPointServerURL As String
            Dim _CloudHTTPServerUser As String
            Dim _CloudHTTPServerPass As String


            Dim IsSelection As Boolean = False
            ' Only second-level nodes are examined. Each checked child adds its Tag to the list
            ' handed to the compressor, and adds "Parent\Child" to the friendly text, joined by
            ' ";". For example, checked "Profiles" and "Output" under "Scan" give
            ' "Scan\Profiles;Scan\Output". A checked child with no Tag throws, and the Catch below
            ' reports the exception.
            For Each TvNode As TreeNode In Me.tvConfigEngineThubanComponents.Nodes
                For Each CapikaComponentNode As TreeNode In TvNode.Nodes
                    If CapikaComponentNode.Checked Then
                        CaptikaCloudConfigSelectedComponents.Add(CapikaComponentNode.Tag.ToString)
                        If CaptikaCloudConfigSelectedComponentsFriendly <> "" Then
                            CaptikaCloudConfigSelectedComponentsFriendly += ";"
                        End If
                        CaptikaCloudConfigSelectedComponentsFriendly += TvNode.Text & "\" & CapikaComponentNode.Text
                        IsSelection = True
                    End If
                Next
            Next

            If Not IsSelection Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThCaptikaConfigThubanConfigNoItemsChecked
                Return False
            End If

            ' All three fields are required. The name may be up to 15 characters and the
            ' description up to 100. A 16-character name is refused with the same missing-fields
            ' message used for blanks.
            If Me.txtConfigEngineCaptikaCloudDesc.Text = "" OrElse Me.txtConfigEngineCaptikaCloudName.Text = "" OrElse
            Me.cmbConfigEngineCaptikaCloudTags.Text = "" Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThCaptikaConfigThubanConfigMissingFields
                Return False
            End If

            If Len(Me.txtConfigEngineCaptikaCloudName.Text) > 15 Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThCaptikaConfigThubanConfigMissingFields
                Return False
            End If

            If Len(Me.txtConfigEngineCaptikaCloudDesc.Text) > 100 Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThCaptikaConfigThubanConfigMissingFields
                Return False
            End If


            ' The zip is written before any server call, and the upload below reads it back by the
            ' same GUID name. The compressor's own message is appended on a new line after the
            ' localized text.
            If Not DralanexCompressFiles(ConfigPath, CaptikaCloudConfigSelectedComponentsZipedContentHash & ".ZIP", CaptikaCloudConfigSelectedComponents, errMsg) Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThCaptikaConfigThubanConfigZipFailed & vbCrLf & errMsg
                Return False
            End If

            ' Any filter text other than these three cases leaves the URL, user and password
            ' variables as Nothing and both field strings empty, and they are still passed to the
            ' upload.
            Select Case Me.cmbConfigEngineCaptikaCloudServerFilter.Text
                Case "Cloud", ""
                    ' Cloud settings come from the address book, each value decoded through
                    ' DecodeConfig before use.
                    _Credentials = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanProxy)
                    _CloudHTTPServerURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanPreviousURL)
                    _CloudHTTPEndPointServerURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanEndPoint)
                    _CloudHTTPServerUser = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserName)
                    _CloudHTTPServerPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserPass)

                    ' Field 1 is a pipe-separated key=value record. A name "Lab1", description
                    ' "Test" and tag "Scan" give
                    ' "C_ISLA=Lab1|D_ISLA=Test|E_ESTADO=ACTIVO|C_LICENCIA=<hex>|C_HASH=<guid>|D_COMPONENTES=...|C_COMPONENTE=Scan".
                    ' Field 2 carries only the name, licence and state.
                    _AdditionalServerField1 = "C_ISLA=" & Me.txtConfigEngineCaptikaCloudName.Text & "|" &
                                        "D_ISLA=" & Me.txtConfigEngineCaptikaCloudDesc.Text & "|" &
                                        "E_ESTADO=ACTIVO|" &
                                        "C_LICENCIA=" & StringToHex(ThCrypto.IaiaGet) & "|" &
                                        "C_HASH=" & CaptikaCloudConfigSelectedComponentsZipedContentHash & "|" &
                                        "D_COMPONENTES=" & CaptikaCloudConfigSelectedComponentsFriendly & "|" &
                                        "C_COMPONENTE=" & Me.cmbConfigEngineCaptikaCloudTags.Text
                    _AdditionalServerField2 = "C_ISLA=" & Me.txtConfigEngineCaptikaCloudName.Text & "|" &
                                        "C_LICENCIA=" & StringToHex(ThCrypto.IaiaGet) & "|" &
                                        "E_ESTADO=ACTIVO"
                ' Differs from the Cloud case only in sending the literal "CloudDemos" as
                ' C_LICENCIA in both fields.
                Case "CloudDemos"
                    _Credentials = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanProxy)
                    _CloudHTTPServerURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanPreviousURL)
                    _CloudHTTPEndPointServerURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanEndPoint)
                    _CloudHTTPServerUser = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserName)
                    _CloudHTTPServerPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserPass)
                    _AdditionalServerField1 = "C_ISLA=" & Me.txtConfigEngineCaptikaCloudName.Text & "|" &
                                                            "D_ISLA=" & Me.txtConfigEngineCaptikaCloudDesc.Text & "|" &
                                                            "E_ESTADO=ACTIVO|" &
                                                            "C_LICENCIA=" & "CloudDemos" & "|" &
                                                            "C_HASH=" & CaptikaCloudConfigSelectedComponentsZipedContentHash & "|" &
                                                            "D_COMPONENTES=" & CaptikaCloudConfigSelectedComponentsFriendly & "|" &
                                                            "C_COMPONENTE=" & Me.cmbConfigEngineCaptikaCloudTags.Text
                    _AdditionalServerField2 = "C_ISLA=" & Me.txtConfigEngineCaptikaCloudName.Text & "|" &
                                                            "C_LICENCIA=" & "CloudDemos" & "|" &
                                                            "E_ESTADO=ACTIVO"
                ' The on-premise server uses the user's own HTTP settings, and only the password
                ' is decoded. Both field strings stay empty.
                Case "Thuban"
                    _CloudHTTPServerURL = oUserCredential.ElvenixHttpPreviousURL
                    _CloudHTTPEndPointServerURL = oUserCredential.ElvenixHttpEndPoint
                    _CloudHTTPServerUser = oUserCredential.ElvenixHttpUser
                    _CloudHTTPServerPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.ElvenixHTTPPassword)

                    'INSERT OR UPDATE
                    Dim _SqlSpCreateOrUpdateServer As String = "StoredProcedureName=(ISP_CK_CREATE_RIGHT)" &
                                                    " StoredProcedureParams=(@RIGHT_NAME,string," & Me.txtConfigEngineCaptikaCloudName.Text & "|" &
                                                    "@RIGHT_DESC,string," & Me.txtConfigEngineCaptikaCloudDesc.Text & ")"
                    Dim _ResultSet As System.Data.DataSet
                    ' Creates or updates a right named after the package through the integrated
                    ' connection before the upload; the returned DataSet is not read, and a
                    ' failure returns the connector's errMsg unchanged.
                    If Not ThImgOps.ThGdip.SqlGenericConnectAndGetRecordSet("ThubanExecSP", "ThubanIntegrated", _SqlSpCreateOrUpdateServer, _ResultSet, errMsg) Then
                        Return False
                    End If
            End Select

            ' Uploads the zip to "SD_CAPTIKA_CONFIGS" with the package name and both field
            ' strings. A failure's message is prefixed, with no separator, by the localized
            ' connection-failure text.
            If Not ThImgOps.ThGdip.ThubanHttpWebItemUpdateOrCreate(_Credentials, _CloudHTTPServerURL, _CloudHTTPEndPointServerURL,
                                                            _CloudHTTPServerUser, _CloudHTTPServerPass,
                                                            "SD_CAPTIKA_CONFIGS", _AdditionalServerField2, True,
                                                            Me.txtConfigEngineCaptikaCloudName.Text,
                                                            _AdditionalServerField1,
                                                            _Estado, ConfigPath & CaptikaCloudConfigSelectedComponentsZipedContentHash & ".ZIP",
                                                            CaptikaCloudConfigSelectedComponentsZipFriendlyName, 3,
                                                            errMsg) Then
                errMsg = MelnoRo.Localizations.ckLocalizations.Thuban_CheckConectionFailed & errMsg
                Return False
            End If

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the selected package's server record with state ELIMINADO and returns True on success.
    ''' With no row selected it returns False and leaves errMsg untouched, so callers may see an
    ''' empty message.
    ''' </summary>
    Public Function CaptikaCloudConfigDel(ByRef errMsg As String) As Boolean
        Try
            Dim _Credentials As String = "AUTO-DEFAULTCREDENTIALS-BUFFER"
            Dim _Estado As String = "E_ESTADO=ELIMINADO"

            Dim _CloudHTTPServerURL As String
            Dim _CloudHTTPEndPointServerURL As String
            Dim _CloudHTTPServerUser As String
            Dim _CloudHTTPServerPass As String
            Dim oHttpListItem As ListViewItem = Me.oConfigEngineCaptikaCloudList.GetSelectedListItemObject()
            If oHttpListItem Is Nothing Then Return False
            ' Column 3 is one of the columns CaptikaCloudConfigGet hides by zero width; its text
            ' is sent as the record ID.
            Dim oHttpID As String = oHttpListItem.SubItems(3).Text
            ' Only "Cloud", blank and "CloudDemos" use the address-book settings. Every other text
            ' uses the user's on-premise HTTP settings.
            If Me.cmbConfigEngineCaptikaCloudServerFilter.Text = "Cloud" OrElse Me.cmbConfigEngineCaptikaCloudServerFilter.Text = "" OrElse
            Me.cmbConfigEngineCaptikaCloudServerFilter.Text = "CloudDemos" Then
                _Credentials = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanProxy)
                _CloudHTTPServerURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanPreviousURL)
                _CloudHTTPEndPointServerURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanEndPoint)
                _CloudHTTPServerUser = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserName)
                _CloudHTTPServerPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserPass)
            Else
                _CloudHTTPServerURL = oUserCredential.ElvenixHttpPreviousURL
                _CloudHTTPEndPointServerURL = oUserCredential.ElvenixHttpEndPoint
                _CloudHTTPServerUser = oUserCredential.ElvenixHttpUser
                _CloudHTTPServerPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.ElvenixHTTPPassword)
            End If

            ' Only the ID and state are sent; the two empty strings take the places used for the
            ' file path and friendly name in the create-or-update call.
            If Not ThImgOps.ThGdip.ThubanHttpWebItemUpdate(_Credentials, _CloudHTTPServerURL, _CloudHTTPEndPointServerURL,
                                                           _CloudHTTPServerUser, _CloudHTTPServerPass,
                                                           oHttpID, _Estado, "", "", 3,
                                                           errMsg) Then
                errMsg = MelnoRo.Localizations.ckLocalizations.Thuban_CheckConectionFailed & errMsg
                Return False
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attached to the welcome workbench combo's MouseClick, but its body is empty, so the event
    ''' does nothing here.
    ''' </summary>
    Private Sub OnCloudListMouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles cmbVisualCustomizationWellcomeWorkbench.MouseClick
    End Sub

#End Region

#Region "CaptikaVisualCustomize"

    ''' <summary>
    ''' Set by the section image browse and clear handlers, in the same way as the login, logo and
    ''' toolbar image flags set below, to record that the preview image changed.
    ''' </summary>
    Private bNewImageSection As Boolean

    ''' <summary>
    ''' The dialog result is not checked: the button takes whatever Font the dialog reports, then
    ''' ConfigTemplateTestDrive refreshes the preview. Any exception is swallowed.
    ''' </summary>
    Private Sub OnToolbarFontButtonClick(sender As Object, e As System.EventArgs) Handles btnVisualCustomizationMainButtonsFont.Click
        Try
            Me.FontDialog1.Font = btnVisualCustomizationMainButtonsFont.Font
            Me.FontDialog1.ShowDialog()
            btnVisualCustomizationMainButtonsFont.Font = Me.FontDialog1.Font
            ConfigTemplateTestDrive()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' FileName is preset to "*.png", so if the dialog is cancelled the FileExists check fails and
    ''' nothing changes.
    ''' </summary>
    Private Sub OnLoginImageBrowseClick(sender As Object, e As System.EventArgs) Handles cmbVisualCustomizationLoginScreen.Click
        Me.OpenFileDialog1.FileName = "*.png"
        Me.OpenFileDialog1.Filter = "Imagenes png (*.png)|*.png|Imagenes jpg (*.jpg)|*.jpg|Imagenes bmp (*.bmp)|*.bmp"
        Me.OpenFileDialog1.ShowDialog()
        If My.Computer.FileSystem.FileExists(Me.OpenFileDialog1.FileName) Then
            Me.picVisualCustomizationLoginScreen.Image = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
            ' The chosen file is copied, overwriting, to Customize\LoginSplash.jpg whatever its
            ' real format; the preview shows the bitmap loaded from the original file.
            My.Computer.FileSystem.CopyFile(Me.OpenFileDialog1.FileName, RootPathGet() & "\Customize\LoginSplash.jpg", True)
            bNewImageLogin = True
        End If
    End Sub

    ''' <summary>
    ''' Resetting shows the login form's own background image but does not delete the
    ''' LoginSplash.jpg copied earlier; the flag is still raised.
    ''' </summary>
    Private Sub OnLoginImageResetClick(sender As Object, e As System.EventArgs) Handles cmbVisualCustomizationLoginScreenClear.Click
        Me.picVisualCustomizationLoginScreen.Image = frmLogin.BackgroundImage
        bNewImageLogin = True
    End Sub

    ''' <summary>
    ''' Unlike the login image, the logo is only loaded into the preview and is not copied to disk
    ''' here.
    ''' </summary>
    Private Sub OnLogoImageBrowseClick(sender As Object, e As System.EventArgs) Handles cmbVisualCustomizationLogo.Click
        Me.OpenFileDialog1.FileName = "*.png"
        Me.OpenFileDialog1.Filter = "Imagenes png (*.png)|*.png|Imagenes jpg (*.jpg)|*.jpg|Imagenes bmp (*.bmp)|*.bmp"
        Me.OpenFileDialog1.ShowDialog()
        If My.Computer.FileSystem.FileExists(Me.OpenFileDialog1.FileName) Then
            Me.picVisualCustomizationLogo.Image = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
            bNewImageLogo = True
        End If
    End Sub

    Private Sub OnLogoImageResetClick(sender As Object, e As System.EventArgs) Handles cmbVisualCustomizationLogoClear.Click
        Try
            ' The shared stats image is never disposed here. If Image is Nothing while the stats
            ' image is set, Dispose throws and the Catch skips the rest, so the reset and flag do
            ' not happen.
            If Me.picVisualCustomizationLogo.Image IsNot Me.oMainDesk.oThStats.BackgroundImage Then
                Me.picVisualCustomizationLogo.Image.Dispose()
            End If
            ' After a reset the logo preview shares the stats control's background image object,
            ' which is why the check above avoids disposing it on a later reset.
            Me.picVisualCustomizationLogo.Image = Me.oMainDesk.oThStats.BackgroundImage
            Me.picVisualCustomizationLogo.BackgroundImageLayout = ImageLayout.Stretch
            bNewImageLogo = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The old section image is disposed before the new bitmap replaces it; cancelling leaves both
    ''' the image and the flag unchanged.
    ''' </summary>
    Private Sub OnSectionImageBrowseClick(sender As Object, e As System.EventArgs) Handles cmbVisualCustomizationSection.Click
        Me.OpenFileDialog1.FileName = "*.png"
        Me.OpenFileDialog1.Filter = "Imagenes png (*.png)|*.png|Imagenes jpg (*.jpg)|*.jpg|Imagenes bmp (*.bmp)|*.bmp"
        Me.OpenFileDialog1.ShowDialog()
        If My.Computer.FileSystem.FileExists(Me.OpenFileDialog1.FileName) Then
            If Me.picVisualCustomizationSection.Image IsNot Nothing Then
                Me.picVisualCustomizationSection.Image.Dispose()
            End If
            Me.picVisualCustomizationSection.Image = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
            Me.picVisualCustomizationLogo.BackgroundImageLayout = ImageLayout.Stretch
            bNewImageSection = True
        End If
    End Sub

    ''' <summary>
    ''' Clearing counts as a change: the flag is raised even when no image was set.
    ''' </summary>
    Private Sub OnSectionImageClearClick(sender As Object, e As System.EventArgs) Handles cmbVisualCustomizationSectionClear.Click
        If Me.picVisualCustomizationSection.Image IsNot Nothing Then
            Me.picVisualCustomizationSection.Image.Dispose()
        End If
        Me.picVisualCustomizationSection.Image = Nothing
        bNewImageSection = True
    End Sub

    ''' <summary>
    ''' The file is loaded four times, so each sample toolbar gets its own bitmap object instead of
    ''' sharing one. The flag is raised only after all four loads succeed; any exception is
    ''' swallowed and the flag left as it was.
    ''' </summary>
    Private Sub OnToolbarImageBrowseClick(sender As Object, e As System.EventArgs) Handles btnVisualCustomizationToolbarBackImage.Click
        Try
            Me.OpenFileDialog1.FileName = "*.png"
            Me.OpenFileDialog1.Filter = "Imagenes png (*.png)|*.png|Imagenes jpg (*.jpg)|*.jpg|Imagenes bmp (*.bmp)|*.bmp"
            Me.OpenFileDialog1.ShowDialog()
            If My.Computer.FileSystem.FileExists(Me.OpenFileDialog1.FileName) Then
                Me.tsVisualCustomizationToolbarExample.BackgroundImage = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
                Me.tsVisualCustomizationToolbarExampleDocs.BackgroundImage = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
                Me.tsVisualCustomizationToolbarExampleMain.BackgroundImage = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
                Me.tsVisualCustomizationToolbarExampleThumbs.BackgroundImage = ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")

                Me.tsVisualCustomizationToolbarExample.BackgroundImageLayout = ImageLayout.Stretch
                Me.tsVisualCustomizationToolbarExampleDocs.BackgroundImageLayout = ImageLayout.Stretch
                Me.tsVisualCustomizationToolbarExampleMain.BackgroundImageLayout = ImageLayout.Stretch
                Me.tsVisualCustomizationToolbarExampleThumbs.BackgroundImageLayout = ImageLayout.Stretch
                bNewImageToolbar = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' All four sample toolbars lose their background image, and the flag marks the change so the
    ''' cleared state counts as new.
    ''' </summary>
    Private Sub OnToolbarImageClearClick(sender As Object, e As System.EventArgs) Handles btnVisualCustomizationToolbarBackImageClear.Click
        Me.tsVisualCustomizationToolbarExample.BackgroundImage = Nothing
        Me.tsVisualCustomizationToolbarExampleDocs.BackgroundImage = Nothing
        Me.tsVisualCustomizationToolbarExampleMain.BackgroundImage = Nothing
        Me.tsVisualCustomizationToolbarExampleThumbs.BackgroundImage = Nothing
        bNewImageToolbar = True
    End Sub

    ''' <summary>
    ''' Only the first sample toolbar is recolored, and no change flag is set. The dialog is seeded
    ''' with the current color, so cancelling leaves the color as it was.
    ''' </summary>
    Private Sub OnToolbarBackColorClick(sender As Object, e As System.EventArgs) Handles btnVisualCustomizationToolbarBackColor.Click
        Me.ColorDialog1.Color = Me.tsVisualCustomizationToolbarExample.BackColor
        Me.ColorDialog1.ShowDialog()
        Me.tsVisualCustomizationToolbarExample.BackColor = Me.ColorDialog1.Color
    End Sub

    ''' <summary>
    ''' Mirrors the back color handler for the text color of the same single toolbar.
    ''' </summary>
    Private Sub OnToolbarForeColorClick(sender As Object, e As System.EventArgs) Handles btnVisualCustomizationToolbarForeColor.Click
        Me.ColorDialog1.Color = Me.tsVisualCustomizationToolbarExample.ForeColor
        Me.ColorDialog1.ShowDialog()
        Me.tsVisualCustomizationToolbarExample.ForeColor = Me.ColorDialog1.Color
    End Sub

#End Region

End Class
