' Handles settings-form events for validation and release targets: previewing a web-service
' envelope, writing SQL validation templates, picking security files, and testing SQL, Thuban and
' SharePoint connections. Most release checkboxes only call EnableDisableParentControls. The
' connection handlers read combo text either as a special mode or as a security-file name, then
' pass it to the shared service helpers. SQL server-type fields store the name prefixed with
' SQL_SECFILE_PREFIX, which GetSecFileName strips for the picker and the picker adds back. The
' Thuban combo stores the bare name, and the prefix is added only when an endpoint is built.
' Option Compare Text makes the = and Select Case string tests here case-insensitive.
Option Compare Text
Option Explicit On
Option Infer On

Imports System
Imports Microsoft.SharePoint.Client

Imports DralanexApp
Imports MelnoRo.WFs
Imports MelnoRo.Localizations
Imports DraviVo.WFsDesigner
Imports Dralanex.ThImgScan
Imports Functions
Imports Functions.Security
Imports Functions.Security.UI
Imports DraviVo
Imports DraviVo.ThImgOps

Imports DraviVo.ThImgOps.ThGdip
Imports DraviVo.ThMsgBox
Imports System.Collections.Generic
Imports System.Linq

Imports MelnoRo



Imports DraviVo.ReportAndOutput

Imports System.Runtime.CompilerServices

Imports System.Security.Cryptography

Imports Newtonsoft
Imports Newtonsoft.Json

