Imports System.Reflection
Imports System.Threading

''' <summary>
''' Scanning from the main window against the stand-in scanner (5 sheets). The scan button (btnScanBatch ->
''' Scanning_Start("New")) passes the licence's page check first, which refuses here; behind it the scan is set up as
''' Scanning_Start sets it (the engine the general setting names, the ordered page queue) and the engine's own start
''' routine runs: its pages reach the desktop's page handler (DispatchScannedPage) and, through the queue, the open
''' batch by the document's insert of page images (the program's own add passes the same licence check).
''' </summary>
Public Class ScanTests
    Public Sub New(output As Xunit.Abstractions.ITestOutputHelper)
        Desk.Log = Sub(m) output.WriteLine("message: " & m)
        Environment.SetEnvironmentVariable("TWAINDSM_STANDIN_SHEETS", "5")
        Environment.SetEnvironmentVariable("NTWAIN_STANDIN_SHEETS", "5")
    End Sub

    Private Shared Sub ScanBehindTheCheck(setting As String, start As Func(Of Global.ObdeRo.ObdeRo, String, Boolean), Optional answers As String() = Nothing)
        Desk.Run(Sub(d)
                     If answers IsNot Nothing Then Array.ForEach(answers, AddressOf d.Answers.Enqueue)
                     ckConfig.oDralanexConfig.GeneralStartupConfigs = setting
                     d.Click("btnScanBatch")
                     Assert.Contains(d.Messages, Function(m) m.Contains("FrmLicenseUpdate"))
                     Dim batch = d.Main.oThThumbs.oThBatch, doc As ThDocument = Nothing, err = ""
                     Assert.True(batch.DocumentAdd(doc, err), err)
                     Dim insert As Action(Of String) = Sub(f) doc.PagesInsertFromImages(New List(Of Drawing.Bitmap) From {New Drawing.Bitmap(New MemoryStream(File.ReadAllBytes(f)))}, doc.Pages.Count + 1, err, True)
                     Dim engine = d.Main.Scanning_Engine()
                     d.SetMember("_scanEngine", engine)
                     d.SetMember("_scanEnded", False)
                     d.SetMember("_scanQueueActive", True)
                     d.SetMember("_scanQueue", New Functions.Scanning.TwainOrderedPageReceiver(d.Root & "Scan", "CompressionBest", 200, 200, d.Main, insert, Sub(m) d.Problems.Add(m)))
                     SynchronizationContext.SetSynchronizationContext(New FormContext(d.Main))
                     Assert.True(start(d.Main, err), engine & ": " & err)
                     Dim until = DateTime.Now.AddSeconds(60)
                     Do Until CBool(d.Member("_scanEnded")) OrElse DateTime.Now > until   ' the engine's close event ends the scan
                         Application.DoEvents()
                         Thread.Sleep(20)
                     Loop
                     Assert.True(CBool(d.Member("_scanEnded")), engine & ": the scan did not end")
                     Assert.Equal(5, doc.Pages.Count)
                     Assert.All(doc.Pages, Sub(p) Assert.True(File.Exists(p.PagePath) AndAlso p.PagePath.StartsWith(batch.WorkingPath)))
                 End Sub, Sub(d) d.Batch("B1"))
    End Sub

    ''' <summary>The window's UI thread as a context (Mono's WinForms context sends to the first UI thread of the process; each test has its own).</summary>
    Private Class FormContext
        Inherits SynchronizationContext
        Private ReadOnly form As Form
        Public Sub New(f As Form)
            form = f
        End Sub
        Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
            form.Invoke(d, state)
        End Sub
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            form.BeginInvoke(d, state)
        End Sub
    End Class

    <Fact>
    Public Sub ScanNative_ThTwain_pages_reach_the_batch_through_the_desktop_page_handler()
        ScanBehindTheCheck("|ScanNative|", Function(m, err) m.Scanning_NativeStart("", 999, "New", err))
    End Sub

    <Fact>
    Public Sub ScanDyna_module_pages_reach_the_batch_through_the_desktop_page_handler()
        ScanBehindTheCheck("|ScanDyna|", Function(m, err) m.Scanning_DynaStart(False, False, "", 999, -1, err))
    End Sub

    <Theory>
    <InlineData("|ScanNTwain|")>
    <InlineData("|ScanNTwain||ScanNTwainUseLegacy|")>
    <InlineData("|ScanNTwain||ScanNTwainUse4|")>
    Public Sub ScanNTwain_session_pages_reach_the_batch_through_the_desktop_page_handler(settings As String)
        ScanBehindTheCheck(settings, Function(m, err) m.Scanning_NTwainStart(False, False, "", 999, -1, err))
    End Sub

    ''' <summary>
    ''' Engines whose pages go straight to the page add (Scanning_PageScanned -> ThThumbs.BatchAddContent), not through the
    ''' queue: each page reaches the add, whose licence page check refuses it (logged under the program's name).
    ''' </summary>
    Private Shared Sub ScanToThePageAdd(setting As String, start As Func(Of Global.ObdeRo.ObdeRo, String, Boolean), pages As Integer)
        Desk.Run(Sub(d)
                     ckConfig.oDralanexConfig.GeneralStartupConfigs = setting
                     d.SetMember("sScanAction", "New")
                     d.SetMember("_scanEngine", d.Main.Scanning_Engine())
                     d.SetMember("_scanEnded", False)
                     Dim err = ""
                     Assert.True(start(d.Main, err), err)
                     Dim refused = Function() Directory.GetFiles(d.Root & "Logs", "*.log").SelectMany(AddressOf File.ReadAllLines).Count(Function(l) l.Contains("ScanningPageScanned-AddContent: AddPageFromBitmap[availabilityCheck]"))
                     Dim until = DateTime.Now.AddSeconds(60)
                     Do Until (CBool(d.Member("_scanEnded")) AndAlso refused() = pages) OrElse DateTime.Now > until
                         Application.DoEvents()
                         Thread.Sleep(20)
                     Loop
                     Assert.True(CBool(d.Member("_scanEnded")), "the scan did not end")
                     Assert.Equal(pages, refused())
                 End Sub, Sub(d) d.Batch("B1"))
    End Sub

    <Fact>
    Public Sub ScanCkTwain_pages_reach_the_batch_add_where_the_licence_page_check_refuses_them()
        ScanToThePageAdd("|ScanCkTwain|", Function(m, err) m.Scanning_CkTwainStart(False, False, "", 999, -1, err), 5)
    End Sub

    ''' <summary>|ScanWorker| starts GarnoTor.exe beside the program.</summary>
    <Fact>
    Public Sub ScanWorker_pages_of_GarnoTor_reach_the_batch_add_where_the_licence_page_check_refuses_them()
        If Desk.RanInProgramFolder("Desktop.Tests.ScanTests.ScanWorker_pages_of_GarnoTor_reach_the_batch_add_where_the_licence_page_check_refuses_them", "GarnoTor.exe") Then Return
        ScanToThePageAdd("|ScanWorker|", Function(m, err) m.Scanning_WorkerStart(False, False, "", 999, 3, err), 3)
    End Sub

    <Fact>
    Public Sub ScanNaps2_pages_reach_the_batch_through_the_desktop_page_handler()
        ScanBehindTheCheck("|ScanNaps2|", Function(m, err) m.Scanning_Naps2Start(False, False, "", 999, -1, err))
    End Sub

    <Fact>
    Public Sub ScanSimulate_pages_from_the_temp_folder_reach_the_batch_through_the_desktop_page_handler()
        For Each f In {"ScanningSimulate.tif", "ScanningSimulateAlternative.tif"}
            Using bmp As New Drawing.Bitmap(60, 80)
                bmp.Save(Path.Combine(Path.GetTempPath(), f), Drawing.Imaging.ImageFormat.Tiff)
            End Using
        Next
        ScanBehindTheCheck("|ScanSimulate|", Function(m, err) m.Scanning_SimulateStart(), {"5", "2"})   ' No. images?, Paralelismo?
    End Sub
End Class
