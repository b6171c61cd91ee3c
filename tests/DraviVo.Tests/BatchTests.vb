Imports System.Drawing

' The batch model jobs (create, add pages, separate, validate, save/load, publish to the file system). Adding pages
' from files passes the licence check first, which refuses here (no licence); pages are then added from the step behind
' it: the document's own insert of page images (the desktop's scan insert). Publishing runs in the session the desktop
' opens at start (ThUserCredentials).
Public Class BatchTests

    ''' <summary>
    ''' Set by NewBatch and then read by PageFile and the tests, which append relative paths such as
    ''' "Batches/WS1.xml" or "out" to it, so PageFile has to run after NewBatch in the same test.
    ''' </summary>
    Private root As String

    ''' <summary>Workset WS1: an Invoice field (document scope, mask ###-??), file-system release as PDF with an index file.</summary>
    Private Function NewBatch() As ThBatch
        ' Each call takes a new root, so the workset file, the batch folder and the page files of
        ' one test are not seen by another.
        root = NewRoot()
        ' BatchStartup("WS1", ...) reads this file from the Batches folder. With the release name
        ' INV-[Invoice] and the index text Invoice=[Invoice], a document whose Invoice is 123-AB
        ' is released as out/INV-123-AB.PDF, beside INV-123-AB.TXT holding Invoice=123-AB. The
        ' mask ###-?? accepts 123-AB and refuses 12-AB.
        IO.File.WriteAllText(root & "Batches/WS1.xml",
            "<WorkSet><rb_SaveAsPDF>True</rb_SaveAsPDF><cb_ReleaseFileSystem>True</cb_ReleaseFileSystem>" &
            "<txt_RealeasePath>" & root & "out</txt_RealeasePath><txt_ReleaseName>INV-[Invoice]</txt_ReleaseName>" &
            "<chk_ReleaseIndexFile>True</chk_ReleaseIndexFile><txt_ReleaseIndexFile>Invoice=[Invoice]</txt_ReleaseIndexFile>" &
            "<WorkSetFields><Field txt_FieldName=""Invoice"" cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAccess=""Mandatory""" &
            " txt_FieldMask=""###-??"" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" /></WorkSetFields></WorkSet>")
        Dim b As New ThBatch()
        Dim err = ""
        ' The batch folder is built from the workset and batch names as Batches/WS1/B1 under the
        ' root, and the field list and release instructions come from WS1.xml.
        Assert.True(b.BatchStartup("WS1", "", "B1", err), err)
        Return b
    End Function

    ''' <summary>A page file (PNG), as an import folder holds it.</summary>
    Private Function PageFile(name As String) As String
        ' The name becomes the file name under the root, so the same name twice overwrites the
        ' earlier file; the tests give each page its own name.
        Dim f = root & name & ".png"
        ' A 40 by 60 pixel white image with a black bar gives the document a real page image to
        ' store.
        Using bmp As New Bitmap(40, 60)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 5, 5, 30, 10)
            End Using
            bmp.Save(f, Imaging.ImageFormat.Png)
        End Using
        Return f
    End Function

    ''' <summary>Behind the licence check: the document inserts the page read from the file, saved into the batch folder.</summary>
    Private Sub AddPage(b As ThBatch, doc As ThDocument, file As String)
        Dim err = ""
        ' The bitmap is opened straight from the file, so this path never goes through AddFile and
        ' its licence check.
        Dim imgs As New List(Of Bitmap) From {New Bitmap(file)}
        ' Inserting at Count + 1 appends: a document with two pages gets the new one as page 3.
        Assert.True(doc.PagesInsertFromImages(imgs, doc.Pages.Count + 1, err, True), err)
        ' Disposed only after the insert has returned, because the document reads the image during
        ' the call; a Bitmap loaded from a file also keeps that file open until it is disposed.
        imgs(0).Dispose()
    End Sub

    <Fact>
    Public Sub BatchStartup_creates_the_batch_folder_with_the_workset_fields()
        Dim b = NewBatch()
        Assert.True(Directory.Exists(root & "Batches/WS1/B1"))
        Assert.Equal("Invoice", b.FieldsDefinition.Single().FieldName)
        ' Comes from cb_ReleaseFileSystem in WS1.xml.
        Assert.True(b.oThBatchReleaseInstructions.ExportToFileSystem)
    End Sub

    <Fact>
    Public Sub BatchStartup_of_an_unknown_workset_fails()
        NewRoot()
        Dim err = ""
        ' No Nope.xml exists under the new root, so startup stops with the missing-definition
        ' error.
        Assert.False(New ThBatch().BatchStartup("Nope", "", "B1", err))
        Assert.Contains("Workset XML Definition not found", err)
    End Sub

    <Fact>
    Public Sub AddFile_is_refused_by_the_licence_check_here()
        Dim b = NewBatch()
        Dim err = ""
        ' The file passes the extension list (".PNG"), but the licence check refuses it before any
        ' page is added, which is why the other tests add pages through AddPage.
        Assert.False(b.AddFile(PageFile("p1"), 0, 0, 0, "", False, "", "", "", New List(Of String), False, "", False, False, New List(Of String) From {".PNG"}, False, 0, 0, "", err))
        Assert.Equal(0, b.BatchPagesCount(0))
        Assert.Contains("availabilityCheck", err)
    End Sub

    <Fact>
    Public Sub A_file_without_extension_is_accepted_by_its_PDF_content()
        Dim b = NewBatch()
        Dim f = root & "scan7"
        ' The file has no extension, so only its leading "%PDF-" bytes identify it.
        IO.File.WriteAllText(f, "%PDF-1.4" & vbLf & "%%EOF")
        Dim ext = "", err = ""
        ' With an empty list of allowed extensions, the file is accepted as it stands.
        Assert.True(b.AddFileCheckExtension(f, New List(Of String), ext, err), err)
        Assert.True(b.AddFileCheckExtension(f, New List(Of String) From {".PDF"}, ext, err), err)
        ' The extension is derived from the content and returned in upper case, matching the list
        ' entry ".PDF".
        Assert.Equal(".PDF", ext)
    End Sub

    <Fact>
    Public Sub Pages_from_files_are_stored_in_the_batch_folder()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        AddPage(b, doc, PageFile("p2"))
        Assert.Equal(2, doc.Pages.Count)
        ' Pages are copied into the batch's working folder rather than pointing at the import
        ' files under the root.
        Assert.All(doc.Pages, Sub(p) Assert.True(IO.File.Exists(p.PagePath) AndAlso p.PagePath.StartsWith(b.WorkingPath)))
        ' Page orders are numbered from 1 in insertion order.
        Assert.Equal({1, 2}, doc.Pages.Select(Function(p) p.PageOrder).ToArray())
    End Sub

    <Fact>
    Public Sub Documents_are_separated_where_a_field_value_changes()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        For i = 1 To 3
            AddPage(b, doc, PageFile("p" & i))
        Next
        ' Pages 1 and 2 share 001-AA and page 3 has 002-BB, so the change between pages 2 and 3
        ' splits the batch into documents of 2 and 1 pages.
        doc.PageGet(1).FieldSetValue("Invoice", "001-AA", "", "", False)
        doc.PageGet(2).FieldSetValue("Invoice", "001-AA", "", "", False)
        doc.PageGet(3).FieldSetValue("Invoice", "002-BB", "", "", False)
        ' The document itself also carries 001-AA, the value of its first two pages.
        doc.FieldSetValue("Invoice", "001-AA", 0, False, "", "")
        Assert.True(b.BatchDocumentsSeparate(err), err)
        Assert.Equal(2, b.Documents.Count)
        Assert.Equal({2, 1}, b.Documents.Select(Function(d) d.Pages.Count).ToArray())
    End Sub

    <Fact>
    Public Sub DocumentCut_puts_the_new_document_after_the_source_and_keeps_the_later_ones_in_order()
        Dim b = NewBatch()
        Dim err = ""
        ' Builds documents of 3, 1 and 2 pages. After DocumentAdd, b.Documents.Count is the new
        ' document's position, so file names such as d1p1 and d3p2 never repeat.
        For Each n In {3, 1, 2}
            Dim doc As ThDocument = Nothing
            Assert.True(b.DocumentAdd(doc, err), err)
            For i = 1 To n
                AddPage(b, doc, PageFile("d" & b.Documents.Count & "p" & i))
            Next
        Next
        ' Cutting document 1 at page 2 leaves page 1 in it and moves pages 2 and 3 to a new
        ' document placed second, so the page counts go from 3,1,2 to 1,2,1,2.
        Assert.True(b.DocumentCut(1, 2, False, err), err)
        Assert.Equal({1, 2, 1, 2}, Enumerable.Range(1, 4).Select(Function(i) b.DocumentGet(i).Pages.Count).ToArray())
    End Sub

    <Fact>
    Public Sub Field_validation_applies_mandatory_mask_size_and_list()
        Dim b = NewBatch()
        Dim f = b.FieldsDefinition.Single()
        Dim err = ""
        Assert.True(f.IsValidValue("123-AB", Nothing, 1, err), err)
        Assert.False(f.IsValidValue("", Nothing, 1, err))                 ' mandatory
        Assert.False(f.IsValidValue("12-AB", Nothing, 1, err))            ' mask ###-??
        ' Sizes are counted in characters: "5" has 1 and "2000" has 4, both outside 2 to 3. "30"
        ' fits the size but is not in the list. FieldAccess is left unset, so an empty value
        ' passes.
        Dim n As New ThField With {.FieldName = "N", .FieldType = "Integer", .FieldMinSize = "2", .FieldMaxSize = "3", .FieldValueList = "10,20,300"}
        Assert.True(n.IsValidValue("20", Nothing, 1, err), err)
        Assert.True(n.IsValidValue("", Nothing, 1, err))                  ' not mandatory
        Assert.False(n.IsValidValue("x1", Nothing, 1, err))               ' not a number
        Assert.False(n.IsValidValue("5", Nothing, 1, err))                ' shorter than 2
        Assert.False(n.IsValidValue("2000", Nothing, 1, err))             ' longer than 3
        Assert.False(n.IsValidValue("30", Nothing, 1, err))               ' not in the list
    End Sub

    <Fact>
    Public Sub BatchSave_writes_BatchDefinition_xml_and_a_new_batch_reads_it_back()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        doc.FieldSetValue("Invoice", "123-AB", 0, False, "", "")
        Assert.True(b.BatchSave(True))
        Dim file = b.WorkingPath & "BatchDefinition.xml"
        Assert.True(IO.File.Exists(file), file)
        ' Building a batch from a working path reads BatchDefinition.xml back, so the document,
        ' its page path and its field value can be compared with what was saved.
        Dim again As New ThBatch(b.WorkingPath)
        Assert.Equal(1, again.Documents.Count)
        Assert.Equal(doc.Pages(0).PagePath, again.DocumentGet(1).PageGet(1).PagePath)
        Assert.Equal("123-AB", again.DocumentGet(1).FieldGetValue("Invoice", 0))
    End Sub

    <Fact>
    Public Sub BatchPublish_releases_each_document_to_the_file_system()
        Dim b = NewBatch()
        ' oUserCredential is shared state: a session left by an earlier test is reused, and a new
        ' one is created only when none exists.
        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()   ' the session the desktop opens at start
        Dim err = ""
        For Each inv In {"111-AA", "222-BB"}
            Dim doc As ThDocument = Nothing
            Assert.True(b.DocumentAdd(doc, err), err)
            AddPage(b, doc, PageFile(inv))
            doc.FieldSetValue("Invoice", inv, 0, False, "", "")
        Next
        ' The release folder has to exist beforehand. Without it BatchPublish fails and does not
        ' create the folder, as the unreachable-folder test checks.
        Directory.CreateDirectory(root & "out")
        Assert.True(b.BatchPublish(root & "Temp", 0, 0, "", err), err)
        ' The file names follow txt_ReleaseName INV-[Invoice], using each document's invoice, with
        ' an upper-case .PDF extension.
        Assert.True(IO.File.Exists(root & "out/INV-111-AA.PDF"))
        Assert.True(IO.File.Exists(root & "out/INV-222-BB.PDF"))
        ' Each published document is marked RELEASED.
        Assert.All(b.Documents, Sub(d) Assert.Equal("RELEASED", d.DocumentState))
    End Sub

    <Fact>
    Public Sub A_base64_image_job_writes_the_image_and_hands_it_to_the_capture()
        NewBatch()
        Dim err = ""
        ' PNG bytes, base64-encoded as a job delivers the image.
        Dim image = Convert.ToBase64String(IO.File.ReadAllBytes(PageFile("p1")))
        Assert.False(New ThUserCredentials().WorksetProcessBase64(image, "WS1", "", err))
        ' the capture adds the file behind the licence check, which refuses it here: the file goes to the error folder with its reason
        Dim errFile = Directory.GetFiles(root & "Error", "base64image.err", SearchOption.AllDirectories).Single()
        Assert.Contains("availabilityCheck", IO.File.ReadAllText(errFile))
        ' The image is written byte for byte: the .jpg beside the .err file holds the unchanged
        ' PNG bytes.
        Assert.Equal(IO.File.ReadAllBytes(root & "p1.png"), IO.File.ReadAllBytes(Path.ChangeExtension(errFile, ".jpg")))
    End Sub

    <Fact>
    Public Sub BatchPublish_fails_when_the_release_folder_is_unreachable()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        ' No out folder exists and the document has no Invoice value; the failure checked is the
        ' release folder's localized message.
        Assert.False(b.BatchPublish(root & "Temp", 0, 0, "", err))
        Assert.Contains(MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText15, err)
        Assert.False(Directory.Exists(root & "out"))
    End Sub

    <Fact>
    Public Sub Document_publish_writes_the_file_and_index_to_the_release_folder()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        AddPage(b, doc, PageFile("p2"))
        doc.FieldSetValue("Invoice", "123-AB", 0, False, "", "")
        ' Each call gets its own copy from Clone() rather than the batch's instructions object.
        Assert.True(doc.DocumentPublish(b.oThBatchReleaseInstructions.Clone(), err), err)
        Dim pdf = IO.File.ReadAllText(root & "out/INV-123-AB.PDF")
        Assert.StartsWith("%PDF", pdf)
        ' The word boundary after Page keeps "/Type /Pages" out of the count, so only page objects
        ' are counted: 2 for the two pages.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(pdf, "/Type\s*/Page\b").Count)   ' both pages
        Assert.Equal("Invoice=123-AB", IO.File.ReadAllText(root & "out/INV-123-AB.TXT"))
        ' A released document is not published again; another document with the same name gets a serial suffix.
        Assert.True(doc.DocumentPublish(b.oThBatchReleaseInstructions.Clone(), err), err)
        ' Still only the PDF and TXT from the first publish.
        Assert.Equal(2, Directory.GetFiles(root & "out").Length)
        Dim doc2 As ThDocument = Nothing
        Assert.True(b.DocumentAdd(doc2, err), err)
        AddPage(b, doc2, PageFile("p3"))
        doc2.FieldSetValue("Invoice", "123-AB", 0, False, "", "")
        Assert.True(doc2.DocumentPublish(b.oThBatchReleaseInstructions.Clone(), err), err)
        ' The name INV-123-AB is already taken, so the second document gets _0001 before the
        ' extension.
        Assert.True(IO.File.Exists(root & "out/INV-123-AB_0001.PDF"))
    End Sub

    <Fact>
    Public Sub Export_to_objects_takes_a_document_whose_pages_are_all_hidden()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing, err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        ' Its only page is hidden and DocumentFilePath points at another image file, yet the
        ' export still yields one object for the document.
        doc.Pages(0).PageHidden = True
        doc.DocumentFilePath = PageFile("assembled")
        Dim docs As List(Of prireVia.Common.CkDocumentBase64) = Nothing
        Assert.True(b.BatchPublish2CkObjects(docs, err), err)
        Assert.Single(docs)
    End Sub

    <Fact>
    Public Sub Pages_inserted_or_pasted_in_the_middle_of_a_document_keep_the_page_order()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        For i = 1 To 3
            AddPage(b, doc, PageFile("p" & i))
        Next
        Dim p1 = doc.PageGet(1), p2 = doc.PageGet(2), p3 = doc.PageGet(3)
        ' Inserted at position 2, so the order becomes p1, n, p2, p3.
        Assert.True(doc.PagesInsertFromImages(New List(Of Bitmap) From {New Bitmap(PageFile("n"))}, 2, err, True), err)   ' the scan insert
        Dim n = doc.PageGet(2)
        ' Pasted at position 1, shifting everything after it, which gives c, p1, n, p2, p3 with p3
        ' still last.
        Assert.True(doc.PagesAdd(New List(Of ThDocumentPage) From {p3}, 1, err), err)                                   ' a copied page pasted
        Dim c = doc.PageGet(1)
        Assert.Equal({c, p1, n, p2, p3}, Enumerable.Range(1, 5).Select(Function(i) doc.PageGet(i)).ToArray())
    End Sub

    <Fact>
    Public Sub Release_size_limit_counts_pages_without_field_values()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = "", errDoc As Long
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        AddPage(b, doc, PageFile("p2"))
        ' Two pages of 600 KB make 1200 KB with no field data. That exceeds the limit 1000 but not
        ' 2000, which fits a limit counted in kilobytes; errDoc reports document 1.
        doc.Pages.ForEach(Sub(p) p.PageSize = 600 * 1024)                ' two scans of 600 KB, no field values yet
        Assert.False(b.BatchDocumentsControlSize(1000, errDoc, err))
        Assert.Equal(1L, errDoc)
        Assert.True(b.BatchDocumentsControlSize(2000, errDoc, err), err)
    End Sub

    <Fact>
    Public Sub A_corrupt_archive_is_not_reported_as_imported()
        Dim b = NewBatch()
        Dim zip = root & "in.zip"
        ' Plain text under a .zip name, so the archive cannot be opened.
        IO.File.WriteAllText(zip, "not an archive")
        Dim err = ""
        Assert.False(b.AddImagesFromZIP(zip, 0, 0, 0, "", False, "", "", "", New List(Of String), False, "", True, False, New List(Of String) From {".ZIP"}, False, 0, 0, "", err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub BatchSave_keeps_the_image_zones_and_fingerprints_of_the_pages()
        Dim b = NewBatch()
        Dim doc As ThDocument = Nothing
        Dim err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        AddPage(b, doc, PageFile("p1"))
        Dim page = doc.PageGet(1)
        ' New Integer(1, 1) is a 2 by 2 array; any non-null fingerprint will do, since the test
        ' only checks that it is still present after the save.
        page.oPageFingerPrint = New Integer(1, 1) {}
        Assert.NotNull(page.oImageZones)
        ' The save has to leave these in-memory page objects set, not just write them out.
        Assert.True(b.BatchSave(True))
        Assert.NotNull(page.oImageZones)
        Assert.NotNull(page.oPageFingerPrint)
    End Sub

    ''' <summary>The workset fields as the desktop reads them from its field list (ObdeRo's lv_DataFields, columns tagged as there).</summary>
    <Fact>
    Public Sub Fields_read_from_the_field_list_keep_every_row_once()
        Dim lv As New Windows.Forms.ListView()
        lv.Columns.Add(New Windows.Forms.ColumnHeader With {.Tag = "txt_FieldName"})
        lv.Columns.Add(New Windows.Forms.ColumnHeader With {.Tag = "txt_FieldDesc"})
        ' Invoice and Date appear twice. The result keeps each name once, in the order first seen:
        ' Invoice, Date, Total.
        For Each name In {"Invoice", "Date", "Date", "Invoice", "Total"}
            lv.Items.Add(New Windows.Forms.ListViewItem({name, name & " text"}))
        Next
        Dim fields As List(Of ThField) = Nothing, err = ""
        Assert.True(ThGdip.DralanexGetFieldsListFromListview(lv, fields, err), err)
        Assert.Equal({"Invoice", "Date", "Total"}, fields.Select(Function(f) f.FieldName).ToArray())
    End Sub
End Class
