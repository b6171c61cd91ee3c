' Completes a pending license activation. The code the user types is the key for decrypting the
' pending activation file with a SecretProtector scoped to the current Windows user.
' ThCrypto.IaiaCL validates the decrypted text, and if it passes, IaiaFlushLToFilesys writes the
' license out and the pending file is deleted. Exiting also deletes the pending file. Exceptions
' from either button are passed to TrackEx instead of being raised.
Imports System.IO
Imports MelnoRo

Public Class frmLicenseCommunityActivation
#Region "Initialization"
    Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
    End Sub
#End Region

    Private Sub btn_Activate_Click(sender As Object, e As EventArgs) Handles btn_Activate.Click
        Try
            ' Without a pending activation file there is nothing to decrypt, so the form reports
            ' failure and closes.
            If Not File.Exists(ThCrypto.sKeyFileActivationPending) Then
                Functions.ckConfig.UiShowMsg(Localizations.ckLocalizations.LRegistrationFailed, MessageBoxButtons.OK, "Dralanex Software", 0)
                Me.Close()
                Exit Sub
            End If

            Dim oString = txtActivationCode.Text


            Dim oSecretProt As New Functions.Security.SecretProtector(System.Security.Cryptography.DataProtectionScope.CurrentUser)

            Dim eString As String = File.ReadAllText(ThCrypto.sKeyFileActivationPending)

            'Decrypt string
            Dim lString As String = oSecretProt.Unprotect(eString, oString)

            Dim oLicenseName As String = ""
            Dim oLicenseExpiratioDate As String = ""
            Dim oUserCount As String = ""
            ' IaiaCL also fills in the license name, expiration and user count, which this handler
            ' does not use further.
            If ThCrypto.IaiaCL(lString, oLicenseName, oLicenseExpiratioDate, oUserCount) Then
                ThCrypto.IaiaFlushLToFilesys(lString)
                Functions.ckConfig.UiShowMsg(Localizations.ckLocalizations.LSuccess, MessageBoxButtons.OK, "Dralanex Software", 0)
                ' The pending file is removed only after a successful activation. A failed code
                ' leaves it in place so the user can retry.
                If File.Exists(ThCrypto.sKeyFileActivationPending) Then
                    File.Delete(ThCrypto.sKeyFileActivationPending)
                End If
                Me.Close()
            Else
                Functions.ckConfig.UiShowMsg(Localizations.ckLocalizations.LActivationInputFailed, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "btn_Activate_Click", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\Forms\frmLicenseCommunityActivation.vb")
        End Try
    End Sub

    Private Sub btn_Exit_Click(sender As Object, e As EventArgs) Handles btn_Exit.Click
        Try

            ' Exiting discards the pending request, so reopening this form reports failure until a
            ' new request file exists.
            If File.Exists(ThCrypto.sKeyFileActivationPending) Then
                File.Delete(ThCrypto.sKeyFileActivationPending)
            End If
            Me.Close()
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "btn_Exit_Click", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\Forms\frmLicenseCommunityActivation.vb")
        End Try
    End Sub


    Private Sub txtActivationCode_TextChanged(sender As Object, e As EventArgs) Handles txtActivationCode.TextChanged

    End Sub
End Class
