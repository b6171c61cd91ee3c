Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports Functions.Security

''' <summary>
''' The cloud stand-in (stubs/CloudStandIn: Azure sign-in over TLS and Graph mail) on free loopback ports; Mono trusts its
''' certificate, as Cloud.Tests does. The program reaches it through the general settings AzureGraphUrl and AzureLoginUrl.
''' </summary>
Public Class GraphStandIn
    Implements IDisposable

    ''' <summary>
    ''' Url is the plain HTTP base used for Graph and token calls, and LoginUrl is the TLS address
    ''' used for sign-in.
    ''' </summary>
    Public ReadOnly Url As String, LoginUrl As String
    Private ReadOnly proc As Process, config As String

    Public Sub New()
        Dim port = FreePort(), tls = FreePort()
        config = Path.Combine(Path.GetTempPath(), "dest-cloud-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)          ' the stand-in keeps its certificate, and this process its trusted roots, there
        proc = Start(port, tls)
        Url = "http://127.0.0.1:" & port
        LoginUrl = "https://127.0.0.1:" & tls
        Dim pem = Path.Combine(config, "standin.pem")
        File.WriteAllText(pem, "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(File.ReadAllBytes(Path.Combine(config, ".mono", "httplistener", tls & ".cer")), Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        ' WaitForExit makes sure the certificate is trusted before any test signs in over TLS.
        Process.Start(New ProcessStartInfo("cert-sync", "--quiet --user """ & pem & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>mono CloudStandIn.exe on the port (and the TLS port, 0: none), once it says it listens.</summary>
    Public Shared Function Start(port As Integer, tls As Integer) As Process
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../CloudStandIn/CloudStandIn.exe"))
        Dim p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & If(tls > 0, " " & tls, "")) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim line = p.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.Contains("listening") Then Throw New InvalidOperationException("stand-in did not start: " & p.StandardError.ReadToEnd())
        Return p
    End Function

    ''' <summary>A Graph GET of a mailbox path with a token of the stand-in's sign-in, as a mail client reads the mailbox.</summary>
    Public Function GraphGet(mailboxPath As String) As String
        Using wc As New WebClient()
            ' A new token is fetched on every call, so each GET signs in afresh.
            wc.Headers("Authorization") = "Bearer " & Token()
            Return wc.DownloadString(Url & "/v1.0/users/" & mailboxPath)
        End Using
    End Function

    Public Function Token() As String
        Using wc As New WebClient()
            ' The access_token is pulled out of the JSON reply with a regular expression. When
            ' nothing matches, Groups(1).Value is an empty string.
            Return System.Text.RegularExpressions.Regex.Match(wc.UploadString(Url & "/tenant1/oauth2/v2.0/token", "grant_type=client_credentials"), """access_token"":""([^""]+)""").Groups(1).Value
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' HasExited avoids killing a process that has already ended. WaitForExit lets the process
        ' release its files before the folder is deleted.
        If Not proc.HasExited Then proc.Kill()
        proc.WaitForExit()
        ' Deleting the folder is best effort, and a failure leaves the temporary folder behind.
        Try
            Directory.Delete(config, True)
        Catch
        End Try
    End Sub
End Class

' Release to SharePoint and by mail, capture from SharePoint and from mail (Graph), as the workset settings choose them.
' SharePoint is the CSOM stand-in (stubs/Microsoft.SharePoint.Client.cs): the site https://sp.local/sites/dms is the folder
' <root>/sp/sp.local/sites/dms, a library a sub-folder. Mail goes through Graph at the cloud stand-in, signed in with an Azure
' SecFile (AcquireTokenForClient). Adding a captured file to a batch stops at the licence check (no licence here): the
' capture tests assert that refusal and go on from the step behind it.
Public Class SharePointMailTests
    Implements IClassFixture(Of GraphStandIn), IDisposable

    Private ReadOnly cloud As GraphStandIn
    ''' <summary>
    ''' The trailing slash lets paths be built by plain concatenation, for example root &amp;
    ''' "Temp".
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "dest-spmail-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly site As String = root & "sp/sp.local/sites/dms/"
    Private ReadOnly box As String = Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.test"   ' a mailbox of this test only

    Public Sub New(graph As GraphStandIn)
        cloud = graph
        Directory.CreateDirectory(site)
        Dim err = ""
        ' The global configuration is replaced for every test. This also undoes the Graph URL that
        ' Release_mail_fails_when_Graph_refuses_the_token changes.
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg",
                                                              .GeneralStartupConfigs = "AzureGraphUrl=" & cloud.Url & "|AzureLoginUrl=" & cloud.LoginUrl}
        Assert.True(ckConfig.RootPathSet(root, err), err)
        ' A session is created only when none exists, because the field is shared across tests.
        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()   ' the session the desktop opens at start
        Environment.SetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT", root & "sp")
        Assert.True(New SecFileSharepoint().saveConfig("sp1", 1, "", "", "https://sp.local/sites/dms", "user", "pw"))
        Assert.True(New SecFileAzure().saveConfig("azure", "AcquireTokenForClient", "tenant1", "app-1", "app-secret", "", "", "", err), err)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(root, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The upload name uses a field placeholder: with Invoice set to 123-AB, the file is named
    ''' INV-123-AB, as the release test looks for.
    ''' </summary>
    Private Function SharePointRelease(library As String) As ThBatch
        Return NewBatch(root, "<cb_ReleaseSharepoint>True</cb_ReleaseSharepoint><cmbOutputSharepointSecFile>sp1</cmbOutputSharepointSecFile>" &
                        "<txtOutputSharepointLibraryName>" & library & "</txtOutputSharepointLibraryName><txtOutputSharepointUploadName>INV-[Invoice]</txtOutputSharepointUploadName>")
    End Function

    <Fact>
    Public Sub Release_uploads_the_document_and_its_fields_to_the_SharePoint_library()
        Directory.CreateDirectory(site & "Invoices")
        System.IO.File.WriteAllText(site & "Invoices/_fields.txt", "Invoice")                ' the library's columns
        Dim b = SharePointRelease("Invoices")
        Dim doc = AddDocument(b, PageFile(root & "p1.png"), "123-AB")
        Dim err = ""
        Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
        Assert.Equal("RELEASED", doc.DocumentState)
        ' The extension is not fixed, so a wildcard is used. The .fields.json sidecar is excluded
        ' so that Single finds only the document.
        Dim file = Directory.GetFiles(site & "Invoices", "INV-123-AB.*").Single(Function(f) Not f.EndsWith(".json"))
        ' A released PDF starts with the %PDF header.
        Assert.StartsWith("%PDF", System.IO.File.ReadAllText(file))
        Assert.Contains("""Invoice"": ""123-AB""", System.IO.File.ReadAllText(file & ".fields.json"))
    End Sub

    <Fact>
    Public Sub Release_to_a_library_the_site_lacks_fails_with_the_server_message()
        Dim b = SharePointRelease("Archive")
        Dim doc = AddDocument(b, PageFile(root & "p1.png"), "123-AB")
        Dim err = ""
        Assert.False(b.BatchPublish(root & "Temp", 0, 0, "", err))
        Assert.Contains("La lista no existe: Archive", err)                      ' the site's answer
        Assert.NotEqual("RELEASED", doc.DocumentState)
        Assert.False(Directory.Exists(site & "Archive"))
    End Sub

    <Fact>
    Public Sub SharePoint_capture_downloads_the_item_the_criteria_select_up_to_the_licence_check()
        Dim page = PageFile(site & "Inbox/scan2.png")
        PageFile(site & "Inbox/scan1.png")
        ' Only scan2 has Status New, so the CAML Eq filter in the criteria must select it and skip
        ' scan1.
        System.IO.File.WriteAllText(site & "Inbox/scan1.png.fields.json", "{""Status"": ""Done""}")
        System.IO.File.WriteAllText(site & "Inbox/scan2.png.fields.json", "{""Status"": ""New""}")
        ' The CAML query is escaped because it is stored as the text of an element in the settings
        ' XML.
        Dim b = NewBatch(root, "<chkSharepointInput>True</chkSharepointInput><cmbSharepointInputSecFile>sp1</cmbSharepointInputSecFile>" &
                         "<txtSharepointInputLibrary>Inbox</txtSharepointInputLibrary><rtSharepointInputCriteria>" &
                         SecurityElement.Escape("<View><Query><Where><Eq><FieldRef Name='Status'/><Value Type='Text'>New</Value></Eq></Where></Query></View>") &
                         "</rtSharepointInputCriteria>")
        Dim err = "", id = ""
        Assert.True(b.CaptureFromSharepoint(err, False, 1, id), err)             ' as the background workset processing calls it
        Assert.Contains("availabilityCheck", err)                               ' the add of the file was refused
        Assert.Equal("scan2.png", id)
        Assert.Empty(b.Documents)
        ' The file downloaded into root/Temp must be byte-identical to the one in the library.
        Dim got = Directory.GetFiles(root & "Temp", "*.png").Single()
        Assert.Equal(System.IO.File.ReadAllBytes(page), System.IO.File.ReadAllBytes(got))
        ' Adding the downloaded file directly shows that the step after the refused licence check
        ' works on it.
        Assert.True(System.IO.File.Exists(AddDocument(b, got, "1").Pages.Single().PagePath))
    End Sub

    Private Function MailRelease() As ThBatch
        ' The subject and body use the [Invoice] placeholder, so a document with Invoice 123-AB is
        ' mailed as "Invoice 123-AB" with body "Released 123-AB", with the file attached.
        Return NewBatch(root, "<cbReleaseEmail>True</cbReleaseEmail><cmbOutputEmailSecFile>azure</cmbOutputEmailSecFile><txtOutputEmailMailbox>robot@example.test</txtOutputEmailMailbox>" &
                        "<txtOutputEmailTo>" & box & "</txtOutputEmailTo><txtOutputEmailSubject>Invoice [Invoice]</txtOutputEmailSubject><rtOutputEmailBody>Released [Invoice]</rtOutputEmailBody>" &
                        "<cmbOutputEmailHtmlFormat>Text</cmbOutputEmailHtmlFormat><chkOutputEmailAddFile>True</chkOutputEmailAddFile>")
    End Function

    <Fact>
    Public Sub Release_mails_the_document_through_Graph()
        Dim b = MailRelease()
        Dim doc = AddDocument(b, PageFile(root & "p1.png"), "123-AB")
        Dim err = ""
        Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
        Assert.Equal("RELEASED", doc.DocumentState)
        Dim inbox = cloud.GraphGet(box & "/mailFolders/inbox/messages")
        Assert.Contains("""subject"":""Invoice 123-AB""", inbox)
        Assert.Contains("""content"":""Released 123-AB""", inbox)
        Assert.Contains("""hasAttachments"":true", inbox)
    End Sub

    <Fact>
    Public Sub Release_mail_fails_when_Graph_refuses_the_token()
        Dim port = GraphStandIn.FreePort()
        Using other = GraphStandIn.Start(port, 0)                              ' a Graph server that did not issue the sign-in's token
            Try
                ' Only Graph is moved to the other server. The constructor of the next test
                ' restores both URLs.
                ckConfig.oDralanexConfig.GeneralStartupConfigs = "AzureGraphUrl=http://127.0.0.1:" & port & "|AzureLoginUrl=" & cloud.LoginUrl
                Dim b = MailRelease()
                Dim doc = AddDocument(b, PageFile(root & "p1.png"), "123-AB")
                Dim err = ""
                Assert.False(b.BatchPublish(root & "Temp", 0, 0, "", err))
                Assert.Contains("InvalidAuthenticationToken", err)
                Assert.NotEqual("RELEASED", doc.DocumentState)
            Finally
                other.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' markRead is the default folder action. Captured mail goes to root/mail, and mail that fails
    ''' goes to root/Error.
    ''' </summary>
    Private Function MailCapture(folder As String, Optional action As String = "markRead") As ThBatch
        Directory.CreateDirectory(root & "mail")
        Directory.CreateDirectory(root & "out")                                    ' a published batch is released to this folder
        Return NewBatch(root, "<cb_ReleaseFileSystem>True</cb_ReleaseFileSystem><txt_RealeasePath>" & root & "out</txt_RealeasePath><chkEmailInput>True</chkEmailInput><cmbEmailInputSecFile>azure</cmbEmailInputSecFile><txtEmailInputMailboxName>" & box & "</txtEmailInputMailboxName>" &
                        "<cmbEmailInputFolderName>" & folder & "</cmbEmailInputFolderName><txtEmailInputDownloadPath>" & root & "mail</txtEmailInputDownloadPath>" &
                        "<txtInputFSErrorDir>" & root & "Error</txtInputFSErrorDir><cmbEmailInputAction>" & action & "</cmbEmailInputAction><rtEmailInputAcceptedFormats>PNG</rtEmailInputAcceptedFormats><rtEmailInputFields>Invoice=[MAIL_SUBJECT]</rtEmailInputFields>")
    End Function

    <Theory>
    <InlineData("markRead", """displayName"":""Inbox"",""totalItemCount"":1,""unreadItemCount"":0")>
    <InlineData("delete", """displayName"":""Inbox"",""totalItemCount"":0,""unreadItemCount"":0")>
    <InlineData("replyDraft", """displayName"":""Inbox"",""totalItemCount"":1,""unreadItemCount"":0")>
    Public Sub Mail_import_through_Graph_marks_the_mail_read_or_deletes_it_and_stops_at_the_licence_check(action As String, inbox As String)
        Dim resp = "", err = ""
        ' One mail whose subject is 123-AB and which carries scan.png is sent into the test's
        ' mailbox. The capture then maps that subject into the Invoice field.
        Assert.True(ckAzure.MailSend(cloud.Token(), "ana@example.test", "123-AB", "Invoice attached", box, "", "", PageFile(root & "scan.png"), "Text", resp, err), err)
        Dim b = MailCapture("Inbox", action)
        ' Because the licence check refuses the add, the import returns False and the batch stays
        ' empty.
        Assert.False(b.CaptureFromMail(err, True, 5))                            ' as the desktop's mail import calls it
        Assert.Contains("availabilityCheck", err)
        Assert.Empty(b.Documents)
        Assert.Contains(inbox, cloud.GraphGet(box & "/mailFolders"))
        ' Single requires exactly one .eml file. Its text contains the attachment's name, so the
        ' whole mail was kept.
        Dim kept = Directory.GetFiles(root & "Error", "*.eml").Single()          ' the mail is moved to the workset's error folder
        Assert.Contains("scan.png", System.IO.File.ReadAllText(kept))
        ' Nothing stays in the download folder after the refused import.
        Assert.Empty(Directory.GetFiles(root & "mail"))
    End Sub

    <Fact>
    Public Sub Mail_import_with_reply_draft_drafts_the_reply_body_to_the_mail_once_the_batch_is_published()
        Dim resp = "", err = ""
        ' This mail has no attachment. Its subject 123-AB becomes the reply's "RE: 123-AB".
        Assert.True(ckAzure.MailSend(cloud.Token(), "ana@example.test", "123-AB", "Invoice follows", box, "", "", "", "Text", resp, err), err)
        Dim b = MailCapture("Inbox", "replyDraft")
        ' MAIL_REPLY_BODY gives the text of the reply draft written after the batch is published.
        b.FieldSetValue("MAIL_REPLY_BODY", "Received, thank you")
        Assert.True(b.CaptureFromMail(err, False, 5, True), err)                 ' as the background workset processing calls it
        Dim drafts = cloud.GraphGet(box & "/mailFolders/drafts/messages")
        Assert.Contains("""subject"":""RE: 123-AB""", drafts)
        Assert.Contains("""Content"":""Received, thank you""", drafts)
    End Sub

    <Fact>
    Public Sub Mail_import_from_a_folder_the_mailbox_lacks_fails()
        Dim err = ""
        Assert.False(MailCapture("Archive").CaptureFromMail(err, True, 5))
        ' The expected message is asserted exactly as the program produces it.
        Assert.Contains("Mail folder Archive dont exits", err)
    End Sub
End Class
