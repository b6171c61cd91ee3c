' Collects a customer's contact details and a purchase code to activate a paid licence, or
' requests a free community licence, and reports each outcome through ShowMsg. The constructor
' hides the community button when the current credential already reports COMMUNITY or FREE. It
' also reopens the activation dialog if a pending-activation file exists. Load then fills the
' country list. Both activation buttons first pass pr_CheckDialog, then hand the form fields and
' the text block from GetLicenseManRqtContent to ThCrypto routines, and IaiaCheck finally decides
' whether the form closes. Under Option Compare Text, the = comparisons against string literals
' here ignore case.
Option Compare Text

Imports MelnoRo
Imports Functions.ckConfig
Imports System.Diagnostics.Process

Public Class FrmLicenseUpdate
    ''' <summary>
    ''' Read by btnActivateCommunity_Click after frmLicenseCommunityDetail, which receives this form
    ''' as its argument, closes; only True there leads on to key generation.
    ''' </summary>
    Public bSetCommunityLic As Boolean = False
    ''' <summary>
    ''' Chooses CloseForm's path: True asks the credential object to close the application before
    ''' this form closes, False only runs the availability call first.
    ''' </summary>
    Public bCloseAppOnClose As Boolean = True
    Public Sub New()
        InitializeComponent()


        Dim sKindOfProduct As String = ThImgOps.ThGdip.oUserCredential.GetAplicType()
        ' Because of Option Compare Text, a type reported as "Community" or "free" also hides the
        ' button.
        If sKindOfProduct = "COMMUNITY" OrElse sKindOfProduct = "FREE" Then
            btnActivateCommunity.Visible = False
        End If

        ' Runs during construction, before Load, so a pending activation is resumed before the
        ' country list is filled.
        If IO.File.Exists(ThCrypto.sKeyFileActivationPending) Then
            ShowActivationDialog()
        End If
    End Sub

    Sub CloseForm()
        Try
            If bCloseAppOnClose Then
                ThImgOps.ThGdip.oUserCredential.RequestApplicationClose()
                Me.Close()
            Else
                Dim sAvailableMsg As String = ""
                ' Calls IsAvailable with an empty message buffer; the form closes whatever the
                ' call returns.
                ThImgOps.ThGdip.oUserCredential.IsAvailable(sAvailableMsg)
                Me.Close()
            End If
        Catch ex As Exception
            TrackEx(ex, 1, "", NameOf(CloseForm), "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\Forms\frmLicenseUpdate.vb")
        End Try
    End Sub
    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Exit.Click
        CloseForm()
    End Sub
    ''' <summary>
    ''' Checks the six contact fields in a fixed order and stops at the first failure, painting it
    ''' orange-red. Fields already passed turn light green, and later fields keep their previous
    ''' colour, so the user sees one problem at a time.
    ''' </summary>
    Private Function pr_CheckDialog() As Boolean
        If cmbClientCountry.Text = "" Then
            cmbClientCountry.BackColor = Color.OrangeRed
            Return False
        Else
            cmbClientCountry.BackColor = Color.LightGreen
        End If
        If txtClientCompany.Text = "" Then
            txtClientCompany.BackColor = Color.OrangeRed
            Return False
        Else
            txtClientCompany.BackColor = Color.LightGreen
        End If
        If txtClientName.Text = "" Then
            txtClientName.BackColor = Color.OrangeRed
            Return False
        Else
            txtClientName.BackColor = Color.LightGreen
        End If
        If txtClientPhone.Text = "" Then
            txtClientPhone.BackColor = Color.OrangeRed
            Return False
        Else
            txtClientPhone.BackColor = Color.LightGreen
        End If
        If txtClientMail.Text = "" OrElse txtClientMail.Text.Contains("@") = False OrElse txtClientMail.Text.Contains(" ") Then
            txtClientMail.BackColor = Color.OrangeRed
            Return False
        Else
            txtClientMail.BackColor = Color.LightGreen
        End If
        If txtClientAddress.Text = "" Then
            txtClientAddress.BackColor = Color.OrangeRed
            Return False
        Else
            txtClientAddress.BackColor = Color.LightGreen
        End If
        Return True
    End Function
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        Start("http://www.vendor.example")
    End Sub

    Private Sub FrmLicenseUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        ' The ordinal set orders names and drops duplicates. Several specific cultures share one
        ' region, such as en-US and es-US both mapping to "United States", which is kept once.
        Dim sortedCountries As New SortedSet(Of String)(StringComparer.Ordinal) ' orden + sin duplicados
        For Each ci As Globalization.CultureInfo In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)
            Try
                ' The RegionInfo constructor throws for cultures it cannot map; the Catch skips
                ' those so one unmapped culture does not stop the loop.
                Dim ri As New Globalization.RegionInfo(ci.Name)
                sortedCountries.Add(ri.EnglishName)
            Catch ex As Exception
                ' Algunas culturas no mapean a Region -> ignorar
            End Try
        Next
        ' evitar parpadeos durante la carga
        cmbClientCountry.BeginUpdate()
        ' Finally guarantees EndUpdate even if Clear or AddRange throws, so the combo does not
        ' stay frozen.
        Try
            cmbClientCountry.Items.Clear()
            cmbClientCountry.Items.AddRange(sortedCountries.ToArray())
        Finally
            cmbClientCountry.EndUpdate()
        End Try
        Try
            ' From here on the combo keeps its own item order, including for items added later.
            cmbClientCountry.Sorted = True
        Catch ex As Exception
            TrackEx(ex, 1, "", NameOf(FrmLicenseUpdate_Load), "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\Forms\frmLicenseUpdate.vb")
        End Try
    End Sub
    Private Sub btnActivateManual_Click(sender As Object, e As EventArgs) Handles btnActivateManual.Click
        ' Shows the PRO request block that GetLicenseManRqtContent builds, placed after the
        ' failure notice.
        ShowMsg(Localizations.ckLocalizations.LMailActivationFailed + vbCrLf + vbCrLf + GetLicenseManRqtContent(False))
    End Sub
    ''' <summary>
    ''' Two routes depend on whether IaiaCPC accepts the purchase code. When it does, a key is
    ''' generated from the form fields and request text and then verified. Otherwise the code goes
    ''' through IaiaCL, is written by IaiaFlushLToFilesys, and is verified. In every route,
    ''' IaiaCheck returning True shows success and closes the form.
    ''' </summary>
    Private Sub btnActivatePro_Click(sender As Object, e As EventArgs) Handles btnActivatePro.Click
        Try
            If pr_CheckDialog() Then
                ' Checked only after pr_CheckDialog passes, so the purchase code is flagged once
                ' all contact fields are valid.
                If txtPurchaseCode.Text = "" Then
                    txtPurchaseCode.BackColor = Color.OrangeRed
                    lbl_LicenseError.Text = Localizations.ckLocalizations.LCompleteForm
                    Exit Sub
                End If
                Dim l_bEnvases As Boolean
                Dim l_sSerial As String = ""
                If ThCrypto.IaiaCPC(txtPurchaseCode.Text, l_sSerial) Then
                    Dim l_sError As String
                    If ThCrypto.IaiaGenerateKey(cmbClientCountry.Text,
                                             txtClientCompany.Text,
                                             txtClientName.Text,
                                             txtClientPhone.Text,
                                           txtClientMail.Text,
                                              txtClientAddress.Text,
                                                 txtPurchaseCode.Text,
                                                 GetLicenseManRqtContent(False),
                                              l_bEnvases, l_sError) Then
                        Dim l_sErrorC As String = ""
                        Dim l_sSerial2 As String = ""
                        If ThCrypto.IaiaCheck(l_sErrorC, l_sSerial2, l_sError) Then
                            ShowMsg(Localizations.ckLocalizations.LSuccess)
                            Me.Close()
                        Else
                            ' Failures show the request block followed by whatever l_sError holds.
                            ShowMsg(Localizations.ckLocalizations.LMailActivationFailed + vbCrLf + vbCrLf + GetLicenseManRqtContent(False) + vbCrLf + vbCrLf + "Err: " + l_sError)
                        End If
                    Else
                        ShowMsg(Localizations.ckLocalizations.LMailActivationFailed + vbCrLf + vbCrLf + GetLicenseManRqtContent(False) + vbCrLf + vbCrLf + "Err: " + l_sError)
                    End If
                Else
                    Dim l_sCustCode As String = ""
                    Dim l_sL As String = ""
                    Dim l_sError As String
                    ' A code rejected here stops the handler without a message box; only the label
                    ' and the field colour report it.
                    If Not ThCrypto.IaiaCL(txtPurchaseCode.Text, l_sCustCode, l_sL, l_sError) Then
                        txtPurchaseCode.BackColor = Color.OrangeRed
                        lbl_LicenseError.Text = Localizations.ckLocalizations.LInvalid
                        lbl_LicenseError.Refresh()
                        Exit Sub
                    Else
                        ' The code is flushed before IaiaCheck runs; a failing check is reported
                        ' as LInvalidPC.
                        ThCrypto.IaiaFlushLToFilesys(txtPurchaseCode.Text)
                        Dim l_sErrorC As String = ""
                        Dim l_sSerial2 As String = ""
                        If Not ThCrypto.IaiaCheck(l_sErrorC, l_sSerial2, l_sError) Then
                            txtPurchaseCode.BackColor = Color.OrangeRed
                            lbl_LicenseError.Text = Localizations.ckLocalizations.LInvalidPC
                            Exit Sub
                        Else
                            ShowMsg(Localizations.ckLocalizations.LSuccess)
                            Me.Close()
                        End If
                    End If
                End If
            Else
                lbl_LicenseError.Text = Localizations.ckLocalizations.LCompleteForm
            End If
        Catch ex As Exception
            ' Any exception in the activation chain ends here as a message box, leaving the form
            ' open.
            ShowMsg("Error activating version: ErrDesc: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The detail dialog is modal, so bSetCommunityLic is read only after it closes. Key generation
    ''' gets an empty purchase code and the FREE EDITION request block. l_bEnvases then decides
    ''' between opening the activation dialog and showing LMailActivationOK.
    ''' </summary>
    Private Sub btnActivateCommunity_Click(sender As Object, e As EventArgs) Handles btnActivateCommunity.Click
        If pr_CheckDialog() Then
            Dim frm As New frmLicenseCommunityDetail(Me)
            frm.ShowDialog(Me)
            If bSetCommunityLic Then
                Dim l_bEnvases As Boolean
                Dim l_sError As String
                If ThCrypto.IaiaGenerateKey(cmbClientCountry.Text,
                                         txtClientCompany.Text,
                                         txtClientName.Text,
                                         txtClientPhone.Text,
                                       txtClientMail.Text,
                                              txtClientAddress.Text,
                                          "",
                                          GetLicenseManRqtContent(True),
                                          l_bEnvases,
                                          l_sError) Then
                    If l_bEnvases Then
                        ShowActivationDialog() 'email
                    Else
                        'close
                        ShowMsg(Localizations.ckLocalizations.LMailActivationOK)
                        bCloseAppOnClose = True
                    End If
                Else
                    ' Without error text only the generic failure is shown; otherwise LInvalid and
                    ' the error come first.
                    If String.IsNullOrEmpty(l_sError) Then
                        ShowMsg(Localizations.ckLocalizations.LMailActivationFailed)
                    Else
                        ShowMsg(Localizations.ckLocalizations.LInvalid + ": " + l_sError + Environment.NewLine + Environment.NewLine + Localizations.ckLocalizations.LMailActivationFailed)
                    End If
                End If
            End If
        Else
            lbl_LicenseError.Text = Localizations.ckLocalizations.LCompleteForm
        End If
    End Sub
    ''' <summary>
    ''' Builds a CRLF-separated block of Key=value lines from the current field values, adding a
    ''' Node line from IaiaGetUniquePCID and a Version line. For example, bIsNetFree True ends the
    ''' block with "Version=FREE EDITION", and False ends it with "Version=PRO".
    ''' </summary>
    Private Function GetLicenseManRqtContent(bIsNetFree As Boolean) As String
        Dim l_sData As String = "SOFTWARE ACTIVATION REQUEST -DRALANEX" + vbCrLf
        l_sData += "Country=" + cmbClientCountry.Text + vbCrLf
        l_sData += "Company=" + txtClientCompany.Text + vbCrLf
        l_sData += "Name=" + txtClientName.Text + vbCrLf
        l_sData += "Phone=" + txtClientPhone.Text + vbCrLf
        l_sData += "Email=" + txtClientMail.Text + vbCrLf
        l_sData += "Addresss=" + txtClientAddress.Text + vbCrLf
        l_sData += "Node=" + ThCrypto.IaiaGetUniquePCID() + vbCrLf
        If bIsNetFree Then
            l_sData += "Version=FREE EDITION" + vbCrLf
        Else
            l_sData += "Version=PRO" + vbCrLf
        End If
        Return l_sData
    End Function
    Private Sub btnBuyProduct_Click(sender As Object, e As EventArgs) Handles btnBuyProduct.Click
        Try
            ' The stored purchase address is passed through DecodeConfig before being opened.
            ShellShowExternalURL(ThImgOps.ThGdip.oUserCredential.oAddressBook.DecodeConfig(ThImgOps.ThGdip.oUserCredential.oAddressBook.sURLDralanexPurchase))
        Catch ex As Exception
            TrackEx(ex, 1, "", NameOf(btnBuyProduct_Click), "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\Forms\frmLicenseUpdate.vb")
        End Try
    End Sub
    ''' <summary>
    ''' After the modal activation dialog closes, IaiaCheck decides the outcome: True closes this
    ''' form, and False leaves it open for another attempt.
    ''' </summary>
    Public Sub ShowActivationDialog()
        Dim frm As New frmLicenseCommunityActivation
        frm.ShowDialog(Me)
        'initialize again form with license data
        Dim l_sError As String = ""
        Dim l_sLic As String = ""
        Dim l_sFile As String = ""
        If ThCrypto.IaiaCheck(l_sError, l_sLic, l_sFile) Then
            Me.Close()
        End If
    End Sub
    Public Function ShowMsg(msg As String,
                      Optional button As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK,
                      Optional title As String = "Dralanex Software",
                      Optional logLvl As Integer = 0) As DialogResult
        ' Every message goes through UiShowMsg with this form as owner and the fixed source tag
        ' "ckLincenseUpdate"; the defaults give an OK button and log level 0.
        Return Functions.ckConfig.UiShowMsg(Me, "ckLincenseUpdate", msg, button, title, logLvl)
    End Function
End Class
