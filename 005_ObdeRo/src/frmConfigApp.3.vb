' Validates the application settings form and copies its controls into the shared oCaptikaConfig
' object, then persists it. ConfigSave first checks the rules of the selected authentication mode
' and saves any named visual template. It then fills the config section by section, protecting
' each secret with Secrets.Protect under a label naming its field. Along the way it also pushes
' some values straight into live objects, such as the desk root path and the OCR library settings.
' Every failure returns False with the reason in errMsg, and Option Compare Text makes all string
' comparisons here case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports MelnoRo.Localizations

Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

    'Máscara de visualización cuando la passphrase de firma JWT ya está guardada: se refleja un
    'marcador en vez del valor (no se expone la clave en UI). La presencia del marcador al
    'guardar significa "no tocar"; campo vacío = borrar; texto nuevo = rotar.


    'ConfigSave
    Public Function ConfigSave(ByRef errMsg As String) As Boolean
        ' There are two handlers below. A CryptographicException means a secret could not be
        ' protected, and any other exception is reported with its message. When the failure comes
        ' before SaveConfig, nothing is persisted, but fields already copied into oCaptikaConfig
        ' keep their new values in memory.
        Try
            'Validate Autenticacion
            Select Case cmbAuthenticationMode.Text
                Case "Internal"
                    ' Internal mode needs at least one listed user whose third column reads True.
                    ' Under Option Compare Text, "true" or "TRUE" also counts. An empty list
                    ' fails.
                    Dim admIncluded As Boolean = False
                    For f = 0 To lvAuthenticateInternalUsersList.Items.Count - 1
                        If lvAuthenticateInternalUsersList.Items(f).SubItems(2).Text = "True" Then
                            admIncluded = True
                            Exit For
                        End If
                    Next
                    If Not admIncluded Then
                        errMsg = ckLocalizations.ThCaptikaConfigAuthenticationInternalNoAdmins
                        Return False
                    End If
                Case "Windows"
                    ' Both group lists must be filled. The test is against the empty string only,
                    ' so a value made only of spaces passes.
                    If txtAuthenticateDomainAdminGroups.Text = "" Then
                        errMsg = ckLocalizations.ThCaptikaConfigAuthenticationWindowsAdminGroup
                        Return False
                    End If
                    If txtAuthenticateDomainUserGroups.Text = "" Then
                        errMsg = ckLocalizations.ThCaptikaConfigAuthenticationWindowsUserGroup
                        Return False
                    End If
                Case "Elvenix"
                    ' This mode needs an endpoint and an admin list. The list is split on the pipe
                    ' character further down.
                    If txtAuthenticateThubanEndPoint.Text = "" Then
                        errMsg = ckLocalizations.ThCaptikaConfigAuthenticationThubanEndPoint
                        Return False
                    End If
                    If txtAuthenticateThubanAdminUsers.Text = "" Then
                        errMsg = ckLocalizations.ThCaptikaConfigAuthenticationThubanAdminList
                        Return False
                    End If
            End Select
            ' A named template is saved before any field is copied. If that save fails, the
            ' message ConfigTemplateSave put in errMsg is returned unchanged.
            If cmbVisualCustomizationTemplateName.Text <> "" Then
                If Not ConfigTemplateSave(cmbVisualCustomizationTemplateName.Text, errMsg) Then Return False
            End If

            With oCaptikaConfig
                .GeneralStartupConfigs = txtGeneralStartupConfigs.Text
                ' The trailing separator lets plain concatenation build child folders. For
                ' example, "D:\Work" becomes "D:\Work\" and the thumbs folder becomes
                ' "D:\Work\Batches". An empty label becomes the separator alone.
                If Microsoft.VisualBasic.Right(lblGeneralRootPath.Text, 1) <> IO.Path.DirectorySeparatorChar Then
                    lblGeneralRootPath.Text = lblGeneralRootPath.Text & IO.Path.DirectorySeparatorChar
                End If
                .GeneralWorkingPath = lblGeneralRootPath.Text
                ' When the root changes, the live desk is repointed at once. Its thumbs folder
                ' becomes the root plus "Batches", and its workset list is reloaded. This happens
                ' before the signing-key check and SaveConfig further down.
                If oMainDesk.RootPath <> .GeneralWorkingPath Then
                    oMainDesk.RootPath = .GeneralWorkingPath
                    oMainDesk.oThThumbs.WorkingPath = .GeneralWorkingPath & "Batches"
                    oMainDesk.WorkSetRefreshList()
                End If

                .GeneralJavaPath = txtGeneralJavaPath.Text
                .GeneralPDFEnginePriorizeList = txtGeneralPDFEnginePriorizeList.Text
                ' An empty combo stores the OCR library's current TesseractPath. A chosen value is
                ' both stored and written back to that shared library setting.
                If cmbOCREngine.Text = "" Then
                    .OCREngine = DraviVo.ThOCRLib.TesseractPath
                Else
                    .OCREngine = cmbOCREngine.Text
                    DraviVo.ThOCRLib.TesseractPath = .OCREngine
                End If
                ' This follows the same pattern as the engine path: empty keeps the library's
                ' current default, and a chosen value is stored and written back.
                If cmbOCRLibrary.Text = "" Then
                    .OCRLibrary = DraviVo.ThOCRLib.TesseractDefaultLibrary
                Else
                    .OCRLibrary = cmbOCRLibrary.Text
                    DraviVo.ThOCRLib.TesseractDefaultLibrary = .OCRLibrary
                End If
                .GeneralBatchName = cmbGeneralBatchName.Text
                .GeneralLog2Elvenix = cmbGeneralLog2Thuban.Text
                .TimeOutPDFExtractImages = nupTimeOutPDFExtractImages.Value
                .TimeOutPDFExtractPages = nupTimeOutPDFExtractPages.Value
                .ServiceHealthMemRestart = nupServiceHealthMemRestart.Value
                .ServiceRestartInterval = nupServiceRestartInterval.Value
                .ServiceWorksetThreads = nupServiceThreads.Value
                .ServiceCPULimit = nupServiceCPULimit.Value
                .bGeneralAppAutoUpgrade = chkGeneralAppAutoUpgrade.Checked
                ' Maps the combo text to the enum. Case Else turns any unmatched text, including
                ' an empty one, into Internal.
                Select Case cmbAuthenticationMode.Text
                    Case "None"
                        .AuthenticationMode = DraviVo.AuthenticationMode.None
                    Case "Windows"
                        .AuthenticationMode = DraviVo.AuthenticationMode.Windows
                    Case "Elvenix"
                        .AuthenticationMode = DraviVo.AuthenticationMode.Elvenix
                    Case "ElvenixCloud"
                        .AuthenticationMode = DraviVo.AuthenticationMode.ElvenixCloud
                    Case Else
                        .AuthenticationMode = DraviVo.AuthenticationMode.Internal
                End Select
                ' The user list is cleared and rebuilt from the list view, so a row deleted in the
                ' form disappears from the config. The first column gives the id, the row Tag the
                ' password, the second column the name, and the third column the admin flag text.
                .AuthenticationDralanexUsers.Clear()
                Dim oUser As DraviVo.ThDralanexUser
                For g = 0 To lvAuthenticateInternalUsersList.Items.Count - 1
                    oUser = New DraviVo.ThDralanexUser
                    oUser.UserID = lvAuthenticateInternalUsersList.Items(g).Text
                    oUser.UserPass = lvAuthenticateInternalUsersList.Items(g).Tag
                    oUser.UserName = lvAuthenticateInternalUsersList.Items(g).SubItems(1).Text
                    oUser.UserTokenAdmin = lvAuthenticateInternalUsersList.Items(g).SubItems(2).Text
                    .AuthenticationDralanexUsers.Add(oUser)
                Next g
                .APIClients.Clear()
                Dim oClient As DraviVo.ThApiClient
                ' Client rows are read by position. The first column is the id, and sub-items 1 to
                ' 5 are description, worksets, expiry, enabled flag and creation time. The secret
                ' comes from the row Tag, not from a column.
                For g = 0 To lvAPIClientsList.Items.Count - 1
                    oClient = New DraviVo.ThApiClient
                    With lvAPIClientsList.Items(g)
                        oClient.ClientId = .Text
                        oClient.ClientSecret = .Tag
                        oClient.Description = .SubItems(1).Text
                        oClient.Worksets = .SubItems(2).Text
                        oClient.ExpiresUtc = .SubItems(3).Text
                        oClient.Enabled = .SubItems(4).Text
                        oClient.CreatedUtc = .SubItems(5).Text
                    End With
                    .APIClients.Add(oClient)
                Next g
                .AuthenticationDomainDefault = txtAuthenticateDomainName.Text
                .AuthenticationDomainAdminGroups = txtAuthenticateDomainAdminGroups.Text
                .AuthenticationDomainUserGroups = txtAuthenticateDomainUserGroups.Text
                .AuthenticationElvenixProxy = txtAuthenticateThubanProxyServer.Text
                .AuthenticationElvenixPreviousURL = txtAuthenticateThubanTruPreviousPage.Text
                .AuthenticationElvenixEndPoint = txtAuthenticateThubanEndPoint.Text
                ' Split always returns at least one element. An empty box gives a list holding one
                ' empty string, and "a|b" gives two entries, "a" and "b".
                Dim authThuAdms As String() = Split(txtAuthenticateThubanAdminUsers.Text, "|")
                .AuthenticationElvenixAdminUsers.Clear()
                For Each AdmThuItem As String In authThuAdms
                    .AuthenticationElvenixAdminUsers.Add(AdmThuItem)
                Next
                .AuthenticationElvenixRememberLogin = chkAuthenticateThubanrRememberLogin.Checked

                ' The radio buttons are tested in this order and the first checked one wins. With
                ' none checked, the engine is None.
                If rbConfigEngineFileSystem.Checked Then
                    .ConfigurationEngine = DraviVo.ConfigurationEngine.FileSystem
                ElseIf rbConfigEngineFTP.Checked Then
                    .ConfigurationEngine = DraviVo.ConfigurationEngine.FTP
                ElseIf rbConfigEngineThuban.Checked Then
                    .ConfigurationEngine = DraviVo.ConfigurationEngine.Elvenix
                ElseIf rbConfigEngineSharepoint.Checked Then
                    .ConfigurationEngine = DraviVo.ConfigurationEngine.SharePoint
                ElseIf rbConfigEngineCaptikaCloud.Checked Then
                    .ConfigurationEngine = DraviVo.ConfigurationEngine.CaptikaCloud
                Else
                    .ConfigurationEngine = DraviVo.ConfigurationEngine.None
                End If
                .ConfigurationFilesToSyncronize.Clear()
                ' Only second-level nodes are read. A checked top-level node adds nothing by
                ' itself, and each checked child adds its Tag text. A child whose Tag is Nothing
                ' throws, which ends in the general handler.
                For Each oNode As TreeNode In tvConfigEngineThubanComponents.Nodes
                    For Each oNode2 As TreeNode In oNode.Nodes
                        If oNode2.Checked Then
                            .ConfigurationFilesToSyncronize.Add(oNode2.Tag.ToString)
                        End If
                    Next
                Next
                .ConfigurationEngineDelPreviousBatches = chkConfigEngineDelPreviousBatch.Checked
                .ConfigurationEngineDelPreviousWorkbenches = chkConfigEngineDelPreviousWorkbenches.Checked
                .ConfigurationEngineDelPreviousTemplates = chkConfigEngineDelPreviousTemplates.Checked
                .ConfigurationEngineFSMasterPath = txtConfigEngineFSMasterPath.Text
                .ConfigurationEngineElvenixProxyURL = txtAuthenticateThubanProxyServer.Text       'Use the same Proxy Than Authenticate
                .ConfigurationEngineElvenixPreviousURL = txtConfigEngineThubanTruPreviousPage.Text
                .ConfigurationEngineElvenixEndPoint = txtConfigEngineThubanEndPoint.Text
                .ConfigurationEngineElvenixUser = txtConfigEngineThubanUser.Text
                ' Each secret uses a label naming its config field and the machine key class. A
                ' CryptographicException from any Protect call jumps to the first handler before
                ' SaveConfig runs.
                .ConfigurationEngineElvenixPass = Functions.Security.Secrets.Protect(txtConfigEngineThubanPass.Text, "CaptikaConfig.ConfigurationEngineElvenixPass", Functions.Security.SecFileKeyClass.Machine)
                .ConfigurationEngineElvenixItemClass = txtConfigEngineThubanItemClass.Text
                .ConfigurationEngineElvenixItemName = txtConfigEngineThubanItemName.Text
                .ConfigurationEngineElvenixItemFields = txtConfigEngineThubanItemFields.Text
                .ConfigurationEngineElvenixItemFieldsUpdatePrevious = txtConfigEngineThubanItemFieldsUpdatePrevious.Text
                .ConfigurationEngineSharepointSiteURL = txtConfigEngineSharepointSiteURL.Text
                ' The login schema is stored as a plain string. When neither of the first two
                ' radios is checked, it becomes "Network".
                If rbConfigEngineSharepointLoginIntegrated.Checked Then
                    .ConfigurationEngineSharepointLoginSchema = "Integrated"
                ElseIf rbConfigEngineSharepointLoginForms.Checked Then
                    .ConfigurationEngineSharepointLoginSchema = "LoginForms"
                Else
                    .ConfigurationEngineSharepointLoginSchema = "Network"
                End If
                .ConfigurationEngineSharepointLoginUser = Functions.Security.Secrets.Protect(txtConfigEngineSharepointLoginUser.Text, "CaptikaConfig.ConfigurationEngineSharepointLoginUser", Functions.Security.SecFileKeyClass.Machine)
                .ConfigurationEngineSharepointLoginPassword = Functions.Security.Secrets.Protect(txtConfigEngineSharepointLoginPassword.Text, "CaptikaConfig.ConfigurationEngineSharepointLoginPassword", Functions.Security.SecFileKeyClass.Machine)
                .ConfigurationEngineSharepointLibrary = txtConfigEngineSharepointLibrary.Text
                .ConfigurationEngineSharepointItemName = txtConfigEngineSharepointItemName.Text
                .ConfigurationEngineSharepointCriteria = rtConfigEngineSharepointCriteria.Text
                .ConfigurationEngineDralanexCloudServer = cmbConfigEngineCaptikaCloudServerFilter.Text
                .VisualCustomizationWellcomeWorkbench = cmbVisualCustomizationWellcomeWorkbench.Text
                .VisualCustomizationAllwaysOnTop = chkVisualCustomizationAllwaysOnTop.Checked
                .VisualCustomizationFullScreen = chkVisualCustomizationFullScreen.Checked
                .VisualCustomizationHideTitle = chkVisualCustomizationHideTitle.Checked
                .VisualCustomizationTemplate = cmbVisualCustomizationTemplateName.Text
                If .VisualCustomizationTemplate <> "" Then
                    If Not ConfigTemplateSave(.VisualCustomizationTemplate, errMsg) Then Return False
                End If
                .CloudReportsActivate = chkCloudReportsActivate.Checked
                .WebScanAPiCaptureFSPathAllow = chkWebScanAPiShowCaptureFSAllow.Checked
                .WebScanAPiCaptureFSPath = txtWebScanAPiShowCaptureFS.Text
                .WebScanAPiCaptureUseNTwain = chkWebScanAPiCaptureUseNTwain.Checked
                .APIAcceptedOrigins = txtWebScanAPiAcceptedOrigins.Text
                ' CType from the control's Decimal value rounds to the nearest integer, with ties
                ' going to even; for example, 80.5 becomes 80. A value outside the Int32 range
                ' throws OverflowException.
                .APIPortHttp = CType(nupWebScanAPiPortHttp.Value, Int32)
                .APIPortHttps = CType(nupWebScanAPiPortHttps.Value, Int32)
                .APIsCertifName = txtWebScanAPisCertifName.Text
                .APIsCertifPass = Functions.Security.Secrets.Protect(txtWebScanAPisCertifPass.Text, "CaptikaConfig.APIsCertifPass", Functions.Security.SecFileKeyClass.Machine)
                .APIDBConnectionStr = cmbWebScanAPiConnectionStr.Text
                '
                'Passphrase de firma de tokens JWT (sección API): se valida con
                'ValidatePassphrase y se guarda protegida con etiqueta dedicada.
                'Solo se toca cuando el campo cambió.
                '
                Dim apiSigningKeyText As String = txtAPiTokenSigningKey.Text.Trim
                ' The trimmed text leads to four outcomes. Equal to SIGNING_KEY_MASK keeps the
                ' stored key as it was. Empty clears the key. Text that is already protected is
                ' copied as is. Anything else is validated as a new passphrase. Because of the
                ' trim, leading or trailing spaces never become part of a passphrase.
                If apiSigningKeyText <> SIGNING_KEY_MASK Then
                    If apiSigningKeyText.Length = 0 Then
                        'Vaciar el campo = borrar la passphrase: la clave pasa a derivarse del
                        'KEK de esta máquina. Los tokens vigentes quedan inválidos.
                        If Len(.APITokenSigningKey) > 0 Then
                            ' The warning is logged only when a key was set before, so clearing an
                            ' already empty key logs nothing.
                            Functions.ckConfig.TrackLog("CAPTIKA", Functions.enmLogType.Warning,
                                                        "ConfigSave: se borró la passphrase de firma JWT; la clave pasa a derivarse del KEK de esta máquina. Los tokens vigentes quedan inválidos.")
                        End If
                        .APITokenSigningKey = String.Empty
                    ElseIf Functions.Security.Secrets.IsProtected(apiSigningKeyText) Then
                        'Valor sin cambios (un secreto protegido round-tripea): no tocar.
                        .APITokenSigningKey = apiSigningKeyText
                    Else
                        ' ValidatePassphrase returns Nothing for acceptable text and a message
                        ' otherwise. That message goes straight back to the caller and no key is
                        ' stored.
                        Dim apiSigningKeyError As String = Functions.Security.JwtSigningKeyResolver.ValidatePassphrase(apiSigningKeyText)
                        If Not IsNothing(apiSigningKeyError) Then
                            errMsg = apiSigningKeyError
                            Return False
                        End If
                        ' Only a new passphrase is protected and logged here. A
                        ' CryptographicException from Protect is turned into the key-subsystem
                        ' message by the first handler.
                        .APITokenSigningKey = Functions.Security.Secrets.Protect(apiSigningKeyText, "CaptikaConfig.APITokenSigningKey", Functions.Security.SecFileKeyClass.Machine)
                        Functions.ckConfig.TrackLog("CAPTIKA", Functions.enmLogType.Warning,
                                                    "ConfigSave: se definió una passphrase de firma JWT nueva. Los tokens vigentes quedan inválidos y los clientes de API tienen que autenticarse de nuevo.")
                    End If
                End If
                ' The lifetime and the three rate and size limits below use the same
                ' Decimal-to-Int32 rounding as the port numbers.
                .APITokenLifetime = CType(nupAPITokenLifetime.Value, Int32)
                .APITokenValidIssuer = txtAPITokenValidIssuer.Text
                .APITokenValidAudience = txtAPITokenValidAudience.Text
                .APITokenValidateIssuer = chkAPITokenValidateIssuer.Checked
                .APITokenValidateAudience = chkAPITokenValidateAudience.Checked
                .APITokenValidateLifetime = chkAPITokenValidateLifetime.Checked
                .APILoginRateLimitPerMinute = CType(nupAPILoginRateLimitPerMinute.Value, Int32)
                .APIMaxRequestBodyMB = CType(nupAPIMaxRequestBodyMB.Value, Int32)
                .APISyncMaxWaitSeconds = CType(nupAPISyncMaxWaitSeconds.Value, Int32)
                ' With no item selected, the docs mode defaults to "Off". Otherwise the selected
                ' item is cast to String, so the combo's items must be strings or the cast throws.
                If cmbAPIDocsMode.SelectedItem Is Nothing Then
                    .APIDocsMode = "Off"
                Else
                    .APIDocsMode = CType(cmbAPIDocsMode.SelectedItem, String)
                End If
                ' Option Compare Text makes this test match "anonymous" in any letter case.
                If .APIDocsMode = "Anonymous" Then
                    Functions.ckConfig.TrackLog("CAPTIKA", Functions.enmLogType.Warning,
                                                "ConfigSave: APIDocsMode=Anonymous. La documentacion de la API queda publica en este nodo. Es para laboratorio, no para produccion.")
                End If
                .AmazonDefaultSecFile = cmbAmazonDefaultSecFile.Text
                ' CInt rounds the Decimal value the same way, with ties to even.
                .AmazonLimit = CInt(nupAmazonLimit.Value)
                .AmazonCache = CInt(nupAmazonCache.Value)
                .OpenAiDefaultSecFile = cmbOpenAIDefaultSecFile.Text
                .OpenAiLimit = CInt(nupOpenAILimit.Value)
                .OpenAiCache = CInt(nupOpenAICache.Value)

                ' SaveConfig is reached only after every field and secret has been set. Any
                ' earlier return or exception leaves it uncalled.
                .SaveConfig("")
                'Escribir la RootPath solo si cambio
                If Functions.ckConfig.RootPathGet <> .GeneralWorkingPath Then
                    ' The check compares against the value ckConfig currently reports, so saving
                    ' an unchanged root does not write it again.
                    Functions.ckConfig.RootPathSet(.GeneralWorkingPath, "")
                End If
            End With

            ' True comes back only when SaveConfig and the root-path step both finish without
            ' throwing.
            Return True
        Catch ex As System.Security.Cryptography.CryptographicException
            'No se pudo proteger un secreto: la configuración no se guarda.
            Functions.ckConfig.TrackEx(ex, Functions.enmLogType.Err, "", "ConfigSave", "C:\LocalSourceCodes\CaptikaNet10\ObdeRoNET\Forms\frmConfigApp.vb")
            ' errMsg gets a fixed explanation plus the exception message, and TrackEx records the
            ' full exception as an error.
            errMsg = "ConfigSave: no se pudo proteger un secreto. El subsistema de claves de Captika no está operativo en esta máquina. La configuración NO se guardó. Detalle: " & ex.Message
            Return False
        Catch ex As Exception
            ' Any other exception, such as a tree node with no Tag or a failed numeric conversion,
            ' is logged and returned prefixed with "ConfigSave: ".
            Functions.ckConfig.TrackEx(ex, Functions.enmLogType.Err, "", "ConfigSave", "C:\LocalSourceCodes\CaptikaNet10\ObdeRoNET\Forms\frmConfigApp.vb")
            errMsg = "ConfigSave: " & ex.Message
            Return False
        End Try
    End Function

End Class
