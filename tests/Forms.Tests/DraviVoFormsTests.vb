Imports System.Reflection
Imports DraviVo
Imports Functions

''' <summary>The program's state at start (005 MyApplication.OnStartup): a root folder and the user session.</summary>
Friend Module TestEnv
    Private _root As String

    Function Root() As String
        If _root Is Nothing Then
            _root = Path.Combine(Path.GetTempPath(), "forms-tests-" & Guid.NewGuid().ToString("N")) & "/"
            Directory.CreateDirectory(_root)
            Dim err = ""
            ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = _root, .ConfigFilePath = _root & "Dralanex.cfg"}
            ckConfig.RootPathSet(_root, err)
            ThImgOps.ThGdip.oUserCredential = New ThUserCredentials()
        End If
        Return _root
    End Function

    ''' <summary>Opens the screen, then fails with what went wrong (messages shown are written to the output).</summary>
    Sub OpenAndCheck(name As String, open As Action, isTarget As Func(Of Form, Boolean), output As ITestOutputHelper)
        Root()
        Dim r = UiRun.Run(open, isTarget)
        For Each m In r.Messages : output.WriteLine("message: " & m) : Next
        For Each p In r.Problems : output.WriteLine(p) : Next
        Assert.True(r.Shown AndAlso r.Problems.Count = 0, name & If(r.Shown, "", " was not shown") & ": " & String.Join(vbLf, r.Problems))
    End Sub
End Module

''' <summary>Every form and control of 006 DraviVo, found by reflection, opened as the program opens it.</summary>
Public Class DraviVoFormsTests
    ReadOnly output As ITestOutputHelper

    Public Sub New(output As ITestOutputHelper)
        Me.output = output
    End Sub

    Public Shared Function Screens() As IEnumerable(Of Object())
        Return GetType(ThThumbs).Assembly.GetTypes().
            Where(Function(t) t.IsPublic AndAlso Not t.IsAbstract AndAlso GetType(Control).IsAssignableFrom(t)).
            OrderBy(Function(t) t.Name).Select(Function(t) New Object() {t.Name})
    End Function

    ''' <summary>The program's way to open each screen that needs more than New and ShowDialog / a host form.</summary>
    Private Shared Function Opener(name As String) As Action
        Select Case name
            Case NameOf(FrmLicenseUpdate)       ' ObdeRo.5.vb:519 and others; a refused licence shows this form
                Return Sub() ThCrypto.ShowLicencesForm("", False)
            Case NameOf(frmLicenseCommunityDetail)  ' frmLicenseUpdate.vb:200
                Return Sub()
                           Using upd As New FrmLicenseUpdate
                               UiRun.Modal(New frmLicenseCommunityDetail(upd))
                           End Using
                       End Sub
            Case NameOf(frmImageRecongnition)   ' ObdeRo.13.vb:339
                Return Sub() ThImgOps.ThGdip.GetFormRecognition("Test").ShowForm(Root() & "ImageTemplates\Test\", New List(Of ThField))
            Case NameOf(frmCoordinatesConfig)   ' frmImageRecongnition.10.vb:403
                Return Sub()
                           Dim f As New frmCoordinatesConfig
                           If f.Startup(New TextBox With {.Text = "10,20,300,40"}, New ThDocumentPage, New List(Of ThField)) Then f.ShowDialog()
                       End Sub
            Case NameOf(frmLogin)               ' ThubanJsonServices.vb:308
                Return Sub() UiRun.Modal(New frmLogin With {.sElvenixURL = "http://127.0.0.1:9/", .sElvenixUsr = "user"})
            Case NameOf(frmRuleEdit)            ' a rule of frmImageRecongnition's one-column rule list (LoadForm; the program has no caller)
                Return Sub()
                           Dim f As New frmRuleEdit, lv As New ListView With {.View = View.Details}
                           lv.Columns.Add("")
                           Using main = ThImgOps.ThGdip.GetFormRecognition("")
                               f.LoadForm(main, lv, lv.Items.Add(New ListViewItem("Trim") With {.Tag = "Trim"}))
                               f.ShowDialog()
                           End Using
                       End Sub
            Case NameOf(frmDocumentNote)        ' ThDocumentViewer.vb:1894
                Return Sub() UiRun.Modal(New frmDocumentNote(New ThDocument))
        End Select
        Dim t = GetType(ThThumbs).Assembly.GetTypes().Single(Function(x) x.Name = name)
        If GetType(Form).IsAssignableFrom(t) Then Return Sub() UiRun.Modal(Activator.CreateInstance(t))
        Return Sub() UiRun.Hosted(Activator.CreateInstance(t))
    End Function

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub OpensWithItsControlsInside(name As String)
        Dim t = GetType(ThThumbs).Assembly.GetTypes().Single(Function(x) x.Name = name)
        Dim isTarget As Func(Of Form, Boolean)
        If GetType(Form).IsAssignableFrom(t) Then
            isTarget = Function(f) t.IsInstanceOfType(f)
        Else
            isTarget = Function(f) f.Controls.Count > 0 AndAlso t.IsInstanceOfType(f.Controls(0))
        End If
        OpenAndCheck(name, Opener(name), isTarget, output)
    End Sub

    ''' <summary>The Elvenix sign-in (frmLogin) signs in when Enter is released, not on each other key of a password.</summary>
    <Fact>
    Public Sub ElvenixLoginSignsInOnEnterOnly()
        Using f As New frmLogin
            Dim keyUp = GetType(Control).GetMethod("OnKeyUp", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim status As Label = f.GetType().GetProperty("lblStatus", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
            keyUp.Invoke(f, {New KeyEventArgs(Keys.A)})
            Assert.Equal("", status.Text)
            keyUp.Invoke(f, {New KeyEventArgs(Keys.Enter)})   ' no user given: the sign-in asks for one
            Assert.NotEqual("", status.Text)
        End Using
    End Sub
End Class
