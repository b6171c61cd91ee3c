Imports System.Drawing

' Publish a batch to Elvenix: the workset's Thuban release (cb_ReleaseThuban, SecFile in cmbThubanPublishMode, class, item
' name and fields) as ThBatch.BatchPublish runs it: each document is assembled as PDF and created on the server (createDocument),
' or, with an update criterion, the item found by it is updated (searchDocuments + updateDocument).
Public Class PublishTests

    ''' <summary>
    ''' Set by NewBatch from the server's NewRoot. Tests read it afterwards to reach Batches/WSP.xml
    ''' and the Temp folder passed to BatchPublish.
    ''' </summary>
    Private root As String

    ''' <summary>
    ''' Steps run in this order: the root, then the ELX SecFile, then the workset file, then
    ''' BatchStartup, which reads them. With an empty updateCriteria each document is created.
    ''' Otherwise the criterion picks the item to update.
    ''' </summary>
    Private Function NewBatch(server As StandIn, Optional updateCriteria As String = "") As ThBatch
        root = NewRoot(server)
        ' The SecFile is named ELX, which is the value cmbThubanPublishMode points at. Tests that
        ' change the endpoint or the credentials overwrite this same SecFile after startup and
        ' before BatchPublish.
        SaveSecFile("ELX", server.Url & "/jsonServices")
        ' [Invoice] in the item name and fields takes the document's Invoice value. For example,
        ' 111-AA publishes as an item named INV-111-AA with Invoice=111-AA and a fixed
        ' STATUS=PUBLISHED. Invoice is Mandatory, so every document needs a value before
        ' publishing.
        IO.File.WriteAllText(root & "Batches/WSP.xml",
            "<WorkSet><rb_SaveAsPDF>True</rb_SaveAsPDF><cb_ReleaseThuban>True</cb_ReleaseThuban><cmbThubanPublishMode>ELX</cmbThubanPublishMode>" &
            "<txt_Thuban_Class>INVOICES</txt_Thuban_Class><txtThubanHttpItemName>INV-[Invoice]</txtThubanHttpItemName>" &
            "<txtThubanHttpFields>Invoice=[Invoice]|STATUS=PUBLISHED</txtThubanHttpFields><txtThubanHttpUpdateCriteria>" & updateCriteria & "</txtThubanHttpUpdateCriteria>" &
            "<WorkSetFields><Field txt_FieldName=""Invoice"" cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAccess=""Mandatory""" &
            " txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" /></WorkSetFields></WorkSet>")
        ' The integrated-session test depends on this credential object existing before startup.
        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()   ' the session the desktop opens at start
        Dim b As New ThBatch()
        Dim err = ""
        ' Tests that rewrite WSP.xml call BatchStartup again with B2, so the changed workset is
        ' read.
        Assert.True(b.BatchStartup("WSP", "", "B1", err), err)
        Return b
    End Function

    ''' <summary>A document with one page, inserted behind the licence check (as the desktop's scan insert does).</summary>
    Private Sub AddDocument(b As ThBatch, invoice As String)
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        ' The page content doesn't matter here. It only has to give the document one page, so that
        ' a file can be assembled and published.
        Dim imgs As New List(Of Bitmap) From {New Bitmap(40, 60)}
        Using g = Graphics.FromImage(imgs(0))
            g.Clear(Color.White)
        End Using
        Assert.True(doc.PagesInsertFromImages(imgs, 1, err, True), err)
        imgs(0).Dispose()
        ' This is the value every [Invoice] in the workset resolves to: the name, the fields and
        ' the update criterion.
        doc.FieldSetValue("Invoice", invoice, 0, False, "", "")
    End Sub

    <Fact>
    Public Sub BatchPublish_creates_one_item_per_document_on_the_server()
        Using server As New StandIn()
            Dim b = NewBatch(server)
            AddDocument(b, "111-AA")
            AddDocument(b, "222-BB")
            Dim err = ""
            ' A true result with an empty err is required before any server state is checked.
            Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
            Assert.All(b.Documents, Sub(d) Assert.Equal("RELEASED", d.DocumentState))
            ' The test expects the server's ids to follow the order the documents were added,
            ' since the next assertion compares them in sequence.
            Dim ids = server.DocIds()
            Assert.Equal(2, ids.Length)
            Assert.Equal({"111-AA", "222-BB"}, ids.Select(Function(i) server.FieldOf(i, "Invoice")).ToArray())
            Assert.All(ids, Sub(i) Assert.Equal("PUBLISHED", server.FieldOf(i, "STATUS")))
            Assert.All(ids, Sub(i) Assert.Equal("INVOICES", CStr(server.Doc(i)("docClass"))))
            ' the document's file as the server keeps it: the assembled PDF
            Dim pdf = Path.Combine(server.Data, "docs", ids(0) & "." & CStr(server.Doc(ids(0))("extension")))
            ' A real PDF file starts with the bytes %PDF, so this proves the assembled PDF reached
            ' the server rather than the page image.
            Assert.StartsWith("%PDF", IO.File.ReadAllText(pdf))
        End Using
    End Sub

    <Fact>
    Public Sub BatchPublish_creates_a_multi_indexed_item_when_the_flag_ends_the_field_list()
        Using server As New StandIn()
            Dim b = NewBatch(server)
            ' The Replace anchors on the closing tag's "<", so the flag lands at the end of the
            ' field list, as the test name requires.
            IO.File.WriteAllText(root & "Batches/WSP.xml", IO.File.ReadAllText(root & "Batches/WSP.xml").Replace("STATUS=PUBLISHED<", "STATUS=PUBLISHED|THUBAN_MULTI-INDEX=TRUE<"))
            Dim err = ""
            Assert.True(b.BatchStartup("WSP", "", "B2", err), err)
            AddDocument(b, "111-AA")
            Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
            Dim id = server.DocIds().Single()
            Assert.True(CBool(server.Doc(id)("isMultiIndexed")))
            Assert.Equal("111-AA", server.FieldOf(id, "Invoice"))
        End Using
    End Sub

    ''' <summary>Through the JSON services (searchDocuments, updateDocument) and the older HTTP services (searchService, resourceService).</summary>
    <Theory>
    <InlineData("/jsonServices")>
    <InlineData("/http-services")>
    Public Sub BatchPublish_with_an_update_criterion_updates_the_item_found_on_the_server(endPoint As String)
        Using server As New StandIn()
            ' This seeds an existing item with Invoice 111-AA and STATUS NEW, and keeps its id to
            ' check the update.
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""111-AA""}, {""key"": ""STATUS"", ""value"": ""NEW""}]}")
            ' For 111-AA the criterion resolves to Invoice=111-AA and finds the seeded item. For
            ' 333-CC and 444-DD it finds nothing, so those are created.
            Dim b = NewBatch(server, "Invoice=[Invoice]")
            SaveSecFile("ELX", server.Url & endPoint)
            AddDocument(b, "111-AA")
            AddDocument(b, "333-CC")
            AddDocument(b, "444-DD")
            Dim err = ""
            Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
            Dim ids = server.DocIds()
            ' Three items: the seeded one plus two created. An update that wrongly created a new
            ' item would make four.
            Assert.Equal(3, ids.Length)                                 ' 111-AA updated, 333-CC and 444-DD created
            Assert.Equal("PUBLISHED", server.FieldOf(id, "STATUS"))
            ' After the update, the seeded item holds the assembled PDF and its STATUS is
            ' PUBLISHED instead of NEW.
            Assert.Equal("PDF", CStr(server.Doc(id)("extension")).ToUpperInvariant())
            ' The test expects ids(0) to be the seeded item, so the created ones follow it.
            Assert.Equal({"333-CC", "444-DD"}, {server.FieldOf(ids(1), "Invoice"), server.FieldOf(ids(2), "Invoice")})
        End Using
    End Sub

    <Fact>
    Public Sub BatchPublish_through_the_older_HTTP_services_uploads_each_document_file()
        Using server As New StandIn()
            Dim b = NewBatch(server)
            SaveSecFile("ELX", server.Url & "/http-services")         ' documentService with the file as the request body
            For Each inv In {"111-AA", "222-BB", "333-CC"}
                AddDocument(b, inv)
            Next
            Dim err = ""
            Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
            Dim ids = server.DocIds()
            Assert.Equal({"111-AA", "222-BB", "333-CC"}, ids.Select(Function(i) server.FieldOf(i, "Invoice")).ToArray())
            ' The name is built from INV-[Invoice], which checks that the item name reached the
            ' older services.
            Assert.Equal("INV-111-AA", CStr(server.Doc(ids(0))("name")))
            Dim pdf = Path.Combine(server.Data, "docs", ids(2) & "." & CStr(server.Doc(ids(2))("extension")))
            Assert.StartsWith("%PDF", IO.File.ReadAllText(pdf))
        End Using
    End Sub

    ''' <summary>The item name and the fields go in the query of the older HTTP services: +, # and % in them reach the server as they are.</summary>
    <Fact>
    Public Sub BatchPublish_through_the_older_HTTP_services_keeps_the_signs_of_the_name_and_fields()
        Using server As New StandIn()
            Dim b = NewBatch(server)
            SaveSecFile("ELX", server.Url & "/http-services")
            ' In a URL query, an unencoded + can read as a space, # starts a fragment and % starts
            ' an escape. So each of these signs would change or cut the value if sent raw.
            AddDocument(b, "A+B #1 5%")
            Dim err = ""
            Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
            Dim id = server.DocIds().Single()
            Assert.Equal("INV-A+B #1 5%", CStr(server.Doc(id)("name")))
            Assert.Equal("A+B #1 5%", server.FieldOf(id, "Invoice"))
            Assert.Equal("PUBLISHED", server.FieldOf(id, "STATUS"))
        End Using
    End Sub

    <Fact>
    Public Sub An_item_update_through_the_older_HTTP_services_keeps_the_signs_of_the_fields()
        Using server As New StandIn()
            ' Only the root is prepared, with no batch. The update is called directly with the
            ' server URL and credentials.
            NewRoot(server)
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""111-AA""}]}")
            Dim err = ""
            ' The fields string uses the same pipe-separated key=value form as the workset's
            ' txtThubanHttpFields.
            Assert.True(ThGdip.ThubanHttpWebItemUpdate("", "", server.Url & "/http-services", "alice", "s3cret", id, "Invoice=A+B #1 5%|STATUS=DONE", "", "", 1, err), err)
            Assert.Equal("A+B #1 5%", server.FieldOf(id, "Invoice"))
            Assert.Equal("DONE", server.FieldOf(id, "STATUS"))
        End Using
    End Sub

    ''' <summary>A file with THUBAN_COVERCREATE_IDU among other fields goes to that cover (prescanService), not into a new item.</summary>
    <Fact>
    Public Sub An_item_with_a_cover_id_among_its_fields_goes_to_that_cover_through_the_older_HTTP_services()
        Using server As New StandIn()
            ' The file just needs to start like a PDF, since it is uploaded as type PDF.
            Dim file = NewRoot(server) & "cover.pdf"
            IO.File.WriteAllText(file, "%PDF-1.4")
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""111-AA""}]}")
            Dim err = ""
            ' The cover id travels as an ordinary field alongside STATUS.
            Assert.True(ThGdip.ThubanHttpWebItemCreate("", "", server.Url & "/http-services", "alice", "s3cret", "INVOICES", "INV-111-AA", "STATUS=SCANNED|THUBAN_COVERCREATE_IDU=" & id, file, "PDF", 1, err), err)
            ' No new id appears, so the file went to the seeded item. The next two assertions show
            ' that item received the STATUS and the file's extension.
            Assert.Equal({id}, server.DocIds())
            Assert.Equal("SCANNED", server.FieldOf(id, "STATUS"))
            Assert.Equal("PDF", CStr(server.Doc(id)("extension")))
        End Using
    End Sub

    ''' <summary>"[Integrated]": the session of the desktop's Elvenix login; with and without an update criterion.</summary>
    <Theory>
    <InlineData("")>
    <InlineData("Invoice=[Invoice]")>
    Public Sub BatchPublish_to_the_integrated_session_renews_its_token_with_the_logged_in_user(updateCriteria As String)
        Using server As New StandIn()
            Dim b = NewBatch(server, updateCriteria)
            ' The publish mode names the desktop's session instead of a SecFile, and the batch
            ' restarts as B2 to read it.
            IO.File.WriteAllText(root & "Batches/WSP.xml", IO.File.ReadAllText(root & "Batches/WSP.xml").Replace(">ELX<", ">[Integrated]<"))
            Dim err = ""
            Assert.True(b.BatchStartup("WSP", "", "B2", err), err)
            Dim user As New ThUserCredentials()
            Assert.True(user.Login("alice", "s3cret", "", err), err)    ' the desktop's Elvenix login: the session publishes
            ' Restarting the server drops the token the login obtained. Publishing must still
            ' succeed, which the test name credits to renewing the token with the logged-in user.
            server.Stop() : server.Start()                              ' the session's token is no longer known
            AddDocument(b, "111-AA")
            Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
            Assert.Equal("111-AA", server.FieldOf(server.DocIds().Single(), "Invoice"))
        End Using
    End Sub

    <Fact>
    Public Sub BatchPublish_fails_before_any_release_when_the_server_refuses_the_SecFile_user()
        Using server As New StandIn()
            Dim b = NewBatch(server)
            ' The same SecFile is overwritten with a wrong password after startup, so the failure
            ' happens at publish time.
            SaveSecFile("ELX", server.Url & "/jsonServices", "alice", "wrong")
            AddDocument(b, "111-AA")
            Dim err = ""
            Assert.False(b.BatchPublish(root & "Temp", 0, 0, "", err))
            Assert.Contains("User credentials are invalid", err)
            ' No item was created and the document stayed unreleased, which shows the refusal
            ' stops the publish before any document goes out.
            Assert.Empty(server.DocIds())
            Assert.NotEqual("RELEASED", b.Documents(0).DocumentState)
        End Using
    End Sub
End Class
