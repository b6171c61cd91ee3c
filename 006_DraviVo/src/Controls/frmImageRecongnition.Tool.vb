Option Strict Off

Partial Public Class frmImageRecongnition
    ''' <summary>Component name this form's messages are logged under (ckConfig.UiShowMsg).</summary>
    Private Const DRALANEX_TOOL As String = "frmImageRecongnition"
End Class
