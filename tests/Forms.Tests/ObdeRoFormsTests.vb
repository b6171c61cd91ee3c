Imports System.Threading
Imports DraviVo.ThImgOps
Imports ObdeRo

''' <summary>Every form of 005 ObdeRo (Dralanex.exe), found by reflection, opened as the program opens it.</summary>
Public Class ObdeRoFormsTests
    ReadOnly output As ITestOutputHelper

    Public Sub New(output As ITestOutputHelper)
        Me.output = output
    End Sub

    Public Shared Function Screens() As IEnumerable(Of Object())
        Return GetType(Global.ObdeRo.frmLogin).Assembly.GetTypes().
            Where(Function(t) t.IsPublic AndAlso Not t.IsAbstract AndAlso GetType(Control).IsAssignableFrom(t) AndAlso t IsNot GetType(Global.ObdeRo.frmLogin)).
            OrderBy(Function(t) t.Name).Select(Function(t) New Object() {t.Name})
    End Function

    ''' <summary>The main form as frmLogin makes it (frmLogin.vb:199): the user session and frmLogin's status label.</summary>
    Private Shared Sub WithMainForm(use As Action(Of Global.ObdeRo.ObdeRo))
        Using login As New Form, status As New Label
            login.Controls.Add(status)
            Using main As New Global.ObdeRo.ObdeRo(ThGdip.oUserCredential, status, "")
                use(main)
            End Using
        End Using
    End Sub

    Private Shared Function Opener(name As String) As Action
        Select Case name
            Case NameOf(Global.ObdeRo.ObdeRo)         ' frmLogin.vb:199-200: the main form, shown
                Return Sub() WithMainForm(Sub(main) Application.Run(main))
            Case NameOf(frmConfigApp)                 ' ObdeRo.5.vb:532
                Return Sub() WithMainForm(Sub(main) UiRun.Modal(New frmConfigApp(main)))
            Case NameOf(frmCancelacion)               ' ObdeRo.19.vb:240
                Return Sub() WithMainForm(Sub(main) UiRun.Modal(New frmCancelacion(New CancellationTokenSource(), main, "Scan")))
            Case NameOf(frmEula)                      ' frmLogin.vb:551-564
                Return Sub()
                           Dim eula As New ThEulaManager(), err = ""
                           Assert.True(eula.Load(Thread.CurrentThread.CurrentUICulture.Name, err), err)
                           UiRun.Modal(New frmEula(eula))
                       End Sub
            Case NameOf(frmKeyboardShortcuts)         ' ObdeRo.3.vb:456
                Return Sub() UiRun.Modal(New frmKeyboardShortcuts(Nothing))
            Case NameOf(frmWelcomePage)               ' no caller in the program: the user session, as its constructor asks
                Return Sub() UiRun.Modal(New frmWelcomePage(ThGdip.oUserCredential))
        End Select
        Return Nothing
    End Function

    <Theory>
    <MemberData(NameOf(Screens))>
    Public Sub OpensWithItsControlsInside(name As String)
        Dim t = GetType(Global.ObdeRo.frmLogin).Assembly.GetTypes().Single(Function(x) x.Name = name)
        Dim open = Opener(name)
        Assert.True(open IsNot Nothing, "no way to open " & name)
        OpenAndCheck(name, open, Function(f) t.IsInstanceOfType(f), output)
    End Sub

    ''' <summary>
    ''' frmLogin's Load checks the licence first, and on a refusal shows the licence form and ends the program
    ''' (frmLogin.vb:40-42); with no licence here it is made and its designed layout checked, not shown.
    ''' </summary>
    <Fact>
    Public Sub LoginFormIsMadeWithItsControlsInside()
        Root()
        Dim problems As New List(Of String)
        Using f As New Global.ObdeRo.frmLogin
            UiRun.CheckDesignedLayout(f, problems)
        End Using
        Assert.True(problems.Count = 0, String.Join(vbLf, problems))
    End Sub
End Class
