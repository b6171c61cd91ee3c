Imports Xunit.Abstractions

''' <summary>
''' The main window's command groups, each driven through the handler its button reaches. Adding pages from files and
''' releasing pass the licence's page check first, which refuses here (no licence): those tests see the refusal and
''' go on from the step behind it.
''' </summary>
Public Class MainWindowTests
    ''' <summary>
    ''' Desk.Log is a shared field, so each test's constructor points it at that test's own output
    ''' helper. This is sound only because the assembly turns off test parallelization, so no two
    ''' tests overwrite it while running.
    ''' </summary>
    ReadOnly output As ITestOutputHelper

    Public Sub New(output As ITestOutputHelper)
        Me.output = output
        Desk.Log = Sub(m) output.WriteLine("message: " & m)
    End Sub

    ''' <summary>The Invoice value of each document of the loaded batch, as the field pane sets it when the user types it.</summary>
    Private Shared Sub Index(d As Desk, ParamArray values As String())
        ' DocumentGet is indexed from 1 while the values array starts at 0, so Index(d, "111-AA",
        ' "222-BB") gives document 1 "111-AA" and document 2 "222-BB". Page 0 is passed, as Batch
        ' does, for the Document-scope Invoice field.
        For i = 1 To values.Length
            d.Main.oThThumbs.oThBatch.DocumentGet(i).FieldSetValue("Invoice", values(i - 1), 0, False, "", "")
        Next
    End Sub

    <Fact>
    Public Sub Opens_with_the_worksets_of_the_root_and_their_single_batch()
        ' The prepare step saves batch B1 before the window is built, so the window finds the
        ' workset and its only batch as it opens.
        Desk.Run(Sub(d)
                     Dim ws = d.Member("cmbWorkSet")
                     ' Member returns Object, so Items and Text are reached late-bound. Each item
                     ' is turned into a string before the workset name is looked for.
                     Assert.Contains("WS1", CType(ws.Items, IEnumerable).Cast(Of Object).Select(Function(x) CStr(x)))
                     Assert.Equal("WS1", ws.Text)
                     ' Both the combo's text and the thumbnail control's loaded batch are checked:
                     ' the single batch must be selected and also loaded, not just listed.
                     Assert.Equal("B1", d.Member("cmbBatches").Text)
                     Assert.Equal("B1", d.Main.oThThumbs.BatchName)
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub Loaded_batch_shows_its_thumbnails_beside_the_document()
        Desk.Run(Sub(d)
                     ' The prepare step makes three documents of one page each (PagesPerDocument
                     ' keeps its default of 1), so there is one frame per page.
                     Dim frames = d.Main.oThThumbs.FramesGet()
                     ' Frames placed as a grid have distinct locations. If every frame sat at 0,0,
                     ' the distinct count would be 1 against 3 frames.
                     Assert.Equal(frames.Count, frames.Select(Function(f) f.Location).Distinct().Count())   ' a grid, not a pile at 0,0
                     Assert.Equal(1, CType(frames(0).Tag, ThDocumentPage).DocumentParentGet().DocumentOrder)
                     ' The thumbnail must fill at least half its frame's width. For example, a
                     ' frame 120 pixels wide needs an image of 60 pixels or more.
                     Assert.True(frames(0).Image.Width >= frames(0).Width / 2, "thumbnail " & frames(0).Image.Size.ToString() & " in " & frames(0).Size.ToString())
                 End Sub, Sub(d) d.Batch("B1", "111-AA", "222-BB", "333-CC"))
    End Sub

    <Fact>
    Public Sub Field_pane_shows_each_field_and_its_label_below_the_scope_header()
        Desk.Run(Sub(d)
                     Dim err = ""
                     ' The arguments are document 1 and page 1, the only page of the batch.
                     Assert.True(d.Main.oThThumbs.DocumentViewerShow(1, 1, "", "", False, err), err)   ' as a double-click on the page opens it
                     Dim pane = d.Main.oThThumbs.oThDocumentViewer.oThFieldPane
                     Assert.NotEmpty(pane.LabelFieldDict)
                     For Each kv In pane.LabelFieldDict
                         Dim field = CType(kv.Key, Control)
                         ' The header is the one Label in the field's container that is not any
                         ' field's label. Single fails when there are none or several.
                         Dim header = field.Parent.Controls.OfType(Of Label)().Single(Function(l) Not pane.LabelFieldDict.ContainsValue(l))
                         Assert.True(field.Visible AndAlso kv.Value.Visible)
                         ' Neither the field nor its label may overlap the scope header. The
                         ' failure text names both rectangles so the overlap can be read from the
                         ' output.
                         Assert.False(header.Bounds.IntersectsWith(field.Bounds) OrElse header.Bounds.IntersectsWith(kv.Value.Bounds), header.Text & " " & header.Bounds.ToString() & " covers " & kv.Value.Text & " " & field.Bounds.ToString())
                     Next
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub A_show_nested_in_the_viewers_load_event_leaves_the_outer_shows_guard_set()
        Desk.Run(Sub(d)
                     ' nestedShown is nullable so that Nothing (handler never ran) can be told
                     ' apart from False (nested show refused).
                     Dim err = "", thumbs = d.Main.oThThumbs, nestedShown As Boolean? = Nothing, guardAfterNested = False
                     AddHandler thumbs.oThDocumentViewer.DocumentLoaded, Sub(doc)
                                                                            ' This runs while the outer show of document 1 is
                                                                            ' still loading. It tries to open document 2 and
                                                                            ' records the guard the outer show holds at that
                                                                            ' moment.
                                                                            nestedShown = thumbs.DocumentViewerShow(2, 1, "", "", False, "")
                                                                            guardAfterNested = thumbs.bShowingDocViewer
                                                                        End Sub
                     Assert.True(thumbs.DocumentViewerShow(1, 1, "", "", False, err), err)
                     Assert.Equal(False, nestedShown)      ' the nested show is refused
                     Assert.True(guardAfterNested)         ' and the outer show still holds its guard
                     ' Once the outer show has returned, its guard must be cleared, or every later
                     ' show would be refused.
                     Assert.False(thumbs.bShowingDocViewer)
                 End Sub, Sub(d) d.Batch("B1", "111-AA", "222-BB"))
    End Sub

    <Fact>
    Public Sub Double_click_on_a_page_not_clicked_before_opens_it_in_the_viewer()
        Desk.Run(Sub(d)
                     Dim frame = d.Main.oThThumbs.FramesGet()(0)
                     ' OnMouseUp is protected, so it is invoked by reflection. This raises the
                     ' frame's MouseUp exactly as the control would, without real mouse input.
                     Dim mouseUp = GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                     For i = 1 To 2   ' the two releases of a double-click, as the frame raises them
                         ' The second release carries Clicks=2, which is what marks it as the end
                         ' of a double-click.
                         mouseUp.Invoke(frame, {New MouseEventArgs(MouseButtons.Left, i, 5, 5, 0)})
                         Application.DoEvents()
                     Next
                     ' Assert.Same requires the very page object held in the frame's Tag, not an
                     ' equal copy.
                     Assert.Same(frame.Tag, d.Main.oThThumbs.oThDocumentViewer.oThCurrentPage)
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub New_batch_asks_its_name_and_creates_its_folder()
        Desk.Run(Sub(d)
                     ' The answer must be queued before the click. The timer dequeues it into the
                     ' input box once the name prompt appears.
                     d.Answers.Enqueue("B7")
                     d.Click("btnBatchNew")
                     ' Root ends with "/", so plain concatenation yields the batch folder path.
                     Assert.True(Directory.Exists(d.Root & "Batches/WS1/B7"))
                     Assert.Equal("B7", d.Member("cmbBatches").Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Import_from_folder_is_refused_by_the_licence_page_check_here()
        Desk.Run(Sub(d)
                     Directory.CreateDirectory(d.Root & "in")
                     ' A single PNG page is put into the input folder that the import reads.
                     Desk.Page().Save(d.Root & "in/p1.png", Drawing.Imaging.ImageFormat.Png)
                     d.Member("txtInputFolder").Text = d.Root & "in"
                     ' The import needs a batch to import into, so one is created first through
                     ' the name prompt.
                     d.Answers.Enqueue("B1")
                     d.Click("btnBatchNew")
                     d.Click("btnBatchImportFromFs")
                     ' The refusal comes through a message box whose text the timer noted. It is
                     ' expected to name both the file and the licence check.
                     Assert.Contains(d.Messages, Function(m) m.Contains("p1.png") AndAlso m.Contains("availabilityCheck"))
                     ' Nothing was added, because the refusal came before any page was inserted.
                     Assert.Equal(0, CInt(d.Main.oThThumbs.BatchDocumentPagesCount))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Import_from_folder_into_a_batch_with_documents_says_why_the_workset_refuses_it()
        Desk.Run(Sub(d)
                     ' The prepared batch already has a document, so protecting batch import
                     ' should make the workset refuse and say so in a message box.
                     d.Member("chkCaptureProtectBatchImport").Checked = True
                     d.Click("btnBatchImportFromFs")
                     Assert.Contains(d.Messages, Function(m) m.Contains("no permite importar"))
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub Recognize_hands_the_batch_to_the_background_processor()
        Desk.Run(Sub(d)
                     d.Click("btnBatchRecognize")
                     Assert.Contains(d.Messages, Function(m) m.Contains("segundo plano"))
                     ' The state is read through a new ThBatch on the batch folder, so it checks
                     ' what was saved to disk, not the in-memory object that was unloaded.
                     Assert.Equal("", d.Main.oThThumbs.BatchName)      ' unloaded until the background recognition ends
                     Assert.Equal("RECOGNIZING_ONBACKGROUND", New ThBatch(d.Root & "Batches/WS1/B1/").BatchState)
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub Validate_QA_panel_shows_the_batch_pages()
        Desk.Run(Sub(d)
                     d.Click("btnBatchQA")
                     Assert.True(d.Member("PanelQA").Visible)
                     d.Click("btnValidateQAShowAllPages")
                     ' Two documents of one page each give two pages in all.
                     Assert.Equal(2, CInt(d.Main.oThThumbs.BatchDocumentPagesCount))
                 End Sub, Sub(d) d.Batch("B1", "111-AA", "222-BB"))
    End Sub

    <Fact>
    Public Sub Validation_stops_at_the_document_missing_its_mandatory_field_then_passes()
        Desk.Run(Sub(d)
                     Dim err = ""
                     ' The prepare step left document 2's mandatory Invoice empty. Validation is
                     ' expected to fail, name document 2 in err, and move the current document
                     ' there.
                     Assert.False(d.Main.oThThumbs.BatchValidateFields(1, err, False))
                     Assert.Contains("2", err)
                     Assert.Equal(2, d.Main.oThThumbs.CurrentDocument)
                     ' With both Invoice values filled, the same call must now pass, which proves
                     ' the earlier failure came only from the empty field.
                     Index(d, "111-AA", "222-BB")
                     Assert.True(d.Main.oThThumbs.BatchValidateFields(1, err, False), err)
                 End Sub, Sub(d) d.Batch("B1", "111-AA", ""))
    End Sub

    <Fact>
    Public Sub Release_is_refused_by_the_licence_page_check_and_behind_it_publishes_to_the_file_system()
        Desk.Run(Sub(d)
                     d.Click("btnBatchRelease")
                     ' The licence window is not a message box or prompt, so the timer notes it as
                     ' "window: " plus its type name and closes it. The type name is what the test
                     ' matches.
                     Assert.Contains(d.Messages, Function(m) m.Contains("FrmLicenseUpdate"))
                     Assert.Empty(Directory.GetFiles(d.Root & "out"))
                     ' the release steps behind the check (ObdeRo.Thuban.vb BatchPublish): the workset's release instructions, then the release
                     Dim err = ""
                     ' BatchPublish reads the release instructions from the batch, so they are
                     ' copied from the workset first, as the release handler does before it.
                     d.Main.oThThumbs.oThBatch.oThBatchReleaseInstructions = d.Main.WorksetConfigurationGetReleaseInstructions()
                     Assert.True(d.Main.oThThumbs.BatchPublish(True, err), "err=" & err)
                     ' The workset names files INV-[Invoice], so each document's Invoice value
                     ' gives its file name, here with a .PDF extension.
                     Assert.True(File.Exists(d.Root & "out/INV-111-AA.PDF"))
                     Assert.True(File.Exists(d.Root & "out/INV-222-BB.PDF"))
                 End Sub, Sub(d) d.Batch("B1", "111-AA", "222-BB"))
    End Sub

    <Fact>
    Public Sub Release_as_TIF_in_the_background_writes_one_image_per_document_with_its_pages()
        Desk.Run(Sub(d)
                     Dim err = "", releaser = d.Main.oThThumbs.oThBatchReleaser
                     ' A second page is inserted at position 2 of document 2. Document 1 keeps one
                     ' page and document 2 now has two, which the frame counts below check.
                     Assert.True(d.Main.oThThumbs.oThBatch.DocumentGet(2).PagesInsertFromImages(New List(Of Drawing.Bitmap) From {Desk.Page()}, 2, err, True), err)
                     d.Main.oThThumbs.oThBatch.oThBatchReleaseInstructions = d.Main.WorksetConfigurationGetReleaseInstructions()
                     Assert.True(d.Main.oThThumbs.BatchPublish(True, err), "err=" & err)
                     ' The release runs in the background, so the queue is polled every 100 ms.
                     ' Polling stops when the queue empties, when the releaser reports Error, or
                     ' after 60 seconds.
                     Dim until = Now.AddSeconds(60)
                     Do While releaser.Batches.Count > 0 AndAlso releaser.CurrentState <> "Error" AndAlso Now < until
                         Threading.Thread.Sleep(100)
                     Loop
                     ' The state is read before the releaser is halted, so a failure message shows
                     ' where the background work stopped.
                     Dim state = releaser.CurrentState & " " & releaser.CurrentStateMsg
                     ' The releaser is halted before the assertions, so its thread does not
                     ' outlive the test even when they fail.
                     releaser.BatchProcessHalt()
                     Assert.True(releaser.Batches.Count = 0, state)
                     For Each inv In {"111-AA", "222-BB"}
                         Using img = Drawing.Image.FromFile(d.Root & "out/INV-" & inv & ".TIF")
                             ' Pages from Desk.Page are 200 pixels wide, so each written TIF must
                             ' keep that width.
                             Assert.Equal(200, img.Width)
                             Assert.Equal(If(inv = "111-AA", 1, 2), img.GetFrameCount(Drawing.Imaging.FrameDimension.Page))
                         End Using
                     Next
                 End Sub, Sub(d)
                              ' The workset file is rewritten before the batch is saved and the
                              ' window opens. PDF output is replaced by TIF with asynchronous
                              ' export, so BatchPublish hands the batch to the background
                              ' releaser.
                              File.WriteAllText(d.Root & "Batches/WS1.xml", File.ReadAllText(d.Root & "Batches/WS1.xml").
                                  Replace("<rb_SaveAsPDF>True</rb_SaveAsPDF>", "<rb_SaveAsTIF>True</rb_SaveAsTIF><chk_ExportAsync>True</chk_ExportAsync>"))
                              d.Batch("B1", "111-AA", "222-BB")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Background_release_stops_at_a_document_over_the_size_limit()
        Desk.Run(Sub(d)
                     Dim err = ""
                     ' The limit is set on the configuration controls, because the release
                     ' instructions are read from them on the next line.
                     d.Member("chk_OutputKbLimitPerFile").Checked = True   ' the workset's size limit per file: 1 KB
                     d.Member("txt_OutputKbLimitPerFile").Value = 1
                     d.Main.oThThumbs.oThBatch.oThBatchReleaseInstructions = d.Main.WorksetConfigurationGetReleaseInstructions()
                     ' The size check must refuse before anything is queued. The test then expects
                     ' an empty releaser queue and the batch still loaded.
                     Assert.False(d.Main.oThThumbs.BatchPublish(True, err))
                     ' The message gives the document's size over the limit, so with a limit of 1
                     ' it contains "/1".
                     Assert.Contains("/1", err)   ' the size check's message: KB of the document / limit
                     Assert.Equal(0, d.Main.oThThumbs.oThBatchReleaser.Batches.Count)
                     Assert.Equal("B1", d.Main.oThThumbs.BatchName)
                 End Sub, Sub(d)
                              File.WriteAllText(d.Root & "Batches/WS1.xml", File.ReadAllText(d.Root & "Batches/WS1.xml").
                                  Replace("<rb_SaveAsPDF>True</rb_SaveAsPDF>", "<rb_SaveAsTIF>True</rb_SaveAsTIF><chk_ExportAsync>True</chk_ExportAsync>"))
                              d.Batch("B1", "111-AA")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Rotating_a_24_bit_page_in_the_viewer_turns_it_there_and_in_its_thumbnail()
        Desk.Run(Sub(d)
                     Dim err = "", thumbs = d.Main.oThThumbs
                     Assert.True(thumbs.DocumentViewerShow(1, 1, "", "", False, err), err)   ' as the thumbnail's double click opens it
                     ' The thumbnail's context menu acts on the selected frame, so the first frame
                     ' is selected before its items are clicked.
                     thumbs.FrameSelect(0)
                     For Each turn In {"btnRotateRight", "btnRotateLeft"}   ' the thumbnail's context menu
                         ' The menu items are non-public properties of ThThumbs, reached by
                         ' reflection and clicked as the user would.
                         CType(GetType(ThThumbs).GetProperty(turn, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(thumbs), ToolStripItem).PerformClick()
                         Application.DoEvents()
                         Dim shown = thumbs.oThDocumentViewer.oThPageViewer.oThPictureBox.Image, thumb = thumbs.FramesGet()(0).Image
                         ' A 200x300 page turned right shows as 300x200. Turning left then brings
                         ' it back to 200x300, so each step is checked against the previous one.
                         Assert.Equal(If(turn = "btnRotateRight", New Drawing.Size(300, 200), New Drawing.Size(200, 300)), shown.Size)
                         ' The thumbnail is wider than tall only after the right turn, so the
                         ' thumbnail must follow the viewer.
                         Assert.Equal(turn = "btnRotateRight", thumb.Width > thumb.Height)
                     Next
                 End Sub, Sub(d)
                              d.PageFormat = Drawing.Imaging.PixelFormat.Format24bppRgb
                              d.Batch("B1", "111-AA")
                          End Sub)
    End Sub

    ''' <summary>The viewer's OCR button on a zone selected around the text of the page in view: the text read is shown.</summary>
    <Fact>
    Public Sub Viewer_OCR_button_shows_the_text_of_the_selected_zone()
        Desk.Run(Sub(d)
                     Dim err = "", viewer = d.Main.oThThumbs.oThDocumentViewer.oThPageViewer
                     Assert.True(d.Main.oThThumbs.DocumentViewerShow(1, 1, "", "", False, err), err)
                     ' The bitmap is built from a copy of the file's bytes, not from the path. A
                     ' Bitmap opened from a file keeps it locked, and the same path is written
                     ' below.
                     Dim bmp = New Drawing.Bitmap(New MemoryStream(File.ReadAllBytes(viewer.ThPage.PagePath)))
                     Using g = Drawing.Graphics.FromImage(bmp), font As New Drawing.Font("DejaVu Sans", 28)
                         ' The text starts at x 30, y 150. The zone set below runs from x 10 to
                         ' 190 and from y 130 to 220, so it encloses the drawn digits.
                         g.DrawString("4711", font, Drawing.Brushes.Black, 30, 150)
                     End Using
                     bmp.Save(viewer.ThPage.PagePath) : bmp.Dispose()
                     With viewer.oThPictureBox.SelectionBoxObj : .X = 10 : .Y = 130 : .Width = 180 : .Height = 90 : End With
                     Dim button = Desk.AllControls(viewer).Single(Function(c) c.Name = "btnSelectionOCR")
                     ' OnClick is invoked by reflection to raise the button's Click on the
                     ' viewer's own control, found by name inside the page viewer.
                     GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(button, {EventArgs.Empty})
                     Application.DoEvents()
                     ' The text read appears in a message box, which the timer notes. Finding the
                     ' drawn digits there shows the zone was recognised.
                     Assert.Contains(d.Messages, Function(m) m.Contains("4711"))
                 End Sub, Sub(d)
                              ' NewRoot pointed the OCR engine at an empty folder. This test needs
                              ' a real engine, so it uses the one in the build's bin folder, set
                              ' before the window opens.
                              ckConfig.oDralanexConfig.OCREngine = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin", "tesseract-ocr-5.50")) & "/"
                              d.PageFormat = Drawing.Imaging.PixelFormat.Format24bppRgb
                              d.Batch("B1", "111-AA")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Scroll_bar_spans_the_screens_of_pages_and_its_down_arrow_shows_the_next_screen()
        Desk.Run(Sub(d)
                     Dim thumbs = d.Main.oThThumbs, frames = thumbs.FramesGet().Count
                     Dim bar = CType(GetType(ThThumbs).GetProperty("oVScrollBar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(thumbs), ScrollBar)
                     ' One document of 15 pages overflows a single screen. The frame count per
                     ' screen must therefore be at least 2 and below 15.
                     Assert.InRange(frames, 2, 14)
                     ' The bar counts screens from 1. For example, with 6 frames per screen, 15
                     ' pages need Ceiling(15/6)=3 screens, so the maximum is 3.
                     Assert.Equal({1, CInt(Math.Ceiling(15 / frames))}, {bar.Minimum, bar.Maximum})
                     ' the down arrow: the bar's Scroll event, then its Value
                     GetType(ScrollBar).GetMethod("OnScroll", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                         Invoke(bar, {New ScrollEventArgs(ScrollEventType.SmallIncrement, 1, 2)})
                     ' The Value is set after the Scroll event, in the same order as the real
                     ' arrow, because the view follows the new value.
                     bar.Value = 2
                     Application.DoEvents()
                     ' Screen 2 starts right after the first screen's pages. With 6 frames per
                     ' screen, its first frame shows page 7.
                     Assert.Equal(frames + 1, CType(thumbs.FramesGet()(0).Tag, ThDocumentPage).PageOrder)
                 End Sub, Sub(d)
                              d.PagesPerDocument = 15
                              d.Batch("B1", "111-AA")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Document_search_lists_a_page_field_match_with_that_page_value()
        Desk.Run(Sub(d)
                     Dim doc = d.Main.oThThumbs.oThBatch.DocumentGet(1)
                     ' Zone is a page-scope field, so the third argument is the page: Z-1 goes to
                     ' page 1 and Z-2 to page 2 of the same document.
                     doc.FieldSetValue("Zone", "Z-1", 1, False, "", "")
                     doc.FieldSetValue("Zone", "Z-2", 2, False, "", "")
                     ' Typing the criteria is enough to fill the result list; no search button is
                     ' clicked.
                     d.Member("txtDocSearchCriteria").Text = "Z-2"
                     Dim found As ListView = d.Member("lvDocSearchResult")
                     ' Only page 2 matches, and its entry names the document, the page and the
                     ' matching field value.
                     Assert.Equal({"Doc: 1 Page: 2 [Zone=Z-2]"}, found.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
                 End Sub, Sub(d)
                              ' The page-scope Zone field is added to the workset file before the
                              ' batch and window use it.
                              File.WriteAllText(d.Root & "Batches/WS1.xml", File.ReadAllText(d.Root & "Batches/WS1.xml").Replace("</WorkSetFields>",
                                  "<Zone txt_FieldName=""Zone"" cmb_FieldScope=""Page"" cmb_FieldType=""Text"" cmb_FieldAccess=""Optional"" txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" /></WorkSetFields>"))
                              d.PagesPerDocument = 2
                              d.Batch("B1", "111-AA")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Delete_batch_asks_and_removes_its_folder()
        Desk.Run(Sub(d)
                     d.Click("btnBatchDelete")
                     ' The confirmation names the batch followed by "?". The timer answers it Yes,
                     ' so the delete goes ahead.
                     Assert.Contains(d.Messages, Function(m) m.Contains("B1?"))
                     Assert.False(Directory.Exists(d.Root & "Batches/WS1/B1"))
                     ' With its only batch gone, the batch box is left empty.
                     Assert.Equal("", d.Member("cmbBatches").Text)
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub Delete_of_a_typed_batch_not_loaded_asks_first_and_keeps_it_on_No()
        Desk.Run(Sub(d)
                     ' Clearing the loaded batch name leaves B1 typed in the box, so the delete
                     ' handler acts on a batch that is not loaded.
                     d.Main.oThThumbs.BatchName = ""          ' the name stays in the box, no batch is loaded
                     ' Forms answered by OnDialog are claimed and never noted. So the first
                     ' confirmation, answered No here, leaves no message behind.
                     d.OnDialog = Function(f)
                                      If f.GetType().Name <> "MessageBoxForm" Then Return False
                                      Desk.AllControls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "No").PerformClick()
                                      Return True
                                  End Function
                     d.Click("btnBatchDelete")
                     Assert.True(Directory.Exists(d.Root & "Batches/WS1/B1"))
                     ' Back to the default, so the timer answers the second confirmation Yes and
                     ' notes its text.
                     d.OnDialog = Function(f) False
                     d.Click("btnBatchDelete")
                     Assert.False(Directory.Exists(d.Root & "Batches/WS1/B1"))
                     ' Only the second confirmation was noted. Exactly one message with "?" shows
                     ' the handler asked each time and that the answer decided the outcome.
                     Assert.Single(d.Messages.Where(Function(m) m.Contains("?")))
                 End Sub, Sub(d) d.Batch("B1", "111-AA"))
    End Sub

    <Fact>
    Public Sub Field_edit_refused_by_the_size_check_keeps_the_stored_row()
        Desk.Run(Sub(d)
                     d.Click("btnConfigWorkset")
                     ' Fields are edited on the workset configuration's fields tab, so that tab is
                     ' brought forward first.
                     d.Member("TabConfigWorksetConfig").SelectedTab = d.Member("WorkSetFields")
                     Dim fields As ListView = d.Member("lv_DataFields")
                     d.Member("txt_FieldName").Text = "Invoice"          ' the stored field's name: its row is edited
                     ' With a minimum size past the check's limit, adding should be refused and
                     ' leave the stored row untouched.
                     d.Member("txt_FieldMinSize").Value = 150           ' past the check's limit of 100
                     d.Click("btnFieldAdd")
                     ' The first three columns of the stored row must still be as the workset file
                     ' defined them.
                     Assert.Equal({"Invoice", "", "Document"}, fields.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(3).Select(Function(s) s.Text))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Workset_new_is_refused_by_the_licence_limit_save_clone_and_delete_work()
        Desk.Run(Sub(d)
                     d.Click("btnConfigWorkset")
                     ' The refusal arrives as a message box that the timer notes and answers.
                     d.Click("btnWorkSetNew")              ' the licence's workset limit (no licence here) refuses a second one
                     Assert.Contains(d.Messages, Function(m) m.Contains("licencia"))
                     Assert.Equal("WS1", d.Member("cmbWorkSet").Text)
                     d.Member("txt_ReleaseName").Text = "DOC-[Invoice]"
                     ' The first accepted file type is checked so that saving is not refused for
                     ' lacking one.
                     d.Member("clbInputAcceptedFiles").SetItemChecked(0, True)   ' saving asks for at least one accepted file type
                     d.Click("btnWorkSetSave")
                     Assert.Contains("<txt_ReleaseName>DOC-[Invoice]</txt_ReleaseName>", File.ReadAllText(d.Root & "Batches/WS1.xml"))
                     ' The clone asks for a name, which the timer types from this queue.
                     d.Answers.Enqueue("WS3")
                     d.Click("btnWorksetClone")
                     ' The clone must be a byte-for-byte copy of the saved WS1, so it must include
                     ' the release name saved just before.
                     Assert.Equal(File.ReadAllText(d.Root & "Batches/WS1.xml"), File.ReadAllText(d.Root & "Batches/WS3.xml"))
                     Assert.Equal("WS3", d.Member("cmbWorkSet").Text)
                     d.Click("btnWorkSetDelete")
                     ' Deleting removes both the workset's XML file and its batch folder.
                     Assert.False(File.Exists(d.Root & "Batches/WS3.xml"))
                     Assert.False(Directory.Exists(d.Root & "Batches/WS3"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Workset_import_XML_adds_the_chosen_file_to_the_workset_list()
        Desk.Run(Sub(d)
                     Directory.CreateDirectory(d.Root & "in")
                     ' The prepare step moved WS1.xml out of the Batches folder, so no workset
                     ' exists yet. Here it is copied under a new name to be imported.
                     File.Copy(d.Root & "WS1.xml", d.Root & "in/WS9.xml")
                     ' the open-file dialog: the chosen file's path typed into its name box, then Open
                     d.OnDialog = Function(f)
                                      ' Forms without an Open button, message boxes included,
                                      ' return False and are left to the timer's default answers.
                                      Dim open = Desk.AllControls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Open")
                                      If open Is Nothing Then Return False
                                      ' The editable combo box is where the file name is typed.
                                      ' Typing the full path and pressing Open chooses that file.
                                      Desk.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = d.Root & "in/WS9.xml"
                                      open.PerformClick()
                                      Return True
                                  End Function
                     d.Click("btnConfigWorkset")
                     d.Click("btnWorkSetImportXML")
                     Assert.Contains("WS9", CType(d.Member("cmbWorkSet").Items, IEnumerable).Cast(Of Object).Select(Function(x) CStr(x)))
                     ' The import must copy the chosen file unchanged into the Batches folder
                     ' under its own name.
                     Assert.Equal(File.ReadAllText(d.Root & "in/WS9.xml"), File.ReadAllText(d.Root & "Batches/WS9.xml"))
                 End Sub, Sub(d) File.Move(d.Root & "Batches/WS1.xml", d.Root & "WS1.xml"))   ' a first workset: the licence's limit (one here) lets it in
    End Sub

    <Fact>
    Public Sub Config_dialog_opens_the_SecFiles_manager_and_saves_the_configuration()
        Desk.Run(Sub(d)
                     Dim managerShown = False
                     d.OnDialog = Function(f)
                                      ' The form's own clicks are posted with BeginInvoke, so they
                                      ' run after this timer tick returns and inside the dialog's
                                      ' message loop.
                                      If f.GetType().Name = "frmConfigApp" Then
                                          f.BeginInvoke(New Action(Sub()
                                                                       ' The manager opens as another dialog from inside
                                                                       ' this queued action. The timer's next tick reaches
                                                                       ' it and records that it opened.
                                                                       Desk.AllControls(f).OfType(Of Button).First(Function(b) b.Name = "btnSecFiles").PerformClick()
                                                                       Desk.AllControls(f).OfType(Of TextBox).First(Function(b) b.Name = "txtGeneralStartupConfigs").Text = "|Capture.TXT|"
                                                                       ' Apply saves the configuration, so the startup
                                                                       ' value typed above must appear in the configuration
                                                                       ' file.
                                                                       Desk.AllControls(f).OfType(Of Button).First(Function(b) b.Name = "btnApply").PerformClick()
                                                                   End Sub))
                                          Return True
                                      ElseIf f.GetType().Name = "frmSecFilesManager" Then
                                          ' The manager is closed at once so the queued action can
                                          ' go on to set the text and apply.
                                          managerShown = True
                                          f.Close()
                                          Return True
                                      End If
                                      Return False
                                  End Function
                     d.Click("btnConfigApp")
                     Assert.True(managerShown)
                     Assert.Contains("<GeneralStartupConfigs>|Capture.TXT|</GeneralStartupConfigs>", File.ReadAllText(d.Root & "Dralanex.cfg"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Workset_apply_with_no_batch_object_starts_one_for_the_workset()
        Desk.Run(Sub(d)
                     ' Removing the batch object leaves the window with no batch before the
                     ' workset's configuration is applied.
                     d.Main.oThThumbs.oThBatch = Nothing
                     Dim err = ""
                     ' Apply is expected to succeed and start a batch object for the current
                     ' workset.
                     Assert.True(d.Main.WorksetConfigurationApply(err), err)
                     Assert.NotNull(d.Main.oThThumbs.oThBatch)
                 End Sub)
    End Sub
End Class
