' ckConfig keeps process-wide state (root folder): the tests run one at a time, each with a root folder of its own.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test per scan engine of the desktop, through the engine's own code, against the stand-in scanner (5 sheets
''' unless a test says otherwise). Pages travel as in the desktop: into the scan queue (TwainOrderedPageReceiver, held
''' by a form on its own UI thread) or straight from the engine's page event, and from there into the batch by the
''' document's insert of page images (the step behind the licence check, which refuses here). Counted: page files in
''' the batch folder.
''' </summary>
Public Class ScanEngineTests

    Private root As String
    Private batch As ThBatch
    Private doc As ThDocument

    Public Sub New()
        root = Path.Combine(Path.GetTempPath(), "scanengines-tests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        Dim err = ""
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg"}
        Assert.True(ckConfig.RootPathSet(root, err), err)
        File.WriteAllText(root & "Batches/WS1.xml", "<WorkSet><WorkSetFields /></WorkSet>")
        batch = New ThBatch()
        Assert.True(batch.BatchStartup("WS1", "", "B1", err), err)
        Assert.True(batch.DocumentAdd(doc, err), err)
        Environment.SetEnvironmentVariable("TWAINDSM_STANDIN_SHEETS", "5")
        Environment.SetEnvironmentVariable("NTWAIN_STANDIN_SHEETS", "5")
    End Sub

    ''' <summary>The desktop's page add (Scanning_PageScanned behind the licence check): the page goes into the batch.</summary>
    Private Sub AddToBatch(page As Bitmap)
        Dim err = ""
        Dim imgs As New List(Of Bitmap) From {page}
        Assert.True(doc.PagesInsertFromImages(imgs, doc.Pages.Count + 1, err, True), err)
        page.Dispose()
    End Sub

    ''' <summary>The desktop's Scanning_FileScanned: a page file read into memory and added.</summary>
    Private Sub AddFileToBatch(file As String)
        AddToBatch(New Bitmap(New MemoryStream(IO.File.ReadAllBytes(file))))
    End Sub

    Private Function PagesInBatchFolder() As Integer
        Assert.All(doc.Pages, Sub(p) Assert.True(File.Exists(p.PagePath) AndAlso p.PagePath.StartsWith(batch.WorkingPath), p.PagePath))
        Return doc.Pages.Select(Function(p) p.PagePath).Distinct().Count()
    End Function

    ''' <summary>
    ''' The desktop's scan: a form on a UI thread of its own with the ordered page queue, which hands each page file to
    ''' the batch on the UI thread. start runs when the form is loaded; the engine's end calls the Action it is given,
    ''' which drains the queue (as Scanning_End) and closes the form.
    ''' </summary>
    Private Sub ScanWithQueue(start As Action(Of Form, TwainOrderedPageReceiver, Action))
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Using f As New Form With {.ShowInTaskbar = False}
                    Dim queue As TwainOrderedPageReceiver = Nothing
                    Dim ended As Action = Sub() f.BeginInvoke(Sub()
                                                                  queue.Complete()
                                                                  Dim drain = queue.WaitUntilFinishedAsync()
                                                                  Do While Not drain.IsCompleted
                                                                      Application.DoEvents()
                                                                      Thread.Sleep(10)
                                                                  Loop
                                                                  queue.Dispose()
                                                                  f.Close()
                                                              End Sub)
                    AddHandler f.Load, Sub()
                                           Try
                                               queue = New TwainOrderedPageReceiver(root & "Scan", "CompressionBest", 200, 200, f,
                                                                                    AddressOf AddFileToBatch, Sub(m) failure = New Exception(m))
                                               start(f, queue, ended)
                                           Catch ex As Exception
                                               failure = ex
                                               f.Close()
                                           End Try
                                       End Sub
                    Application.Run(f)
                End Using
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(120000), "the scan did not end")
        If failure IsNot Nothing Then Throw failure
    End Sub

    <Fact>
    Public Sub ScanNative_dynamic_DSM_provider_files_the_pages_of_the_native_DSM()
        ' |ScanCkTwain| in 005: ScannerServiceDynamicDsm on an STA thread, pages from PageReceived.
        Dim service As New Functions.Scanning.Native.ScannerServiceDynamicDsm(Nothing)
        AddHandler service.PageReceived, Sub(s, e) AddToBatch(e.Page.Image)
        Dim req As New Functions.Scanning.Native.ScanRequest With {.SourceName = "", .ShowUi = False, .PageCount = -1, .NegotiateCapabilities = False,
                                                                   .Duplex = True, .UseFeeder = True, .ResolutionDpi = 300}
        Dim result = service.ScanAsync(req, IntPtr.Zero).GetAwaiter().GetResult()
        Assert.True(result.Succeeded, result.Message)
        Assert.Equal(5, result.Pages.Count)
        Assert.Equal(5, PagesInBatchFolder())
    End Sub

    <Fact>
    Public Sub ScanNative_dynamic_DSM_provider_stops_at_the_page_count()
        Dim service As New Functions.Scanning.Native.ScannerServiceDynamicDsm(Nothing)
        Dim formats As New List(Of Imaging.PixelFormat)
        AddHandler service.PageReceived, Sub(s, e)
                                             formats.Add(e.Page.Image.PixelFormat)
                                             AddToBatch(e.Page.Image)
                                         End Sub
        Dim result = service.ScanAsync(New Functions.Scanning.Native.ScanRequest With {.PageCount = 2, .NegotiateCapabilities = True, .PixelMode = Functions.Scanning.Native.PixelMode.BlackAndWhite}, IntPtr.Zero).GetAwaiter().GetResult()
        Assert.True(result.Succeeded, result.Message)
        Assert.Equal(2, PagesInBatchFolder())
        Assert.Equal({Imaging.PixelFormat.Format1bppIndexed, Imaging.PixelFormat.Format1bppIndexed}, formats.ToArray())
    End Sub

    <Fact>
    Public Sub ScanNative_dynamic_DSM_provider_fails_on_an_unknown_source()
        Dim result = New Functions.Scanning.Native.ScannerServiceDynamicDsm(Nothing).ScanAsync(New Functions.Scanning.Native.ScanRequest With {.SourceName = "No such scanner"}, IntPtr.Zero).GetAwaiter().GetResult()
        Assert.False(result.Succeeded)
        Assert.Equal(0, PagesInBatchFolder())
    End Sub

    <Fact>
    Public Sub ThTwain_message_filter_path_files_the_pages_of_the_native_DSM()
        ' Scanning_NativeStart in 005: ThTwain.Init + Acquire; the source's events come through the message filter.
        Dim closed = False
        ScanWithQueue(Sub(f, queue, ended)
                          Dim twain As New TwainLib.ThTwain()
                          AddHandler twain.TwainPageScanned, AddressOf queue.ReceivePage
                          AddHandler twain.TwainScannerClosed, Sub()
                                                                   closed = True
                                                                   twain.CloseScanner()
                                                                   ended()
                                                               End Sub
                          twain.Init(f.Handle)
                          Dim err = ""
                          Assert.True(twain.Acquire(0, False, 999, 0, 0, Nothing, -1, err), err)
                      End Sub)
        Assert.True(closed)
        Assert.Equal(5, PagesInBatchFolder())
    End Sub

    <Fact>
    Public Sub ThTwain_lists_the_sources_of_the_native_DSM()
        Dim list As List(Of String) = Nothing
        Dim err = ""
        Assert.True(New TwainLib.ThTwain().ScannersGetList(list, IntPtr.Zero, err), err)
        Assert.Equal({"Dralanex Stand-in Scanner"}, list.ToArray())
    End Sub

    <Fact>
    Public Sub ThTwain_capability_list_holds_the_ids_the_open_source_reports()
        Dim twain As New TwainLib.ThTwain()
        Dim list As List(Of String) = Nothing
        Assert.True(twain.InitByName("Dralanex Stand-in Scanner", IntPtr.Zero))
        Try
            Assert.True(twain.ScannersGetCapabilities(list))
            Assert.Equal({"1", "257", "4376", "4101"}, list.ToArray())   ' the capability ids the source reports
        Finally
            twain.CloseScanner()
        End Try
    End Sub

    <Fact>
    Public Sub ckNTwainSession_files_the_pages_of_the_NTwain_source()
        ' |ScanNTwain| in 005 (default engine): ckNTwainSession, pages through the scan queue.
        ScanWithQueue(Sub(f, queue, ended)
                          Dim session As New ckNTwainSession()
                          AddHandler session.TwainPageScanned, AddressOf queue.ReceivePage
                          AddHandler session.TwainScannerClosed, Sub() ended()
                          Dim err = ""
                          Assert.True(session.ScanStart(f.Handle, False, "", False, False, 0, 0, 2, err, Nothing, -1), err)
                      End Sub)
        Assert.Equal(5, PagesInBatchFolder())
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>   ' custom capabilities on with no capability list: none is set, and the scan goes ahead
    Public Sub oNTwain_files_the_pages_of_the_NTwain_source(customCapabilities As Boolean)
        ' |ScanNTwain| with |ScanNTwainUseLegacy|: DraviVo's oNTwain.
        ScanWithQueue(Sub(f, queue, ended)
                          Dim session As New TwainLib.oNTwain()
                          AddHandler session.TwainPageScanned, AddressOf queue.ReceivePage
                          AddHandler session.TwainScannerClosed, Sub() ended()
                          Dim err = ""
                          Assert.True(session.ScanStart(f.Handle, False, "", 0, customCapabilities, 0, 0, 2, Nothing, 3, err), err)
                      End Sub)
        Assert.Equal(3, PagesInBatchFolder())
    End Sub

    <Fact>
    Public Sub oNTwain_files_the_pages_of_a_source_other_than_the_default()
        Environment.SetEnvironmentVariable("NTWAIN_STANDIN_SOURCES", "2")
        Try
            Dim scanned = ""
            ScanWithQueue(Sub(f, queue, ended)
                              Dim session As New TwainLib.oNTwain()
                              AddHandler session.TwainPageScanned, AddressOf queue.ReceivePage
                              AddHandler session.TwainScannerClosed, Sub() ended()
                              Dim err = ""
                              Assert.True(session.ScanStart(f.Handle, False, "Dralanex Stand-in Scanner 2", 0, False, 0, 0, 2, Nothing, 3, err), err)
                              scanned = session.oNTDataSource.Name
                          End Sub)
            Assert.Equal("Dralanex Stand-in Scanner 2", scanned)
            Assert.Equal(3, PagesInBatchFolder())
        Finally
            Environment.SetEnvironmentVariable("NTWAIN_STANDIN_SOURCES", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub oNTwain_lists_the_sources_and_names_the_default_one()
        Dim list As List(Of String) = Nothing
        Dim def = "", err = ""
        Assert.True(New TwainLib.oNTwain().ScannersGetList(list, def, err), err)
        Assert.Equal({"Dralanex Stand-in Scanner"}, list.ToArray())
        Assert.Equal("Dralanex Stand-in Scanner", def)
    End Sub

    <Fact>
    Public Sub ckNTwainNAPS2_files_the_pages_of_the_NAPS2_source()
        ' |ScanNaps2| in 005.
        ScanWithQueue(Sub(f, queue, ended)
                          Dim naps As New ckNTwainNAPS2()
                          AddHandler naps.TwainPageScanned, AddressOf queue.ReceivePage
                          AddHandler naps.TwainScannerClosed, Sub() ended()
                          Dim err = ""
                          Assert.True(naps.ScanStart(f.Handle, False, "", False, False, 0, 0, 1, err, New Dictionary(Of String, String), -1), err)
                      End Sub)
        Assert.Equal(5, PagesInBatchFolder())
    End Sub

    <Fact>
    Public Sub Worker_client_files_the_pages_of_GarnoTor()
        ' |ScanWorker| in 005: GarnoTorClient starts out/bin/GarnoTor.exe and hands each page file to the batch.
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin", "GarnoTor.exe"))
        Dim dir = root & "ScanWorker"
        Dim result As Functions.Scanning.GarnoTorClient.ScanWorkerResult = Nothing
        ScanWithQueue(Sub(f, queue, ended)
                          Dim run = GarnoTorClient.RunScanWorkerAndMonitorAsync(exe, dir, "", False, AddressOf AddFileToBatch, pagesToScan:=3, winForm:=f)
                          run.ContinueWith(Sub(t)
                                               result = t.Result
                                               ended()
                                           End Sub)
                      End Sub)
        Assert.True(result.Success, result.Error)
        Assert.Equal(3, PagesInBatchFolder())
    End Sub

    <Fact>
    Public Sub BitmapStressTester_files_the_simulated_pages()
        ' |ScanSimulate| in 005: the stress tester emits copies of a page file on parallel threads into the scan queue.
        Dim page = root & "simulate.tif"
        Using bmp As New Bitmap(60, 80)
            bmp.Save(page, Imaging.ImageFormat.Tiff)
        End Using
        Dim tester As New BitmapStressTester()
        ScanWithQueue(Sub(f, queue, ended)
                          tester.Start(page, "", Sub(b) queue.ReceivePage(b, False), Sub() ended(), 0, 2, 4)
                      End Sub)
        tester.Stop()
        Assert.Equal(4, tester.EmittedCount)
        Assert.Equal(4, PagesInBatchFolder())
    End Sub
End Class
