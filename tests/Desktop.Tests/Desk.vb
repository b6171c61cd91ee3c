Imports System.Reflection
Imports System.Threading

' The program's state is process-wide (root folder, user session, cached config): the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window as frmLogin opens it after login (frmLogin.vb:620-627: a session, frmLogin's status label), shown
''' on a UI thread of its own against a fresh root folder with workset WS1. While a test drives it, a timer answers
''' the dialogs its handlers open: message boxes get Yes/OK (their text is noted), input boxes get the next answer.
''' </summary>
Friend Class Desk
    Public Root As String
    Public Main As Global.ObdeRo.ObdeRo
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Problems As New List(Of String)
    ''' <summary>Answers a dialog other than a message box or prompt (True when it did).</summary>
    Public OnDialog As Func(Of Form, Boolean) = Function(f) False
    ''' <summary>The pixel format of the pages Batch makes (a scanned colour page is 24-bit).</summary>
    Public PageFormat As Drawing.Imaging.PixelFormat = Drawing.Imaging.PixelFormat.Format32bppArgb
    ''' <summary>The pages of each document Batch makes.</summary>
    Public PagesPerDocument As Integer = 1
    Private ReadOnly claimed As New HashSet(Of Form)
    Private Shared Current As Desk
    ''' <summary>Where the noted messages go as they come (the test's output).</summary>
    Public Shared Log As Action(Of String) = Sub(m)
                                              End Sub

    Shared Sub New()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(s, e) Current.Problems.Add("handler threw: " & e.Exception.ToString())
    End Sub

    ''' <summary>Workset WS1: a mandatory Invoice field, file-system release (PDF, named by the field) to &lt;root&gt;out.</summary>
    Public Shared Function NewRoot() As String
        Dim root = Path.Combine(Path.GetTempPath(), "desktop-tests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        Dim err = ""
        ' the program finds its OCR engine folder beside the exe (ThOCRLib.TesseractGetNewstEngine); here it is configured
        Directory.CreateDirectory(root & "tesseract-ocr-5.50")
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg", .OCREngine = root & "tesseract-ocr-5.50/"}
        Assert.True(ckConfig.RootPathSet(root, err), err)
        File.WriteAllText(root & "Batches/WS1.xml",
            "<WorkSet><rb_SaveAsPDF>True</rb_SaveAsPDF><cb_ReleaseFileSystem>True</cb_ReleaseFileSystem>" &
            "<txt_RealeasePath>" & root & "out</txt_RealeasePath><txt_ReleaseName>INV-[Invoice]</txt_ReleaseName>" &
            "<WorkSetFields><Invoice txt_FieldName=""Invoice"" cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAccess=""Mandatory""" &
            " txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" /></WorkSetFields></WorkSet>")
        Directory.CreateDirectory(root & "out")
        Return root
    End Function

    ''' <summary>Opens the main window, runs body on its UI thread, closes it; fails with what went wrong.</summary>
    Public Shared Function Run(body As Action(Of Desk), Optional prepare As Action(Of Desk) = Nothing, <Runtime.CompilerServices.CallerMemberName> Optional test As String = "") As Desk
        Dim d As New Desk
        Current = d
        d.Root = NewRoot()
        ThGdip.oUserCredential = New ThUserCredentials()   ' My.Application's Startup / frmLogin's Load
        If prepare IsNot Nothing Then prepare(d)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    d.RunOnUiThread(body, test)
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(120000) Then
            ' a dialog nobody answers: close every window so the next test starts clean
            d.Main.BeginInvoke(New Action(Sub()
                                              For Each f In Application.OpenForms.Cast(Of Form)().Reverse().ToList() : f.Dispose() : Next
                                          End Sub))
            t.Join(10000)
            Assert.Fail("the main window did not close within 120 s")
        End If
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Assert.True(d.Problems.Count = 0, String.Join(vbLf, d.Problems))
        Return d
    End Function

    Private Sub RunOnUiThread(body As Action(Of Desk), test As String)
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, AddressOf AnswerDialogs
        timer.Start()
        Try
            Using status As New Label
                ' btnEnterWithoutLogin_Click (frmLogin.vb:620): the session of an administrator
                Main = New Global.ObdeRo.ObdeRo(New ThUserCredentials With {.UserName = "Anonymous", .bIsAdmin = True}, status, "")
                Main.Show()
                Application.DoEvents()
                Dim shots = Environment.GetEnvironmentVariable("DESKTOP_TESTS_SHOTS")   ' a folder for screenshots, when set
                If shots <> "" Then Process.Start("import", "-window root " & Path.Combine(shots, test & ".png")).WaitForExit()
                body(Me)
                Main.Close()
                ' tool strip items and menus outside the control tree: disposed here, not by the finalizer on another thread
                For Each fi In GetType(Global.ObdeRo.ObdeRo).GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                    If GetType(ComponentModel.IComponent).IsAssignableFrom(fi.FieldType) Then TryCast(fi.GetValue(Main), IDisposable)?.Dispose()
                Next
                Main.Dispose()
            End Using
        Finally
            timer.Stop()
        End Try
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf f Is Global.ObdeRo.ObdeRo OrElse Not f.Visible OrElse claimed.Contains(f) Then Continue For
            If OnDialog(f) Then claimed.Add(f) : Continue For
            Dim buttons = AllControls(f).OfType(Of Button)().ToList()
            Dim box = AllControls(f).OfType(Of TextBox)().FirstOrDefault()
            Dim prompt = f.GetType() Is GetType(Form) OrElse f.GetType().Namespace.StartsWith("Microsoft.VisualBasic")   ' ckConfig.UiShowPrompt, InputBox
            If f.GetType().Name = "MessageBoxForm" Then
                Note(f.Text & ": " & String.Join(" / ", f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                    Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f))).Where(Function(s) s <> "" AndAlso s <> f.Text)))
                Dim ok = buttons.FirstOrDefault(Function(b) {"&Yes", "Yes", "OK", "&OK"}.Contains(b.Text))
                If ok IsNot Nothing Then ok.PerformClick() Else f.Close()
            ElseIf prompt AndAlso box IsNot Nothing AndAlso Answers.Count > 0 AndAlso buttons.Any(Function(b) b.Text.Replace("&", "") = "OK") Then
                box.Text = Answers.Dequeue()
                buttons.First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
            ElseIf Not prompt Then
                Note("window: " & f.GetType().FullName & " " & f.Text)
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Behind the licence check (which refuses adding pages from files here): batch name of workset WS1 with one
    ''' document per value, each holding PagesPerDocument pages (the document's own insert of page images, as a scan inserts them)
    ''' and that value as its Invoice field; saved as the program keeps it.
    ''' </summary>
    Public Sub Batch(name As String, ParamArray invoices As String())
        Dim b As New ThBatch(), err = ""
        Assert.True(b.BatchStartup("WS1", "", name, err), err)
        For Each inv In invoices
            Dim doc As ThDocument = Nothing
            Assert.True(b.DocumentAdd(doc, err), err)
            Dim imgs = Enumerable.Range(1, PagesPerDocument).Select(Function(i) Page(PageFormat)).ToList()
            Assert.True(doc.PagesInsertFromImages(imgs, 1, err, True), err)
            doc.FieldSetValue("Invoice", inv, 0, False, "", "")
        Next
        Assert.True(b.BatchSave(True))
    End Sub

    ''' <summary>
    ''' The program looks for some files beside its exe (GarnoTor.exe, SoftekBarcodeNet.dll): the test runs again in a child
    ''' process started from a program folder holding a copy of xunit's runner and these files of out/bin. True in the
    ''' parent, once the child passed; False in the child, which goes on with the test.
    ''' </summary>
    Public Shared Function RanInProgramFolder(test As String, ParamArray files As String()) As Boolean
        If Environment.GetEnvironmentVariable("DESKTOP_TESTS_CHILD") <> "" Then Return False
        Dim prog = Path.Combine(Path.GetTempPath(), "desktop-prog-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(prog)
        For Each f In Directory.GetFiles(Path.GetDirectoryName(Path.GetFullPath(Environment.GetCommandLineArgs()(0))), "xunit*")
            File.Copy(f, Path.Combine(prog, Path.GetFileName(f)))
        Next
        Dim bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin"))
        For Each f In files
            File.Copy(Path.Combine(bin, f), Path.Combine(prog, f))
        Next
        Dim si As New ProcessStartInfo("mono", """" & Path.Combine(prog, "xunit.console.exe") & """ """ & GetType(Desk).Assembly.Location & """ -noshadow -method " & test) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        si.EnvironmentVariables("DESKTOP_TESTS_CHILD") = "1"
        si.EnvironmentVariables("MONO_PATH") = bin   ' the libraries of the files copied
        Using child = Process.Start(si)
            Dim output = child.StandardOutput.ReadToEndAsync()
            Dim ended = child.WaitForExit(180000)
            If Not ended Then child.Kill()
            Assert.True(ended AndAlso child.ExitCode = 0 AndAlso output.Result.Contains("Total: 1, Errors: 0, Failed: 0"), output.Result)
        End Using
        Directory.Delete(prog, True)
        Return True
    End Function

    ''' <summary>A page image: white with a black bar.</summary>
    Public Shared Function Page(Optional format As Drawing.Imaging.PixelFormat = Drawing.Imaging.PixelFormat.Format32bppArgb) As Drawing.Bitmap
        Dim bmp As New Drawing.Bitmap(200, 300, format)
        Using g = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.White)
            g.FillRectangle(Drawing.Brushes.Black, 20, 20, 150, 30)
        End Using
        Return bmp
    End Function

    Private Sub Note(m As String)
        Messages.Add(m)
        Log(m)
    End Sub

    Public Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>Clicks the main window's tool strip item or button of that name, as the user does.</summary>
    Public Sub Click(name As String)
        Dim item = AllControls(Main).OfType(Of ToolStrip)().SelectMany(Function(s) Items(s.Items)).FirstOrDefault(Function(i) i.Name = name)
        If item IsNot Nothing Then
            item.PerformClick()
        Else
            Dim b = AllControls(Main).OfType(Of Button)().FirstOrDefault(Function(x) x.Name = name)
            Assert.True(b IsNot Nothing, "no " & name & " on the main window")
            b.PerformClick()
        End If
        Application.DoEvents()
    End Sub

    Private Shared Function Items(c As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        Return c.Cast(Of ToolStripItem)().SelectMany(Function(i) {i}.Concat(If(TypeOf i Is ToolStripDropDownItem, Items(DirectCast(i, ToolStripDropDownItem).DropDownItems), {})))
    End Function

    ''' <summary>Sets a field of the main window (its scan state), by reflection.</summary>
    Public Sub SetMember(name As String, value As Object)
        GetType(Global.ObdeRo.ObdeRo).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Main, value)
    End Sub

    ''' <summary>A member of the main window (its controls are Friend WithEvents fields, seen from here by reflection).</summary>
    Public Function Member(name As String) As Object
        Dim p = GetType(Global.ObdeRo.ObdeRo).GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If p IsNot Nothing Then Return p.GetValue(Main)
        Return GetType(Global.ObdeRo.ObdeRo).GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Main)
    End Function
End Class
