''' <summary>
''' Shows community license restrictions, with literal \n sequences in the label turned into line
''' breaks, then reports the choice to the passed FrmLicenseUpdate by setting its bSetCommunityLic
''' to True on accept or False on cancel before closing.
''' </summary>
Public Class frmLicenseCommunityDetail
    Public oRegForm As FrmLicenseUpdate

    Sub New(ByVal oRegistrationForm As FrmLicenseUpdate)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        oRegForm = oRegistrationForm
        lblRestrictions.Text = lblRestrictions.Text.Replace("\n", Environment.NewLine)
    End Sub


    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        oRegForm.bSetCommunityLic = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        oRegForm.bSetCommunityLic = False
        Me.Close()
    End Sub

End Class
