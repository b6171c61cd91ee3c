Imports System.Reflection
Imports System.Threading

' The program's state is process-wide (root folder, user session): the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens a screen the way the program does (usually a modal ShowDialog) on a UI thread of its own, and while it is up:
''' closes the message boxes it shows (noting their text), and once the screen has been visible for a moment checks
''' its layout and closes it. Exceptions of the opening call and of the event handlers are noted.
''' </summary>
Friend Class UiRun
    Public ReadOnly Problems As New List(Of String)
    Public ReadOnly Messages As New List(Of String)
    Public Shown As Boolean

    Private Shared ReadOnly Runs As New List(Of UiRun)

    Shared Sub New()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(s, e) Runs.Last().Problems.Add("event handler threw: " & e.Exception.ToString())
    End Sub

    ''' <summary>Runs open() on a new UI thread; target tells which open form is the screen under test.</summary>
    Public Shared Function Run(open As Action, target As Func(Of Form, Boolean), Optional seconds As Integer = 60) As UiRun
        Dim r As New UiRun
        SyncLock Runs : Runs.Add(r) : End SyncLock
        Dim t As New Thread(Sub() r.RunOnUiThread(open, target)) With {.IsBackground = True}   ' a screen that hangs does not keep the runner alive
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(seconds * 1000) Then r.Problems.Add("the screen did not close within " & seconds & " s")
        Return r
    End Function

    Private Sub RunOnUiThread(open As Action, target As Func(Of Form, Boolean))
        Dim visibleTicks = 0, seen As New List(Of Form)
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType().Name = "MessageBoxForm" Then
                        Messages.Add(MessageText(f)) : f.Close()
                    ElseIf target(f) AndAlso f.Visible Then
                        If Not seen.Contains(f) Then seen.Add(f)
                        visibleTicks += 1
                        If visibleTicks = 8 Then
                            Shown = True
                            CheckLayout(f, Problems)
                            Dim shots = Environment.GetEnvironmentVariable("FORMS_TESTS_SHOTS")   ' a folder for screenshots, when set
                            If shots <> "" Then Diagnostics.Process.Start("import", "-window root " & Path.Combine(shots, If(f.GetType() Is GetType(Form), f.Text, f.GetType().Name) & ".png")).WaitForExit()
                            f.Close()
                            If Not f.IsDisposed AndAlso f.Visible Then Problems.Add("the screen refused to close") : f.Dispose()
                        End If
                    End If
                Next
            End Sub
        timer.Start()
        Try
            open()
        Catch ex As Exception
            Problems.Add("opening threw: " & ex.ToString())
        End Try
        timer.Stop()
        ' A closed modal form is not disposed; left to the finalizer it would be disposed on another thread.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Concat(seen).ToList()
            f.Dispose()
        Next
    End Sub

    ''' <summary>Shows a form modally, as the program's openers do.</summary>
    Public Shared Sub Modal(f As Form)
        f.ShowDialog()
    End Sub

    ''' <summary>Shows a control in a plain form sized to the control's designed size.</summary>
    Public Shared Sub Hosted(c As Control)
        Using host As New Form With {.Text = c.GetType().Name, .ClientSize = c.Size, .StartPosition = FormStartPosition.CenterScreen}
            host.Controls.Add(c)
            host.ShowDialog()
        End Using
    End Sub

    Private Shared Function MessageText(f As Form) As String
        Dim texts = f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
            Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f))).Where(Function(s) Not String.IsNullOrEmpty(s))
        Return f.Text & ": " & String.Join(" / ", texts.Where(Function(s) s <> f.Text))
    End Function

    ''' <summary>
    ''' The form fits the screen, and each visible control lies inside its parent's client area (a scrolling parent
    ''' may hold controls beyond it; a tool strip lays out its own items; a maximized form has its frame beyond the screen).
    ''' </summary>
    Public Shared Sub CheckLayout(f As Form, problems As List(Of String))
        Dim screen = Windows.Forms.Screen.FromControl(f).Bounds
        If f.Width > screen.Width + 2 * Slack OrElse f.Height > screen.Height + 2 * Slack Then problems.Add($"{f.Name} ({f.Size}) is larger than the screen ({screen.Size})")
        CheckChildren(f, problems, Function(c) c.Visible)
    End Sub

    ''' <summary>The layout of a form that is not shown: the controls its design makes visible (Mono keeps that in is_visible).</summary>
    Public Shared Sub CheckDesignedLayout(f As Form, problems As List(Of String))
        Dim field = GetType(Control).GetField("is_visible", BindingFlags.Instance Or BindingFlags.NonPublic)
        CheckChildren(f, problems, Function(c) CBool(field.GetValue(c)))
    End Sub

    ''' <summary>How far a control may stick out: the designs draw edge-to-edge banners a few pixels past the edges.</summary>
    Const Slack = 10

    Private Shared Sub CheckChildren(parent As Control, problems As List(Of String), visible As Func(Of Control, Boolean))
        If TypeOf parent Is ToolStrip Then Return
        Dim area = parent.ClientRectangle
        Dim scrolls = TypeOf parent Is ScrollableControl AndAlso DirectCast(parent, ScrollableControl).AutoScroll
        For Each c As Control In parent.Controls
            If Not visible(c) Then Continue For
            If Not scrolls AndAlso (c.Left < -Slack OrElse c.Top < -Slack OrElse c.Right > area.Width + Slack OrElse c.Bottom > area.Height + Slack) Then
                problems.Add($"{Describe(c)} at {c.Bounds} lies outside {Describe(parent)} (client {area.Size})")
            End If
            CheckChildren(c, problems, visible)
        Next
    End Sub

    Private Shared Function Describe(c As Control) As String
        Return If(c.Name <> "", c.Name, c.GetType().Name)
    End Function
End Class
