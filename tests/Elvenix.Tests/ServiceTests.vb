' The Elvenix server calls (and the SecFile connection test) besides capture and publish: stored procedures (JSON executeStoredProcedure
' and the SOAP adminService of the older HTTP services), a class query of the older HTTP services, the fields of a class,
' workflow trays, the test of the integrated connection, the older HTTP login, and the renewal of an expired token.
Public Class ServiceTests

    ''' <summary>
    ''' Shared by the stored-procedure tests. It names the procedure and one parameter, given as
    ''' name, type and value. Both the JSON and the SOAP route are expected to answer it with the
    ''' same two rows, and the tests compare those rows as name|value pairs.
    ''' </summary>
    Private Const ProfileSP = "StoredProcedureName=(ISP_CK_GETUSERPROFILE) StoredProcedureParams=(IDUSER,string,alice)"

    <Fact>
    Public Sub A_stored_procedure_runs_through_the_JSON_services_into_a_DataSet()
        Using server As New StandIn()
            NewRoot(server)
            SaveSecFile("ELX", server.Url & "/jsonServices")
            Dim ds As DataSet = Nothing
            Dim err = ""
            ' "[SecFile]:ELX" refers to the SecFile saved just above with the server's
            ' jsonServices URL, so the call goes to the JSON endpoint. On failure, err becomes the
            ' assertion message.
            Assert.True(ThGdip.SqlGenericConnectAndGetRecordSet("ThubanExecSP", "[SecFile]:ELX", ProfileSP, ds, err), err)
            Dim t = ds.Tables(0)
            ' Comparing whole arrays checks the column order as well as the names.
            Assert.Equal({"RIGHT_NAME", "RIGHT_VALUE"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            ' Each row is joined as first column|second column, so row order is checked too.
            Assert.Equal({"DRALANEX_ADM|Y", "WS1|Y"}, t.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)).ToArray())
        End Using
    End Sub

    ''' <summary>The monitor step (as frmConfigApp's cloud list runs it): its stored procedure fills its list, a column per field.</summary>
    <Fact>
    Public Sub The_monitor_step_lists_the_rows_of_its_stored_procedure()
        Using server As New StandIn(), monitor As New ThMonitorStep With {.sMonitorStepSQLConnectionType = "ThubanExecSp", .sMonitorStepSQLCommand = ProfileSP}
            NewRoot(server)
            SaveSecFile("ELX", server.Url & "/jsonServices")
            monitor.sMonitorStepSQLConnectionString = "[SecFile]:ELX"
            Dim err = ""
            ' MonitorExec runs the command over the connection set above and fills the step's
            ' list. GetSelectedListObject then returns that list for the checks.
            Assert.True(monitor.MonitorExec(err), err)
            Dim list = monitor.GetSelectedListObject()
            ' The list has one more column than the DataSet, with an empty header, so the expected
            ' headers end with "".
            Assert.Equal({"RIGHT_NAME", "RIGHT_VALUE", ""}, list.Columns.Cast(Of Windows.Forms.ColumnHeader).Select(Function(c) c.Text).ToArray())
            ' Only the item text and its first subitem are compared, which covers the two data
            ' columns.
            Assert.Equal({"DRALANEX_ADM|Y", "WS1|Y"}, list.Items.Cast(Of Windows.Forms.ListViewItem).Select(Function(i) i.Text & "|" & i.SubItems(1).Text).ToArray())
        End Using
    End Sub

    ''' <summary>The monitor's Export Excel button: its save dialog gets a file name, the file holds the list's headers and rows.</summary>
    <Fact>
    Public Sub The_monitor_step_exports_its_list_to_the_Excel_file_chosen()
        Using server As New StandIn(), monitor As New ThMonitorStep With {.sMonitorStepSQLConnectionType = "ThubanExecSp", .sMonitorStepSQLCommand = ProfileSP}
            ' The file name is appended straight to the path that NewRoot returns, so that path is
            ' expected to end with a separator.
            Dim file = NewRoot(server) & "monitor.xlsx"
            SaveSecFile("ELX", server.Url & "/jsonServices")
            monitor.sMonitorStepSQLConnectionString = "[SecFile]:ELX"
            Dim err = "", text = ""
            Assert.True(monitor.MonitorExec(err), err)
            ' The export click below does not return until its save dialog closes. The dialog is
            ' therefore driven from timer ticks on the UI thread, polled every 200 ms.
            Dim dialog As New Windows.Forms.Timer With {.Interval = 200}   ' Mono's save dialog: the file name typed, then Save
            AddHandler dialog.Tick, Sub()
                                        ' Open forms are matched by the type name DialogForm.
                                        ' ToList copies the collection first, because clicking
                                        ' Save closes the form while the loop is running.
                                        For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.GetType().Name = "DialogForm").ToList()
                                            ' The timer stops before the dialog is touched, so a
                                            ' later tick cannot act on it a second time.
                                            dialog.Stop()
                                            ' The combo box showing the suggested name
                                            ' NewMonitorStep.xlsx is taken as the file-name box.
                                            ' Single throws if there are none or several, which
                                            ' fails the test.
                                            f.Controls.OfType(Of Windows.Forms.ComboBox)().Single(Function(c) c.Text = "NewMonitorStep.xlsx").Text = file
                                            f.Controls.OfType(Of Windows.Forms.Button)().Single(Function(b) b.Text = "Save").PerformClick()
                                        Next
                                    End Sub
            dialog.Start()
            ' The button is found through the tsMonitorToolbar ToolStrip, searched recursively
            ' among the monitor's controls. The click runs the export, and the timer above handles
            ' its dialog.
            CType(monitor.Controls.Find("tsMonitorToolbar", True)(0), Windows.Forms.ToolStrip).Items("btnExportExcel").PerformClick()
            ' ExcelTextGet reads the saved workbook back as text, one line per row.
            Assert.True(ckOpenXML.ExcelTextGet(file, text, err), err)
            ' Lines are split on LF, empty ones dropped and each trimmed. This leaves the header
            ' row and two data rows, with cells separated by spaces.
            Assert.Equal({"RIGHT_NAME RIGHT_VALUE", "DRALANEX_ADM Y", "WS1 Y"}, text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub A_stored_procedure_runs_through_the_SOAP_service_of_the_older_HTTP_services()
        Using server As New StandIn()
            NewRoot(server)
            ' This SecFile points at /http-services, so the same procedure travels through the
            ' SOAP adminService instead of the JSON services.
            SaveSecFile("ELXOLD", server.Url & "/http-services")
            Dim ds As DataSet = Nothing
            Dim err = ""
            Assert.True(ThGdip.SqlGenericConnectAndGetRecordSet("ThubanExecSP", "[SecFile]:ELXOLD", ProfileSP, ds, err), err)
            ' Rows are read here by column name rather than position.
            Assert.Equal({"DRALANEX_ADM|Y", "WS1|Y"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("RIGHT_NAME") & "|" & r("RIGHT_VALUE")).ToArray())
            ' a procedure the server lacks: its SQL error text comes back
            Assert.False(ThGdip.SqlGenericConnectAndGetRecordSet("ThubanExecSP", "[SecFile]:ELXOLD", "StoredProcedureName=(NOPE) StoredProcedureParams=(A,string,1)", ds, err))
            ' Contains is used rather than Equal, so the error text may carry more than the
            ' server's message.
            Assert.Contains("Stored procedure NOPE not found", err)
        End Using
    End Sub

    ''' <summary>A class query (SQL connection type ThubanQuery) through the older HTTP services: the Invoice of the item found.</summary>
    Private Function QueriedInvoice(invoice As String, Optional criteria As String = "STATUS=NEW") As Object
        ' Each call starts its own server and seeds one INVOICES item with the given Invoice and
        ' STATUS NEW. It queries the Invoice field under the given criterion and returns the value
        ' from the first row, so a query that finds nothing makes the caller fail. The value is
        ' pasted into the seed JSON unescaped, so callers supply any JSON escapes themselves.
        Using server As New StandIn()
            NewRoot(server)
            SaveSecFile("ELXOLD", server.Url & "/http-services")
            server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": """ & invoice & """}, {""key"": ""STATUS"", ""value"": ""NEW""}]}")
            Dim ds As DataSet = Nothing
            Dim err = ""
            ' The command names the class, the fields to return and the criterion, each in
            ' Key=(value) form.
            Assert.True(ThGdip.SqlGenericConnectAndGetRecordSet("ThubanQuery", "[SecFile]:ELXOLD", "ElvenixClass=(INVOICES) FieldsToQuery=(Invoice) FieldsCriteria=(" & criteria & ")", ds, err), err)
            Return ds.Tables(0).Rows(0)("Invoice")
        End Using
    End Function

    <Fact>
    Public Sub A_class_query_through_the_older_HTTP_services_brings_the_field_values()
        Assert.Equal("A-1", QueriedInvoice("A-1"))
    End Sub

    <Fact>
    Public Sub A_stored_procedure_parameter_with_accents_reaches_the_SOAP_service_as_it_is()
        Using server As New StandIn()
            NewRoot(server)
            SaveSecFile("ELXOLD", server.Url & "/http-services")
            Dim ds As DataSet = Nothing
            Dim err = ""
            ' The parameters are separated by |, each given as name,type,value. The second value
            ' holds accented characters and spaces.
            Assert.True(ThGdip.SqlGenericConnectAndGetRecordSet("ThubanExecSP", "[SecFile]:ELXOLD", "StoredProcedureName=(ISP_CK_CREATE_RIGHT) StoredProcedureParams=(RIGHT_NAME_PARAM,string,FACTURAS|RIGHT_DESC_PARAM,string,Facturación del año)", ds, err), err)
            ' rights.txt in the server's data folder holds the values it received, joined by |. An
            ' exact match shows the accents arrived unchanged.
            Assert.Equal("FACTURAS|Facturación del año", File.ReadAllText(Path.Combine(server.Data, "rights.txt")).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub A_class_query_through_the_older_HTTP_services_undoes_the_XML_escapes_of_a_value()
        ' The argument carries \" escapes for the seed JSON. The expected A&B "1" <2> shows that
        ' &, quotes and angle brackets come back as plain characters, not XML escapes.
        Assert.Equal("A&B ""1"" <2>", QueriedInvoice("A&B \""1\"" <2>"))
    End Sub

    <Fact>
    Public Sub A_class_query_through_the_older_HTTP_services_finds_a_value_with_signs_in_its_criterion()
        ' The criterion holds +, # and %, signs that change meaning in a URL unless encoded. The
        ' item must still be found and its value returned intact.
        Assert.Equal("A+B #1 5%", QueriedInvoice("A+B #1 5%", "Invoice=A+B #1 5%"))
    End Sub

    <Fact>
    Public Sub Class_fields_load_when_the_value_list_of_an_SQL_field_has_no_values()
        ' Branch takes its values from SELECT NAME FROM BRANCHES, which yields no values here.
        ' Both fields must still load, in declared order.
        Using server As New StandIn(classes:="INVOICES=Invoice:string,Branch:string:SQL:SELECT NAME FROM BRANCHES")
            NewRoot(server)
            SaveSecFile("ELX", server.Url & "/jsonServices")
            Dim fields As List(Of ThField) = Nothing
            Dim err = ""
            Assert.True(ThubanJsonServices.ThubanUserGetClassFieldsDralanexFormat("", "", "[SecFile]:ELX", "", "", "INVOICES", "alice", fields, 3, err), err)
            Assert.Equal({"Invoice", "Branch"}, fields.Select(Function(f) f.FieldName).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Trays_list_only_those_with_content_and_a_tray_reads_into_a_DataSet()
        ' Two trays are declared, each as name=class|criterion. Only PENDING's criterion matches
        ' the item seeded below.
        Using server As New StandIn(trays:="PENDING=INVOICES|STATUS=NEW" & vbLf & "EMPTY=INVOICES|STATUS=NONE")
            NewRoot(server)
            SaveSecFile("ELX", server.Url & "/jsonServices")
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""A-1""}, {""key"": ""STATUS"", ""value"": ""NEW""}]}")
            Dim trays As List(Of String) = Nothing
            Dim err = ""
            ' With "true" passed, EMPTY, whose criterion matches nothing, is left out, so only
            ' PENDING is listed.
            Assert.True(ThubanJsonServices.ThubanTrayListGet("", "", "[SecFile]:ELX", "", "", "true", trays, 3, err), err)
            Assert.Equal({"PENDING"}, trays.ToArray())
            Dim ds As DataSet = Nothing
            ' The tray connection string names the web service and an empty user in Key=(value)
            ' form. The result table RESULT carries ITEM_ID, ITEM_CLASS and the class fields as
            ' columns.
            Assert.True(ThGdip.SqlGenericConnectAndGetRecordSet("ThubanTray", "ElvenixWebService=([SecFile]:ELX) ElvenixUser=()", "TrayToExecute=(PENDING)", ds, err), err)
            Dim row = ds.Tables("RESULT").Rows(0)
            ' The id returned by Seed must come back as the row's ITEM_ID.
            Assert.Equal(id, row("ITEM_ID"))
            Assert.Equal("INVOICES", row("ITEM_CLASS"))
            Assert.Equal("A-1", row("Invoice"))
        End Using
    End Sub

    <Fact>
    Public Sub The_integrated_connection_test_lists_the_classes_of_the_logged_in_user()
        Using server As New StandIn(classes:="INVOICES=Invoice:string" & vbLf & "ORDERS=Order:string")
            NewRoot(server)
            Dim user As New ThUserCredentials()
            Dim err = ""
            Assert.True(user.Login("alice", "s3cret", "", err), err)
            ' The connection test runs after a successful login with the right password.
            Assert.True(user.ElvenixTestIntegratedConnection(err), err)
            server.Stop()                                               ' the server goes away: the test reports it
            ' With the server stopped, the same call must now return False.
            Assert.False(user.ElvenixTestIntegratedConnection(err))
        End Using
    End Sub

    <Fact>
    Public Sub The_SecFile_connection_test_logs_in_with_the_stored_user()
        Using server As New StandIn()
            Dim root = NewRoot(server)
            Dim ctx = Functions.Security.SecFileTestContext.Default(root)
            Dim sf As New Functions.Security.SecFileThuban()
            SaveSecFile("BAD", server.Url & "/jsonServices", "alice", "wrong")
            ' getObject loads the named SecFile. This one stores a wrong password, so the test
            ' that follows must fail with a step saying the credentials are invalid.
            Assert.True(sf.getObject("BAD"))
            ' The asynchronous test is waited on through Result.
            Dim r = sf.TestAsync(ctx, Threading.CancellationToken.None).Result
            Assert.False(r.Success)
            Assert.Contains(r.Steps, Function(st) st.Message.Contains("User credentials are invalid"))
            SaveSecFile("ELX", server.Url & "/jsonServices")
            Assert.True(sf.getObject("ELX"))
            r = sf.TestAsync(ctx, Threading.CancellationToken.None).Result
            ' Once a SecFile with the right password is loaded, the same test passes. Its Summary
            ' serves as the failure message.
            Assert.True(r.Success, r.Summary)
        End Using
    End Sub

    <Fact>
    Public Sub An_expired_token_is_renewed_and_the_call_repeated()
        Using server As New StandIn()
            NewRoot(server)
            SaveSecFile("ELX", server.Url & "/jsonServices")
            Dim classes As List(Of String) = Nothing
            Dim err = ""
            ' The first call logs in and obtains a token that the restart below invalidates.
            Assert.True(ThubanJsonServices.ThubanUserGetClasses("", "", "[SecFile]:ELX", "", "", "search", classes, 3, err), err)
            server.Stop() : server.Start()                              ' a restarted server knows no token issued before
            ' The second call must still succeed with the stale token, so the client has to renew
            ' it and repeat the request. The single class INVOICES then confirms the repeated
            ' call's result.
            Assert.True(ThubanJsonServices.ThubanUserGetClasses("", "", "[SecFile]:ELX", "", "", "search", classes, 3, err), err)
            Assert.Equal({"INVOICES"}, classes.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub A_document_locked_through_the_JSON_services_is_unlocked_again()
        Using server As New StandIn()
            NewRoot(server)
            SaveSecFile("ELX", server.Url & "/jsonServices")
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""111-AA""}]}")
            Dim err = ""
            ' Passing True locks the seeded document and False unlocks it. server.Doc(id) exposes
            ' the stored locked flag checked after each call.
            Assert.True(ThubanJsonServices.ThubanDocumentBlock("", "", "[SecFile]:ELX", "", "", id, True, 3, err), err)
            Assert.True(CBool(server.Doc(id)("locked")))
            Assert.True(ThubanJsonServices.ThubanDocumentBlock("", "", "[SecFile]:ELX", "", "", id, False, 3, err), err)
            Assert.False(CBool(server.Doc(id)("locked")))
        End Using
    End Sub

    <Fact>
    Public Sub Elvenix_login_through_the_older_HTTP_services_uses_basic_authentication()
        Using server As New StandIn()
            NewRoot(server, "/http-services")
            Dim user As New ThUserCredentials()
            Dim err = ""
            ' The wrong password must be refused before the right one succeeds, which shows the
            ' credentials really are checked.
            Assert.False(user.Login("alice", "wrong", "", err))
            Assert.True(user.Login("alice", "s3cret", "", err), err)
            Assert.True(user.bIsAdmin)                                  ' the profile came through the SOAP stored procedure
            Assert.Contains("WS1", user.UserWorksetRights)
        End Using
    End Sub

    <Fact>
    Public Sub Elvenix_login_through_a_sign_in_page_uses_its_session_cookie()
        ' Users are given as name:password:rights. This password holds &, + and %, which must
        ' survive URL-encoding of the sign-in form.
        Using server As New StandIn(users:="alice:s3&c+r%et:DRALANEX_ADM,WS1")
            NewRoot(server, "/http-services")
            ' Pointing AuthenticationElvenixPreviousURL at the sign-in form makes the login go
            ' through that page before the services.
            ckConfig.oDralanexConfig.AuthenticationElvenixPreviousURL = server.Url & "/pkmslogin.form"
            Dim user As New ThUserCredentials()
            Dim err = ""
            Assert.False(user.Login("alice", "wrong", "", err))
            ' A refused sign-in is reported as no cookie having been created.
            Assert.Contains("no Cookie created", err)
            Assert.True(user.Login("alice", "s3&c+r%et", "", err), err)   ' the form's fields URL-encoded
            Assert.True(user.bIsAdmin)                                  ' the profile came with the cookie of a new sign-in
        End Using
    End Sub
End Class
