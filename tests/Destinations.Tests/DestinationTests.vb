Imports System.Drawing
Imports Amazon.S3
Imports Functions.Security

' Capture sources and release destinations through the program's own code, each against a loopback server (Servers.vb).
' Adding a file's pages to a batch passes the licence check first, which refuses here (no licence): the capture paths
' are run up to that check (the files arrive in the program's Temp folder), and the pages are then added from the step
' behind it, the document's own insert of page images.
Public Class DestinationTests
    Implements IClassFixture(Of Servers), IDisposable

    ''' <summary>
    ''' Shared by every test of the class: xUnit builds one Servers for the whole class and passes
    ''' it to each instance, so the server processes, the SSH key and the mail folder are set up
    ''' once.
    ''' </summary>
    Private ReadOnly srv As Servers
    ''' <summary>
    ''' A fresh folder for each test, because xUnit builds a new instance of the class for every
    ''' test. It ends in "/" because callers append "Batches/...", "Temp/..." or "in/" without a
    ''' separator.
    ''' </summary>
    Private root As String

    ''' <summary>
    ''' Points the process-wide config at this test's root before any batch exists. NewBatch then
    ''' writes its workset under root &amp; "Batches/", and downloaded files land in root &amp;
    ''' "Temp/", where the assertions look for them.
    ''' </summary>
    Public Sub New(servers As Servers)
        srv = servers
        root = Path.Combine(Path.GetTempPath(), "dest-tests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        Dim err = ""
        ' Replaced for each test, so a setting one test changes on the config object, such as the
        ' Graph URL, does not reach the next test.
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg"}
        Assert.True(ckConfig.RootPathSet(root, err), err)
    End Sub

    ''' <summary>
    ''' Resets the flag set by the POP3 batch import test. The flag is process-wide, so leaving it
    ''' set would change how later tests run. A failed delete is ignored so that cleanup cannot fail
    ''' a test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ckConfig.runningAsService = False
        Try
            Directory.Delete(root, True)
        Catch
        End Try
    End Sub

    ''' <summary>The SecFile of the loopback FTP or SSH server (FTP: user and password; SFTP/SCP: root with the key made by Servers).</summary>
    Private Sub SaveServerSecFile(name As String, type As String)
        Dim err = ""
        ' FTP logs in with the account the FTP server was started with, and an empty key. SFTP and
        ' SCP log in as root with an empty password and the private key file the fixture
        ' generated.
        If type = "FTP" Then
            Assert.True(New SecFileSftp().saveConfig(name, "FTP", "127.0.0.1", "cap", "capw", False, "", err), err)
        Else
            Assert.True(New SecFileSftp().saveConfig(name, type, "127.0.0.1", "root", "", False, srv.SshKey, err), err)
        End If
    End Sub

    ''' <summary>Where a remote path of the server lies on this machine (the FTP user's home is FtpHome; SSH paths are absolute).</summary>
    Private Function RemoteDir(type As String) As String
        ' Each call gives a new GUID-named folder, so files from other tests never show up in a
        ' listing. For FTP the path is relative to the FTP user's home, for example "/3f2a…". For
        ' SSH it is an absolute path under the fixture folder.
        Return If(type = "FTP", "/" & Guid.NewGuid().ToString("N"), srv.Dir & "/" & Guid.NewGuid().ToString("N"))
    End Function
    ''' <summary>
    ''' Maps a remote path to the disk. For FTP, "/3f2a…" becomes FtpHome &amp; "/3f2a…". SSH paths
    ''' are returned unchanged. PageFile creates the folder, so writing through this path also
    ''' creates the remote folder.
    ''' </summary>
    Private Function Local(type As String, remote As String) As String
        Return If(type = "FTP", srv.FtpHome & remote, remote)
    End Function

    <Fact>
    Public Sub A_ready_batch_folder_is_imported_into_the_workset()
        ' Builds the folder to import: a saved batch with one document whose Invoice is "123-AB".
        ' Its working folder is copied into in/Scan7, and an empty Ready.ok is written only after
        ' the copy is complete.
        Dim src = NewBatch(root, "")
        AddDocument(src, PageFile(root & "p1.png"), "123-AB")
        Assert.True(src.BatchSave(True))
        Dim input = root & "in/"
        ckConfig.DirectoryCopy(src.WorkingPath, input & "Scan7")
        System.IO.File.WriteAllText(input & "Scan7/Ready.ok", "")
        Dim b As New ThBatch()
        Dim err = ""
        ' A batch B2 of the same workset is opened first. The capture then switches it to the
        ' imported batch, as the BatchName assertion shows.
        Assert.True(b.BatchStartup("WS1", "", "B2", err), err)
        Assert.True(b.CaptureBatchFromFileSystem(input, "", "", err), err)
        ' Expected name: the prefix, this machine's host name, then the folder name. On a host
        ' named "h1" this gives "@LOCKED@h1@Scan7". The same name is checked in the workset folder
        ' and in the input folder.
        Dim name = "@LOCKED@" & Net.Dns.GetHostName() & "@Scan7"
        Assert.True(System.IO.File.Exists(root & "Batches/WS1/" & name & "/BatchDefinition.xml"))
        Assert.True(Directory.Exists(input & name))                          ' the source keeps its lock name
        Assert.Equal(name, b.BatchName)
        Assert.Equal("123-AB", b.DocumentGet(1).FieldGetValue("Invoice", 0))
    End Sub

    <Fact>
    Public Sub A_ready_batch_folder_is_opened_in_the_target_folder_it_was_copied_to()
        ' Same import as above, but with a target folder given. Only the Invoice value read back
        ' from the imported document is checked.
        Dim src = NewBatch(root, "")
        AddDocument(src, PageFile(root & "p1.png"), "123-AB")
        Assert.True(src.BatchSave(True))
        ckConfig.DirectoryCopy(src.WorkingPath, root & "in/Scan7")
        System.IO.File.WriteAllText(root & "in/Scan7/Ready.ok", "")
        Dim b As New ThBatch()
        Dim err = ""
        Assert.True(b.BatchStartup("WS1", "", "B2", err), err)
        Assert.True(b.CaptureBatchFromFileSystem(root & "in/", root & "custom/", "", err), err)
        Assert.Equal("123-AB", b.DocumentGet(1).FieldGetValue("Invoice", 0))
    End Sub

    <Theory>
    <InlineData("FTP")>
    <InlineData("SFTP")>
    Public Sub Capture_downloads_the_server_files_up_to_the_licence_check(type As String)
        ' The remote folder holds one PNG and one file with another extension. The workset accepts
        ' only .PNG, with a timeout of 10 and a file count limit of 5.
        SaveServerSecFile("in1", type)
        Dim remote = RemoteDir(type)
        Dim page = PageFile(Local(type, remote) & "/scan1.png")
        PageFile(Local(type, remote) & "/notes.xyz")                            ' not an accepted type
        Dim b = NewBatch(root, "<chkFTPInput>True</chkFTPInput><cmbInputFtpSecFile>in1</cmbInputFtpSecFile><nupInputFTPTimeout>10</nupInputFTPTimeout>" &
                         "<nupInputFTPFileCountLimit>5</nupInputFTPFileCountLimit><txtInputFTPSourcePath>" & remote & "</txtInputFTPSourcePath>" &
                         "<clbInputAcceptedFiles>.PNG</clbInputAcceptedFiles>")
        Dim err = ""
        ' Returns False because the add after the download is refused; the error text names the
        ' licence check. The assertions then show where the run stopped: the PNG was copied byte
        ' for byte into Temp, the other file was skipped, and the server copy is still there.
        Assert.False(b.CaptureFromFtp(err))
        Assert.Contains("availabilityCheck", err)
        Dim got = root & "Temp/scan1.png"
        Assert.Equal(System.IO.File.ReadAllBytes(page), System.IO.File.ReadAllBytes(got))
        Assert.False(System.IO.File.Exists(root & "Temp/notes.xyz"))
        Assert.True(System.IO.File.Exists(page))                                      ' removed from the server only once added
        ' Finishes what the refused add would have done: the downloaded file is inserted directly,
        ' and its page file must exist.
        Dim doc = AddDocument(b, got, "1")
        Assert.True(System.IO.File.Exists(doc.Pages.Single().PagePath))
    End Sub

    ''' <summary>The mails in Dovecot's maildir (new: not yet seen by a POP3 session; cur: seen).</summary>
    Private Function Mails() As String()
        ' Includes both the new and cur folders, so a mail counts whether or not a POP3 session
        ' has already seen it.
        Return Directory.GetFiles(srv.MailDir & "/new").Concat(Directory.GetFiles(srv.MailDir & "/cur")).ToArray()
    End Function

    ''' <summary>One mail in the POP3 mailbox (a file in the maildir's new folder, owned by the mail user), with the given attachment.</summary>
    Private Sub PutMail(name As String, content As Byte())
        ' The mailbox is emptied first, so each test works on exactly one mail.
        For Each f In Mails()
            System.IO.File.Delete(f)
        Next
        Dim mail = srv.MailDir & "/new/" & Guid.NewGuid().ToString("N")
        ' A two-part MIME message with CRLF line ends: a text part, then the content as a base64
        ' attachment with the given file name. The Subject "123-AB" is the value the field
        ' mappings read through [MAIL_SUBJECT].
        System.IO.File.WriteAllText(mail, String.Join(vbCrLf, {"From: Ana <ana@example.test>", "To: in@example.test", "Subject: 123-AB",
            "Date: Tue, 15 Dec 2026 04:00:00 +0000", "Message-ID: <m1@example.test>", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""XX""", "", "--XX", "Content-Type: text/plain", "", "Invoice attached", "--XX",
            "Content-Type: application/octet-stream", "Content-Disposition: attachment; filename=""" & name & """",
            "Content-Transfer-Encoding: base64", "", Convert.ToBase64String(content), "--XX--"}))
        ' The POP3 server maps user "in" to the mail uid and gid (the static userdb in Servers),
        ' so the file the test just wrote must belong to that user.
        srv.Run("chown", "mail:mail " & mail)
    End Sub

    <Fact>
    Public Sub Mail_attachments_and_fields_are_fetched_from_the_POP3_mailbox()
        ' The mapping string is filled per attachment and saved beside it. With prefix "mail1" the
        ' files are mail1_scan.pdf, holding the decoded bytes, and mail1_scan.txt, holding
        ' "Invoice=123-AB|From=" followed by the sender's address. filesPath is set by the call.
        Dim pdf = "%PDF-1.4 scan"
        PutMail("scan.pdf", System.Text.Encoding.ASCII.GetBytes(pdf))
        Dim filesPath = "", err = ""
        Assert.True(DllLibPopMail.ServerFetchMessages2FileSystem("127.0.0.1", srv.Pop3Port, False, "in", "mailpw", 1, filesPath, "mail1",
                                                                "Invoice=[MAIL_SUBJECT]|From=[MAIL_FROM_ADDRESS]", err), err)
        Assert.Equal(pdf, System.IO.File.ReadAllText(filesPath & "mail1_scan.pdf"))
        Assert.Equal("Invoice=123-AB|From=ana@example.test", System.IO.File.ReadAllText(filesPath & "mail1_scan.txt"))
    End Sub

    <Fact>
    Public Sub Mail_import_into_a_batch_stops_at_the_licence_check_and_keeps_the_mail()
        Dim b = NewBatch(root, "")
        PutMail("scan.png", System.IO.File.ReadAllBytes(PageFile(root & "p1.png")))
        Dim last = "", err = ""
        ckConfig.runningAsService = True                                        ' as the background workset processing runs it: no prompt
        ' Returns True even though the add into the batch is refused; the refusal only shows in
        ' err. last receives a description of the mail that includes the sender and subject.
        Assert.True(DllLibPopMail.ServerFetchMessages2Batch("127.0.0.1", srv.Pop3Port, False, "in", "mailpw", 0, "Invoice=[MAIL_SUBJECT]", "TIF200",
                                                            New List(Of String) From {".PNG"}, False, True, True, False, b, False, last, err), err)
        Assert.Contains("ana@example.test> Subject: 123-AB]", last)
        Assert.Contains("availabilityCheck", err)
        ' The checks show that nothing was imported, the mail is still in the mailbox, and no
        ' DownloadedMails_ folder is left in Temp.
        Assert.Equal(0, b.BatchPagesCount(0))
        Assert.Single(Mails())                                                  ' deleted from the mailbox only once imported
        Assert.Empty(Directory.GetDirectories(root & "Temp", "DownloadedMails_*"))
    End Sub

    <Theory>
    <InlineData("FTP")>
    <InlineData("SFTP")>
    <InlineData("SCP")>
    Public Sub Release_uploads_the_document_and_its_index_file(type As String)
        ' The file name template "INV-[Invoice]" is filled from each document's fields. Serialized
        ' names and an index file holding "Invoice=[Invoice]" are switched on.
        SaveServerSecFile("out1", type)
        Dim remote = RemoteDir(type)
        Dim b = NewBatch(root, "<cb_ReleaseFTPServer>True</cb_ReleaseFTPServer><cmbExportToFTPSecFile>out1</cmbExportToFTPSecFile>" &
                         "<txt_FTPFileName>" & remote & "/inv/INV-[Invoice]</txt_FTPFileName><chk_FTPSerializeNames>True</chk_FTPSerializeNames>" &
                         "<chk_FTPIndexFile>True</chk_FTPIndexFile><txt_FTPIndexFile>Invoice=[Invoice]</txt_FTPIndexFile><nud_FtpTimeout>10</nud_FtpTimeout>")
        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()   ' the session the desktop opens at start
        AddDocument(b, PageFile(root & "p1.png"), "123-AB")
        ' Both documents carry the same Invoice value, so both map to INV-123-AB. The first is
        ' uploaded as INV-123-AB.PDF with INV-123-AB.TXT beside it. Serialization then names the
        ' second INV-123-AB_0001.PDF.
        AddDocument(b, PageFile(root & "p2.png"), "123-AB")
        Dim err = ""
        Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)         ' checks the server first, then releases each document
        Assert.All(b.Documents, Sub(d) Assert.Equal("RELEASED", d.DocumentState))
        Dim dir = Local(type, remote) & "/inv/"
        Assert.StartsWith("%PDF", System.IO.File.ReadAllText(dir & "INV-123-AB.PDF"))
        Assert.Equal("Invoice=123-AB", System.IO.File.ReadAllText(dir & "INV-123-AB.TXT"))
        Assert.True(System.IO.File.Exists(dir & "INV-123-AB_0001.PDF"))                ' the second gets a serial suffix
    End Sub

    <Fact>
    Public Sub Release_stops_before_any_upload_when_the_server_refuses_the_login()
        Dim err = ""
        Assert.True(New SecFileSftp().saveConfig("bad", "FTP", "127.0.0.1", "cap", "wrong", False, "", err), err)
        Dim remote = RemoteDir("FTP")
        Dim b = NewBatch(root, "<cb_ReleaseFTPServer>True</cb_ReleaseFTPServer><cmbExportToFTPSecFile>bad</cmbExportToFTPSecFile>" &
                         "<txt_FTPFileName>" & remote & "/INV-[Invoice]</txt_FTPFileName>")
        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()
        Dim doc = AddDocument(b, PageFile(root & "p1.png"), "123-AB")
        ' The remote folder would be created only by an upload, so its absence shows that nothing
        ' was sent. The document is also left unreleased.
        Assert.False(b.BatchPublish(root & "Temp", 0, 0, "", err))
        Assert.Contains(MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText15, err)
        Assert.NotEqual("RELEASED", doc.DocumentState)
        Assert.False(Directory.Exists(Local("FTP", remote)))
    End Sub

    <Fact>
    Public Sub Release_uploads_the_document_to_the_S3_bucket()
        Dim err = ""
        ' The program's SecFile and the test's own client use the same keys. The bucket name is
        ' lowercase hex from the GUID, so it is a valid S3 name, and it is new for each run.
        Assert.True(New SecFileAmazon().saveConfig("aws1", "AKIDLOCALTEST", "local-secret", "us-east-1"))
        Dim bucket = "dralanex-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Path-style addressing sends requests to the service URL followed by /bucket, rather than
        ' to a bucket subdomain, which a loopback IP address cannot provide.
        Using s3 As New AmazonS3Client("AKIDLOCALTEST", "local-secret", New AmazonS3Config With {.ServiceURL = srv.S3Url, .ForcePathStyle = True})
            s3.PutBucketAsync(bucket).GetAwaiter().GetResult()
            Dim b = NewBatch(root, "<cb_ReleaseAmazon>True</cb_ReleaseAmazon><cmbOutputAmazonSecFile>aws1</cmbOutputAmazonSecFile>" &
                             "<cmbOutputAmazonBucket>" & bucket & "</cmbOutputAmazonBucket><txtOutputAmazonDocName>in/INV-[Invoice].pdf</txtOutputAmazonDocName>")
            Dim doc = AddDocument(b, PageFile(root & "p1.png"), "123-AB")
            ' Releases one document directly with a copy of the batch's release instructions. The
            ' object key "in/INV-123-AB.pdf" comes from the name template "in/INV-[Invoice].pdf".
            Assert.True(doc.DocumentPublish(b.oThBatchReleaseInstructions.Clone(), err), err)
            Using o = s3.GetObjectAsync(bucket, "in/INV-123-AB.pdf").GetAwaiter().GetResult(), r As New StreamReader(o.ResponseStream)
                Assert.StartsWith("%PDF", r.ReadToEnd())
            End Using
        End Using
    End Sub
End Class
