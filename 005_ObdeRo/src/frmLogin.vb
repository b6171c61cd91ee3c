Option Compare Text

Imports System.Threading
Imports System.Globalization
Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports DraviVo
Imports MelnoRo.Localizations

''' <summary>
''' Runs the login window. The load handler does each startup check in order: single-instance check,
''' licence, update detection, EULA, configuration and command-line switches. It then sets up the
''' login panel for the configured authentication mode. Every failing check calls End, which stops
''' the whole process. The credentials object is shared with ThImgOps.ThGdip.oUserCredential and
''' passed to the ObdeRo main form, together with lblLoginStatus. The update button's text records
''' whether the next click downloads or installs. The language combo's index, the flag images and
''' the config's GeneralLanguage code are kept in step by LanguageStartup,
''' cmbLanguage_SelectedIndexChanged and LanguageChanged.
''' </summary>
Public Class frmLogin
    ''' <summary>
    ''' Filled by DralanexLatestVersionCheck during load; when True, the update button is shown.
    ''' </summary>
    Private bNewVersion As Boolean
    ''' <summary>
    ''' Read once when the form is built; it is later stored with the EULA acceptance record.
    ''' </summary>
    Private captikaCurrentVersion As String = Functions.ckConfig.DralanexGetVersion()
    ''' <summary>
    ''' Filled by the version check and used to build the names of the update .exe, .ok and .err
    ''' files in the Config folder, so it must be set before any download or install.
    ''' </summary>
    Private captikaLatestVersion As String
    ''' <summary>
    ''' Filled by the version check and passed to the download call on the worker thread.
    ''' </summary>
    Private captikaUrlDownloadLink As String
    ''' <summary>
    ''' In the code shown, only the no-login button sets this, to True.
    ''' </summary>
    Public mainFormLoaded As Boolean = False
    ''' <summary>
    ''' Filled by DralanexConfigGet during load; its AuthenticationMode chooses how the login panel
    ''' is set up.
    ''' </summary>
    Public oCaptikaConfig As New ThDralanexConfig
    ''' <summary>
    ''' Declared WithEvents so that RequestAppClose from the shared credentials object ends the
    ''' process. During load it is set to the same instance as ThImgOps.ThGdip.oUserCredential.
    ''' </summary>
    Public WithEvents oUserCredentials As ThUserCredentials
    '///	<summary>
    '// 	Login Form Constructor
    '///	</summary>
    Public Sub New()

        ' Esta llamada es exigida por el diseñador.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Each early exit calls End, which stops the process without the normal form close. Only the
    ''' -Workbench switch and the normal end of the method leave a window open.
    ''' </summary>
    Private Sub FormMain_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim sActiveDirectoryUsername As String = ""
        Dim sLicenceType As String = ""
        Dim sIAIAErr As String = ""
        'Check captika already running
        Try
            ' GetProcessesByName counts this process too, so a count above 1 means another copy is
            ' already running.
            If Process.GetProcessesByName("Captika").Count > 1 Then End
            'Show Software Version
            lbl_CaptikaVersionNo.Text = Functions.ckConfig.DralanexGetVersion()
            'Check captika folder structure
            Functions.ckConfig.RootPathGet()
            ' The new credentials object is published on ThGdip before the language and licence
            ' steps, and the form then handles its events through the WithEvents field.
            ThImgOps.ThGdip.oUserCredential = New ThUserCredentials
            oUserCredentials = ThImgOps.ThGdip.oUserCredential
            ' Runs before the licence check, so the UI culture and the combo selection are already
            ' set when the localized status texts below are built.
            Me.LanguageStartup()
            ' Passes the form the first time. If that fails, the licence form is shown once and
            ' the check is repeated without a form; a second failure ends the process. The
            ' username and licence type come back through ByRef arguments.
            If Not ThCrypto.IaiaCheck(sActiveDirectoryUsername, sLicenceType, sIAIAErr, Me) Then
                Call ThCrypto.ShowLicencesForm(sIAIAErr, True)
                If Not ThCrypto.IaiaCheck(sActiveDirectoryUsername, sLicenceType, sIAIAErr, Nothing) Then End
                lblLoginStatus.Text = ckLocalizations.Lic_Type & " " & sLicenceType & vbLf &
                    ckLocalizations.Lic_RegistredTo & " " & sActiveDirectoryUsername
            Else
                lblLoginStatus.Text = ckLocalizations.Lic_Type & " " & sLicenceType & vbLf &
                ckLocalizations.Lic_RegistredTo & " " & sActiveDirectoryUsername
                Me.lblLoginStatus.Refresh()
            End If
            'Check new version
            Dim sReturn As String = ""
            ' A False return is treated as "something to report": it may be a newer version or an
            ' error message. A True return just hides the update button.
            If Not ThImgOps.ThGdip.DralanexLatestVersionCheck(sReturn, captikaUrlDownloadLink, captikaLatestVersion, bNewVersion, sIAIAErr) Then
                If bNewVersion Then
                    'Captika update components
                    btnUpdateSoftware.Visible = True
                End If
                ' A marker file already present for this version means an earlier session finished
                ' the download. The button then switches to install mode, because its text is what
                ' UpdateSoftwareClick checks.
                If System.IO.File.Exists(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".ok") Then
                    'New version already downloaded
                    btnUpdateSoftware.Text = ckLocalizations.Login_AppIntallButton
                    lblLoginStatus.Text = ckLocalizations.Login_AppDownloadSuccess
                Else
                    lblLoginStatus.Text = sIAIAErr
                End If
                Me.lblLoginStatus.Refresh()
            Else
                btnUpdateSoftware.Visible = False
            End If

            ' A refused or unloadable EULA ends the process before configuration or command-line
            ' handling.
            If Not CheckEula(sActiveDirectoryUsername, sIAIAErr) Then
                End
            End If

            'Get captika config
            If Not ThImgOps.ThGdip.DralanexConfigGet(oCaptikaConfig, "", sIAIAErr, False) Then
                ' A failure only shows a message; the code below still uses oCaptikaConfig as it
                ' stands, so the authentication mode keeps its default.
                ShowMsg("Error recuperando configuración de Captika: " & sIAIAErr)
            End If
            ' Obtener los argumentos pasados al programa
            Dim args() As String = Environment.GetCommandLineArgs()
            ' Imprimir los argumentos en la consola
            Console.WriteLine("GetCommandLineArgs: {0}", String.Join(", ", args))
            ' args(0) is the executable path and matches no switch. Option Compare Text makes
            ' these comparisons case-insensitive, so "-silentall" also matches. The first matching
            ' argument wins, and every branch except -Workbench ends the process.
            For Each arg As String In args
                If arg = "-SilentAll" Then
                    End
                ElseIf arg = "-WorksetProcessAll" Then
                    Dim oScannerUser As New ThUserCredentials
                    oScannerUser.IsAvailable("")
                    Call oScannerUser.WorksetProcessAll(sIAIAErr)
                    End
                ElseIf Mid(arg, 1, 9) = "-Workset:" Then
                    ' The batch switches run a fresh credentials object, not the shared login one.
                    Dim oScannerUser As New ThUserCredentials
                    oScannerUser.IsAvailable("")
                    ' Takes up to 100 characters after the 9-character prefix, trimmed; "-Workset:
                    ' Invoices " gives "Invoices".
                    Dim sWorkSet = Trim(Mid(arg, 10, 100))
                    oScannerUser.WorksetProcess(sWorkSet, , sIAIAErr)
                    End
                ElseIf Mid(arg, 1, 11) = "-Workbench:" Then
                    ' The prefix is 11 characters, so the name starts at character 12. This branch
                    ' opens the main form as a non-admin anonymous user and skips the
                    ' authentication-mode setup below.
                    Dim sWorkBench As String = Trim(Mid(arg, 12, 100))
                    Dim oAnonymous As New ThUserCredentials
                    oAnonymous.UserName = "Anonymous"
                    oAnonymous.bIsAdmin = False

                    ShowMsg("Starting workbench: " & sWorkBench)
                    ' The login form is only hidden, not closed, so it stays alive while the main
                    ' form runs.
                    Dim oFrmMain As New ObdeRo(oAnonymous, lblLoginStatus, sWorkBench)
                    oFrmMain.Show()
                    Me.Hide()
                    Exit Sub
                ElseIf Mid(arg, 1, 10) = "-StartScan" Then
                    ' Mid with length 10 is a prefix test, so any argument that starts with
                    ' "-StartScan" takes this branch.
                    Dim odScanConfig As New Dictionary(Of String, String)
                    For Each sPar As String In args
                        ' Only arguments that start with "-" and contain ":" become entries. A
                        ' repeated key makes Dictionary.Add throw, and the outer Catch ends the
                        ' process.
                        If Mid(sPar, 1, 1) = "-" AndAlso InStr(sPar, ":") > 0 Then
                            sPar = Trim(sPar)
                            ' The key is the text between the dash and the first colon, and the
                            ' value is everything after it: "-Device: A1" gives key "Device" and
                            ' value "A1".
                            Dim sParKey As String = Trim(Mid(sPar, 2, InStr(sPar, ":") - 2))
                            Dim sParValue As String = Trim(Mid(sPar, InStr(sPar, ":") + 1))
                            odScanConfig.Add(sParKey, sParValue)
                        End If
                    Next
                    ShowMsg("Scanning Interface: NOT IMPLEMENTED!")
                    End
                End If
            Next

            ' Runs only when no switch ended the process or left the method early.
            Select Case oCaptikaConfig.AuthenticationMode
                ' No credentials are asked for; the user goes in through btnEnterWithoutLogin.
                Case AuthenticationMode.NoAuthentication
                    PanelLogin.Visible = False
                    btnEnterWithoutLogin.Visible = True
                ' The domain is prefilled from config, and the username combo accepts free text.
                Case AuthenticationMode.LocalAD
                    DomainTextBox.Text = oCaptikaConfig.AuthenticationDomainDefault
                    UsernameTextBox.DropDownStyle = ComboBoxStyle.DropDown
                ' This mode and ElvenixCloud hide the domain field and take a typed username.
                ' ElvenixCloud also shows its sign-up picture and link label.
                Case AuthenticationMode.CaptikaLogin
                    DomainTextBox.Visible = False
                    DomainLabel.Visible = False
                    UsernameTextBox.Items.Clear()
                    UsernameTextBox.DropDownStyle = ComboBoxStyle.DropDown
                Case AuthenticationMode.ElvenixCloud
                    DomainTextBox.Visible = False
                    DomainLabel.Visible = False
                    UsernameTextBox.Items.Clear()
                    UsernameTextBox.DropDownStyle = ComboBoxStyle.DropDown
                    picElvenixCloud.Visible = True
                    lblElvenixCloudUserAdmin.Visible = True
                ' Any other mode restricts the username to a fixed list of the UserID values from
                ' the configuration.
                Case Else
                    UsernameTextBox.DropDownStyle = ComboBoxStyle.DropDownList
                    DomainTextBox.Visible = False
                    DomainLabel.Visible = False
                    UsernameTextBox.Items.Clear()
                    For Each oCaptikaUser As ThDralanexUser In oCaptikaConfig.AuthenticationDralanexUsers
                        UsernameTextBox.Items.Add(oCaptikaUser.UserID)
                    Next
            End Select
            ' Leaves before the Catch, so only an exception reaches the failure message and End.
            Exit Sub
        Catch ex As Exception
            ' Any unexpected error during startup is shown with the localized prefix and then
            ' stops the process.
            ShowMsg(ckLocalizations.Login_AppLoadFailed & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' The combo items are placeholder strings, so each entry is drawn as the flag image with the
    ''' same index in oImageList. Index -1 means there is no item to draw.
    ''' </summary>
    Private Sub ComboBox1_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles cmbLanguage.DrawItem
        If e.Index <> -1 Then
            e.Graphics.DrawImage(oImageList.Images(e.Index), e.Bounds.Left, e.Bounds.Top)
        End If
    End Sub

    ''' <summary>
    ''' Under OwnerDrawVariable every item is sized to one flag image.
    ''' </summary>
    Private Sub cboFlag_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles cmbLanguage.MeasureItem
        e.ItemHeight = Me.oImageList.ImageSize.Height
        e.ItemWidth = Me.oImageList.ImageSize.Width
    End Sub
    ''' <summary>
    ''' The index-to-language order must match both the flag order in oImageList and the reverse
    ''' mapping in LanguageStartup. For example, index 3 is "en".
    ''' </summary>
    Private Sub cmbLanguage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbLanguage.SelectedIndexChanged
        ' Display the selected culture in combox 
        Dim sLocal As String
        ' The selected index is read late-bound from sender. Index 0 and any unexpected index fall
        ' back to "es".
        Select Case sender.selectedindex
            Case 1
                sLocal = "fr"
            Case 2
                sLocal = "pt"
            Case 3
                sLocal = "en"
            Case 4
                sLocal = "it"
            Case 5
                sLocal = "de"
            Case 6
                sLocal = "zh-Hans"
            Case Else
                sLocal = "es"
        End Select
        ' LanguageSet changes the culture and saves the config first, so LanguageChanged then
        ' reads the new GeneralLanguage.
        Me.LanguageSet(sLocal)
        Me.LanguageChanged()
    End Sub

    ''' <summary>
    ''' The form is disabled during the credential check, and the Finally block re-enables it on
    ''' every path.
    ''' </summary>
    Private Sub OK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK.Click
        Dim sIAIAErr = ""
        Try
            Me.Enabled = False
            Me.lblLoginStatus.Visible = True
            Me.lblLoginStatus.text = ckLocalizations.ObdeRoCheckingUser
            ' Login fills sIAIAErr on failure. On success, the same credentials object goes to the
            ' main form.
            If Me.oUserCredentials.Login(UsernameTextBox.Text, PasswordTextBox.Text, DomainTextBox.Text, sIAIAErr) Then
                LanguageChanged()
                ' The status label is handed to the main form, so the main form can write to this
                ' form's label.
                Dim oFrmMain As New ObdeRo(oUserCredentials, lblLoginStatus, "")
                Me.Hide()
                oFrmMain.Show()
                Me.Hide()
            Else
                ' The "Err:" line is added only when Login returned a non-empty error text.
                Me.lblLoginStatus.Text = ckLocalizations.errorLogin & IIf(sIAIAErr <> "", vbCrLf & "Err: " & sIAIAErr, "")
                Me.lblLoginStatus.Visible = True
                Me.lblLoginStatus.BringToFront()
                Me.lblLoginStatus.refresh()
                ' Only the password is cleared, so the user name and domain stay for the next try.
                PasswordTextBox.Clear()
            End If
        Catch ex As Exception
            ' Shows the login form again in case the error happened after it was hidden.
            MyBase.Show()
            Functions.ckConfig.TrackEx(ex, 1, "")
            Me.lblLoginStatus.Text = ckLocalizations.errorCatched & ex.Message
            Me.lblLoginStatus.Visible = True
            Me.lblLoginStatus.BringToFront()
            Me.lblLoginStatus.refresh()
        Finally
            Me.Enabled = True
        End Try
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    '    <summary>
    '   Get user credential groups
    '   </summary>
    '	<param name="dirEntry">User DirectoryEntry</param>
    '	<param name="filterSring">Return AD filtered</param>
    '	<returns>Group names separated by |</returns>
    Public Function GetGroups(ByRef dirEntry As DirectoryEntry, filterSring As SearchResult) As String
        ' Collects group names from the memberOf values of the search result, ending each name
        ' with "|".
        Dim groupNames = New System.Text.StringBuilder()
        Try
            ' Count - 1 is -1 when the user has no memberOf values, so the loop does not run and
            ' an empty string is returned.
            Dim iLenI As Integer = filterSring.Properties("memberOf").Count - 1
            For iI = 0 To iLenI
                Dim temp As String = filterSring.Properties("memberOf")(iI)
                ' Takes the text between the first "=" and the first "," after index 0. For
                ' "CN=Sales,OU=Groups" the "=" is at 2 and the "," at 8, so Substring(3, 5) gives
                ' "Sales".
                Dim equalsPos As Object = temp.IndexOf("=", 1)
                Dim commaPos = temp.IndexOf(",", 1)
                ' A value with no "=" ends the whole call with Nothing and drops any names already
                ' collected.
                If equalsPos = -1 Then
                    Return Nothing
                Else
                    groupNames.Append(temp.Substring(equalsPos + 1, (commaPos - equalsPos) - 1))
                    groupNames.Append("|")
                End If
            Next
        Catch ex As Exception
            ' An exception is logged, and the names gathered so far are still returned.
            Functions.ckConfig.TrackEx(ex, 4, "")
        End Try
        Return groupNames.ToString()
    End Function

    '	<summary>
    '   Set language
    '   </summary>
    '	<param name="sLanguage">System.String que identifica el nuevo lenguaje</param>
    '	<returns>return "true" on ok</returns>
    Public Function LanguageSet(ByVal sLanguage As String) As Boolean
        ' Returns False and logs the error when the culture name is unknown or the config cannot
        ' be saved. In that case the culture may already have been partly changed.
        Try
            ' Sets the application culture and both thread cultures, so formatting and resource
            ' lookups follow the chosen language.
            Application.CurrentCulture = CultureInfo.GetCultureInfo(sLanguage)
            Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo(sLanguage)
            Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo(sLanguage)
            ' The choice is saved, so LanguageStartup selects it again on the next start.
            Functions.ckConfig.oDralanexConfig.GeneralLanguage = sLanguage
            Functions.ckConfig.oDralanexConfig.SaveConfig("")
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4, "")
            Return False
        End Try

    End Function

    '	<summary>
    '   Update control texts on language change
    '   </summary>
    '	<returns>return "true" on ok</returns>
    Public Function LanguageChanged() As Boolean
        Try
            ' Option Compare Text makes these matches case-insensitive. Any code without its own
            ' case, including "es", gets the Spanish texts.
            Select Case Functions.ckConfig.oDralanexConfig.GeneralLanguage
                Case "en"
                    lblWellcome.Text = "Welcome"
                    UsernameLabel.Text = "User"
                    PasswordLabel.Text = "Password"
                    DomainLabel.Text = "Domain"
                    OK.Text = "Login"
                    btnEnterWithoutLogin.Text = "Sign in"
                    lblCopyRights.Text = "Captika Software is property of Fabrikam (Nordwell SRL) All rights reserved. This application Is protected by copyright laws And other international treaties. Partial Or total reproduction And/Or distribution of this software Is forbidden by the law under criminal And civil punishment."
                    btnUpdateSoftware.Text = "Update"
                    lblElvenixCloudUserAdmin.Text = "You do not have an account? Sign up"
                Case "pt"
                    lblWellcome.Text = "Bem-vindo!"
                    UsernameLabel.Text = "Nome de usuário"
                    PasswordLabel.Text = "Senha"
                    DomainLabel.Text = "Domínio"
                    OK.Text = "Entrar"
                    btnEnterWithoutLogin.Text = "Entrar"
                    lblCopyRights.Text = "Captika Software es propiedad de Fabrikam (Nordwell SRL). Todos los derechos se encuentran reservados. Este programa se encuentra protegido por las leyes de autor y otros tratados internacionales. La reproducción y/o distribución total o parcial de este programa esta penada por la ley con severas sanciones penales y civiles"
                    btnUpdateSoftware.Text = "Atualizar"
                    lblElvenixCloudUserAdmin.Text = "Você não possui uma conta? Cadastre-se"
                Case "fr"
                    lblWellcome.Text = "Soyez le bienvenu!"
                    UsernameLabel.Text = "Nom d'utilisateur"
                    PasswordLabel.Text = "mot de passe"
                    DomainLabel.Text = "Domaine"
                    OK.Text = "Se connecter"
                    btnEnterWithoutLogin.Text = "Se connecter"
                    lblCopyRights.Text = "Captika Software est la propriété de Fabrikam (Nordwell SRL). Tous les droits sont réservés. Cette application est protégée par des lois de copyright et d'autres traités internationaux . reproduction et / ou la distribution de ce logiciel partielle ou totale est interdite par la loi en vertu de la sanction pénale et civile."
                    btnUpdateSoftware.Text = "Mettre à jour"
                    lblElvenixCloudUserAdmin.Text = "Vous n'avez pas de compte? S'inscrire"
                Case "de"
                    lblWellcome.Text = "Willkommen"
                    UsernameLabel.Text = "Benutzer"
                    PasswordLabel.Text = "Passwort"
                    DomainLabel.Text = "Domäne"
                    OK.Text = "Anmelden"
                    btnEnterWithoutLogin.Text = "Anmelden"
                    lblCopyRights.Text = "Captika Software ist Eigentum von Fabrikam (Nordwell SRL). Alle Rechte vorbehalten. Diese Anwendung ist durch Urheberrechtsgesetze und andere internationale Verträge geschützt. Die teilweise oder vollständige Vervielfältigung und/oder Verbreitung dieser Software ist gesetzlich verboten und wird straf- und zivilrechtlich verfolgt."
                    btnUpdateSoftware.Text = "Aktualisieren"
                    lblElvenixCloudUserAdmin.Text = "Sie haben noch kein Konto? Registrieren"
                Case "it"
                    lblWellcome.Text = "Benvenuto"
                    UsernameLabel.Text = "Utente"
                    PasswordLabel.Text = "Password"
                    DomainLabel.Text = "Dominio"
                    OK.Text = "Accedi"
                    btnEnterWithoutLogin.Text = "Accedi"
                    lblCopyRights.Text = "Captika Software è di proprietà di Fabrikam (Nordwell SRL). Tutti i diritti riservati. Questa applicazione è protetta dalle leggi sul copyright e da altri trattati internazionali. La riproduzione e/o distribuzione parziale o totale di questo software è vietata dalla legge e punibile penalmente e civilmente."
                    btnUpdateSoftware.Text = "Aggiorna"
                    lblElvenixCloudUserAdmin.Text = "Non hai un account? Registrati"
                ' Accepts the bare "zh" and the two region forms, so every Chinese code gets the
                ' same texts.
                Case "zh", "zh-Hans", "zh-CN"
                    lblWellcome.Text = "欢迎"
                    UsernameLabel.Text = "用户"
                    PasswordLabel.Text = "密码"
                    DomainLabel.Text = "域"
                    OK.Text = "登录"
                    btnEnterWithoutLogin.Text = "登录"
                    lblCopyRights.Text = "Captika Software 归 Fabrikam (Nordwell SRL) 所有，保留所有权利。本应用程序受版权法及其他国际条约保护。禁止对本软件进行部分或全部复制和/或分发，违者将依法承担刑事和民事责任。"
                    btnUpdateSoftware.Text = "更新"
                    lblElvenixCloudUserAdmin.Text = "还没有账户？注册"
                Case Else
                    lblWellcome.Text = "Bienvenido"
                    UsernameLabel.Text = "Usuario"
                    PasswordLabel.Text = "Contraseña"
                    DomainLabel.Text = "Dominio"
                    OK.Text = "Ingresar"
                    btnEnterWithoutLogin.Text = "Ingresar"
                    lblCopyRights.Text = "Captika Software es propiedad de Fabrikam (Nordwell SRL). Todos los derechos se encuentran reservados. Este programa se encuentra protegido por las leyes de autor y otros tratados internacionales. La reproducción y/o distribución total o parcial de este programa esta penada por la ley con severas sanciones penales y civiles"
                    btnUpdateSoftware.Text = "Actualizar"
                    lblElvenixCloudUserAdmin.Text = "Desea registrarse?"
            End Select
            Try

                Dim sActiveDirectoryDomain As String = ""
                Dim sActiveDirectoryUsername As String = ""
                Dim sLicenceType As String = ""
                ' Re-runs the licence check without a form, so a failure does not open the licence
                ' window from here.
                If Not ThCrypto.IaiaCheck(sActiveDirectoryUsername, sLicenceType, sActiveDirectoryDomain, Nothing) Then
                    lblLoginStatus.Text = ckLocalizations.Lic_Type & " " & sLicenceType & vbLf &
                    ckLocalizations.Lic_RegistredTo & " " & sActiveDirectoryUsername
                Else
                    lblLoginStatus.Text = ckLocalizations.Lic_Type & " " & sLicenceType & vbLf &
                    ckLocalizations.Lic_RegistredTo & " " & sActiveDirectoryUsername
                End If

            Catch ex As Exception
                Functions.ckConfig.TrackEx(ex, 4, "")
            End Try

            ' The label is left blank after the texts are refreshed.
            lblLoginStatus.Text = ""
            Me.lblLoginStatus.refresh()
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the flag combo, finds the language to start with and selects its index. Selecting the
    ''' index raises SelectedIndexChanged, which saves the language and refreshes the texts.
    ''' </summary>
    Private Sub LanguageStartup()
        Try
            'Load language combo
            Dim strFlags(oImageList.Images.Count - 1) As String
            ' The item strings only supply the count; what the user sees comes from DrawItem.
            For I As Integer = 0 To oImageList.Images.Count - 1
                strFlags(I) = "Item " & I.ToString
            Next I

            'Attach the strings to the listbox
            cmbLanguage.Items.AddRange(strFlags)

            'Set listbox properties
            cmbLanguage.DropDownStyle = ComboBoxStyle.DropDownList
            ' OwnerDrawVariable is what makes the MeasureItem and DrawItem handlers run.
            cmbLanguage.DrawMode = DrawMode.OwnerDrawVariable
            ' The 20 extra pixels leave room for the drop-down arrow beside the flag.
            cmbLanguage.Width = oImageList.ImageSize.Width + 20
            cmbLanguage.Height = oImageList.ImageSize.Height
            cmbLanguage.MaxDropDownItems = oImageList.Images.Count
            cmbLanguage.FlatStyle = FlatStyle.System
            ' With a debugger attached, English is forced over the saved language.
            If Debugger.IsAttached Then
                Functions.ckConfig.oDralanexConfig.GeneralLanguage = "en"
            End If
            'No language set on config, use computer language
            If Functions.ckConfig.oDralanexConfig.GeneralLanguage = "" Then
                ' The saved language is empty, so the first part of the OS UI culture name is
                ' used. "fr-FR" has its "-" at position 3, and Remove(2) leaves "fr".
                Dim sComputerLanguageString As String = CultureInfo.CurrentUICulture.ToString
                If InStr(sComputerLanguageString, "-") > 0 Then
                    Functions.ckConfig.oDralanexConfig.GeneralLanguage = sComputerLanguageString.Remove(InStr(sComputerLanguageString, "-") - 1)
                Else
                    ' A culture name without a hyphen falls back to "en".
                    Functions.ckConfig.oDralanexConfig.GeneralLanguage = "en"
                End If
                LanguageChanged()
            End If
            ' The reverse of the index mapping in cmbLanguage_SelectedIndexChanged. A code with no
            ' case, such as "ja", selects index 0, so the language becomes "es".
            Select Case Functions.ckConfig.oDralanexConfig.GeneralLanguage
                Case "zh", "zh-Hans"
                    cmbLanguage.SelectedIndex = 6
                Case "de"
                    cmbLanguage.SelectedIndex = 5
                Case "it"
                    cmbLanguage.SelectedIndex = 4
                Case "en"
                    cmbLanguage.SelectedIndex = 3
                Case "pt"
                    cmbLanguage.SelectedIndex = 2
                Case "fr"
                    cmbLanguage.SelectedIndex = 1
                Case Else
                    cmbLanguage.SelectedIndex = 0
            End Select
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub

    ''' <summary>
    ''' The shared credentials object can end the whole application through this event.
    ''' </summary>
    Private Sub oUserCredentials_RequestAppClose() Handles oUserCredentials.RequestAppClose
        End
    End Sub


    Private Sub UpdateSoftwareClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdateSoftware.Click
        Try
            ' The button text is the only state telling install from download. LanguageChanged
            ' rewrites this text, so the next click downloads again after a language change.
            If btnUpdateSoftware.Text = ckLocalizations.Login_AppIntallButton Then
                Call InstallNow()
            Else
                DownloadNow()
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub
    ''' <summary>
    ''' Downloads on a worker thread while this thread polls. The worker reports its result only
    ''' through the .ok or .err file, and this method reads those files after the thread ends.
    ''' </summary>
    Public Function DownloadNow() As Boolean
        Try
            ' Any answer other than OK cancels the download before the form is disabled.
            If ShowMsg(ckLocalizations.Login_UpdateStartDownload, MsgBoxStyle.OkCancel, "Captika Update") <> MsgBoxResult.Ok Then Return False
            Me.Enabled = False
            Me.lblLoginStatus.Text = ckLocalizations.Login_AppUpdateDownloading
            ' StartUpdateDownload uses the version fields of this form, so they must already be
            ' filled by the load-time version check.
            Dim oStartDownload As New System.Threading.Thread(AddressOf Me.StartUpdateDownload)
            oStartDownload.Start()
            ' Polls every 250 ms while the worker runs, showing the current size of the partly
            ' written .exe.
            While oStartDownload.IsAlive
                If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".exe") Then
                    Dim iFileSize As Integer = My.Computer.FileSystem.GetFileInfo(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".exe").Length
                    ' Size is in decimal megabytes with two decimals: 12,345,678 bytes shows as
                    ' "12.35" (the decimal separator follows the current culture).
                    lblLoginStatus.Text = ckLocalizations.Login_AppUpdateDownloading & " " & (iFileSize / 1000 / 1000).ToString("F2") & " MB"
                    lblLoginStatus.Refresh()
                End If
                System.Threading.Thread.Sleep(250)
            End While
            ' The .ok file exists only when the worker's download call returned True.
            If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".ok") Then
                'New version downloaded, start update
                Dim sError As String
                ' An apply error is shown in the status label, and the button stays in download
                ' mode.
                If Not ThImgOps.ThGdip.DralanexLatestVersionApply(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".exe", sError) Then
                    lblLoginStatus.Text = sError
                    lblLoginStatus.Refresh()
                    Return False
                End If
                ' After a successful apply, the button switches to install mode so the next click
                ' runs InstallNow.
                btnUpdateSoftware.Text = ckLocalizations.Login_AppIntallButton
                lblLoginStatus.Text = ckLocalizations.Login_AppDownloadSuccess
                lblLoginStatus.Refresh()
                Return True
            Else
                Dim sError As String = ""
                ' The worker writes the download error text to the .err file. If that file is
                ' missing, only the generic failure text is shown.
                If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".err") Then
                    sError = My.Computer.FileSystem.ReadAllText(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".err")
                    lblLoginStatus.Text = ckLocalizations.Login_AppDownloadFailed & vbCrLf & sError
                Else
                    lblLoginStatus.Text = ckLocalizations.Login_AppDownloadFailed
                End If
                Return False
            End If
        Catch ex As Exception
            Dim sError As String
            sError = ex.Message
            lblLoginStatus.Text = ckLocalizations.Login_AppDownloadFailed & vbCrLf & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        Finally
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Asks for confirmation and then applies the downloaded installer. Once apply reports success,
    ''' the process ends.
    ''' </summary>
    Public Function InstallNow() As Boolean
        Dim sError As String
        Try
            ' ShowMsg's default OkCancel buttons apply, so Cancel returns False without doing
            ' anything.
            If ShowMsg(ckLocalizations.Login_AppStartInstall) <> MsgBoxResult.Ok Then Return False
            'New version downloaded, start update
            If Not ThImgOps.ThGdip.DralanexLatestVersionApply(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".exe", sError) Then
                lblLoginStatus.Text = sError
            Else
                End
            End If

        Catch ex As Exception
            sError = ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        Finally
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Runs on the worker thread and changes no controls. The only output is a marker file whose
    ''' name includes the version.
    ''' </summary>
    Public Sub StartUpdateDownload()
        Dim sErr As String = ""
        Try
            ' The download link is passed both as the source and as a ByRef argument, so the call
            ' may replace it.
            If Not ThImgOps.ThGdip.DralanexLatestVersionDownloadUrl(captikaUrlDownloadLink, captikaLatestVersion, captikaUrlDownloadLink, sErr, 40000) Then
                My.Computer.FileSystem.WriteAllText(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".err", sErr, True)
            Else
                ' An empty .ok file is written only after a successful download; DownloadNow and
                ' the load-time check look for it.
                My.Computer.FileSystem.WriteAllText(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".ok", "", True)
            End If
        Catch ex As Exception
            sErr = ex.Message
            ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "CaptikaVersionUpdate.Download", 1, 1, sErr)
            ' An exception is both logged and written to the .err file, so DownloadNow can still
            ' show it.
            My.Computer.FileSystem.WriteAllText(Functions.ckConfig.RootPathGet() & "Config\" & "CaptikaUpdate" & captikaLatestVersion & ".err", sErr, True)
        End Try
    End Sub

    Private Sub lblElvenixCloudUserAdmin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblElvenixCloudUserAdmin.Click
        Try
            ' The address comes from the address book's decoded config value and is opened through
            ' the shell. Any failure is silently ignored.
            Dim oStartInfo As New ProcessStartInfo(oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLElvenixCloud))
            oStartInfo.UseShellExecute = True
            Process.Start(oStartInfo)
        Catch ex As Exception

        End Try
    End Sub

    '	<summary>
    '   Shows a message 
    '   </summary>
    '	<param name="msg">System.String que contine el mensaje</param>
    '	<param name="button">System.String con nombre de botones a ser mostrados</param>
    '	<param name="title">System.String con el título de la ventana de mensaje</param>
    Public Function ShowMsg(ByVal msg As String, Optional ByVal button As MsgBoxStyle = MsgBoxStyle.OkCancel,
                            Optional ByVal title As String = "Captika Software", Optional ByVal logLvl As Integer = 0) As MsgBoxResult
        ' Every message from this form goes through UiShowMsg with the "ckLogin" tag and the given
        ' log level. OkCancel is the default button set.
        Return Functions.ckConfig.UiShowMsg(Me, "ckLogin", msg, button, title, logLvl)
    End Function

    ''' <summary>
    ''' Returns True when the EULA for this PC was accepted earlier or is accepted now. Returns
    ''' False when loading fails, the dialog is not confirmed, or an exception occurs; the caller
    ''' then ends the process.
    ''' </summary>
    Private Function CheckEula(ByVal sActiveDirectoryUsername As String, ByRef sIAIAErr As String) As Boolean
        Try
            ' Obtener el idioma actual de la aplicación
            Dim sLanguage As String = GetCurrentLanguage()

            ' Cargar el EULA
            Dim oEulaManager As New ThEulaManager()
            ' MsgBoxStyle.ApplicationModal has the value 0, the same as OkOnly, so these messages
            ' show only an OK button.
            If Not oEulaManager.Load(sLanguage, sIAIAErr) Then
                ShowMsg("No se pudo cargar el contrato de licencia: " & sIAIAErr, MsgBoxStyle.ApplicationModal, "Captika", 1)
                Return False
            End If

            ' Mostrar el EULA y esperar aceptación del usuario
            Dim sPCID As String = ThCrypto.IaiaGetUniquePCID()
            ' Acceptance is looked up by the machine ID, so the dialog shows once per PC and not
            ' once per user.
            If oEulaManager.IsAccepted(sPCID) Then
                Return True
            End If

            ' Any result other than OK from the dialog counts as refusal.
            Using oFrmEula As New frmEula(oEulaManager)
                If oFrmEula.ShowDialog(Me) <> DialogResult.OK Then
                    Return False
                End If
            End Using

            ' Registrar la aceptación en el log de eventos
            Dim sUserEmail As String = ""
            ' The email is optional; a failed extraction records an empty string instead of
            ' blocking startup.
            Try
                ' El email se obtiene del nombre de usuario si lo contiene
                sUserEmail = ExtractEmailFromString(sActiveDirectoryUsername)
            Catch
                sUserEmail = ""
            End Try

            ' A failure to save the acceptance record only warns; the user still goes on.
            If Not oEulaManager.RecordAcceptance(sPCID, sUserEmail, captikaCurrentVersion, sIAIAErr) Then
                ShowMsg("Advertencia: no se pudo guardar el registro de aceptación: " & sIAIAErr, MsgBoxStyle.ApplicationModal, "Captika", 1)
            End If

            Return True

        Catch ex As Exception
            sIAIAErr = ex.Message
            ShowMsg("Error verificando contrato de licencia: " & ex.Message, MsgBoxStyle.ApplicationModal, "Captika", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the full UI culture name, such as "es-ES", which is passed as is to the EULA loader.
    ''' </summary>
    Private Function GetCurrentLanguage() As String
        ' Devolver el idioma actual de la aplicación
        ' Por defecto devolver "es" (español) si no se puede determinar
        Try
            ' This runs after LanguageStartup, so it reflects the language chosen there.
            Return System.Threading.Thread.CurrentThread.CurrentUICulture.Name
        Catch
            Return "es"
        End Try
    End Function

    '	Extrae un email de un texto.
    Private Function ExtractEmailFromString(ByVal sUser As String) As String
        If String.IsNullOrEmpty(sUser) Then Return ""
        Dim oMatch As Match = Regex.Match(sUser, "[\w\.\-]+@[\w\.\-]+\.\w+")
        Return If(oMatch.Success, oMatch.Value, "")
    End Function

    Private Sub frmLogin_Paint(sender As Object, e As PaintEventArgs) Handles lbl_CaptikaVersionNo.Paint

    End Sub

    ' Evento al hacer clic en el botón de ingresar sin login
    Private Sub btnEnterWithoutLogin_Click(sender As Object, e As EventArgs) Handles btnEnterWithoutLogin.Click
        ' Only the no-authentication mode shows this button.
        Try
            Me.Enabled = False
            mainFormLoaded = True
            Me.Refresh()
            ' The form stays disabled and unresponsive for three seconds before the main form
            ' opens.
            Thread.Sleep(3000)
            ' Crear un usuario anónimo y abrir la pantalla principal
            Dim oAnonymous As New ThUserCredentials
            oAnonymous.UserName = "Anonymous"
            ' This anonymous user is an admin, unlike the one the -Workbench switch creates.
            oAnonymous.bIsAdmin = True
            Dim oFrmMain As New ObdeRo(oAnonymous, lblLoginStatus, "")
            Me.Hide()
            oFrmMain.Show()
            Me.Hide()
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "")
            Me.Enabled = True
        End Try
    End Sub

End Class
