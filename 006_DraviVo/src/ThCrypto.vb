' Manages the program's license: it builds purchase codes and node-bound license strings, writes
' them to the key files, reads them back and checks them against the running machine. All layers
' use the one Encrypt/Decrypt pair, which is AES in ECB mode keyed by an MD5 digest of a
' passphrase. Equal input and passphrase give equal Base64 output, so validation works by
' re-encrypting and comparing text. A purchase code is three encrypted fields joined with "{10]N?"
' and wrapped under ReportChannelPass; IaiaBuildLicense unwraps it and packs it with custom, node,
' restriction and expiration fields joined with "{11]Sep". IaiaGenerateKey registers the code
' through a remote stored procedure before writing, IaiaCheck runs IaiaAuto and then IaiaCL on
' sKeyFile, and IaiaGet and GetPurchaseCodeForReport pull the stored purchase code back out.
' Option Compare Text makes string =, <>, > and Select Case comparisons text-based and
' case-insensitive.
Option Compare Text

Imports System.DirectoryServices
Imports System.Management
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports MelnoRo.Localizations
Imports DraviVo.ThImgOps.ThGdip
Imports CaptikaOCR

Public Class ThCrypto
    ''' <summary>
    ''' Shared initializers run once, when the class is first used, so the path reflects the
    ''' configuration folder at that moment; IaiaGet, IaiaAuto, IaiaCheck and IaiaFlushLToFilesys
    ''' all read or write this file.
    ''' </summary>
    Public Shared sKeyFile As String =
        IO.Path.Combine(Functions.ckConfig.DralanexPathConfigGet, "Captika.key")

    ''' <summary>
    ''' Written only by IaiaFlushLToFilesysCommunity for COMMUNITY and FREE activations; nothing in
    ''' this class reads it back, and IaiaCheck looks only at sKeyFile.
    ''' </summary>
    Public Shared sKeyFileActivationPending As String =
        IO.Path.Combine(Functions.ckConfig.DralanexPathConfigGet, "Captika.akey")

    ' Semilla estática para cifrar el código de compra dentro del archivo de llave.
    ' No es la llave de ese valor, sino cómo se almacena esa llave.
    Private Const PurchaseCodeStoragePass As String = "E°=71"

    ' Semilla estática para cifrar el código de compra que se envia por email, desde el reporte.
    Private Const ReportChannelPass As String = "¨´2"

    ''' <summary>
    ''' Returns field 0 of the license still encrypted under PurchaseCodeStoragePass, after checking
    ''' that it decrypts to non-empty text. Returns "" when that field cannot be read, and Nothing
    ''' when there is no key file or its text is empty; GetPurchaseCodeForReport treats both alike
    ''' through IsNullOrEmpty.
    ''' </summary>
    Public Shared Function IaiaGet() As String
        Dim sKeyCycleText1 As String = ""

        If System.IO.File.Exists(ThCrypto.sKeyFile) Then
            sKeyCycleText1 = System.IO.File.ReadAllText(ThCrypto.sKeyFile)

            ' A key under the root SecFiles\Key folder, when present, replaces the text just read,
            ' but only once sKeyFile itself exists.
            If System.IO.File.Exists(Functions.ckConfig.RootPathGet() & "\SecFiles\Key\Captika.key") Then
                sKeyCycleText1 = System.IO.File.ReadAllText(Functions.ckConfig.RootPathGet() & "\SecFiles\Key\Captika.key")

            End If

            If sKeyCycleText1 <> "" Then
                Dim arrStrDecrypted As String()
                ' Field 0 is the inner purchase code as IaiaBuildLicense stored it; the separator
                ' is matched without case under CompareMethod.Text.
                arrStrDecrypted = Split(Decrypt(sKeyCycleText1, ""), "{11]Sep", , CompareMethod.Text)

                Dim PurchaseCode = Decrypt(arrStrDecrypted(0), ThCrypto.PurchaseCodeStoragePass)

                ' Decrypt yields Nothing on failure and Nothing = "" is True in VB, so a field
                ' that cannot be decrypted ends here.
                If PurchaseCode = "" Then
                    Return "" 'Invalid file
                End If

                Return arrStrDecrypted(0)
            End If
        End If
    End Function

    'Octubre_2024
    'Cada vez que se prenda Captika, verifica si hay un archivo AutoCaptika.key y, de existir, cambia la llave por
    'lo que diga el archivo llave y luego lo borra.
    'Si el archivo tiene la misma llave actual, simplemente lo borra.
    Public Shared Function IaiaAuto(ByRef errMsg As String) As Boolean
        ' Installs a purchase code dropped in AutoCaptika.key. The file holds a code in the
        ' report-channel form that IaiaCPC accepts, and it is handed to IaiaGenerateKey with
        ' placeholder client data. The file is deleted only after that succeeds, so a failed
        ' activation is tried again on the next call. Any exception is logged and the function
        ' returns its default False.
        Try
            Dim AutoCaptikaKey = Functions.ckConfig.DralanexPathConfigGet() & "\AutoCaptika.key"


            ' No pending file is the normal case and counts as success.
            If Not IO.File.Exists(AutoCaptikaKey) Then
                Return True
            End If

            Dim NewKey As String = IO.File.ReadAllText(AutoCaptikaKey)
            Dim CurrentEncKey = ""

            If System.IO.File.Exists(ThCrypto.sKeyFile) Then
                CurrentEncKey = System.IO.File.ReadAllText(ThCrypto.sKeyFile)
            End If

            ' Rebuilds the report-channel code of the installed license: unwrap the file, take
            ' field 0, strip the storage layer and wrap it under ReportChannelPass. Because
            ' encryption is deterministic, this equals the file content exactly when the same
            ' purchase code is already installed, and the function then returns before the delete
            ' below.
            If Encrypt(Decrypt(Split(Decrypt(CurrentEncKey, ""), "{11]Sep", , CompareMethod.Text)(0), ThCrypto.PurchaseCodeStoragePass), ThCrypto.ReportChannelPass) = NewKey Then
                Return True
            End If

            Dim decrypted = Decrypt(NewKey, ThCrypto.ReportChannelPass)
            ' Fewer than three parts makes arr(1) or arr(2) throw, which the catch turns into
            ' False.
            Dim arr() = Split(decrypted, "{10]N?", , CompareMethod.Text)
            Dim encrypted = Encrypt(decrypted, ThCrypto.PurchaseCodeStoragePass)

            Dim sCN = Decrypt(arr(0), "P#´21")
            Dim sLT = Decrypt(arr(1), "G+Ñ4N")
            Dim sDt = Decrypt(arr(2), "C1r1l")

            Dim MailBody = ""

            ' NewKey goes in as the purchase code, so IaiaGenerateKey validates it with IaiaCPC
            ' instead of generating one. MailBody is a ByVal parameter there, so the local stays
            ' empty, while errMsg receives any failure text.
            If Not IaiaGenerateKey("Auto", sCN, "Auto", "Auto", "Auto", "Auto", NewKey, MailBody, False, errMsg) Then
                Return False
            End If

            If System.IO.File.Exists(AutoCaptikaKey) Then
                System.IO.File.Delete(AutoCaptikaKey)
            End If

            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function

    'octubre_2023_ audits
    Public Shared Function IaiaCheck(ByRef sCustom As String, ByRef sRestriction As String, Optional ByRef errMsg As String = "", Optional mainForm As Object = Nothing) As Boolean
        'Ejecuta cualquier cambio de llave automático (archivo AutoCaptika.key).
        IaiaAuto(errMsg)

        ' IaiaAuto runs first so that a freshly installed key is the one checked; a missing key
        ' file returns False without setting errMsg.
        If Not System.IO.File.Exists(ThCrypto.sKeyFile) Then
            Return False
        End If


        ' IaiaCL fills sCustom and sRestriction from the license fields.
        If Not IaiaCL(System.IO.File.ReadAllText(ThCrypto.sKeyFile), sCustom, sRestriction, errMsg) Then Return False
        Return True


    End Function

    'agosto_2021 sec
    Public Shared Function IaiaGenerateKey(sClientCountry As String, sClientName As String,
                                    sClientContact As String, sClientPhone As String,
                                    sClientEmail As String,
                                    sClientAddress As String, sPC As String, MailBody As String,
                                    ByRef OnLineActivation As Boolean, ByRef ErrMsg As String) As Boolean
        'Los datos del cliente son únicamente para no tener que contestar emails de peticionarios con esta información: Quién pide,
        'por qué, etc. El proceso de activación debe ser lo más sencillo y transparente para el cliente posible.

        Dim NewSeat = ""
        Try
            Dim f As ckAddressBook
            ' Uses the current user credential's address book when one exists; otherwise a new one
            ' is loaded through GetConfig with an empty argument.
            If ThImgOps.ThGdip.oUserCredential IsNot Nothing Then
                f = ThImgOps.ThGdip.oUserCredential.oAddressBook
            Else
                f = New ckAddressBook
                f.GetConfig("")
            End If
            Dim ElvenixProxy As String
            Dim ElvenixPreviousURL As String
            Dim ElvenixEndPointOriq As String
            Dim ElvenixEndPoint As String
            Dim ElvenixUserName As String
            Dim ElvenixUserPass As String
            ' Connection settings are stored encoded and are decoded through the address book's
            ' DecodeConfig.
            ElvenixProxy = f.DecodeConfig(f.oElvenixLegacy.ElvenixProxy)
            ElvenixPreviousURL = f.DecodeConfig(f.oElvenixLegacy.ElvenixPreviousURL)
            ElvenixEndPointOriq = f.DecodeConfig(f.oElvenixLegacy.ElvenixEndPoint)
            ElvenixEndPoint = f.DecodeConfig(f.oElvenixLegacy.ElvenixEndPoint)
            ElvenixUserName = f.DecodeConfig(f.oElvenixLegacy.ElvenixUserName)
            ElvenixUserPass = f.DecodeConfig(f.oElvenixLegacy.ElvenixUserPass)


            ' The hardware-derived node ID is both sent to the server and embedded in the license,
            ' which ties the license to this machine.
            Dim LNodeId = IaiaGetUniquePCID()

            Dim LType = ""

            ' An empty purchase code means a FREE license: IaiaGPC generates a new code from the
            ' client name and the current time.
            If sPC = "" Then
                LType = "FREE"


                sPC = IaiaGPC(sClientName, LType)
            Else
                'Controlar sPC
                'Retorna falso y error si no es válida
                If Not ThCrypto.IaiaCPC(sPC, LType) Then
                    ErrMsg = MelnoRo.Localizations.ckLocalizations.LInvalidReceipt
                    Return (False)

                End If


            End If


            ' MailBody is ByVal, so this text is used only for the clipboard copy at the end.
            MailBody = MailBody & "PurchaseCode=" & sPC


            ' Built before the server call, but written to disk only when the server answers OK.
            Dim LLicence = IaiaBuildLicense(sPC, LNodeId)

            Dim EndPoint(1) As String


            EndPoint(0) = ElvenixEndPoint
            EndPoint(1) = ElvenixEndPointOriq
            ' Ten named parameters for the stored procedure, all typed as strings: client data,
            ' purchase code, node ID, program version and license type.
            Dim colElvenixParms As New List(Of DraviVo.ThFieldValueDefinition)
            Dim ElvenixParmCountry = New ThFieldValueDefinition("@CK_CLIENT_COUNTRY", sClientCountry, "string")
            Dim ElvenixParmName = New ThFieldValueDefinition("@CK_CLIENT_NAME", sClientName, "string")
            Dim ElvenixParmContact = New ThFieldValueDefinition("@CK_CLIENT_CONTACT", sClientContact, "string")
            Dim ElvenixParmPhone = New ThFieldValueDefinition("@CK_CLIENT_PHONE", sClientPhone, "string")
            Dim ElvenixParmEmail = New ThFieldValueDefinition("@CK_CLIENT_EMAIL", sClientEmail, "string")
            Dim ElvenixParmAddress = New ThFieldValueDefinition("@CK_CLIENT_ADDRESS", sClientAddress, "string")
            Dim ElvenixParmPurchaseCode = New ThFieldValueDefinition("@CK_PURCHASE_CODE", sPC, "string")
            Dim ElvenixParmNodeId = New ThFieldValueDefinition("@CK_LICENSE_NODE", LNodeId, "string")
            Dim ElvenixParmVersion = New ThFieldValueDefinition("@CK_LICENSE_VERSION", Functions.ckConfig.DralanexGetVersion(), "string")
            Dim ElvenixParmType = New ThFieldValueDefinition("@CK_LICENSE_TYPE", LType, "string")
            colElvenixParms.Add(ElvenixParmCountry)
            colElvenixParms.Add(ElvenixParmName)
            colElvenixParms.Add(ElvenixParmContact)
            colElvenixParms.Add(ElvenixParmPhone)
            colElvenixParms.Add(ElvenixParmEmail)
            colElvenixParms.Add(ElvenixParmAddress)
            colElvenixParms.Add(ElvenixParmPurchaseCode)
            colElvenixParms.Add(ElvenixParmNodeId)
            colElvenixParms.Add(ElvenixParmVersion)
            colElvenixParms.Add(ElvenixParmType)

            ' Endpoints are tried in order. A call that fails at the transport level falls through
            ' to the next entry, while any call that succeeds returns from inside the Select, so
            ' the loop only ends normally when every call failed.
            For Each CurrentEndPoint In EndPoint
                Dim ElvenixResponse As XmlDocument


                If ThImgOps.ThGdip.ThubanHttpWebExecuteSP(ElvenixProxy, "",
                                                          CurrentEndPoint, ElvenixUserName, ElvenixUserPass,
                                                          "ELVENIX_SP_CAPTIKA_ADDSEAT_14x", colElvenixParms,
                                                          ElvenixResponse, 3, ErrMsg) Then



                    Dim colElvenixSpResult As New List(Of ThFieldValue)

                    Dim sRESULT As String
                    Dim sACTIVATIONCODE As String
                    Dim thubChild
                    With ElvenixResponse

                        ' Only XmlElement children of the document are examined, which means the
                        ' root element. Each of its "result" children adds one key/value pair,
                        ' with element names matched without case.
                        For Each thubChild In .ChildNodes
                            If UCase(thubChild.GetType.ToString) = UCase("System.XML.XmlElement") Then


                                For Each thubParam In thubChild.childnodes
                                    'Interpreta resultado del SP de inserción en Telmeren
                                    If UCase(thubParam.localname) = UCase("result") Then
                                        Dim CurrentSPResult = New ThFieldValue
                                        For Each SpParam In thubParam.childnodes
                                            If UCase(SpParam.localname) = UCase("key") Then
                                                CurrentSPResult.FieldName = SpParam.innertext
                                            End If
                                            If UCase(SpParam.localname) = UCase("value") Then
                                                CurrentSPResult.FieldValue = SpParam.innertext
                                            End If
                                        Next

                                        colElvenixSpResult.Add(CurrentSPResult)
                                    End If
                                Next
                            End If
                        Next

                    End With

                    ' If a key repeats, the last value wins; if RESULT is absent, sRESULT stays
                    ' Nothing and the Case Else branch reports it.
                    For Each CurrentItem In colElvenixSpResult
                        If CurrentItem.FieldName = "RESULT" Then
                            sRESULT = CurrentItem.FieldValue
                        End If
                        If CurrentItem.FieldName = "ACTIVATIONCODE" Then
                            sACTIVATIONCODE = CurrentItem.FieldValue
                        End If
                    Next


                    'Aquí está el resultado de la consulta contra Telmeren
                    Select Case sRESULT
                        ' Option Compare Text makes these Case matches case-insensitive.
                        Case "OK"
                            ' COMMUNITY and FREE licenses go to the pending-activation file,
                            ' protected with the server's activation code; every other type
                            ' replaces sKeyFile directly.
                            If LType = "COMMUNITY" OrElse LType = "FREE" Then
                                IaiaFlushLToFilesysCommunity(LLicence, sACTIVATIONCODE)
                            Else
                                IaiaFlushLToFilesys(LLicence)
                            End If


                            OnLineActivation = True
                            Return True
                        ' On ERROR the server puts its message in the ACTIVATIONCODE field.
                        Case "ERROR"
                            ErrMsg = sACTIVATIONCODE
                            Functions.ckConfig.TrackLog("GenerateKey", MelnoRo.Functions.TrackTypes.ErrorLog, ErrMsg)
                            Return False
                        Case Else
                            ErrMsg = String.Format("Unexpected result from Telmeren Cloud: {0}/{1}", sRESULT, sACTIVATIONCODE)
                            Functions.ckConfig.TrackLog("GenerateKey", MelnoRo.Functions.TrackTypes.ErrorLog, ErrMsg)
                            Return False
                    End Select

                End If
            Next

            ' Reached only when no endpoint gave a usable answer: the purchase-code text is copied
            ' so it can be sent by other means, and the function returns False.
            System.Windows.Forms.Clipboard.SetText(MailBody)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns an Object that is always Nothing; failures are
    ''' only logged.
    ''' </summary>
    Public Shared Function IaiaFlushLToFilesys(ByVal sKeyValue As String)
        Try
            If System.IO.File.Exists(ThCrypto.sKeyFile) Then
                ' An identical key is left untouched, so re-activating with the same license
                ' creates no backup.
                If System.IO.File.ReadAllText(ThCrypto.sKeyFile) <> sKeyValue Then


                    ' Backups: viejas llaves con la fecha en el nombre:
                    FileIO.FileSystem.RenameFile(ThCrypto.sKeyFile, "CaptikaKey-" & Format(Now, "yyyy-MM-dd hh.mm.ss") & ".old")


                    ' The old file is renamed first, so this write creates a new file. If the
                    ' rename throws, the catch skips the write and sKeyFile keeps the old key.
                    System.IO.File.WriteAllText(ThCrypto.sKeyFile, sKeyValue)
                End If
            Else

                System.IO.File.WriteAllText(ThCrypto.sKeyFile, sKeyValue)

            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hands the license to SecretProtector with the CurrentUser scope and the server's activation
    ''' code, and writes the result to sKeyFileActivationPending rather than sKeyFile.
    ''' </summary>
    Private Shared Sub IaiaFlushLToFilesysCommunity(LicenseKey As String, ActivationCode As String)
        Try
            Dim secProtector = New Functions.Security.SecretProtector(
                System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Dim protectedKey = secProtector.Protect(LicenseKey, ActivationCode)
            System.IO.File.WriteAllText(sKeyFileActivationPending, protectedKey)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Sub

    'cynotecabril 2023 audited. Return values used. Sub -> Function
    Public Shared Function IaiaCPC(ByVal sPC As String, ByRef sDt As String) As Boolean
        ' Accepts a code only if the outer report-channel layer and each of the three inner fields
        ' decrypt to non-empty text. sDt receives the decrypted second field, which is the license
        ' type that IaiaGPC stored. A code with fewer than three parts throws inside the Try and
        ' returns False.
        Try
            Dim decrypted = ThCrypto.Decrypt(sPC, ThCrypto.ReportChannelPass)
            If decrypted = "" Then Return False

            Dim arr() = Split(decrypted, "{10]N?", , CompareMethod.Text)
            If Decrypt(arr(0), "P#´21") = "" Then Return False 'No se pudo desencriptar, entonces no es nuestra llave
            If Decrypt(arr(1), "G+Ñ4N") = "" Then Return False
            sDt = Decrypt(arr(1), "G+Ñ4N")
            If Decrypt(arr(2), "C1r1l") = "" Then Return False
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function


    Public Shared Function IaiaGPC(ByVal sCN As String, ByVal sLT As String) As String


        ' Assigning Now to a String formats the date and time with the current culture, so the
        ' stored generation time depends on the machine's regional settings.
        Dim sDat As String = Now 'Fecha de generación del PC

        ' Each field has its own passphrase, and the joined text is wrapped under
        ' ReportChannelPass. IaiaCPC and IaiaBuildLicense undo exactly this layout, so the
        ' passphrases and separator here must stay in step with theirs.
        Return Encrypt(Encrypt(sCN, "P#´21") & "{10]N?" & Encrypt(sLT, "G+Ñ4N") & "{10]N?" & Encrypt(sDat, "C1r1l"), ThCrypto.ReportChannelPass)
    End Function


    ''' <summary>
    ''' Converts a report-channel purchase code into the license string. The outer layer is removed,
    ''' and the inner joined text is stored again under PurchaseCodeStoragePass as field 0. Name,
    ''' type and generation time move from their purchase-code passphrases to the ones IaiaCL reads,
    ''' as fields 1, 3 and 4, and the encrypted node ID becomes field 2.
    ''' </summary>
    Private Shared Function IaiaBuildLicense(sPC As String, sNodeId As String) As String
        sPC = Decrypt(sPC, ThCrypto.ReportChannelPass)
        Dim arrPC() = Split(sPC, "{10]N?", , CompareMethod.Text)
        sPC = Encrypt(sPC, ThCrypto.PurchaseCodeStoragePass)
        Dim sLicense As String
        Dim sCustom As String = Encrypt(Decrypt(arrPC(0), "P#´21"), "GR/7%") 'custom
        Dim sRestriction As String = Encrypt(Decrypt(arrPC(1), "G+Ñ4N"), "DR*3+") 'restriction
        Dim sExpiration As String = Encrypt(Decrypt(arrPC(2), "C1r1l"), "DR*3+") 'Expiration

        sNodeId = Encrypt(sNodeId, "HM'2?") 'node ID
        sLicense = Encrypt(sPC & "{11]Sep" & sCustom & "{11]Sep" & sNodeId & "{11]Sep" & sRestriction & "{11]Sep" & sExpiration, "I;a)i!A") 'final License
        Return sLicense
    End Function

    'cynotecabril 2022 audited
    Public Shared Function IaiaCL(L As String, ByRef Custom As String, ByRef Restriction As String,
               ByRef ErrMsg As String) As Boolean
        'Devuelve True si la llave es válida para el nodo y los valores Custom y Restriction.
        Try
        ' An empty license text reports the overdue message.
        If L = "" Then
            'No hay licencia
            ErrMsg = MelnoRo.Localizations.ckLocalizations.LOverdue
            Return False
        End If

            ' The field layout follows IaiaBuildLicense: 0 purchase code, 1 custom, 2 node ID, 3
            ' restriction, 4 expiration.
            Dim arrDll = Split(Decrypt(L, ""), "{11]Sep", , CompareMethod.Text)
            If Decrypt(arrDll(0), ThCrypto.PurchaseCodeStoragePass) = "" Then
                ErrMsg = MelnoRo.Localizations.ckLocalizations.LInvalid
                Return (False)
            End If
        ' Custom and Restriction are written to the caller's variables even when a later check
        ' fails.
        Custom = Decrypt(arrDll(1), "GR/7%")
        If Custom = "" Then
            'Estructura de llave inválida
            ErrMsg = MelnoRo.Localizations.ckLocalizations.LInvalid
            Return False
        End If
            Restriction = Decrypt(arrDll(3), "DR*3+")
            'Keys activados por fecha agregarán el sufijo "{11]Sep" + "DATE {yyyy-mm-dd}"
            If arrDll.Length > 4 Then
                'Posiblemente tenga fecha
                Dim sExpirationInformation As String = Decrypt(arrDll(4), "DR*3+")

                ' Only values starting with "DATE " carry an expiry; any other value falls through
                ' to the node check.
                If sExpirationInformation.StartsWith("DATE ") Then
                    Dim sExpDate As String = sExpirationInformation.Substring(5)

                    ' When sExpDate uses yyyy-MM-dd, both sides are text of equal length, so the
                    ' string comparison orders them by date and the expiry day itself still
                    ' passes. An unexpired DATE entry returns True here, before the node
                    ' comparison below.
                    If Format(Now, "yyyy-MM-dd") > sExpDate Then
                        ErrMsg = "License expired on " & sExpDate
                        Return False
                    Else
                        Return True
                    End If

                End If
            End If

        'Control de PC: nodo en el que está corriendo el programa.
        If Encrypt(ThCrypto.IaiaGetUniquePCID(), "HM'2?") <> arrDll(2) Then
            'Nodo inválido: usa un Nodo ID diferente al original
            ErrMsg = MelnoRo.Localizations.ckLocalizations.LOtherNode
            Return False
        End If
        ' Node matching works because Encrypt is deterministic: the same hardware IDs under the
        ' same passphrase reproduce field 2 exactly.
        Return True
        Catch ex As Exception
            ' The catch fills ErrMsg and logs but has no Return, so the function yields its
            ' default False; a license missing fields 1 to 3 lands here as an index error.
            ErrMsg = MelnoRo.Localizations.ckLocalizations.LSeatCheckFailed + vbCrLf & ex.Message
            ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "CkCrypto.Check", MelnoRo.Functions.TrackTypes.ErrorLog, 1, ErrMsg)
        End Try
    End Function

    ''' <summary>
    ''' Joins the ProcessorId of each WMI Win32_Processor instance with ", ". For two processors A
    ''' and B, the loop builds ", A, B" and Substring(2) leaves "A, B". With no instances, or on any
    ''' exception, the host name is used instead.
    ''' </summary>
    Public Shared Function IaiaGetCPUsID() As String
        Try
            'System.Management
            Dim mos As ManagementObjectSearcher = New ManagementObjectSearcher("select * from Win32_Processor")
            Dim moc As ManagementObjectCollection = mos.Get()
            Dim ret As String = ""
            For Each mb As ManagementBaseObject In moc
                ret = ret & ", " & mb("ProcessorId")
            Next
            If ret.Length > 0 Then
                ret = ret.Substring(2)
            Else
                ret = Dns.GetHostName
            End If
            Return ret
        Catch ex As Exception
            Return Dns.GetHostName
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as IaiaGetCPUsID, but it uses late-bound COM access to WMI and reads the
    ''' SerialNumber of each Win32_BaseBoard instance.
    ''' </summary>
    Public Shared Function IaiaGetSystemSerialNumber() As String
        Try
            Dim objService
            Dim objItem
            Dim objItems
            objService = GetObject("WinMgmts:")
            Dim ret As String = ""
            objItems = objService.InstancesOf("Win32_BaseBoard")


            For Each objItem In objItems
                ret &= ", " & objItem.SerialNumber
            Next
            If ret.Length > 0 Then
                ret = ret.Substring(2)
            Else
                ret = Dns.GetHostName
            End If
            Return ret
        Catch ex As Exception
            Return Dns.GetHostName
        End Try
    End Function

    Public Shared Function IaiaGetUniquePCID() As String

        ' The two hardware strings are joined with "|°|" and encrypted. Any change in processor
        ' IDs, board serials or, on fallback, the host name gives a different node ID, and IaiaCL
        ' then reports another node.
        IaiaGetUniquePCID = Encrypt(IaiaGetCPUsID() & "|°|" & IaiaGetSystemSerialNumber, "H°")

    End Function

    ''' <summary>
    ''' AES through RijndaelManaged, with its default 128-bit blocks and PKCS7 padding, in ECB mode
    ''' with no IV, returning Base64. Input and key are read as ASCII, so characters outside ASCII
    ''' are replaced by the encoder and only ASCII text round-trips unchanged. On any exception it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Shared Function Encrypt(ByVal input As String, ByVal key As String) As String
        Dim Algorithm As New RijndaelManaged
        Dim HashProvider As New MD5CryptoServiceProvider


        Try
            Dim ByteHash(), ByteBuff() As Byte


            ReDim ByteHash(31)
            Dim ByteKeyHash() As Byte = HashProvider.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(key))


            ' The 16-byte MD5 digest fills bytes 0 to 15, then a second copy starts at index 15.
            ' Byte 15 ends up as digest byte 0, bytes 16 to 30 as digest bytes 1 to 15, and byte
            ' 31 keeps its zero.
            Array.Copy(ByteKeyHash, 0, ByteHash, 0, 16)
            Array.Copy(ByteKeyHash, 0, ByteHash, 15, 16)


            Algorithm.Key = ByteHash
            Algorithm.Mode = CipherMode.ECB


            Dim Encryptor As ICryptoTransform = Algorithm.CreateEncryptor

            ByteBuff = System.Text.ASCIIEncoding.ASCII.GetBytes(input)


            Encrypt = Convert.ToBase64String(Encryptor.TransformFinalBlock(ByteBuff, 0, ByteBuff.Length))


        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors Encrypt, with two inputs handled before the cipher. The request-user placeholder is
    ''' returned unchanged. Text prefixed "|EncAES2|" goes to Secrets.DecryptSecFileCbc without its
    ''' 9-character prefix, and key is ignored. Bad Base64, a wrong key or bad padding throws inside
    ''' the Try, is logged and gives Nothing, which callers' = "" tests treat as failure.
    ''' </summary>
    <Obsolete("INVENTARIO: reemplazar por SecretProtector")>
    Public Shared Function Decrypt(ByVal input As String, ByVal key As String) As String
        If input = "%{CaptikaRequestUser}%" Then
            Return input
        End If
        If input.StartsWith("|EncAES2|") Then
            Return Functions.Security.Secrets.DecryptSecFileCbc(input.Substring(9), Nothing)
        End If
        Dim Algorithm As New RijndaelManaged
        Dim HashProvider As New MD5CryptoServiceProvider


        Try
            Dim ByteHash(), ByteBuff() As Byte


            ReDim ByteHash(31)
            Dim ByteKeyHash() As Byte = HashProvider.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(key))


            ' Must stay identical to the key derivation in Encrypt, or nothing encrypted there
            ' decrypts here.
            Array.Copy(ByteKeyHash, 0, ByteHash, 0, 16)
            Array.Copy(ByteKeyHash, 0, ByteHash, 15, 16)


            Algorithm.Key = ByteHash
            Algorithm.Mode = CipherMode.ECB


            Dim Decryptor As ICryptoTransform = Algorithm.CreateDecryptor

            ByteBuff = Convert.FromBase64String(input)


            Decrypt = System.Text.ASCIIEncoding.ASCII.GetString(Decryptor.TransformFinalBlock(ByteBuff, 0, ByteBuff.Length))


        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows the license form modally. EndAppIfFail sets the form's bCloseAppOnClose flag, and a
    ''' non-empty message replaces the error label. Returns True once the dialog closes, whatever
    ''' the user chose, and the default False only after a logged exception.
    ''' </summary>
    Public Shared Function ShowLicencesForm(ShowMessageText As String, EndAppIfFail As Boolean) As Boolean
        Try

            Dim f As New FrmLicenseUpdate
            If EndAppIfFail Then
                f.bCloseAppOnClose = True
            End If
            If ShowMessageText <> "" Then
                f.lbl_LicenseError.Text = ShowMessageText
            End If

            f.ShowDialog()
            Return True

        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Verifies a Base64 code of three "|"-separated parts: a numeric signature, a Unix time in
    ''' seconds and an uppercase SHA-256 hex string. The signature must equal the time, plus
    ''' character codes picked from pcNode and pcLicence at digit-driven positions, plus digits of
    ''' imgs. The hash must match a slice of pcNode, pcLicence, imgs and the time, combined with
    ''' availImg.
    ''' </summary>
    Public Shared Function CheckEventCode(ByVal sCode2Check As String, ByVal availImg As Integer, ByVal imgs As Integer, ByVal pcNode As String, ByVal pcLicence As String) As Boolean
        Try
            Dim arrBytes() As Byte = Convert.FromBase64String(sCode2Check)
            Dim arr() = Split(Text.Encoding.ASCII.GetString(arrBytes), "|", , CompareMethod.Text)
            If arr.Count <> 3 Then Return False

            ' The string parts convert implicitly to Long, so a non-numeric part throws into the
            ' catch and the code is rejected.
            Dim imgtime As Long = arr(1)
            Dim dtimgtime As DateTime = DateAdd("s", imgtime, #1/1/1970#)
            Dim sec As Long = DateDiff("s", #12/28/1974 14:14:21#, dtimgtime)
            Dim sig1 As Long = arr(0)
            ' Positions come from the time's digits. For a time ending in 47, the last digit 7
            ' selects the character at position 9 and the tens digit 4 selects position 5, and
            ' then the first digit of imgs is added. If pcNode is too short, Mid returns "" and
            ' Asc throws, so the code is rejected.
            Dim sig2 As Integer = Asc(Mid(pcNode, Right(imgtime, 1) + 2, 1)) + Asc(Mid(pcNode, Left(Right(imgtime, 2), 1) + 1, 1)) + Left(imgs, 1)
            ' Uses the same positions in pcLicence, plus the last digit of imgs.
            Dim sig3 As Integer = Asc(Mid(pcLicence, Right(imgtime, 1) + 2, 1)) + Asc(Mid(pcLicence, Left(Right(imgtime, 2), 1) + 1, 1)) + Right(imgs, 1)
            Dim sig4 = Math.Round(Right(imgtime, 2) / 2, MidpointRounding.ToEven)

            ' Example: time 1000047 with sig2 = 150 and sig3 = 160 requires arr(0) = 1000357.
            Dim signature As Long = imgtime + sig2 + sig3

            If sig1 <> signature Then
                Return False
            End If

            Dim valor As String = ""


            ' The last digit of the difference decides whether availImg goes before or after the
            ' slice.
            If Right(imgtime - sec, 1) > 5 Then
                ' The slice starts at the time's last digit plus 3 and runs for the last digit of
                ' imgs plus 15 characters; a time ending in 7 with imgs 120 gives start 10 and
                ' length 15.
                valor = availImg & Mid(pcNode & pcLicence & imgs & imgtime, Right(imgtime, 1) + 3, Right(imgs, 1) + 15)
            Else
                valor = Mid(pcNode & pcLicence & imgs & imgtime, Right(imgtime, 1) + 3, Right(imgs, 1) + 15) & availImg
            End If

            ' The hash is compared as uppercase hex, and Option Compare Text ignores case here
            ' anyway.
            If UCase(GenerateSHA256String(valor)) <> arr(2) Then Return False

            Return True
        Catch ex As Exception
            ' No Return in the catch, so any exception makes the function return False.
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the text (Encoding.Unicode), not UTF-8, and returns
    ''' 64 uppercase hex characters; CheckEventCode depends on both choices.
    ''' </summary>
    Public Shared Function GenerateSHA256String(inputString As String) As String
        Dim sha256 As SHA256 = SHA256.Create()
        Dim bytes As Byte() = Text.Encoding.Unicode.GetBytes(inputString)
        Dim HashC As Byte() = sha256.ComputeHash(bytes)

        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        For i = 0 To HashC.Length - 1
            sb.Append(HashC(i).ToString("X2"))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Turns the stored purchase code back into report-channel form. IaiaGet returns it under
    ''' PurchaseCodeStoragePass; this strips that layer and wraps the result under
    ''' ReportChannelPass, giving the form IaiaCPC accepts. Unlike the rest of the class, it is an
    ''' instance method.
    ''' </summary>
    Public Function GetPurchaseCodeForReport() As String
        Try
            Dim storedPurchaseCode As String = ThCrypto.IaiaGet()
            If String.IsNullOrEmpty(storedPurchaseCode) Then
                Functions.ckConfig.TrackLog("ThCrypto.GetPurchaseCodeForReport", MelnoRo.Functions.TrackTypes.ApplicationEventWarn, "No hay código de compra almacenado.")
                Return ""
            End If

            Dim originalPurchaseCode As String = ThCrypto.Decrypt(storedPurchaseCode, ThCrypto.PurchaseCodeStoragePass)
            If String.IsNullOrEmpty(originalPurchaseCode) Then
                Functions.ckConfig.TrackLog("ThCrypto.GetPurchaseCodeForReport", MelnoRo.Functions.TrackTypes.ApplicationEventWarn, "El código de compra almacenado no se pudo descifrar.")
                Return ""
            End If


            Return ThCrypto.Encrypt(originalPurchaseCode, ThCrypto.ReportChannelPass)

        Catch ex As Exception
            ' Every failure path returns "" rather than Nothing, so callers get a string in all
            ' cases.
            Functions.ckConfig.TrackEx(ex, MelnoRo.Functions.TrackTypes.ApplicationEventWarn, "No se pudo preparar el código de compra para el reporte.")
            Return ""
        End Try
    End Function

End Class
