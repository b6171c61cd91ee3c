' Capture into a batch from Elvenix: the workset's Thuban input (chkThubanImport, SecFile in cmbThubanInputMode, a workflow
' tray) as ThBatch.CaptureFromElvenix runs it: executeTray lists the queue, getDocument/getResource bring each item.
Public Class CaptureTests

    Private root As String

    ''' <summary>Workset WSI: Thuban input from tray PENDING of SecFile ELX; the item's ID goes to field ELX_ID; errors go back to the item.</summary>
    Private Function NewBatch(server As StandIn) As ThBatch
        root = NewRoot(server)
        SaveSecFile("ELX", server.Url & "/jsonServices")
        IO.File.WriteAllText(root & "Batches/WSI.xml",
            "<WorkSet><chkThubanImport>True</chkThubanImport><cmbThubanInputMode>ELX</cmbThubanInputMode>" &
            "<chkThubanInputWorkflowTray>True</chkThubanInputWorkflowTray><txtThubanInputWorkflowTray>PENDING</txtThubanInputWorkflowTray>" &
            "<cmbThubanInputFieldIDU>ELX_ID</cmbThubanInputFieldIDU><txtThubanInputUpdateError>STATUS=ERROR|ERRMSG=[ERROR_MSG]</txtThubanInputUpdateError>" &
            "<WorkSetFields>" &
            "<Field txt_FieldName=""Invoice"" cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAccess=""Optional"" txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" />" &
            "<Field txt_FieldName=""ELX_ID"" cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAccess=""Optional"" txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" />" &
            "</WorkSetFields></WorkSet>")
        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()   ' the session the desktop opens at start
        Dim b As New ThBatch()
        Dim err = ""
        Assert.True(b.BatchStartup("WSI", "", "B1", err), err)
        Return b
    End Function

    <Fact>
    Public Sub Capture_from_Elvenix_brings_the_items_of_the_tray_into_the_batch()
        Using server As New StandIn()
            Dim id1 = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""A-1""}, {""key"": ""STATUS"", ""value"": ""NEW""}]}")
            Dim id2 = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""A-2""}, {""key"": ""STATUS"", ""value"": ""NEW""}]}")
            server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""A-3""}, {""key"": ""STATUS"", ""value"": ""DONE""}]}")
            Dim b = NewBatch(server)
            Dim err = ""
            Assert.True(b.CaptureFromElvenix(err, False, 0, ""), err)
            Assert.Equal(2, b.DocumentsCount)                           ' only the tray's items (STATUS=NEW)
            Assert.Equal({"A-1", "A-2"}, b.Documents.Select(Function(d) d.FieldGetValue("Invoice", 0)).ToArray())
            Assert.Equal({id1, id2}, b.Documents.Select(Function(d) d.FieldGetValue("ELX_ID", 0)).ToArray())
            Assert.True(File.Exists(b.WorkingPath & "BatchDefinition.xml"))   ' the batch is saved after the import
        End Using
    End Sub

    <Fact>
    Public Sub An_item_without_a_file_loads_its_fields_into_the_document_asked_for()
        Using server As New StandIn()
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""fields"": [{""key"": ""Invoice"", ""value"": ""A-1""}]}")
            Dim b = NewBatch(server)
            Dim doc As ThDocument = Nothing
            Dim err = ""
            Assert.True(b.DocumentAdd(doc, err), err)
            Assert.True(b.AddDocumentFromThubanByIdu("INVOICES", id, "", "ELX_ID", "", "", "[SecFile]:ELX", "", "", 1, 1, err), err)
            Assert.Equal(1, b.DocumentsCount)                           ' into document 1, no new document
            Assert.Equal("A-1", doc.FieldGetValue("Invoice", 0))
            Assert.Equal(id, doc.FieldGetValue("ELX_ID", 0))
        End Using
    End Sub

    <Fact>
    Public Sub Capture_of_an_item_with_a_file_stops_at_the_licence_check_and_writes_the_error_back_to_the_item()
        Using server As New StandIn()
            Dim png As Byte()
            Using bmp As New Drawing.Bitmap(20, 30), ms As New MemoryStream()
                bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
                png = ms.ToArray()
            End Using
            Dim id = server.Seed("{""tokenAuthentication"": ""[TOKEN]"", ""documentClass"": ""INVOICES"", ""resource"": {""extension"": ""png"", ""stream"": """ &
                                 Convert.ToBase64String(png) & """}, ""fields"": [{""key"": ""Invoice"", ""value"": ""B-1""}, {""key"": ""STATUS"", ""value"": ""NEW""}]}")
            Dim b = NewBatch(server)
            Dim err = ""
            Assert.False(b.CaptureFromElvenix(err, False, 0, ""))
            Assert.Contains("availabilityCheck", err)                   ' adding the file is refused: no licence here
            Assert.Equal("ERROR", server.FieldOf(id, "STATUS"))          ' the item leaves the tray, with the error
            Assert.Contains("availabilityCheck", server.FieldOf(id, "ERRMSG"))
            ' behind the check: the item's file is downloaded from the server as it is stored there
            Dim file = root & "Temp/item"
            Assert.True(ThubanJsonServices.ThubanDocumentGetStream("", "", "[SecFile]:ELX", "", "", id, file, 3, err), err)
            Assert.Equal(root & "Temp/item.png", file)                  ' the server's extension is added
            Assert.Equal(png, IO.File.ReadAllBytes(file))
        End Using
    End Sub
End Class
