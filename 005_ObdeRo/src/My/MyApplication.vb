' Sets up application startup by assigning a new credentials object to a shared static field,
' optionally subscribing a logger for unhandled UI-thread exceptions, and then starting crash-log
' capture.
Imports Functions

Namespace My
Partial Class MyApplication

    ' 2) Handler de inicio
    Private Sub OnStartup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) _
                           Handles Me.Startup
        Try
            DraviVo.ThImgOps.ThGdip.oUserCredential = New DraviVo.ThUserCredentials()

            ' 2) solo lo enganchas según tu lógica
            If (ckConfig.GetLogLevel() >= 5) Then
                ' The handler is attached only at log level 5 or higher, and while it is attached
                ' Windows Forms sends UI-thread exceptions to it instead of showing its default
                ' error dialog.
                AddHandler System.Windows.Forms.Application.ThreadException, AddressOf OnUi_ThreadException
            End If
        Catch ex As Exception
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "ckDesktop", 1, 1,
                    $"ckDesktop_Startup.HookUiEx: {ex.Message}")
        End Try

        ' This call sits outside the Try, so it still runs when the credential setup or the
        ' handler hookup throws.
        ckConfig.AppCrashLogCapture()
    End Sub

    ' 3) Handler de la excepción nativa
    Private Sub OnUi_ThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        Try
            ' The null-conditional operators let the message be built even when Exception is
            ' Nothing.
            ckConfig.TrackLog("ThreadEx", "1", $"Type={e.Exception?.GetType().Name} " &
                    $"Msg={e.Exception?.Message} Stack={e.Exception?.StackTrace}")
        Catch
            ' nunca dejar escapar excepciones de log
        End Try
    End Sub
End Class
End Namespace
