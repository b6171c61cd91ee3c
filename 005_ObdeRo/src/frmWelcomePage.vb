' Welcome form that shows a wiki page in its embedded browser and opens demo-related actions for
' its owner window. The constructor keeps the credentials whose address book supplies the decoded
' wiki base URL, and every wiki link appends the current culture name. The demo buttons cast Owner
' to ObdeRo, so the form must be shown with that owner. Text comparison makes string tests such as
' sErrMsg = "" case-insensitive.
Option Compare Text

Imports DraviVo

Public Class frmWelcomePage
    ''' <summary>
    ''' Set only in the constructor; the wiki buttons read it outside any Try, so it must be set
    ''' before they are clicked.
    ''' </summary>
    Public oUserCredentials As ThUserCredentials

    Public Sub New(ByVal oUser As ThUserCredentials)

        ' Llamada necesaria para el Diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        Try
            oUserCredentials = oUser
            Dim sURL As String = oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLCaptikaWiki)
            Dim oCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture()
            ' For culture es-AR the page title ends in "-es-AR", so each UI language gets its own
            ' page.
            Dim sURL1 As String = (sURL + ("/index.php?title=CaptikaVersioning-" + oCulture.Name))
            Me.WebBrowser1.Navigate(sURL1)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click

    End Sub

    Private Sub btnViewAllDemos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewAllDemos.Click
        Try

            ' If Owner is not an ObdeRo, CType throws and the Catch silently drops the click; Show
            ' opens the form modeless.
            Dim frmDemos As New frmConfigApp(CType(Me.Owner, ObdeRo)) With {.bShowDemosDownload = True}
            frmDemos.Show(Me.Owner)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnDemoPrimary_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDemoPrimary.Click
        Dim sErrMsg As String = ""
        Try
            ' Blocks repeat clicks during the sync; Finally re-enables the form even after the
            ' early Return.
            Me.Enabled = False
            If (Not (ThImgOps.ThGdip.DralanexConfigSyncronizeDralanexCloud("ElvenixCloudDemos", "ARG-FACT-AFIP", "", True, sErrMsg))) Then
                ' A failed sync with an empty message ends without any notice.
                If (Not (sErrMsg = "")) Then Functions.ckConfig.UiShowMsg(sErrMsg, System.Windows.Forms.MessageBoxButtons.OK, "Captika Software", 0)
                Return
            End If

            ' Resolved at run time, so Owner (the main window, as for the demo buttons) must expose
            ' WorkSetRefreshList. Runs only after a successful sync.
            CObj(Me.Owner).WorkSetRefreshList()
        Catch ex As Exception

        Finally
            Me.Enabled = True
        End Try
    End Sub

    Private Sub chkShowAgain_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAgain.CheckedChanged
    End Sub

    Private Sub btnWhatsNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnWhatsNew.Click
        Dim sURL1 As String = oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLCaptikaWiki) + "/index.php?title=CaptikaVersioning-" + Globalization.CultureInfo.CurrentCulture.Name
        Me.WebBrowser1.Navigate(sURL1)
    End Sub

    Private Sub btnDowloadDemos_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDowloadDemos.Click
        Try

            Dim frmDemos As New frmConfigApp(CType(Me.Owner, ObdeRo)) With {.bShowDemosDownload = True}
            ' Unlike btnViewAllDemos, this opens the same form modally.
            frmDemos.ShowDialog(Me.Owner)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnViewCaptikaWiki(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewWiki.Click
        ' The version text sits between the title prefix and "x-", before the culture name.
        Dim sURL1 As String = oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLCaptikaWiki) + "/index.php?title=Captika" + Functions.ckConfig.DralanexGetVersion() + "x-" + Globalization.CultureInfo.CurrentCulture.Name
        Me.WebBrowser1.Navigate(sURL1)
    End Sub

End Class
