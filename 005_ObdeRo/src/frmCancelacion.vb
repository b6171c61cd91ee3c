' Shows a small topmost window that cancels a running scan or import in two stages. The first
' click cancels the shared token source and, for a scan, asks the parent form to cancel. It then
' starts a 300 ms timer that closes the window once the parent reports no active operation, or
' forces a stop after 20 seconds. A later click asks the user to confirm a forced stop. The
' _forcing and _promptOpen flags stop the timer and the prompt from forcing twice or closing the
' window while the dialog is open.
Option Compare Text

Imports System.Threading
Imports DraviVo
Imports MelnoRo
Imports Functions

Public Class frmCancelacion
    Private ReadOnly _tokenSource As CancellationTokenSource
    Private ReadOnly _myParentForm As ObdeRo
    Private ReadOnly _actionSource As String

    Private Enum CancelState
        Idle
        Stopping
    End Enum
    ''' <summary>
    ''' The state moves from Idle to Stopping on the first click and never goes back, so every later
    ''' click goes to AskForceStop.
    ''' </summary>
    Private _state As CancelState = CancelState.Idle
    Private WithEvents tmrMonitor As New System.Windows.Forms.Timer()
    Private _stopWatch As Stopwatch
    ''' <summary>
    ''' With a 300 ms timer interval, the forced stop fires on the first tick at or after 20000 ms,
    ''' which can be up to about 300 ms late.
    ''' </summary>
    Private Const TIMEOUT_MS As Integer = 20000
    Private _forcing As Boolean = False
    Private _promptOpen As Boolean = False

    Public Sub New(ByVal tokenSource As CancellationTokenSource, parentForm As ObdeRo, actionSource As String)
        InitializeComponent()

        Try
            _tokenSource = tokenSource
            _myParentForm = parentForm
            _actionSource = actionSource

            ShowInTaskbar = True
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ControlBox = False
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = True
            Text = $"{actionSource}..."
            TopMost = True
            tmrMonitor.Interval = 300
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, $"ScanActionWindows.New: {ex.Message}")
        End Try
    End Sub

    Private Sub BtnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        Try
            Select Case _state
                Case CancelState.Idle
                    HandleFirstClick()
                Case CancelState.Stopping
                    AskForceStop()
            End Select
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, $"ScanActionWindows.Click: {ex.Message}")
        End Try
    End Sub

    Private Sub HandleFirstClick()
        _state = CancelState.Stopping

        Try
            ' Exceptions are swallowed so the rest of the cancel sequence still runs, for example
            ' when the source has already been disposed.
            _tokenSource.Cancel()  ' cancelación suave
        Catch
            ' ignorar
        End Try

        Try
            ' Because of Option Compare Text, "scan" or "SCAN" also match here. "Import"
            ' deliberately does nothing beyond the token cancel.
            Select Case _actionSource
                Case "Scan"
                    ' BeginInvoke queues the call on the parent's UI thread and returns without
                    ' waiting.
                    _myParentForm.BeginInvoke(Sub()
                                                  _myParentForm.Scanning_RequestCancel("Cancelado por el usuario")
                                              End Sub)
                Case "Import"
            End Select
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, $"ScanActionWindows.RequestCancel: {ex.Message}")
        End Try

        Text = "Deteniendo..."
        btnCancelar.Text = "Detener ahora"
        ' The button stays enabled so that a second click can reach AskForceStop.
        btnCancelar.Enabled = True
        ' The timeout is measured from the moment the soft cancel was requested.
        _stopWatch = Stopwatch.StartNew()
        tmrMonitor.Start()
    End Sub

    Private Sub Monitor_Tick(sender As Object, e As EventArgs) Handles tmrMonitor.Tick
        Try
            ' A Windows Forms timer keeps ticking during a modal MessageBox, so without this check
            ' the window could close or force a stop while the prompt is still open.
            If _forcing OrElse _promptOpen Then Return

            If Not _myParentForm.IsOperationActive Then
                CloseWindow()
                Return
            End If

            If _stopWatch IsNot Nothing AndAlso _stopWatch.ElapsedMilliseconds >= TIMEOUT_MS Then
                ' Fuerza automáticamente por timeout
                DoForceStop(True)
            End If
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, $"ScanActionWindows.Tick: {ex.Message}")
        End Try
    End Sub

    Private Sub AskForceStop()
        If _forcing Then Exit Sub

        _promptOpen = True
        Try
            ' Asegurar que el diálogo se muestre al frente y centrado
            If MessageBox.Show(Me, Localizations.ckLocalizations.CancelButtonForceDetention, Localizations.ckLocalizations.CancelButtonTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                DoForceStop(False)
            End If
        Finally
            _promptOpen = False
        End Try
    End Sub

    Private Sub DoForceStop(timeoutDriven As Boolean)
        If _forcing Then Exit Sub

        ' The flag is set first so that a tick or a second prompt that arrives during the force
        ' exits early.
        _forcing = True
        Try

            tmrMonitor.Stop()
            Text = If(timeoutDriven, "Forzando (timeout)...", "Forzando...")
            btnCancelar.Enabled = False
            _myParentForm.BeginInvoke(Sub()
                                          _myParentForm.ForceStopOperation(_actionSource)
                                      End Sub)
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, $"ScanActionWindows.Force: {ex.Message}")
        Finally
            ' The window closes even if queuing the force request failed.
            CloseWindow()
        End Try
    End Sub

    Private Sub CloseWindow()
        Try
            tmrMonitor.Stop()
            ' Both Tick and DoForceStop can lead here, so this check prevents calling Close on a
            ' disposed form.
            If Not IsDisposed Then
                Close()
            End If
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, $"ScanActionWindows.Close: {ex.Message}")
        End Try
    End Sub
End Class
