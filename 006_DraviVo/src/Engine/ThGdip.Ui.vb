Option Strict Off

Namespace ThImgOps
    Partial Public Class ThGdip
        ''' <summary>Message box of the engine (none when running as a service: ckConfig.UiShowMsg logs it and answers OK).</summary>
        Public Shared Function ShowMsg(msg As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                       Optional title As String = "Dralanex Software", Optional logLevel As Integer = 0,
                                       Optional ownerForm As Form = Nothing) As DialogResult
            Return Functions.ckConfig.UiShowMsg(ownerForm, "ThGdip", msg, buttons, title, logLevel)
        End Function
    End Class
End Namespace
