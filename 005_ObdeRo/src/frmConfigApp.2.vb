' Fills the application settings form from the stored configuration. ConfigGet reads the
' configuration into the oCaptikaConfig field through DralanexConfigGet, then copies each setting
' into the form's text boxes, combos, check boxes, list views and numeric controls. Stored
' credentials are decrypted with Secrets.Decrypt on the way in. Numeric settings go through
' SetClampedNumericValue, so a value outside a control's range is clamped and logged instead of
' aborting the load. Hard failures come back as False with errMsg set, while a sync-tree failure
' or an unknown docs mode only logs a warning. Option Compare Text makes every `=` string
' comparison below case-insensitive.
Option Compare Text

Imports DraviVo
Imports Functions
Imports Functions.Security


Partial Public Class frmConfigApp
    Inherits Form

    ''' <summary>
    ''' Configuration object shared by the form: ConfigGet hands it to DralanexConfigGet and then
    ''' reads every setting from it inside the With block.
    ''' </summary>
    Dim oCaptikaConfig As DraviVo.ThDralanexConfig
    ' Valor mostrado en el campo de la clave de firma de tokens de API
    ' cuando ya existe una clave configurada: se muestra una máscara en
    ' lugar de la clave real
    Private Const SIGNING_KEY_MASK As String = "(sin cambios — dejar así para conservarla)"

    ''' <summary>
    ''' Returns True once every setting has been pushed into the controls. Returns False, with
    ''' errMsg describing the cause, when the read fails or an exception escapes. errMsg is not
    ''' cleared on entry, so a caller reusing the variable should only trust it after a False
    ''' result.
    ''' </summary>
    Public Function ConfigGet(ByRef errMsg As String) As Boolean
        Dim sCurrentPath As String = ""
        Dim sOtherCaptikaPath As String = ""
        Dim sServer As String = ""
        Try
            ' If the read fails, no control is touched, so the form keeps whatever it showed
            ' before.
            If ThImgOps.ThGdip.DralanexConfigGet(oCaptikaConfig, sCurrentPath, sOtherCaptikaPath, False) = False Then
                errMsg = "ConfigGet: no se pudo leer la configuración principal de Captika."
                ckConfig.TrackLog("CAPTIKA", enmLogType.Err, errMsg)
                Return False
            End If

            With oCaptikaConfig
                lblGeneralRootPath.Text = .GeneralWorkingPath
                txtGeneralStartupConfigs.Text = .GeneralStartupConfigs
                txtGeneralJavaPath.Text = .GeneralJavaPath
                txtGeneralPDFEnginePriorizeList.Text = .GeneralPDFEnginePriorizeList
                'Ruta del motor ocr (Tesseract)
                If .OCREngine Is Nothing OrElse .OCREngine = "" OrElse My.Computer.FileSystem.DirectoryExists(.OCREngine) = False Then

                    ' Reached when the stored OCR path is empty, Nothing or not an existing
                    ' folder. The library's current TesseractPath replaces it only if that path is
                    ' non-empty. For example, a stored "" with a library path set takes the
                    ' library path, while both empty leaves both empty.
                    If Not ThOCRLib.TesseractPath = "" Then
                        .OCREngine = ThOCRLib.TesseractPath

                    End If

                End If
                ' Pushing the chosen path back into the library must happen before
                ' GetAvailableDictionaries below, so the dictionary list comes from the same
                ' engine folder the combo shows.
                ThOCRLib.TesseractPath = .OCREngine
                cmbOCREngine.Text = .OCREngine

                ' The combo is rebuilt from the available dictionaries. The stored OCRLibrary is
                ' selected only when it matches one of them, case-insensitively under Option
                ' Compare Text. A Nothing list leaves the combo empty.
                Dim lstDicts As List(Of String) = ThOCRLib.GetAvailableDictionaries()
                cmbOCRLibrary.Items.Clear()
                If lstDicts IsNot Nothing Then
                    For Each item In lstDicts
                        cmbOCRLibrary.Items.Add(item)
                        If item = .OCRLibrary Then
                            cmbOCRLibrary.Text = .OCRLibrary
                        End If
                    Next
                End If

                cmbGeneralBatchName.Text = .GeneralBatchName

                '//SERVICIO
                ' Los valores leídos que caen fuera del rango del control se
                ' ajustan en SetClampedNumericValue.
                nupServiceHealthMemRestart.Maximum = 100000000000D
                ' Each Maximum is raised before its value is assigned, so that large stored values
                ' fit instead of being clamped down to the designer limit.
                SetClampedNumericValue(nupServiceHealthMemRestart, .ServiceHealthMemRestart)
                nupServiceRestartInterval.Maximum = 10000000000D
                nupServiceRestartInterval.Minimum = 0
                SetClampedNumericValue(nupServiceRestartInterval, .ServiceRestartInterval)
                ' Limite Thread paralelo 0<20 Min 1
                nupServiceThreads.Maximum = 20
                ' Threads are kept to 1..20. A stored 0 becomes 1 and a stored 25 becomes 20, each
                ' with a warning from SetClampedNumericValue.
                nupServiceThreads.Minimum = 1
                SetClampedNumericValue(nupServiceThreads, .ServiceWorksetThreads)
                ' These controls keep their designer ranges, so clamping here follows whatever
                ' Minimum and Maximum the form defines.
                SetClampedNumericValue(nupServiceCPULimit, .ServiceCPULimit)
                SetClampedNumericValue(nupTimeOutPDFExtractImages, .TimeOutPDFExtractImages)
                SetClampedNumericValue(nupTimeOutPDFExtractPages, .TimeOutPDFExtractPages)
                'Registrar Bitacora en Thuban
                cmbGeneralLog2Thuban.Text = .GeneralLog2Elvenix
                'Actualizar la aplicación
                chkGeneralAppAutoUpgrade.Checked = .bGeneralAppAutoUpgrade

                '//AUTENTICACION
                Select Case .AuthenticationMode
                    ' Known modes map to their combo text. Any other value, including the internal
                    ' mode, shows "Internal".
                    Case AuthenticationMode.None
                        cmbAuthenticationMode.Text = "None"
                    Case DraviVo.AuthenticationMode.Windows
                        cmbAuthenticationMode.Text = "Windows"
                    Case AuthenticationMode.Thuban
                        cmbAuthenticationMode.Text = "Thuban"
                    Case AuthenticationMode.ThubanCloud
                        cmbAuthenticationMode.Text = "ThubanCloud"
                    Case Else
                        cmbAuthenticationMode.Text = "Internal"

                End Select


                'Usuarios Internos
                lvAuthenticateInternalUsersList.Items.Clear()

                ' Users with an empty UserID are skipped. The password is kept in the item's Tag
                ' rather than in a visible column, and the sub-item columns are name and then the
                ' admin-token flag.
                For Each oUser In .AuthenticationDralanexUsers

                    If Not oUser.UserID = "" Then
                        Dim itm As ListViewItem
                        itm = lvAuthenticateInternalUsersList.Items.Add(oUser.UserID)
                        itm.Tag = oUser.UserPass
                        itm.SubItems.Add(oUser.UserName)
                        itm.SubItems.Add(oUser.UserTokenAdmin.ToString)
                    End If

                Next

                lvAPIClientsList.Items.Clear()

                For Each oClient In .APIClients
                    ' Both Nothing entries and clients without a ClientId are skipped. The secret
                    ' goes in Tag, and the sub-items must stay in the order description, worksets,
                    ' expiry, enabled, created, matching the list's columns.
                    If oClient Is Nothing OrElse oClient.ClientId = "" Then Continue For
                    Dim itm As ListViewItem
                    itm = lvAPIClientsList.Items.Add(oClient.ClientId)
                    itm.Tag = oClient.ClientSecret
                    itm.SubItems.Add(oClient.Description)
                    itm.SubItems.Add(oClient.Worksets)
                    itm.SubItems.Add(oClient.ExpiresUtc)
                    itm.SubItems.Add(oClient.Enabled.ToString())
                    itm.SubItems.Add(oClient.CreatedUtc)
                Next

                ' Runs only after the client list has been rebuilt.
                ResetApiClientFields()

                txtAuthenticateDomainName.Text = .AuthenticationDomainDefault
                txtAuthenticateDomainAdminGroups.Text = .AuthenticationDomainAdminGroups
                txtAuthenticateDomainUserGroups.Text = .AuthenticationDomainUserGroups

                txtAuthenticateThubanProxyServer.Text = .AuthenticationElvenixProxy
                txtAuthenticateThubanTruPreviousPage.Text = .AuthenticationElvenixPreviousURL
                txtAuthenticateThubanEndPoint.Text = .AuthenticationElvenixEndPoint
                ' The box is cleared first so repeated loads don't append. The users are then
                ' joined with "|", so {"u1","u2"} becomes "u1|u2".
                txtAuthenticateThubanAdminUsers.Text = ""
                If Not .AuthenticationElvenixAdminUsers Is Nothing Then
                    For Each sUser In .AuthenticationElvenixAdminUsers
                        txtAuthenticateThubanAdminUsers.Text = txtAuthenticateThubanAdminUsers.Text & If(txtAuthenticateThubanAdminUsers.Text = "", "", "|") & sUser
                    Next
                End If
                chkAuthenticateThubanrRememberLogin.Checked = .AuthenticationElvenixRememberLogin

                ' Each known engine selects its radio button. Any other value selects None.
                If .ConfigurationEngine = DraviVo.ConfigurationEngine.FileSystem Then
                    rbConfigEngineFileSystem.Checked = True
                ElseIf .ConfigurationEngine = DraviVo.ConfigurationEngine.Ftp Then
                    rbConfigEngineFTP.Checked = True
                ElseIf .ConfigurationEngine = DraviVo.ConfigurationEngine.Thuban Then
                    rbConfigEngineThuban.Checked = True
                ElseIf .ConfigurationEngine = DraviVo.ConfigurationEngine.SharePoint Then
                    rbConfigEngineSharepoint.Checked = True
                ElseIf .ConfigurationEngine = DraviVo.ConfigurationEngine.CaptikaCloud Then
                    rbConfigEngineCaptikaCloud.Checked = True
                Else
                    rbConfigEngineNone.Checked = True

                End If

                ' On failure the warning carries the original message before errMsg is emptied, so
                ' the method can still return True with no error text.
                If Not ConfigTreeCheck(.ConfigurationFilesToSyncronize, errMsg) Then
                    ckConfig.TrackLog("CAPTIKA", enmLogType.Warning, "ConfigGet: no se pudo tildar el árbol de sincronización: " & errMsg)
                    errMsg = "" 'No detiene todo el Get, queda el árbol sin tildar
                End If

                chkConfigEngineDelPreviousBatch.Checked = .ConfigurationEngineDelPreviousBatches
                chkConfigEngineDelPreviousWorkbenches.Checked = .ConfigurationEngineDelPreviousWorkbenches
                chkConfigEngineDelPreviousTemplates.Checked = .ConfigurationEngineDelPreviousTemplates



                txtConfigEngineFSMasterPath.Text = .ConfigurationEngineFSMasterPath

                '---ConfigurationEngine= thEngineConfigEngine.Thuban
                txtConfigEngineThubanTruPreviousPage.Text = .ConfigurationEngineElvenixPreviousURL
                txtConfigEngineThubanEndPoint.Text = .ConfigurationEngineElvenixEndPoint
                txtConfigEngineThubanUser.Text = .ConfigurationEngineElvenixUser
                ' Decrypted with the SecFileCbc origin, like the SharePoint credentials below and the
                ' certificate password further down.
                txtConfigEngineThubanPass.Text = Secrets.Decrypt(.ConfigurationEngineElvenixPass, SecretOrigin.SecFileCbc, "CaptikaConfig.ConfigurationEngineElvenixPass")
                txtConfigEngineThubanItemClass.Text = .ConfigurationEngineElvenixItemClass
                txtConfigEngineThubanItemName.Text = .ConfigurationEngineElvenixItemName
                txtConfigEngineThubanItemFields.Text = .ConfigurationEngineElvenixItemFields
                txtConfigEngineThubanItemFieldsUpdatePrevious.Text = .ConfigurationEngineElvenixItemFieldsUpdatePrevious

                ' The versioning box is checked whenever an update-previous field list is present.
                If Not .ConfigurationEngineElvenixItemFieldsUpdatePrevious = "" Then
                    chkConfigEngineThubanVersionate.Checked = True
                End If

                '---ConfigurationEngine= thEngineConfigEngine.Sharepoint
                txtConfigEngineSharepointSiteURL.Text = .ConfigurationEngineSharepointSiteURL
                ' Schema names compare case-insensitively, so "network" also selects the
                ' credentials option. An unrecognised schema leaves all three radio buttons as
                ' they were.
                sServer = .ConfigurationEngineSharepointLoginSchema
                If sServer = "Integrated" Then
                    rbConfigEngineSharepointLoginIntegrated.Checked = True
                ElseIf sServer = "LoginForms" Then
                    rbConfigEngineSharepointLoginForms.Checked = True
                ElseIf sServer = "Network" Then
                    rbConfigEngineSharepointLoginCredentials.Checked = True

                End If
                ' The SharePoint user name is stored encrypted too, not only the password.
                txtConfigEngineSharepointLoginUser.Text = Secrets.Decrypt(.ConfigurationEngineSharepointLoginUser, SecretOrigin.SecFileCbc, "CaptikaConfig.ConfigurationEngineSharepointLoginUser")
                txtConfigEngineSharepointLoginPassword.Text = Secrets.Decrypt(.ConfigurationEngineSharepointLoginPassword, SecretOrigin.SecFileCbc, "CaptikaConfig.ConfigurationEngineSharepointLoginPassword")
                ' Under VB string comparison a Nothing server also equals "", so both cases show
                ' "Cloud".
                If .ConfigurationEngineDralanexCloudServer = "" Then
                    cmbConfigEngineCaptikaCloudServerFilter.Text = "Cloud"
                Else
                    cmbConfigEngineCaptikaCloudServerFilter.Text = .ConfigurationEngineDralanexCloudServer
                End If
                txtConfigEngineSharepointLibrary.Text = .ConfigurationEngineSharepointLibrary
                txtConfigEngineSharepointItemName.Text = .ConfigurationEngineSharepointItemName
                rtConfigEngineSharepointCriteria.Text = .ConfigurationEngineSharepointCriteria

                cmbVisualCustomizationWellcomeWorkbench.Text = .VisualCustomizationWellcomeWorkbench
                chkVisualCustomizationAllwaysOnTop.Checked = .VisualCustomizationAllwaysOnTop
                chkVisualCustomizationFullScreen.Checked = .VisualCustomizationFullScreen
                chkVisualCustomizationHideTitle.Checked = .VisualCustomizationHideTitle
                cmbVisualCustomizationTemplateName.Text = .VisualCustomizationTemplate


                chkCloudReportsActivate.Checked = .CloudReportsActivate

                chkWebScanAPiShowCaptureFSAllow.Checked = .WebScanAPiCaptureFSPathAllow
                txtWebScanAPiShowCaptureFS.Text = .WebScanAPiCaptureFSPath
                chkWebScanAPiCaptureUseNTwain.Checked = .WebScanAPiCaptureUseNTwain
                txtWebScanAPiAcceptedOrigins.Text = .APIAcceptedOrigins
                SetClampedNumericValue(nupWebScanAPiPortHttp, .APIPortHttp)
                SetClampedNumericValue(nupWebScanAPiPortHttps, .APIPortHttps)
                txtWebScanAPisCertifName.Text = .APIsCertifName
                ' A value encrypted on another machine fails here with a CryptographicException,
                ' which ends the load through the first catch below.
                txtWebScanAPisCertifPass.Text = Secrets.Decrypt(.APIsCertifPass, SecretOrigin.SecFileCbc, "CaptikaConfig.APIsCertifPass")
                cmbWebScanAPiConnectionStr.Text = .APIDBConnectionStr

                SetClampedNumericValue(nupAPITokenLifetime, .APITokenLifetime)

                ' Si ya existe una clave de firma, se muestra la máscara en
                ' lugar de la clave; el campo es editable para permitir
                ' cambiarla (o borrar la anterior y escribir una nueva).
                If Len(.APITokenSigningKey) > 0 Then
                    txtAPiTokenSigningKey.Text = SIGNING_KEY_MASK
                Else
                    txtAPiTokenSigningKey.Text = ""
                End If
                ' The mask is a readable phrase, so password characters are turned off to keep it
                ' legible.
                txtAPiTokenSigningKey.UseSystemPasswordChar = False

                txtAPITokenValidIssuer.Text = .APITokenValidIssuer
                txtAPITokenValidAudience.Text = .APITokenValidAudience
                chkAPITokenValidateIssuer.Checked = .APITokenValidateIssuer
                chkAPITokenValidateAudience.Checked = .APITokenValidateAudience
                chkAPITokenValidateLifetime.Checked = .APITokenValidateLifetime

                SetClampedNumericValue(nupAPILoginRateLimitPerMinute, .APILoginRateLimitPerMinute)
                SetClampedNumericValue(nupAPIMaxRequestBodyMB, .APIMaxRequestBodyMB)
                SetClampedNumericValue(nupAPISyncMaxWaitSeconds, .APISyncMaxWaitSeconds)

                ' La documentación interactiva tiene tres modos: Off /
                ' Authenticated / Anonymous. Cualquier valor inesperado se
                ' trata como Off (el más seguro: la documentación no se
                ' expone).
                Dim sDocsMode As String = (.APIDocsMode & "").Trim()
                Dim iDocsModeIdx As Integer = cmbAPIDocsMode.FindStringExact(sDocsMode)
                If iDocsModeIdx >= 0 Then
                    cmbAPIDocsMode.SelectedIndex = iDocsModeIdx
                Else
                    ' Get no debe tronarse por un valor inesperado: Off es
                    ' el más seguro (la documentación no se expone).
                    If Len(sDocsMode) > 0 Then
                        ckConfig.TrackLog("CAPTIKA", enmLogType.Warning, "ConfigGet: APIDocsMode='" & sDocsMode & "' no es un valor reconocido (Off / Authenticated / Anonymous). Se muestra Off, que es como lo interpreta la API.")
                    End If
                    ' Index 0 is treated as Off, so the combo's first item has to be Off for this
                    ' fallback to mean what the warning says.
                    cmbAPIDocsMode.SelectedIndex = 0
                End If

                cmbAmazonDefaultSecFile.Text = .AmazonDefaultSecFile
                ' The same raise-the-limit-then-assign order as above applies to each provider
                ' limit and cache value.
                nupAmazonLimit.Maximum = 500000
                SetClampedNumericValue(nupAmazonLimit, .AmazonLimit)
                nupAmazonCache.Maximum = 99999
                SetClampedNumericValue(nupAmazonCache, .AmazonCache)

                cmbOpenAIDefaultSecFile.Text = .OpenAiDefaultSecFile
                nupOpenAILimit.Maximum = 500000
                SetClampedNumericValue(nupOpenAILimit, .OpenAiLimit)
                nupOpenAICache.Maximum = 99999
                SetClampedNumericValue(nupOpenAICache, .OpenAiCache)

            End With

            Return True
        Catch ex As System.Security.Cryptography.CryptographicException
            ckConfig.TrackEx(ex, enmLogType.Err, "")
            errMsg = "ConfigGet: no se pudo descifrar un valor de la configuración. Si este archivo se copió desde otro equipo, las credenciales hay que volver a ingresarlas en esta máquina. Detalle: " & ex.Message
            Return False
        Catch ex As Exception
            ' Any other failure stops the load at that point. Controls filled before it keep their
            ' new values, and the ones after keep their old ones.
            ckConfig.TrackEx(ex, enmLogType.Err, "")
            errMsg = "ConfigGet: " & ex.Message
            Return False
        End Try


    End Function

    ' A NumericUpDown control throws ArgumentOutOfRangeException when
    ' its Value is assigned a value outside [Minimum, Maximum]. Several
    ' tabs load their settings this way, so a value that doesn't fit the
    ' control's current range would make ConfigGet (and, from it, the
    ' whole configuration load at startup) fall into the catch block and
    ' lose track of every setting that came after that control.
    ' Clamp the value (logging whenever it had to) rather than let that
    ' exception escape.
    Private Sub SetClampedNumericValue(ByVal nup As NumericUpDown, ByVal value As Decimal)
        Try
            ' With Minimum 1 and Maximum 20, a value of 0 logs a warning and sets 1, 30 logs and
            ' sets 20, and 7 is assigned as is.
            If value < nup.Minimum Then
                ckConfig.TrackLog("CAPTIKA", enmLogType.Warning, $"ConfigGet: {nup.Name} tenía {value} en la configuración, por debajo " &
                                  $"del mínimo {nup.Minimum}. Se ajusta al mínimo.")
                nup.Value = nup.Minimum
            ElseIf value > nup.Maximum Then
                ckConfig.TrackLog("CAPTIKA", enmLogType.Warning, $"ConfigGet: {nup.Name} tenía {value} en la configuración, por encima " &
                                  $"del máximo {nup.Maximum}. Se ajusta al máximo.")
                nup.Value = nup.Maximum
            Else
                nup.Value = value
            End If
        Catch ex As Exception
            ' Any exception raised while assigning, such as one from a handler attached to the
            ' control, is logged as a warning and swallowed. ConfigGet then carries on with the
            ' next setting, and the control keeps its previous value.
            ckConfig.TrackEx(ex, enmLogType.Warning, "")
        End Try
    End Sub
End Class
