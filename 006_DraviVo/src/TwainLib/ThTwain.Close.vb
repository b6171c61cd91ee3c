Option Strict Off

Namespace TwainLib
    Partial Public Class ThTwain
        ''' <summary>Disables and closes the open data source (nothing when none is open).</summary>
        Public Sub CloseSrc()
            If srcds.Id <> IntPtr.Zero Then
                Dim guif As New TwUserInterface
                DsmEntryApp(appid, srcds, TwDG.Control, TwDAT.UserInterface, TwMSG.DisableDS, guif)
                DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Identity, TwMSG.CloseDS, srcds)
            End If
        End Sub

        ''' <summary>Closes the source and the data source manager; the next Init opens them again.</summary>
        Public Sub Finish()
            CloseSrc()
            If appid.Id <> IntPtr.Zero Then DsmEntryApp(appid, IntPtr.Zero, TwDG.Control, TwDAT.Parent, TwMSG.CloseDSM, hwnd)
            appid.Id = IntPtr.Zero
        End Sub

        ''' <summary>Ends the scanning session: stops filtering window messages and closes source and manager.</summary>
        Public Sub CloseScanner()
            If msgfilter Then
                Application.RemoveMessageFilter(Me)
                msgfilter = False
            End If
            Finish()
        End Sub
    End Class
End Namespace
