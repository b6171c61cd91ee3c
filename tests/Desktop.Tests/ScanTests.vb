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

    Private Shared Sub ScanBehindTheCheck(setting As String, start As Func(Of Global.ObdeRo.ObdeRo, String, Boolean))
        Desk.Run(Sub(d)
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

    <Fact>
    Public Sub ScanNative_ThTwain_pages_reach_the_batch_through_the_desktop_page_handler()
        ScanBehindTheCheck("|ScanNative|", Function(m, err) m.Scanning_NativeStart("", 999, "New", err))
    End Sub

    <Fact>
    Public Sub ScanDyna_module_pages_reach_the_batch_through_the_desktop_page_handler()
        ScanBehindTheCheck("|ScanDyna|", Function(m, err) m.Scanning_DynaStart(False, False, "", 999, -1, err))
    End Sub
End Class
