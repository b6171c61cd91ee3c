' Login dialog: the caller sets the public connection fields and user name, then reads bLoginOk
' and sToken once the form hides itself, since it is never closed.
Option Compare Text
Public Class frmLogin

    Public sProxyServer As String = ""
    Public sPrevAuthetication As String = ""
    Public sElvenixURL As String = ""
    Public sElvenixUsr As String = ""
    Public sToken As String = ""
    ''' <summary>
    ''' Becomes True only when ThubanLogin succeeds. Cancel resets it to False.
    ''' </summary>
    Public bLoginOk As Boolean = False

    Private Sub frmLogin_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Fills the user box from sElvenixUsr each time the form loads.
        cmbUserName.Text = sElvenixUsr

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Dim sErr As String = ""

        ' Empty only if the caller left sElvenixUsr blank, since the user box is disabled.
        If cmbUserName.Text = "" Then
            lblStatus.Text = "Ingrese por favor su ID del usuario"
            Exit Sub
        End If


        ' On failure the form stays open so the user can retry. Either way, lblStatus then shows
        ' whatever sErr holds.
        If ThubanJsonServices.ThubanLogin(sProxyServer, sPrevAuthetication, sElvenixURL, cmbUserName.Text, cmbUserPass.Text, sToken, 1, sErr) Then
            bLoginOk = True
            Me.Hide()
        End If
        lblStatus.Text = sErr

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        bLoginOk = False
        Me.Hide()
    End Sub

    Private Sub frmLogin_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        ' Releasing Enter tries to sign in.
        If e.KeyCode = System.Windows.Forms.Keys.Enter Then btnOK_Click(Nothing, Nothing)

    End Sub

End Class