Imports Amazon.S3
Imports Amazon.S3.Model


Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

    Private Sub PreviewWebServiceEnvelope(sender As Object, e As EventArgs) Handles btnWebServiceSOAPViewMsg.Click
        Try

            ' Builds a display-only copy of the SOAP envelope; the text box itself is never
            ' changed.
            Dim sValueSoapCall As String = txtWebServiceSOAPEnvelope.Text
            ' The credential placeholders are masked case-insensitively before any document-field
            ' substitution, so "[username]" is hidden as well and the preview shows asterisks
            ' where they stood.
            sValueSoapCall = Replace(sValueSoapCall, "[UserName]", "********", , , CompareMethod.Text)
            sValueSoapCall = Replace(sValueSoapCall, "[UserPass]", "********", , , CompareMethod.Text)

            ' Field tokens are filled only when a document is loaded in the thumbnail view;
            ' otherwise the envelope is shown with its tokens untouched.
            If oThThumbs.oThCurrentDocument IsNot Nothing Then
                ' An empty or non-numeric answer makes CInt throw, and the Catch below reports it
                ' instead of showing the preview.
                Dim iPageNumber As Integer = CInt(InputBox("PageNumber: "))
                sValueSoapCall = oThThumbs.oThCurrentDocument.FieldDecipherString(sValueSoapCall, iPageNumber)
            End If

            ShowMsg(sValueSoapCall, MessageBoxButtons.OK, "Dralanex Software", False)

        Catch ex As Exception
            ShowMsg("WebServiceSOAPViewMsg: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", False)

        End Try
    End Sub



    ''' <summary>
    ''' Writes a colour-coded syntax template into the validation box for the chosen server type,
    ''' but only while the box is empty, so text the user has typed is never overwritten and the
    ''' button state is left alone.
    ''' </summary>
    Private Sub ShowSqlValidationHelp(sender As Object, e As EventArgs) Handles txt_SQLSeverType.SelectedIndexChanged
        With txt_SQLDataValidation
            If .Text = "" Then
                Select Case txt_SQLSeverType.Text
                    Case "ThubanQuery"
Caso_ThubanQuery:
                        ' Each segment is coloured by setting SelectionColor before AppendText:
                        ' keys and brackets are blue, the parts to replace are red.
                        .SelectionColor = Color.Blue
                        .AppendText("ThubanClass=(")
                        .SelectionColor = Color.Red
                        .AppendText("ClassName")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)
                        .SelectionColor = Color.Blue
                        .AppendText("FieldsToQuery=(")
                        .SelectionColor = Color.Red
                        .AppendText("FieldName1|FieldName2|FieldName3")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)
                        .SelectionColor = Color.Blue
                        .AppendText("FieldsCriteria=(")
                        .SelectionColor = Color.Red
                        .AppendText("FieldName1=FieldNameValue1|FieldName2=FieldValue2")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)
                        .SelectionColor = Color.Black
                        .SelectionColor = Color.Blue
                        .AppendText("ShowThubanData=(")
                        .SelectionColor = Color.Red
                        .AppendText("True/False")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)

                    ' VB Case blocks do not fall through, so after a GoTo to the ThubanQuery
                    ' label, control leaves the Select when it reaches this Case.
                    Case "ThubanExecSp"
Caso_ThubanExecSp:
                        .SelectionColor = Color.Blue
                        .AppendText("StoredProcedureName=(")
                        .SelectionColor = Color.Red
                        .AppendText("StoredProcedureName")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)
                        .SelectionColor = Color.Blue
                        .AppendText("StoredProcedureParams=(")
                        .SelectionColor = Color.Red
                        .AppendText("ParamName1,ParamType1,ParamValue1|ParamName2,ParamType2,ParamValue2")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)
                        .SelectionColor = Color.Blue
                        .SelectionColor = Color.Black
                        ' The ThubanExecSp and VBObjectExplorer templates disable the connection
                        ' test, while the ThubanQuery template leaves the button as it was.
                        btn_SQL_Connect.Enabled = False

                    Case "VBObjectExplorer"
                        .SelectionColor = Color.Blue
                        .AppendText("ObjectName=(")
                        .SelectionColor = Color.Red
                        .AppendText("ObjectName")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)

                        .SelectionColor = Color.Blue
                        .AppendText("ObjectProperties=(")
                        .SelectionColor = Color.Red
                        .AppendText("ParamName1,ParamType1|ParamName2,ParamType2")
                        .SelectionColor = Color.Blue
                        .AppendText(")" & vbNewLine)
                        btn_SQL_Connect.Enabled = False

                    ' Only these three engine names enable the connection test; a security-file
                    ' value lands in Case Else and changes nothing.
                    Case "MS SQL SERVER", "MySQL", "Oracle"
                        btn_SQL_Connect.Enabled = True
                    Case Else
                        ' String.StartsWith is case-sensitive even under Option Compare Text, so
                        ' "ThubanQueryX" jumps to the ThubanQuery template but "thubanqueryX" does
                        ' not, although an exact "thubanquery" matches the Case above.
                        If txt_SQLSeverType.Text.StartsWith("ThubanQuery") = True Then
                            GoTo Caso_ThubanQuery
                        End If

                        If txt_SQLSeverType.Text.StartsWith("ThubanExecSp") = True Then
                            GoTo Caso_ThubanExecSp
                        End If

                End Select

            End If

        End With

    End Sub



    ''' <summary>
    ''' Returns the security-file name carried after SQL_SECFILE_PREFIX, or an empty string when the
    ''' value is Nothing or lacks the prefix (for example "MySQL" gives "").
    ''' </summary>
    Private Function GetSecFileName(sSecFileField As String) As String
        If Not sSecFileField Is Nothing AndAlso sSecFileField.StartsWith(SQL_SECFILE_PREFIX) Then
            Return sSecFileField.Substring(SQL_SECFILE_PREFIX.Length)
        End If

        Return ""
    End Function

    Private Sub PickSqlSecFile(sender As Object, e As EventArgs) Handles btn_SQLSeverType.Click
        ' The current name, stripped of its prefix, is passed so the manager can preselect it; an
        ' empty name is passed for plain engine names.
        Dim r = frmSecFilesManager.Pick(Me, "Database", GetSecFileName(txt_SQLSeverType.Text))
        ' Runs whether the dialog was accepted or cancelled.
        UpdateSecFilesFields()

        If r.Accepted Then
            ' The prefix is added back so GetSecFileName and the SQL helpers can tell a security
            ' file from an engine name.
            txt_SQLSeverType.Text = SQL_SECFILE_PREFIX & r.Name
        End If
    End Sub

    Private Sub TestSettingsSqlConnection(sender As Object, e As EventArgs) Handles btn_SQL_Connect.Click
        TestSqlConnection(txt_SQLSeverType.Text, "")
    End Sub

    Private Sub RunSqlValidationWithCurrentDocument(sender As Object, e As EventArgs) Handles btnSQLExecute.Click, btnSQLExecuteWithCurrentDoc.Click
        Try

            Dim sSqlStringCommand As String = txt_SQLDataValidation.Text

            ' Both buttons share this handler; sender.name is resolved at run time, and only the
            ' current-document button substitutes fields before the query runs.
            If sender.name = "btnSQLExecuteWithCurrentDoc" Then
                If oThThumbs.oThDocumentViewer.oThCurrentDocument Is Nothing OrElse oThThumbs.oThDocumentViewer.oThCurrentPage Is Nothing Then
                    ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para controlar SQL!", MessageBoxButtons.OK, "Dralanex Software", False)
                    Exit Sub
                End If

                ' Tokens are filled from the page shown in the viewer, using its PageOrder, not
                ' the thumbnail-view document used by the SOAP preview.
                sSqlStringCommand = oThThumbs.oThDocumentViewer.oThCurrentDocument.FieldDecipherString(sSqlStringCommand, oThThumbs.oThDocumentViewer.oThCurrentPage.PageOrder)
            End If

            FetchSqlTestData(txt_SQLSeverType.Text, "", sSqlStringCommand)

        Catch ex As Exception
            ShowMsg("SQLExecute: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", False)

        End Try

    End Sub

    Private Sub UpdatePdfTextLayerControls(sender As Object, e As EventArgs) Handles rb_SaveAsPDFTextLayer.CheckedChanged
        ' Every text-layer option follows the radio button's checked state.
        lblSaveAsPDFTextLayerTimeout.Visible = rb_SaveAsPDFTextLayer.Checked
        nupSaveAsPDFTextLayerTimeout.Visible = rb_SaveAsPDFTextLayer.Checked

        nupSaveAsPDFTextLayerThreads.Visible = rb_SaveAsPDFTextLayer.Checked
        lblSaveAsPDFTextLayerThreads.Visible = rb_SaveAsPDFTextLayer.Checked

        lblSaveAsPDFTextLanguage.Visible = rb_SaveAsPDFTextLayer.Checked
        cmbSaveAsPDFTextLanguage.Visible = rb_SaveAsPDFTextLayer.Checked

        lblSaveAsPDFTextLayerOptions.Visible = rb_SaveAsPDFTextLayer.Checked
        chkSaveAsPDFTextLayerCheckFirst.Visible = rb_SaveAsPDFTextLayer.Checked
        ' These two options are forced on and locked each time the radio changes, whether it was
        ' checked or unchecked.
        chkSaveAsPDFTextLayerCheckFirst.Checked = True
        chkSaveAsPDFTextLayerCheckFirst.Enabled = False

        chkSaveAsPDFTextLayerTimeoutAction.Visible = rb_SaveAsPDFTextLayer.Checked
        chkSaveAsPDFTextLayerTimeoutAction.Checked = True
        chkSaveAsPDFTextLayerTimeoutAction.Enabled = False
        chkSaveAsPDFTextLayerTimeoutAction.ForeColor = Color.Red

        cmbSaveAsPDFEngines.Visible = rb_SaveAsPDFTextLayer.Checked
        lblSaveAsPDFEngines.Visible = rb_SaveAsPDFTextLayer.Checked
    End Sub


    'THUBAN
    Private Sub ToggleThubanRelease(sender As Object, e As EventArgs) Handles cb_ReleaseThuban.CheckedChanged
        EnableDisableParentControls(cb_ReleaseThuban)
    End Sub

    Private Sub OpenThubanInfoUrl(sender As Object, e As EventArgs) Handles lblDownloadThuban.Click
        ' The stored URL is decoded through the address book before it is opened; the picture
        ' click below does the same.
        ckConfig.ShellShowExternalURL(oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLThubanInfo))
    End Sub

    Private Sub OpenThubanInfoLink(sender As Object, e As EventArgs) Handles picThuban.Click
        ckConfig.ShellShowExternalURL(oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLThubanInfo))
    End Sub

    Private Sub CheckThubanWorksetMode(sender As Object, e As EventArgs) Handles cmbThubanPublishMode.SelectedValueChanged
        If cmbThubanPublishMode.Text = "[WorksetConfig]" Then

        End If
    End Sub

    Private Sub PickThubanSecFile(sender As Object, e As EventArgs) Handles btnThubanPublishMode.Click
        ' Unlike the SQL pickers, the Thuban combo keeps the bare security-file name, and the
        ' prefix is added only when the endpoint is built.
        Dim r = frmSecFilesManager.Pick(Me, "Thuban", cmbThubanPublishMode.Text)
        UpdateSecFilesFields()

        If r.Accepted Then
            cmbThubanPublishMode.Text = r.Name
        End If
    End Sub

    ''' <summary>
    ''' Resolves the connection values from the publish-mode combo, then lists the available classes
    ''' to prove the connection works.
    ''' </summary>
    Private Sub TestThubanConnection(sender As Object, e As EventArgs) Handles btnThubanCheckHttpConnection.Click
        Try
            Dim sHttpProxyServer As String = ""
            Dim sHttpPreviousURL As String = ""
            Dim sHttpEndPoint As String = ""
            Dim sHttpUser As String = ""
            Dim sHttpPass As String = ""

            ' An empty mode is flagged on the combo and nothing is tried.
            If cmbThubanPublishMode.Text = "" Then
                DataValidateField(cmbThubanPublishMode, "", True, True, False, "")
                Exit Sub

            ElseIf cmbThubanPublishMode.Text = "[Integrated]" Then
                'RELEASE ONLINE PERO EL MODO ES INTEGRATED
                If oUserCredentials.UserSystem <> AuthenticationMode.ActiveDirectoryIntegrated Then
                    ShowMsg(ckLocalizations.Thuban_CheckConectionFailed & vbNewLine & ckLocalizations.WorksetConfigPublishThubanIngratedAlert, MessageBoxButtons.OK, "Dralanex Software", False)
                    Exit Sub
                End If

                sHttpProxyServer = oUserCredentials.ElvenixHttpProxyServer
                sHttpPreviousURL = oUserCredentials.ElvenixHttpPreviousURL
                sHttpEndPoint = oUserCredentials.ElvenixHttpEndPoint
                sHttpUser = oUserCredentials.ElvenixHttpUser
                sHttpPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredentials.ElvenixHTTPPassword)

            Else
                ' In security-file mode the named file is loaded, but only the prefixed name is
                ' passed on as the endpoint, and proxy, URL, user and password stay empty.
                Dim oThubanSecFile As New SecFileThuban
                oThubanSecFile.getObject(cmbThubanPublishMode.Text, True)
                sHttpProxyServer = ""
                sHttpPreviousURL = ""
                sHttpEndPoint = SQL_SECFILE_PREFIX & cmbThubanPublishMode.Text
                sHttpUser = ""
                sHttpPass = ""

            End If

            ' The class list is cleared before the call, so a failed test leaves it empty rather
            ' than stale.
            txt_Thuban_Class.Items.Clear()

            Dim sThErr As String
            Dim sResultClassList As New List(Of String)

            If ThubanJsonServices.ThubanUserGetClasses(sHttpProxyServer, sHttpPreviousURL, sHttpEndPoint, sHttpUser, sHttpPass, "search", sResultClassList, 3, sThErr) Then
                For Each ThubanClass In sResultClassList
                    txt_Thuban_Class.Items.Add(ThubanClass)
                Next

                ' The field-mapping button appears only after a successful listing, since it needs
                ' a class chosen from this list.
                btnThubanFieldsCreate.Visible = True
                ShowMsg(ckLocalizations.Thuban_CheckConectionOK, MessageBoxButtons.OK, "Dralanex Software", False)
            Else
                ShowMsg(ckLocalizations.Thuban_CheckConectionFailed & vbNewLine & sThErr, MessageBoxButtons.OK, "Dralanex Software", False)
            End If

        Catch ex As Exception
            ShowMsg(ckLocalizations.Thuban_CheckConectionFailed & " Err" & ex.Message, MessageBoxButtons.OK, "Dralanex Software", True)

        Finally
            ' Finally also runs on the early Exit Sub paths above, so ProcessingEnd is called
            ' however the test ends.
            ProcessingEnd(Me)

        End Try


    End Sub

    ''' <summary>
    ''' Generates the Thuban field mapping from the fields the chosen class and this workset's data
    ''' fields have in common.
    ''' </summary>
    Private Sub PublishThubanClassFields(sender As Object, e As EventArgs) Handles btnThubanFieldsCreate.Click
        Try
            Dim sErr As String

            If Not DataValidateField(txt_Thuban_Class, lblThubanPublishClass.Text, True, True, True, sErr) Then Exit Sub

            If txtThubanHttpFields.Text <> "" Then
                ' Any answer other than Yes, including Cancel, keeps the existing mapping.
                If ShowMsg(ckLocalizations.WorksetConfigPublishThubanCloudFieldsAlertChange, MessageBoxButtons.YesNoCancel, "Dralanex Software", False) <> MsgBoxResult.Yes Then Exit Sub
            End If

            Dim sHttpProxyServer As String = ""
            Dim sHttpPreviousURL As String = ""
            Dim sHttpEndPoint As String = ""
            Dim sThubanHttpUser As String = ""
            Dim sThubanHTTPPassword As String = ""

            ' Endpoint resolution mirrors TestThubanConnection, except that security-file mode
            ' here does not load the SecFileThuban object.
            If cmbThubanPublishMode.Text = "" Then
                DataValidateField(cmbThubanPublishMode, "", True, True, False, "")
                Exit Sub

            ElseIf cmbThubanPublishMode.Text = "[Integrated]" Then
                'RELEASE ONLINE PERO EL MODO ES INTEGRATED
                If oUserCredentials.UserSystem <> AuthenticationMode.ActiveDirectoryIntegrated Then
                    ShowMsg(ckLocalizations.Thuban_CheckConectionFailed & vbNewLine & ckLocalizations.WorksetConfigPublishThubanIngratedAlert, MessageBoxButtons.OK, "Dralanex Software", False)
                    Exit Sub
                End If

                sHttpProxyServer = oUserCredentials.ElvenixHttpProxyServer
                sHttpPreviousURL = oUserCredentials.ElvenixHttpPreviousURL
                sHttpEndPoint = oUserCredentials.ElvenixHttpEndPoint
                sThubanHttpUser = oUserCredentials.ElvenixHttpUser
                sThubanHTTPPassword = oUserCredential.oAddressBook.DecodeConfig(oUserCredentials.ElvenixHTTPPassword)

            Else
                sHttpProxyServer = ""
                sHttpPreviousURL = ""
                sHttpEndPoint = SQL_SECFILE_PREFIX & cmbThubanPublishMode.Text
                sThubanHttpUser = ""
                sThubanHTTPPassword = ""

            End If

            Dim oThDoc As ThDocument

            If Not ThubanJsonServices.thubanDocumentNew(sHttpProxyServer, sHttpPreviousURL, sHttpEndPoint, sThubanHttpUser, sThubanHTTPPassword, txt_Thuban_Class.Text, oThDoc, 3, sErr) Then
                ShowMsg("No es posible conectarse al servidor de Thuban para recuperar configuración de la clase: " & txt_Thuban_Class.Text & vbNewLine & "ErrDetail: " & sErr, MessageBoxButtons.OK, "Dralanex Software", False)
                Exit Sub
            End If

            Dim sTextCaptureFieldListValuesInstruction As String = ""

            ' Output follows the class's field order, and a name is kept only if it also appears
            ' in lv_DataFields; the match is case-insensitive under Option Compare Text.
            For Each oThField As ThField In oThDoc.BatchParentGet.oThBatchReleaseInstructions.FieldsList
                For Each oThItemData In lv_DataFields.Items
                    If oThItemData.text = oThField.FieldName Then
                        ' Pairs are joined with "|". For class fields Invoice, Date, Total and
                        ' data fields Date, Invoice, the result is
                        ' "Invoice=[Invoice]|Date=[Date]". A name listed twice in lv_DataFields is
                        ' added twice.
                        sTextCaptureFieldListValuesInstruction = IIf(sTextCaptureFieldListValuesInstruction = "", "", sTextCaptureFieldListValuesInstruction & "|") & oThField.FieldName & "=" & "[" & oThField.FieldName & "]"

                    End If
                Next

            Next

            ' With no common field, the mapping is cleared to an empty string.
            txtThubanHttpFields.Text = sTextCaptureFieldListValuesInstruction

        Catch ex As Exception
            ShowMsg("ThubanFieldsCreate: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", False)

        End Try
    End Sub

    Private Sub ToggleSqlValidation(sender As Object, e As EventArgs) Handles chk_SQLValidate.CheckedChanged
        EnableDisableParentControls(chk_SQLValidate)
    End Sub


    Private Sub PreviewSqlOutputData(sender As Object, e As EventArgs) Handles btnOutputSQLTestCommand.Click

        ' Tests the output command against the output server type; document fields are not
        ' substituted here.
        FetchSqlTestData(cmbOutputSQLCommand.Text, "", txtOutputSQLCommand.Text)

    End Sub

    Private Sub ToggleSqlRelease(sender As Object, e As EventArgs) Handles cb_ReleaseSQL.CheckedChanged
        EnableDisableParentControls(cb_ReleaseSQL)
    End Sub

    Private Sub PickOutputSqlSecFile(sender As Object, e As EventArgs) Handles btnOutputSQLCommand.Click
        ' Same flow as PickSqlSecFile, but for the output server-type combo.
        Dim r = frmSecFilesManager.Pick(Me, "Database", GetSecFileName(cmbOutputSQLCommand.Text))
        UpdateSecFilesFields()

        If r.Accepted Then
            cmbOutputSQLCommand.Text = SQL_SECFILE_PREFIX & r.Name
        End If
    End Sub

    Private Sub TestOutputSqlConnection(sender As Object, e As EventArgs) Handles btnOutputSQLTestConnection.Click
        TestSqlConnection(cmbOutputSQLCommand.Text, "")
    End Sub

    ''' <summary>
    ''' Shows whether SqlGenericTestConnection could open the given server type or security file,
    ''' with its error text on failure.
    ''' </summary>
    Private Function TestSqlConnection(sServerType As String, sNewConnection As String) As Boolean
        Dim sErr As String
        Dim oSqlConnection As Object = Nothing

        If SqlGenericTestConnection(sServerType, sNewConnection, True, oSqlConnection, sErr) Then
            ShowMsg(ckLocalizations.SQL_TestConnectionOK, MessageBoxButtons.OK, "Dralanex Software", False)
        Else
            ShowMsg(ckLocalizations.SQL_TestConnectionErr & vbNewLine & sErr, MessageBoxButtons.OK, "Dralanex Software", False)
        End If
    End Function

    Private Function FetchSqlTestData(sServerType As String, sNewConnection As String, sSqlStringCommand As String) As Object
        Dim sErr As String = ""
        Dim dsQueryResult As DataSet

        ' The query runs only when UiCommonDecipherStringInteract returns True; otherwise nothing
        ' is shown.
        If UiCommonDecipherStringInteract(sSqlStringCommand) Then
            If SqlGenericConnectAndGetRecordSet(sServerType, sNewConnection, sSqlStringCommand, dsQueryResult, sErr) Then
                ' A successful query is shown as the command text followed by the whole DataSet
                ' serialised as XML.
                ShowMsg(sSqlStringCommand & vbNewLine & vbNewLine & ckLocalizations.SQL_TestDataOK & vbNewLine & vbNewLine & dsQueryResult.GetXml.ToString, MessageBoxButtons.OK, "Dralanex Software", False)
            Else
                ShowMsg(ckLocalizations.SQL_TestConnectionErr & vbNewLine & sErr, MessageBoxButtons.OK, "Dralanex Software", False)
            End If
        End If
    End Function


    'SHAREPOINT
    Private Sub ToggleSharepointRelease(sender As Object, e As EventArgs) Handles cb_ReleaseSharepoint.CheckedChanged
        EnableDisableParentControls(cb_ReleaseSharepoint)
    End Sub

    Private Sub SelectSharepointLibrary(sender As Object, e As EventArgs) Handles lvOutputSharepointURL.SelectedIndexChanged
        If lvOutputSharepointURL.SelectedItems.Count > 0 Then
            ' Only the first selected library is used, and its title becomes the name
            ' LoadSharepointFields looks up; clearing the selection keeps the previous name.
            txtOutputSharepointLibraryName.Text = lvOutputSharepointURL.SelectedItems(0).Text.ToString
        End If
    End Sub

    Private Sub PickSharepointSecFile(sender As Object, e As EventArgs) Handles btnOutputSharepointSecFile.Click
        ' SecFileCombo.PickInto handles both the dialog and writing the chosen name into the
        ' combo.
        SecFileCombo.PickInto(cmbOutputSharepointSecFile, "Sharepoint", Me)
    End Sub

    Private Sub TestSharepointConnection(sender As Object, e As EventArgs) Handles btnOutputSharepointServerPing.Click
        Try
            Dim sErr As String
            Dim oCtx As ClientContext

            Dim oShare As New ckSharepoint
            ' The combo text is used directly as the security-file name, with no prefix.
            If oShare.Connect(cmbOutputSharepointSecFile.Text, oCtx, 1, sErr, 0) Then
                ShowMsg(ckLocalizations.Sharepoint_ConnectionOK & vbNewLine & vbNewLine & "SecFile: " & cmbOutputSharepointSecFile.Text, MessageBoxButtons.OK, "Dralanex Software", False)

            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & sErr & vbNewLine & vbNewLine & "SecFile: " & cmbOutputSharepointSecFile.Text, MessageBoxButtons.OK, "Dralanex Software", False)
            End If

        Catch ex As Exception
            ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & ex.Message & vbNewLine & vbNewLine & "SecFile: " & cmbOutputSharepointSecFile.Text, MessageBoxButtons.OK, "Dralanex Software", False)
        End Try
    End Sub

    Private Sub LoadSharepointLibraries(sender As Object, e As EventArgs) Handles btnOutputSharepointQueryLibraries.Click
        Try
            Dim sErr As String = ""
            Dim oCtx As ClientContext

            Dim oShare As New ckSharepoint

            If oShare.Connect(cmbOutputSharepointSecFile.Text, oCtx, 1, sErr, 0) Then
                ' The list is cleared only after a successful connection, so a failed attempt
                ' leaves the previous results on screen.
                lvOutputSharepointURL.Items.Clear()
                Dim Lists As ListCollection = oCtx.Web.Lists
                ' Client-side object model collections must be loaded and the query executed
                ' before their properties can be read; Wait blocks the form until the server
                ' replies.
                oCtx.Load(Lists)
                oCtx.ExecuteQueryAsync.Wait()
                For Each oItem As List In Lists
                    ' Each row shows title, creation time and item count.
                    Dim oColumn = lvOutputSharepointURL.Items.Add(oItem.Title)
                    oColumn.SubItems(0).Text = oItem.Title
                    oColumn.SubItems.Add(oItem.Created.ToString)
                    oColumn.SubItems.Add(oItem.ItemCount)

                Next

            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & sErr & vbNewLine & vbNewLine & "SecFile: " & cmbOutputSharepointSecFile.Text, MessageBoxButtons.OK, "Dralanex Software", False)
                Exit Sub
            End If

        Catch ex As Exception
            ShowMsg(ex.Message, MessageBoxButtons.OK, "Dralanex Software", False)
        End Try
    End Sub

    Private Sub LoadSharepointFields(sender As Object, e As EventArgs) Handles btnOutputSharepointQueryFields.Click
        Try
            Dim sErr As String = ""
            Dim oCtx As ClientContext

            Dim oShare As New ckSharepoint
            If oShare.Connect(cmbOutputSharepointSecFile.Text, oCtx, 1, sErr, 0) Then
                lvOutputSharepointFields.Items.Clear()
                ' GetByTitle uses the library name from the text box; an unknown title surfaces as
                ' an exception when the query runs and is shown by the Catch.
                Dim Fields As FieldCollection = oCtx.Web.Lists.GetByTitle(txtOutputSharepointLibraryName.Text).Fields
                oCtx.Load(Fields)
                oCtx.ExecuteQueryAsync.Wait()
                For Each oItem As Field In Fields
                    ' Hidden and read-only fields are skipped, so only visible, writable fields
                    ' are listed, with static name, type and internal name.
                    If oItem.Hidden Then Continue For
                    If oItem.ReadOnlyField Then Continue For

                    Dim oColumn = lvOutputSharepointFields.Items.Add(oItem.StaticName)
                    oColumn.SubItems.Add(oItem.TypeDisplayName)
                    oColumn.SubItems.Add(oItem.InternalName)

                Next

            Else
                ' Unlike the library loader, this failure message shows only the connection error
                ' text.
                ShowMsg(sErr, MessageBoxButtons.OK, "Dralanex Software", False)
                Exit Sub
            End If

        Catch ex As Exception
            ShowMsg(ex.Message, MessageBoxButtons.OK, "Dralanex Software", False)
        End Try
    End Sub

    'google drive
    Private Sub ToggleGDriveRelease(sender As Object, e As EventArgs) Handles cbReleaseGDrive.CheckedChanged
        ' As with the other release checkboxes, toggling only enables or disables the controls
        ' grouped under it.
        EnableDisableParentControls(cbReleaseGDrive)
    End Sub

    Private Sub ToggleAmazonRelease(sender As Object, e As EventArgs) Handles cb_ReleaseAmazon.CheckedChanged
        EnableDisableParentControls(cb_ReleaseAmazon)
    End Sub


End Class
