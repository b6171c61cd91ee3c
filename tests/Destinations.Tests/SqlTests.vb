Imports System.Data.Odbc
Imports System.Net.Sockets
Imports System.Threading
Imports Functions.Security

''' <summary>
''' MariaDB and PostgreSQL on loopback (Debian packages mariadb-server, postgresql, unixodbc, odbc-mariadb, odbc-postgresql;
''' run as root), started here when their port does not answer, each with a fresh database and user "dralanex" and a table
''' invoices(invoice, vendor). The program reaches them through its "ODBC" type with a connection string naming the driver
''' the packages register in /etc/odbcinst.ini (no DSN).
''' </summary>
Public Class SqlServers
    Implements IDisposable

    Public Const Password As String = "dralanex-pw"
    Private ReadOnly started As New List(Of String)

    Public Sub New()
        Up("mariadb", 3306)
        Up("postgresql", 5432)
        Run("mysql", "-uroot -e ""DROP DATABASE IF EXISTS dralanex; CREATE DATABASE dralanex; " &
            "CREATE OR REPLACE USER dralanex@localhost IDENTIFIED BY '" & Password & "'; GRANT ALL ON dralanex.* TO dralanex@localhost""")
        Run("runuser", "-u postgres -- psql -q -v ON_ERROR_STOP=1 -c ""DROP DATABASE IF EXISTS dralanex"" -c ""DROP ROLE IF EXISTS dralanex"" " &
            "-c ""CREATE ROLE dralanex LOGIN PASSWORD '" & Password & "'"" -c ""CREATE DATABASE dralanex OWNER dralanex""")
        For Each db In {"MariaDB", "PostgreSQL"}
            Using c As New OdbcConnection(ConnStr(db))
                c.Open()
                Call New OdbcCommand("CREATE TABLE invoices (invoice VARCHAR(20), vendor VARCHAR(40))", c).ExecuteNonQuery()
                For Each row In {({"123-AB", "ACME"}), ({"456-CD", "Globex"})}
                    Using cmd As New OdbcCommand("INSERT INTO invoices (invoice, vendor) VALUES (?, ?)", c)
                        cmd.Parameters.AddWithValue("invoice", row(0))
                        cmd.Parameters.AddWithValue("vendor", row(1))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        Next
    End Sub

    ''' <summary>The ODBC connection string of the server (MariaDB or PostgreSQL), with the given password.</summary>
    Public Shared Function ConnStr(db As String, Optional pwd As String = Password) As String
        Return If(db = "MariaDB", "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306", "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432") &
            ";Database=dralanex;Uid=dralanex;Pwd=" & pwd
    End Function

    Private Shared Function Answers(port As Integer) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Starts the service unless its port answers, and waits for the port.</summary>
    Private Sub Up(service As String, port As Integer)
        If Answers(port) Then Return
        Run("service", service & " start")
        started.Add(service)
        For i = 1 To 150
            If Answers(port) Then Return
            Thread.Sleep(100)
        Next
        Throw New InvalidOperationException(service & " does not answer on port " & port)
    End Sub

    Private Shared Sub Run(exe As String, args As String)
        Using p = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True})
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(exe & " " & args & ": " & err)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In started
            Try
                Run("service", s & " stop")
            Catch
            End Try
        Next
    End Sub
End Class

''' <summary>
''' The SQL jobs that take the "ODBC" type with a connection string, through the program's own code, against MariaDB and
''' PostgreSQL (SqlServers): the recognition clean-up rules FieldsSetfromSql and SelectFromList (ThOCRLib.StringCleanUp) and
''' the test of a Database SecFile of type ODBC (SecFiles manager).
''' </summary>
Public Class SqlTests
    Implements IClassFixture(Of SqlServers), IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "sql-tests-" & Guid.NewGuid().ToString("N")) & "/"

    Public Sub New(servers As SqlServers)
        Directory.CreateDirectory(root)
        Dim err = ""
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg"}
        Assert.True(ckConfig.RootPathSet(root, err), err)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(root, True)
        Catch
        End Try
    End Sub

    ''' <summary>A page of a document of a batch with the fields Invoice and Vendor, as the recognition runs on it.</summary>
    Private Shared Function NewPage(invoice As String) As alreTra.rulesContext
        Dim b As New ThBatch With {.WorksetName = "WS1", .BatchName = "B1"}
        b.FieldsDefinition = New List(Of ThField) From {New ThField With {.FieldName = "Invoice", .FieldScope = "Document"},
                                                       New ThField With {.FieldName = "Vendor", .FieldScope = "Document"}}
        Dim doc As New ThDocument With {.DocumentOrder = 1}
        doc.BatchParentSet(b)
        Dim page As New ThDocumentPage With {.PageOrder = 1}
        page.DocumentParentSet(doc)
        doc.Pages.Add(page)
        b.Documents.Add(doc)
        doc.FieldSetValue("Invoice", invoice, 1)
        Return New alreTra.rulesContext With {.ckBatch = b, .ckDocument = doc, .ckPage = page}
    End Function

    <Theory>
    <InlineData("MariaDB")>
    <InlineData("PostgreSQL")>
    Public Sub FieldsSetfromSql_sets_the_fields_of_the_row_found_and_refuses_a_value_not_in_the_table(db As String)
        Dim rule = "FieldsSetfromSql(,ODBC," & SqlServers.ConnStr(db) & ",SELECT vendor AS ""Vendor"" FROM invoices WHERE invoice = '[Invoice]')"
        Dim ctx = NewPage("456-CD"), text = "", err = ""
        Assert.True(ThOCRLib.StringCleanUp(ctx, text, "", {rule}, "", err), err)
        Assert.Equal("Globex", ctx.ckDocument.FieldGetValue("Vendor", 1))
        ctx = NewPage("999-ZZ")
        Dim results As List(Of alreTra.ckRuleExecResult) = Nothing
        Assert.True(ThOCRLib.StringCleanUp(ctx, text, "", {rule}, "", err, , results), err)   ' a failed rule is recorded, not raised
        Assert.Equal("Err", results.Single().Status)
        Assert.Equal(MelnoRo.Localizations.ckLocalizations.SQL_NoRecordFound, results.Single().ErrMsg)
        Assert.Equal("", ctx.ckDocument.FieldGetValue("Vendor", 1))
    End Sub

    <Theory>
    <InlineData("MariaDB")>
    <InlineData("PostgreSQL")>
    Public Sub SelectFromList_picks_the_table_value_the_text_names(db As String)
        Dim text = "Invoice 77 from Gl0bex Ltd", err = ""                          ' one letter misread
        Assert.True(ThOCRLib.StringCleanUp(NewPage(""), text, "", {"SelectFromList(ODBC," & SqlServers.ConnStr(db) & ",SELECT vendor FROM invoices,70,MostConfident)"}, "", err), err)
        Assert.Equal("Globex", text)
    End Sub

    <Theory>
    <InlineData("MariaDB")>
    <InlineData("PostgreSQL")>
    Public Sub The_test_of_an_ODBC_database_SecFile_opens_the_connection(db As String)
        Dim sf As New SecFileDatabase()
        Assert.True(sf.saveConfig("db1", "ODBC", SqlServers.ConnStr(db)))
        Assert.True(sf.getObject("db1"))
        Dim r = sf.TestAsync(SecFileTestContext.Default(root), CancellationToken.None).Result
        Assert.True(r.Success, r.Summary)
    End Sub

    <Fact>
    Public Sub The_SecFile_test_reports_the_refused_password()
        Dim sf As New SecFileDatabase()
        Assert.True(sf.saveConfig("bad", "ODBC", SqlServers.ConnStr("PostgreSQL", "wrong")))
        Assert.True(sf.getObject("bad"))
        Dim r = sf.TestAsync(SecFileTestContext.Default(root), CancellationToken.None).Result
        Assert.False(r.Success)
        Assert.Contains(r.Steps, Function(s) s.Message.Contains("password authentication failed"))
    End Sub
End Class
