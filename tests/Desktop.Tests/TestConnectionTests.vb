Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' The "test connection" buttons of the workset configuration panel and of frmConfigApp, each raised on its button
''' as a click raises it, against a server or stand-in on this machine. Not here: SQL Server (no server on this machine; the workset's SQL checks take SQL Server SecFiles)
''' and plain FTP (its check is the SFTP one's with another SecFile type).
''' </summary>
Public Class TestConnectionTests
    Public Sub New(output As Xunit.Abstractions.ITestOutputHelper)
        Desk.Log = Sub(m) output.WriteLine("message: " & m)
    End Sub

    Private Shared Sub ClickOn(d As Desk, button As String)
        ' OnClick is protected on Control, so it is reached by reflection; invoking it raises
        ' Click the way a user's click does, and the button's handlers run before Invoke returns.
        ' DoEvents then pumps any window messages the handlers queued, so their effects are in
        ' place before the test asserts.
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(d.Member(button), {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    Private Shared Function Items(d As Desk, combo As String) As String()
        ' Each entry of the combo's Items collection is converted with CStr and kept in list
        ' order, so Assert.Equal against an array also checks the order in which the check filled
        ' the combo.
        Return CType(d.Member(combo).Items, IEnumerable).Cast(Of Object).Select(Function(x) CStr(x)).ToArray()
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused loopback port. The listener is stopped straight
        ' after the port is read, so the server started next can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : FreePort = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
    End Function

    ''' <summary>A server process on a free loopback port, waited for until it answers.</summary>
    Private Shared Function Serve(exe As String, args As String, port As Integer) As Process
        ' Both output streams are redirected and read asynchronously on the next line, so a chatty
        ' server cannot fill its pipe and stall while the test waits on it.
        Dim p = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        p.BeginOutputReadLine() : p.BeginErrorReadLine()
        ' The process counts as ready once a TCP connect to the port succeeds. There are 150 tries
        ' with 100 ms between them, so a server has about 15 seconds to start listening.
        For i = 1 To 150
            Try
                ' Returning inside the Using block disposes the probe client. The connection only
                ' proves that something is listening.
                Using c As New TcpClient() : c.Connect(IPAddress.Loopback, port) : Return p : End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' The process is killed before throwing, so a server that never answers does not outlive
        ' the test.
        p.Kill()
        Throw New InvalidOperationException(exe & " does not answer on port " & port)
    End Function

    ''' <summary>The Elvenix server stand-in (stubs/ElvenixServer) on a free port, with user alice and two classes.</summary>
    Private Shared Function Elvenix(ByRef url As String) As Process
        ' Each call gets its own temporary data folder, so runs and tests do not share users or
        ' classes.
        Dim port = FreePort(), data = Path.Combine(Path.GetTempPath(), "desktop-elvenix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(data)
        File.WriteAllText(Path.Combine(data, "users.txt"), "alice:s3cret:DRALANEX_ADM,WS1")
        ' There are two classes, one per line, and the input and publish checks are expected to
        ' list them in this order: INVOICES, ORDERS.
        File.WriteAllText(Path.Combine(data, "classes.txt"), "INVOICES=Invoice:string" & vbLf & "ORDERS=Order:string")
        File.WriteAllText(Path.Combine(data, "trays.txt"), "PENDING=INVOICES|STATUS=NEW")
        ' The URL is handed back through the ByRef argument because the function's return value is
        ' the server process.
        url = "http://127.0.0.1:" & port & "/elvenix/jsonServices"
        ' The executable path is relative to the test output folder. It and the data folder are
        ' quoted so that paths with spaces stay one argument each.
        Return Serve("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../ElvenixServer/ElvenixServer.exe") & """ " & port & " """ & data & """", port)
    End Function

    <Fact>
    Public Sub Elvenix_input_and_publish_checks_list_the_classes_of_the_SecFile_user()
        Dim url = ""
        ' Kill in Finally stops the server even when an assertion fails. The Using block then
        ' releases the process handle.
        Using server = Elvenix(url)
            Try
                ' The second delegate saves the SecFile the first one relies on. The input check
                ' and the publish check each fill their own combo with the classes the server
                ' lists for that user.
                Desk.Run(Sub(d)
                             d.Member("cmbThubanInputMode").Text = "ELX"
                             ClickOn(d, "btnThubanInputCheckConnection")
                             Assert.Equal({"INVOICES", "ORDERS"}, Items(d, "cmbThubanInputFieldsCriteriaClass"))
                             d.Member("cmbThubanPublishMode").Text = "ELX"
                             ClickOn(d, "btnThubanCheckHttpConnection")
                             Assert.Equal({"INVOICES", "ORDERS"}, Items(d, "txt_Thuban_Class"))
                         End Sub, Sub(d) Assert.True(New Functions.Security.SecFileThuban().saveConfig("ELX", "", "", url, "alice", "s3cret")))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Config_dialog_Elvenix_checks_log_in_at_the_server()
        Dim url = ""
        Using server = Elvenix(url)
            Try
                Desk.Run(Sub(d)
                             ' The handler only acts on frmConfigApp and returns False for any
                             ' other form. BeginInvoke postpones filling fields and clicking until
                             ' the dialog's message loop is running, and Close at the end lets the
                             ' click on btnConfigApp return so the assertion can run.
                             d.OnDialog = Function(f)
                                              If f.GetType().Name <> "frmConfigApp" Then Return False
                                              f.BeginInvoke(New Action(Sub()
                                                                           ' This searches every nested control of the form by
                                                                           ' name. First throws if a name is missing, which
                                                                           ' fails the test.
                                                                           Dim c = Function(n As String) Desk.AllControls(f).First(Function(x) x.Name = n)
                                                                           For Each p In {"txtAuthenticateThuban", "txtConfigEngineThuban"}   ' authentication tab, configuration engine tab
                                                                               ' The two tabs use the same name stem, so one loop
                                                                               ' sets the endpoint, user and password on both: for
                                                                               ' example, txtAuthenticateThuban becomes
                                                                               ' txtAuthenticateThubanEndPoint.
                                                                               c(p & "EndPoint").Text = url : c(p & "User").Text = "alice" : c(p & "Pass").Text = "s3cret"
                                                                           Next
                                                                           For Each b In {"btnAuthenticateThubanCheckConnection", "btnThubanConfigEngineThubanCheckConnection"}
                                                                               ' This is the same reflective OnClick as ClickOn,
                                                                               ' called here without DoEvents because the code
                                                                               ' already runs on the dialog's UI thread.
                                                                               GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c(b), {EventArgs.Empty})
                                                                           Next
                                                                           f.Close()
                                                                       End Sub))
                                              Return True
                                          End Function
                             d.Click("btnConfigApp")
                             ' Each of the two check buttons is expected to log one success
                             ' message, so exactly two messages must match.
                             Assert.Equal(2, d.Messages.Where(Function(m) m.Contains(MelnoRo.Localizations.ckLocalizations.Thuban_CheckConectionOK)).Count())
                         End Sub)
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SharePoint_check_lists_the_libraries_of_the_site()
        Dim spRoot = Path.Combine(Path.GetTempPath(), "desktop-sp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(spRoot, "sp.local", "sites", "dms", "Invoices"))
        Environment.SetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT", spRoot)
        Desk.Run(Sub(d)
                     d.Member("cmbSharepointInputSecFile").Text = "SP1"
                     ClickOn(d, "btnSharepointInputCheckLibrary")
                     Dim lv As ListView = d.Member("lvSharepointInputLists")
                     Assert.Contains("Invoices", lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                 End Sub, Sub(d) Assert.True(New Functions.Security.SecFileSharepoint().saveConfig("SP1", 1, "", "", "https://sp.local/sites/dms", "user", "pw")))
    End Sub

    <Fact>
    Public Sub S3_check_lists_the_buckets_of_the_SecFile_account()
        Dim port = FreePort()
        Using moto = Serve("python3", "-m moto.server -H 127.0.0.1 -p " & port, port)
            Try
                ' The AWS SDK reads this variable and sends S3 calls to the local server instead
                ' of the public endpoint.
                Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", "http://127.0.0.1:" & port)
                ' A path-style PUT on /dralanex-out creates that bucket, and it is the only bucket
                ' the check should then list.
                Using wc As New WebClient() : wc.UploadString("http://127.0.0.1:" & port & "/dralanex-out", "PUT", "") : End Using
                Desk.Run(Sub(d)
                             d.Member("cmbOutputAmazonSecFile").Text = "aws1"
                             ClickOn(d, "btnOutputAmazonCheck")
                             Assert.Equal({"dralanex-out"}, Items(d, "cmbOutputAmazonBucket"))
                         End Sub, Sub(d) Assert.True(New Functions.Security.SecFileAmazon().saveConfig("aws1", "AKIDLOCALTEST", "local-secret", "us-east-1")))
            Finally
                moto.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SOAP_check_posts_the_envelope_and_shows_the_answer()
        ' The port comes from the system. The received text collects the request headers and body
        ' so the assertions can inspect what the program sent.
        Dim listener As New TcpListener(IPAddress.Loopback, 0), received = ""
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' The thread serves exactly one connection and then ends. It is a background thread, so a
        ' check that never connects does not keep the test host alive.
        Dim service As New Threading.Thread(Sub()                ' a SOAP service on loopback: answers the one envelope it gets
                                                Using c = listener.AcceptTcpClient(), st = c.GetStream()
                                                    Dim r As New StreamReader(st), line = r.ReadLine(), length = 0
                                                    ' Headers end at the first empty line. In VB a
                                                    ' Nothing string compares equal to "", so the loop
                                                    ' also stops if the stream ends early.
                                                    Do While line <> ""
                                                        received &= line & vbLf
                                                        ' "Content-Length:" is 15 characters long, so
                                                        ' Substring(15) keeps the number: "Content-Length:
                                                        ' 120" gives 120.
                                                        If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim())
                                                        line = r.ReadLine()
                                                    Loop
                                                    ' The array bound is length - 1, so the buffer holds
                                                    ' exactly length characters. A length of 0 gives an
                                                    ' empty array.
                                                    Dim buf(length - 1) As Char
                                                    r.ReadBlock(buf, 0, length)
                                                    received &= New String(buf)
                                                    Dim body = "<?xml version=""1.0""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><PingResponse>pong</PingResponse></soap:Body></soap:Envelope>"
                                                    ' The response declares body.Length and closes the
                                                    ' connection after one exchange, so the client knows
                                                    ' where the answer ends.
                                                    Dim answer = Text.Encoding.UTF8.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
                                                    st.Write(answer, 0, answer.Length)
                                                End Using
                                            End Sub) With {.IsBackground = True}
        service.Start()
        Try
            Desk.Run(Sub(d)
                         d.Member("txtWebServiceEndpoint").Text = "http://127.0.0.1:" & port & "/soap"
                         d.Member("txtWebServiceSOAPAction").Text = "urn:Ping"
                         d.Member("txtWebServiceSOAPEnvelope").Text = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><Ping/></soap:Body></soap:Envelope>"
                         ClickOn(d, "btnWebServiceSOAPCheck")
                         Assert.Contains("urn:Ping", received)
                         Assert.Contains("<Ping/>", received)
                         ' The check is expected to report the service's answer in a message, so
                         ' the PingResponse text must appear among the logged messages.
                         Assert.Contains(d.Messages, Function(m) m.Contains("<PingResponse>pong</PingResponse>"))
                     End Sub)
        Finally
            ' Stopping the listener in Finally frees the port even when the check or an assertion
            ' fails.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SOAP_check_posts_accented_text_and_the_credentials_of_the_envelope_as_UTF8_XML()
        Dim port = FreePort(), received = ""
        Dim http As New HttpListener()
        ' HttpListener takes care of HTTP framing, and the thread reads the request body as raw
        ' bytes.
        http.Prefixes.Add("http://127.0.0.1:" & port & "/")
        http.Start()
        Dim service As New Threading.Thread(Sub()                ' the bytes of the one envelope it gets, read as UTF-8
                                                Dim c = http.GetContext()
                                                Using ms As New MemoryStream()
                                                    c.Request.InputStream.CopyTo(ms)
                                                    ' The bytes are decoded as UTF-8, so accented
                                                    ' characters only come back intact if the program
                                                    ' sent UTF-8.
                                                    received = Text.Encoding.UTF8.GetString(ms.ToArray())
                                                End Using
                                                Dim body = Text.Encoding.UTF8.GetBytes("<PingResponse>pong</PingResponse>")
                                                c.Response.ContentType = "text/xml"
                                                c.Response.OutputStream.Write(body, 0, body.Length)
                                                c.Response.Close()
                                            End Sub) With {.IsBackground = True}
        service.Start()
        Try
            Desk.Run(Sub(d)
                         d.Member("txtWebServiceEndpoint").Text = "http://127.0.0.1:" & port & "/soap"
                         d.Member("txtWebServiceSOAPAction").Text = "urn:Ping"
                         d.Member("txtWebServiceUser").Text = "ana<1>"
                         d.Member("txtWebServicePass").Text = "p&ss"
                         ' [UserName] and [UserPass] are replaced with the user and password
                         ' fields. Because "ana<1>" and "p&ss" contain < and &, XElement.Parse
                         ' only succeeds and returns the original values if the substitution
                         ' escapes them, for example as ana&lt;1&gt;.
                         d.Member("txtWebServiceSOAPEnvelope").Text = "<Ping><u>[UserName]</u><p>[UserPass]</p>Peña, año 2024</Ping>"
                         ClickOn(d, "btnWebServiceSOAPCheck")
                         Dim ping = Xml.Linq.XElement.Parse(received)             ' the envelope as the service reads it
                         ' LastNode is the text node that follows <p>. It has no characters to
                         ' escape, so its ToString equals the plain text.
                         Assert.Equal("ana<1>|p&ss|Peña, año 2024", ping.Element("u").Value & "|" & ping.Element("p").Value & "|" & ping.LastNode.ToString())
                     End Sub)
        Finally
            http.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Mail_check_lists_the_folders_of_the_mailbox()
        ' the cloud stand-in (stubs/CloudStandIn: Azure sign-in over TLS and Graph mail); Mono trusts its certificate, as Cloud.Tests does
        Dim port = FreePort(), tls = FreePort(), config = Path.Combine(Path.GetTempPath(), "desktop-cloud-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        Using cloud = Serve("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../CloudStandIn/CloudStandIn.exe") & """ " & port & " " & tls, port)
            Try
                Dim pem = Path.Combine(config, "standin.pem")
                ' The certificate file is turned into PEM by Base64-encoding its bytes between
                ' BEGIN and END lines, so that cert-sync can import it.
                File.WriteAllText(pem, "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(File.ReadAllBytes(Path.Combine(config, ".mono", "httplistener", tls & ".cer")), Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
                Process.Start(New ProcessStartInfo("cert-sync", "--quiet --user """ & pem & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
                Desk.Run(Sub(d)
                             d.Member("cmbEmailInputSecFile").Text = "azure"
                             d.Member("txtEmailInputMailboxName").Text = "desk@example.test"
                             ClickOn(d, "btnEmailInputVerify")
                             Assert.Contains("Inbox", Items(d, "cmbEmailInputFolderName"))
                         End Sub, Sub(d)
                                      ' The general startup settings are pipe-separated key=value
                                      ' pairs. They point the program's Graph calls at the plain
                                      ' HTTP port and its sign-in at the TLS port.
                                      ckConfig.oDralanexConfig.GeneralStartupConfigs = "AzureGraphUrl=http://127.0.0.1:" & port & "|AzureLoginUrl=https://127.0.0.1:" & tls
                                      Dim err = ""
                                      Assert.True(New Functions.Security.SecFileAzure().saveConfig("azure", "AcquireTokenForClient", "tenant1", "app-1", "app-secret", "", "", "", err), err)
                                  End Sub)
            Finally
                cloud.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SFTP_checks_of_capture_and_release_connect_to_the_server()
        ' OpenSSH's sshd on loopback port 22 (the session takes a host name only), root signing in with a key made here
        Dim dir = Path.Combine(Path.GetTempPath(), "desktop-sftp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' OpenSSH's sshd needs this directory for privilege separation and refuses to start
        ' without it.
        Directory.CreateDirectory("/run/sshd")
        For Each k In {"hostkey", "userkey"}
            ' Each key is an ed25519 pair with an empty passphrase. It writes k and k.pub into the
            ' test folder: hostkey for the server and userkey for the client.
            Process.Start("ssh-keygen", "-q -t ed25519 -N """" -f " & dir & "/" & k).WaitForExit()
        Next
        ' The configuration allows only key log-in for root. StrictModes is off because the keys
        ' live in a temporary folder whose permissions sshd would otherwise reject.
        File.WriteAllText(dir & "/sshd_config", String.Join(vbLf, {"ListenAddress 127.0.0.1", "Port 22", "HostKey " & dir & "/hostkey",
            "AuthorizedKeysFile " & dir & "/userkey.pub", "PasswordAuthentication no", "PermitRootLogin prohibit-password",
            "StrictModes no", "UsePAM no", "PidFile " & dir & "/sshd.pid", "Subsystem sftp internal-sftp"}) & vbLf)
        ' Serve waits on port 22, the port this sshd_config sets.
        Using sshd = Serve("/usr/sbin/sshd", "-D -e -f " & dir & "/sshd_config", 22)
            Try
                Desk.Run(Sub(d)
                             d.Member("cmbInputFtpSecFile").Text = "sftp1"
                             ClickOn(d, "btnInputFTPCheckConnection")
                             d.Member("cmbExportToFTPSecFile").Text = "sftp1"
                             ClickOn(d, "btnxportToFTPSecFileTest")
                             ' The capture check and the release check each must log the success
                             ' message once, giving two in total.
                             Assert.Equal(2, d.Messages.Where(Function(m) m.Contains(MelnoRo.Localizations.ckLocalizations.FTPConnectionOK)).Count())
                         End Sub, Sub(d)
                                      Dim err = ""
                                      ' The password is empty and the private key path is given,
                                      ' which matches the key-only sshd configuration above.
                                      Assert.True(New Functions.Security.SecFileSftp().saveConfig("sftp1", "SFTP", "127.0.0.1", "root", "", False, dir & "/userkey", err), err)
                                  End Sub)
            Finally
                sshd.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>The barcode check reads the page in the viewer through the Softek reader, which sits beside the program.</summary>
    <Fact>
    Public Sub Barcode_check_reads_the_code_of_the_page_in_the_viewer()
        ' The test name and the reader DLL are passed together. When the call returns True, this
        ' run ends here without running the check.
        If Desk.RanInProgramFolder("Desktop.Tests.TestConnectionTests.Barcode_check_reads_the_code_of_the_page_in_the_viewer", "SoftekBarcodeNet.dll") Then Return
        Desk.Run(Sub(d)
                     Dim err = ""
                     ' Document 1, page 1 of the batch saved by the second delegate is opened in
                     ' the viewer, and the barcode check reads that current page.
                     Assert.True(d.Main.oThThumbs.DocumentViewerShow(1, 1, "", "", False, err), err)   ' the page the user opens in the viewer
                     Assert.NotNull(d.Main.oThThumbs.oThDocumentViewer.oThCurrentPage)
                     ClickOn(d, "btnCheckBarcodes")
                     Assert.Contains(d.Messages, Function(m) m.Contains("1 Barcodes Detected!") AndAlso m.Contains("DRV-1"))
                 End Sub, Sub(d)
                              Dim b As New ThBatch(), doc As ThDocument = Nothing, err = ""
                              Assert.True(b.BatchStartup("WS1", "", "B1", err), err)
                              Assert.True(b.DocumentAdd(doc, err), err)
                              ' The page is a 400 by 200 white bitmap. The 300 by 100 code drawn
                              ' at (50, 50) reaches 350 by 150, so it lies fully inside the page.
                              Dim page As New Drawing.Bitmap(400, 200)
                              Using g = Drawing.Graphics.FromImage(page), code = New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.CODE_128,
                                      .Options = New ZXing.Common.EncodingOptions With {.Width = 300, .Height = 100, .Margin = 20}}.Write("DRV-1")
                                  g.Clear(Drawing.Color.White)
                                  g.DrawImage(code, 50, 50)
                              End Using
                              Assert.True(doc.PagesInsertFromImages(New List(Of Drawing.Bitmap) From {page}, 1, err, True), err)
                              ' The batch is saved so that the first delegate can open the
                              ' document and page it added.
                              Assert.True(b.BatchSave(True))
                          End Sub)
    End Sub
End Class
