' Keeps the signed-in user, the license state and the workset-processing state, and runs
' unattended workset processing from them. The constructor loads configuration, runs a first
' IsAvailable check and registers the instance as the shared oUserCredential. IsAvailable caches
' each license check for a window set by license type, asks the cloud through AddEventOnCloud for
' cloud types, and sets the limits that the processing methods read back. Login authenticates
' through LDAP, a remote HTTP service or internal users. WorksetProcessAll drives WorksetProcess
' per workset, whose dispatchers start one thread per input item for capture, validation,
' publishing and cleanup, and processing stops cooperatively once WorksetProcessingState becomes
' "Stopping".
Option Compare Text

Imports System.DirectoryServices
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports MelnoRo
Imports Functions
Imports DraviVo.ThImgOps.ThGdip


''' <summary>
''' Because of Option Compare Text, every =, &lt;&gt; and Select Case string comparison in this
''' class ignores case. The license-type switches, the ".DLL" and ".XML" extension tests, the "True"
''' flag checks and the agenda day names all depend on that, so moving such code to a file without
''' this option, or to String.Equals with an ordinal comparison, changes which values match.
''' </summary>
Public Class ThUserCredentials

    ''' <summary>
    ''' The steps run in a fixed order: configuration is loaded, the root subfolders are created,
    ''' the address book reads its settings, and then IsAvailable runs a first license check. That
    ''' first check always misses the cache, because _sAppLicType is still Nothing and
    ''' GetMaximumCacheDuration returns TimeSpan.Zero for it. The setup therefore relies on global
    ''' configuration being present before any other member of the class is used.
    ''' </summary>
    Public Sub New()
        'Creación de objetos, carga de información y validación de ambiente
        Dim cfgRes As String = ""
        Dim config As ThDralanexConfig = Nothing
        Dim errMsg As String = ""
        ' Configuration is loaded only when the shared ckConfig.oDralanexConfig is still empty, so
        ' a second instance reuses what the first one loaded and leaves cfgRes empty; in that case
        ' nothing is logged and the address book receives an empty string.
        If ckConfig.oDralanexConfig Is Nothing Then
            DralanexConfigGet(config, errMsg, cfgRes, False)
        End If
        If Not String.IsNullOrWhiteSpace(cfgRes) Then
            TrackLog("ThUserCredentials.New", 1, cfgRes)
        End If

        Dim DralanexRoot As String = RootPathGet()
        Dim result As String = ""
        DralanexRootCreateSubdirs(DralanexRoot, result)
        ' cfgRes holds whatever DralanexConfigGet wrote into it, or stays empty when configuration
        ' had already been loaded, and that value is what the address book is given.
        oAddressBook.GetConfig(cfgRes)
        ' The error text is thrown away here. A failed check still leaves its effects: the limits
        ' fall back to their failure values and LicenseRestrictionDetected is raised before any
        ' handler can have been attached to the new instance.
        result = "" : IsAvailable(result)
        ' This read must come after the configuration load above because it dereferences the
        ' loaded configuration. The flag decides whether ElvenixHTTPPassword stores the password
        ' at all.
        bElvenixRememberLogin = ckConfig.oDralanexConfig.AuthenticationElvenixRememberLogin
        ' Only the first instance becomes the shared credential object here. Later instances do
        ' not replace it, although Login reassigns oUserCredential to whichever instance performs
        ' the login.
        If oUserCredential Is Nothing Then
            oUserCredential = Me
        End If

        ' Ensure code page encodings can be decoded on .NET Core.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub
    ''' <summary>
    ''' The address book decodes stored connection settings. AddEventOnCloud uses it for the cloud
    ''' endpoint and its credentials, and the Elvenix call helpers pass the stored password through
    ''' DecodeConfig before sending it.
    ''' </summary>
    Public oAddressBook As New ckAddressBook
    ''' <summary>
    ''' This public flag is separate from the license-derived _bServerMode. In the code shown it is
    ''' read only by the Elvenix field-criteria search, where True skips the interactive deciphering
    ''' of the search string.
    ''' </summary>
    Public ServerMode As Boolean = False
    Public UserName As String
    ''' <summary>
    ''' It is set only on the Elvenix login path. The Windows and internal paths leave it at its
    ''' previous value.
    ''' </summary>
    Public UserSystem As AuthenticationMode

    ' Capabilities (accumulative) for special admin actions, normally used in services
    Public bAdminConfigAdd As Boolean
    Public bAdminConfigDel As Boolean

    ' Capabilities (accumulative) for special admin actions, normally used in services
    Public bIsAdmin As Boolean

    ' Worksets the user has rights on
    Public UserWorksetRights As New List(Of String)

    ''' <summary>
    ''' Every IsAvailable call holds this lock around the cache test and the revalidation, so
    ''' threads that check the license at the same moment do not send duplicate cloud requests or
    ''' interleave writes to the limit fields.
    ''' </summary>
    Private ReadOnly _licLock As New Object()
    ''' <summary>
    ''' The stored license string and its type are handed to ThCrypto.IaiaCheck. The type then
    ''' selects the cache window, the limit preset in IsAvailable and the cloud behaviour of
    ''' AddEventOnCloud and Login.
    ''' </summary>
    Private Property _sAppLic2 As String
    Private Property _sAppLicType As String
    ''' <summary>
    ''' Starts as True and holds the result of the last license check. GetAplicAllowWork reports it,
    ''' and a cached IsAvailable call returns it without checking again.
    ''' </summary>
    Private Property _licAllowWork As Boolean = True
    ''' <summary>
    ''' The time of the last license check, in milliseconds derived from Stopwatch ticks, in the
    ''' same unit IsAvailable uses for the elapsed time. Zero means no check has been recorded yet.
    ''' </summary>
    Private Property _licLastLicenseCheckTicks As Long = 0
    ''' <summary>
    ''' Written together with the timestamp by RegisterLicenseCheckSuccess and
    ''' RegisterLicenseCheckFailure to record how the last timed check ended.
    ''' </summary>
    Private Property _licLastLicenseCheckOk As Boolean = False
    Private Property _bServerMode As Boolean
    ''' <summary>
    ''' The limits _iMaxImgPerBatch, _iMaxWorkSet and _iMaxImgRecognitionTemplates use 0 for
    ''' unlimited, as WorksetsGetList and AddEventOnCloud show by testing "&gt; 0" before applying
    ''' them. After a failed license check IsAvailable sets them to 1, -1 and 1.
    ''' </summary>
    Private Property _iMaxImgPerBatch As Integer
    Private Property _iMaxWorkSet As Integer
    Private Property _iMaxImgRecognitionTemplates As Integer
    ' Elvenix
    Dim bElvenixRememberLogin As Boolean = True
    ''' <summary>
    ''' Holds the password only in the protected form produced by Secrets.Protect, never as plain
    ''' text.
    ''' </summary>
    Private _ElvenixHTTPPassword As String = ""
    ''' <summary>
    ''' The setter protects the value with a machine-scoped key and immediately decrypts it again to
    ''' confirm that the round trip gives back the original. A mismatch is logged, and shown to the
    ''' user unless the app runs as a service, but the protected value is kept either way. Reading
    ''' it back goes through ElvenixHTTPPasswordDecrypted.
    ''' </summary>
    Public Property ElvenixHTTPPassword As String
        Get
            If Not bElvenixRememberLogin Then
                Return "%{DralanexRequestUser}%"
            End If
            Return _ElvenixHTTPPassword
        End Get
        Set(value As String)
            If Not bElvenixRememberLogin Then
                _ElvenixHTTPPassword = String.Empty
                Return
            End If
            _ElvenixHTTPPassword = Functions.Security.Secrets.Protect(value, "ThUserCredentials.ElvenixHTTPPassword", Functions.Security.SecFileKeyClass.Machine)

            ' Decrypting right after protecting catches a key or origin mismatch when the password
            ' is saved, not later when a remote call fails with a wrong password.
            Dim roundTrip As String = Functions.Security.Secrets.Decrypt(_ElvenixHTTPPassword, Functions.Security.SecretOrigin.ThubanEcb, "ThUserCredentials.ElvenixHTTPPassword")
            If roundTrip <> value Then
                Dim errMsg As String = MelnoRo.Localizations.ckLocalizations.ThEncryptionCheckFailed
                ckConfig.TrackLog("ThUserCredentials", 1, "EncryptionFail: " & errMsg)
                If Not ckConfig.runningAsService Then
                    ckConfig.UiShowMsg(errMsg)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The placeholder token passes through unchanged, so callers receive either the decrypted
    ''' password or the token and can send either to the remote service as the password.
    ''' </summary>
    Public ReadOnly Property ElvenixHTTPPasswordDecrypted As String
        Get
            Dim val As String = ElvenixHTTPPassword
            If val = "%{DralanexRequestUser}%" Then Return val
            Return Functions.Security.Secrets.Decrypt(val, Functions.Security.SecretOrigin.ThubanEcb, "ThUserCredentials.ElvenixHTTPPassword")
        End Get
    End Property
    ''' <summary>
    ''' ElvenixHttpProxyServer, ElvenixHttpPreviousURL, ElvenixHttpEndPoint and ElvenixHttpUser are
    ''' filled only after ElvenixConnect logs in successfully. The ElvenixExec* helpers, the test
    ''' call and the directory publisher use them, so those helpers need a prior successful
    ''' ElvenixConnect.
    ''' </summary>
    Public ElvenixHttpProxyServer As String
    Public ElvenixHttpPreviousURL As String
    Public ElvenixHttpEndPoint As String
    Public ElvenixHttpUser As String
    ''' <summary>
    ''' Set to True when ElvenixProfileDownload had to retry with the extra ResultSet parameter; it
    ''' is never reset to False here.
    ''' </summary>
    Public ElvenixHTTPSPUseOracleNotation As Boolean

    ' Event triggered when license restrictions are detected during workset processing
    Public Event LicenseRestrictionDetected(restriction As String)

    ''' <summary>
    ''' The workset currently inside WorksetProcess, sent as the first argument of
    ''' WorksetProcessingStateChanged. WorksetProcess sets it, and it is cleared to "" in the
    ''' Finally blocks of WorksetProcess and of the asynchronous dispatchers.
    ''' </summary>
    Public WorkestProcessingName As String = ""

    Private _WorksetProcessingState As String = ""
    ' Current workset processing state. Setting this property will trigger
    ' WorksetProcessingStateChanged if - and only if - the value differs.
    Public Property WorksetProcessingState As String
        Get
            Return _WorksetProcessingState
        End Get
        Set(value As String)
            ' Under Option Compare Text this inequality ignores case, so changing only the case of
            ' the state raises no event. The event sends the current WorksetProcessingStateMsg,
            ' which is why callers set the message before the state.
            If _WorksetProcessingState <> value Then
                _WorksetProcessingState = value
                RaiseEvent WorksetProcessingStateChanged(WorkestProcessingName, WorksetProcessingState, WorksetProcessingStateMsg)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only read when the state changes, so a new message with an unchanged state never reaches
    ''' subscribers.
    ''' </summary>
    Public WorksetProcessingStateMsg As String = ""

    Public Event WorksetProcessingStateChanged(worksetName As String, worksetProcessingState As String, worksetMessage As String)
    Public Event RequestAppClose()


    ''' <summary>
    ''' The class never closes anything itself; it only raises RequestAppClose for whichever host
    ''' subscribed to it.
    ''' </summary>
    Public Sub RequestApplicationClose()
        RaiseEvent RequestAppClose()
    End Sub
#Region "Acceso al proveedor de licencias y restricciones"

    ' Convert a string to Int32, supporting values like "20" and "20.000"
    Private Shared Function ParseInt(input As String, Optional defaultValue As Integer = 0) As Integer
        If String.IsNullOrWhiteSpace(input) Then Return defaultValue

        Dim i As Integer
        If Integer.TryParse(input.Trim(), i) Then
            Return i
        End If

        Dim d As Double
        If Double.TryParse(input.Trim(), d) AndAlso d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then
            Return CInt(Math.Truncate(d))
        End If

        Return defaultValue
    End Function

    ' Convert common yes/no answers to Boolean
    Private Shared Function ParseBoolean(input As String) As Boolean
        ' The input is trimmed and upper-cased invariantly, so " yes " and "Si" are True. "-1" is
        ' accepted because that is the integer value of a Visual Basic True. Every other value,
        ' including "NO", "0" and empty text, is False.
        If String.IsNullOrWhiteSpace(input) Then Return False

        Select Case input.Trim().ToUpperInvariant()
            Case "TRUE", "Y", "YES", "SI", "S", "1", "-1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' Reprocess timer in seconds, 43200 when not configured
    Private Shared Function ParseReprocessTimer(input As String) As Integer
        ' Anything that does not parse to a positive number, including "0", "-5" and "", becomes
        ' 43200 seconds (12 hours). That value is the interval handed to
        ' ckWorksetProcess.BlackListCheck.
        Dim timer As Integer = ParseInt(input, 0)
        If timer > 0 Then
            Return timer
        Else
            Return 43200
        End If
    End Function

    ' Escape a value to be used inside an LDAP search filter
    Private Shared Function EscapeLdapFilterValue(value As String) As String
        ' Applies the escaping of LDAP search filters: backslash, asterisk, both parentheses and
        ' NUL become a backslash and two hex digits. Each character is mapped once, so an existing
        ' backslash is not escaped twice; "ab*(c)" becomes "ab\2a\28c\29". Nothing gives "", so
        ' the filter becomes "(samAccountName=)".
        If value Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the stored license string as it is, without reading the key file again; GetLic is
    ''' the method that reads the file.
    ''' </summary>
    Public Function GetAppLic2() As String
        Return _sAppLic2
    End Function

    ''' <summary>
    ''' Returns the cached result of the last check without running one. Call IsAvailable first when
    ''' the answer has to be current.
    ''' </summary>
    Public Function GetAplicAllowWork() As Boolean
        Return _licAllowWork
    End Function

    ''' <summary>
    ''' The license type last set for this instance; LicUseCloud, Login and the cache window all
    ''' test it.
    ''' </summary>
    Public Function GetAplicType() As String
        Return _sAppLicType
    End Function

    ''' <summary>
    ''' Server mode comes from IsAvailable's license-type switch or from the SERVERMODE field of a
    ''' cloud reply. Every service entry point (WorksetProcess, the multi-thread loop and both
    ''' asynchronous dispatchers) refuses to run without it.
    ''' </summary>
    Public Function IsServerModeEnabled() As Boolean
        Return _bServerMode
    End Function
    ''' <summary>
    ''' 0 means no limit, a positive value caps the images per event, and -1 is the value left by a
    ''' failed license check.
    ''' </summary>
    Public Function GetMaxImagesPerBatch() As Integer
        Return (_iMaxImgPerBatch)
    End Function

    ''' <summary>
    ''' WorksetsGetList stops adding worksets once this many have been accepted. 0 means no limit.
    ''' </summary>
    Public Function GetMaxWorksets() As Integer
        Return (_iMaxWorkSet)
    End Function

    Public Function GetMaxRecognitionTemplates() As Integer
        Return (_iMaxImgRecognitionTemplates)
    End Function

    ' Read the license stored in the key file
    Public Function GetLic() As String
        Try
            If File.Exists(ThCrypto.sKeyFile) Then
                Return File.ReadAllText(ThCrypto.sKeyFile)
            End If
        Catch ex As Exception
            TrackEx(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Detect if the license type is cloud based
    ''' </summary>
    ''' <returns>True for cloud licene and subscription. False for server and standalone licenses.</returns>
    Public Function LicUseCloud() As Boolean
        Return _sAppLicType = "COMMUNITY" OrElse _sAppLicType = "FREE" OrElse _sAppLicType = "ONLINE" OrElse _sAppLicType = "SUBSCRIPTION"
    End Function

    ' Add an event to the cloud
    Public Function AddEventOnCloud(eventType As String, eventImages As Integer, eventDescription As String, eventWorkset As String, ByRef errMsg As String) As Boolean
        Try
            errMsg = ""
            ' "EulaAccepted" is always sent. For other events the call is skipped with True when
            ' the license is not a cloud type and cloud reports are off. Example: a STANDARD
            ' license with reports off returns True at once. A SUBSCRIPTION with reports off sends
            ' only "CheckSub"; a "Login" event returns True without contacting the service.
            If eventType <> "EulaAccepted" Then
                ' Skip the cloud call when it is not required
                If Not LicUseCloud() AndAlso Not oDralanexConfig.CloudReportsActivate Then
                    Return True
                ElseIf _sAppLicType = "SUBSCRIPTION" AndAlso Not oDralanexConfig.CloudReportsActivate AndAlso eventType <> "CheckSub" Then
                    Return True
                End If
            End If

            'Get Elvenix configuration for actual user (Dralanex spetial client)
            Dim thProxy As String = oAddressBook.DecodeConfig(oAddressBook.oElvenixLegacy.ElvenixProxy)
            Dim thPreviousUrl As String = oAddressBook.DecodeConfig(oAddressBook.oElvenixLegacy.ElvenixPreviousURL)
            Dim thEndPoint As String = oAddressBook.DecodeConfig(oAddressBook.oElvenixLegacy.ElvenixEndPoint)
            Dim thURL As String = ((oAddressBook.DecodeConfig(oAddressBook.oElvenixLegacy.ElvenixEndPoint)))
            Dim thUser As String = (oAddressBook.DecodeConfig(oAddressBook.oElvenixLegacy.ElvenixUserName))
            Dim thPass As String = (oAddressBook.DecodeConfig(oAddressBook.oElvenixLegacy.ElvenixUserPass))

            'Get registry license information
            Dim sLic2 As String = GetLic()
            Dim sLicType As String = ""
            Dim sPCNode As String = ThCrypto.IaiaGetUniquePCID()
            Dim sProductSerial As String = ThCrypto.IaiaGetCPUsID()
            Dim sUserName As String = UserName
            Dim sUserID As String = ""
            Dim saSplit As String()
            ' The decrypted license text is split on a fixed separator token. Pieces 0, 1 and 3
            ' are each decrypted with their own key and piece 2 is not read here. Text with fewer
            ' than four pieces makes the indexing throw, which the outer Catch turns into False
            ' with the exception message.
            saSplit = Split(ThCrypto.Decrypt(sLic2, ""), "{11]Sep")
            sLicType = ThCrypto.Decrypt(saSplit(0), "<LIC_TYPE_KEY>")
            ' An empty type after decryption rejects the license. Otherwise the type is encrypted
            ' again with the purchase key, and that encrypted form is what is sent as
            ' @D_PURCHASE_CODE.
            If sLicType = "" Then
                errMsg = MelnoRo.Localizations.ckLocalizations.LInvalid
                Return False
            Else
                sLicType = ThCrypto.Encrypt(sLicType, "<LIC_PURCHASE_KEY>")
            End If
            sUserID = ThCrypto.Decrypt(saSplit(1), "<LIC_USER_KEY>")
            Dim sUserEnc As String = ThCrypto.Decrypt(saSplit(3), "<LIC_CUSTOMER_KEY>")

            'Call registered API
            Dim aThQueries As New List(Of String)

            ' Both entries are tried in order by the loop below, and the second is reached only
            ' when every attempt on the first has failed.
            aThQueries.Add(thEndPoint)       'Elvenix API resource - Dralanex Live

            aThQueries.Add(thURL)       'Elvenix API resource - Dralanex Live Backup

            ' The parameter names, each starting with @, match the stored procedure that is
            ' called. The image count is sent as text.
            Dim sFields As New List(Of ThFieldValueDefinition)
            ' Set parameters and values
            Dim XMLDocument As XmlDocument = Nothing
            sFields.Add(New ThFieldValueDefinition("@D_PURCHASE_CODE", sLicType))
            sFields.Add(New ThFieldValueDefinition("@D_PCNODE", sPCNode))
            sFields.Add(New ThFieldValueDefinition("@D_PCNAMET", sProductSerial))
            sFields.Add(New ThFieldValueDefinition("@D_USER", sUserName))
            sFields.Add(New ThFieldValueDefinition("@D_CUSTOMER", sUserID))
            sFields.Add(New ThFieldValueDefinition("@D_EVENT", eventType))
            sFields.Add(New ThFieldValueDefinition("@D_EVENT_IMAGES", eventImages.ToString))
            sFields.Add(New ThFieldValueDefinition("@D_EVENT_DESC", eventDescription))
            sFields.Add(New ThFieldValueDefinition("@D_EVENT_WORKSET", eventWorkset))

            ' circle over Dralanex BI repositories, we try a second repository if the first one fails.
            For Each sElvenixGetItems As String In aThQueries
                Dim bSentOk As Boolean = False
                ' Up to three attempts per endpoint, with a 1.5 second pause after the first two
                ' failures and none after the last. That is 3 seconds of waiting per endpoint and
                ' 6 seconds in all before the method falls through and returns False.
                For iRetries As Integer = 1 To 3
                    If ThubanHttpWebExecuteSP(thProxy, thPreviousUrl, sElvenixGetItems, thUser, thPass, "dbo.ELVENIX_SP_DRALANEX_ADDEVENT", sFields, XMLDocument, 3, errMsg) Then
                        bSentOk = True
                        Exit For
                    Else
                        ' The message for a failed attempt depends on the license kind and is
                        ' logged on every attempt. It stays in errMsg for the later steps.
                        If LicUseCloud() Then
                            errMsg = Replace(MelnoRo.Localizations.ckLocalizations.ThUserCredentialsLoginCommunityOnlineFailed, "%sAppLicType%", GetAplicType())
                        Else
                            errMsg = MelnoRo.Localizations.ckLocalizations.ThUserCredentialsOnlineReportFailed
                        End If

                        DralanexTrackLog("DRALANEX", "ckCloudEvents", 1, 1, errMsg)
                    End If

                    If iRetries < 3 Then
                        Thread.Sleep(1500)
                    End If
                Next

                ' Process response
                If bSentOk Then
                    Dim sResult As String = ""
                    Dim sResultDesc As String = ""
                    Dim sEncode As String = ""
                    Dim lResult As New List(Of ThFieldValue)
                    ' The reply is expected to look like
                    ' <root><result><KEY>RESULT</KEY><VALUE>OK</VALUE></result>…</root>. Every
                    ' "result" child of the top-level element becomes one name/value pair. Element
                    ' names are matched case-insensitively, and a result without KEY or VALUE
                    ' yields a pair with that part unset.
                    For Each oNode As XmlNode In XMLDocument.ChildNodes

                        If TypeOf oNode Is XmlElement Then
                            For Each resultNode As XmlNode In oNode.ChildNodes   ' El node capta es "result"
                                If String.Equals(resultNode.LocalName, "result", StringComparison.OrdinalIgnoreCase) Then
                                    Dim rField As New ThFieldValue
                                    For Each Node As XmlNode In resultNode.ChildNodes ' Los fields tiene subnodes

                                        Select Case Node.LocalName.ToUpperInvariant()

                                            Case "KEY"
                                                rField.FieldName = Node.InnerText

                                            Case "VALUE"
                                                rField.FieldValue = Node.InnerText

                                        End Select
                                    Next
                                    lResult.Add(rField)
                                End If
                            Next
                        End If
                    Next

                    ' Field names are matched without regard to case. Values from the server
                    ' overwrite server mode and the three limits, DATE is ignored, unknown keys
                    ' are skipped, and when a key repeats the last value wins.
                    Dim sValue As String
                    Dim sField As String
                    For Each oField As ThFieldValue In lResult
                        sValue = oField.FieldValue
                        sField = oField.FieldName

                        Select Case sField
                            Case "RESULT"
                                sResult = sValue

                            Case "RESULTDESC"
                                sResultDesc = sValue

                            Case "SERVERMODE"
                                _bServerMode = ParseBoolean(sValue)

                            Case "AVAILABLEIMAGES"
                                _iMaxImgPerBatch = ParseInt(sValue)

                            Case "AVAILABLEWORKSETS"
                                _iMaxWorkSet = ParseInt(sValue)

                            Case "AVAILABLETEMPLATES"
                                _iMaxImgRecognitionTemplates = ParseInt(sValue)

                            Case "DATE"

                            Case "ENCODE"
                                sEncode = sValue
                        End Select
                    Next
                    ' The event code check applies only to cloud licenses, only when the reply
                    ' carries ENCODE and only for events with images. License checks from
                    ' IsAvailable send 0 images and never reach it. A failed check returns False
                    ' with a fixed message.
                    If LicUseCloud() Then
                        If sEncode <> "" AndAlso eventImages > 0 Then
                            If Not ThCrypto.CheckEventCode(sEncode, _iMaxImgPerBatch, eventImages, sPCNode, sLicType) Then
                                errMsg = "No se ha podido conectar con el servidor cloud. Por favor verifique su conexión a internet!"
                                AddEventOnCloud = False
                                Exit Function
                            End If
                        End If
                    End If
                    ' AndAlso binds tighter than OrElse, so the limit is crossed when (a positive
                    ' limit is below a positive image count) or (the limit is 0 on a COMMUNITY,
                    ' FREE or ONLINE license). Example: limit 100 with 150 images fails, limit 100
                    ' with 80 passes, and an ONLINE reply with limit 0 fails even for 0 images.
                    Select Case sResult
                        Case "OK"
                            If GetMaxImagesPerBatch() > 0 AndAlso eventImages > 0 AndAlso GetMaxImagesPerBatch() < eventImages OrElse
                               GetMaxImagesPerBatch() = 0 AndAlso (_sAppLicType = "COMMUNITY" OrElse _sAppLicType = "FREE" OrElse _sAppLicType = "ONLINE") Then
                                errMsg = MelnoRo.Localizations.ckLocalizations.LProcessingLimitCrossed
                                Return False
                            End If
                            Return True

                        ' A server-side ERROR passes its RESULTDESC text to the caller unchanged;
                        ' any other RESULT value, including an empty one, becomes an "unexpected
                        ' result" message.
                        Case "ERROR"
                            errMsg = sResultDesc
                            Return False

                        Case Else
                            errMsg = String.Format("LicOnline.Error resultado inesperado: {0}", sResult)
                            Return False
                    End Select
                End If
            Next

            ' Reached only when every endpoint failed all of its attempts; errMsg then holds the
            ' last attempt's message, so the Finally raises a restriction.
            Return False

        Catch ex As Exception
            errMsg = ex.Message
            ckConfig.TrackEx(ex)
            Return False
        Finally
            ' Any message left in errMsg counts as a failure, whatever the return value, including
            ' one from an attempt that failed before a later retry succeeded.
            If Not String.IsNullOrWhiteSpace(errMsg) Then
                _licAllowWork = False
                RaiseRestriction(errMsg)
                ckConfig.TrackLog("LicOnline", 1, errMsg)
            End If
        End Try
    End Function


    ' Devuelve el periodo máximo permitido antes de requerir una nueva verificación de licencia
    Private Function GetMaximumCacheDuration(licType As String) As TimeSpan
        Select Case licType
            Case "COMMUNITY", "FREE", "ONLINE"
                Return TimeSpan.FromMinutes(5)   ' Community and Cloud licenses revalidate every 5 minutes

            Case "SUBSCRIPTION"
                Return TimeSpan.FromHours(6)

            Case "STANDARD", "PROFESSIONAL", "STANDALONE", "ENTERPRISE", "SERVER", "SERVER-1WORKSET", "SERVER-5WORKSETs", "SERVER-10WORKSETs"
                Return TimeSpan.FromHours(6)     ' Locally licensed products revalidate every 6 hours

            Case Else
                ' No stable cache window - run the check on every call
                Return TimeSpan.Zero
        End Select
    End Function

    ' Primera consulta de licencia, cache de tiempo
    Public Function IsAvailable(Optional ByRef errMsg As String = "") As Boolean
        errMsg = ""
        Dim needsCloudEvent As Boolean = False
        Dim hasError As Boolean = False
        Try
            SyncLock _licLock
                ' Local license check window - cloud licenses can be resold on-the-fly

                Dim Duration As TimeSpan = GetMaximumCacheDuration(_sAppLicType)
                Dim MaxCacheMs As Long = CLng(Duration.TotalMilliseconds)
                ' Stopwatch ticks are turned into milliseconds by dividing by Frequency \ 1000;
                ' with a Frequency of 10,000,000 the divisor is 10,000. Subtracting the stored
                ' value gives the age of the last check. A negative age, which the test below
                ' excludes, is never served from cache.
                Dim elapsedMs As Long = (Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)) - _licLastLicenseCheckTicks

                ' Example: a 5 minute window is 300,000 ms. A check made 120,000 ms ago is reused,
                ' and if it had failed the message reports (300,000 − 120,000) \ 1000 = 180
                ' seconds until the next retry.
                If MaxCacheMs > 0 AndAlso elapsedMs >= 0 AndAlso elapsedMs < MaxCacheMs Then
                    If Not _licAllowWork Then
                        Dim secondsUntilRetry As Long = (MaxCacheMs - elapsedMs) \ 1000
                        errMsg = $"License {_sAppLicType} check failed (cached response, will retry in {secondsUntilRetry} seconds)"
                    End If

                    Return _licAllowWork
                End If

                ' An invalid license returns before needsCloudEvent is set, so no timestamp is
                ' stored and the next call validates again at once rather than waiting out a
                ' window.
                If Not ThCrypto.IaiaCheck(_sAppLic2, _sAppLicType) Then
                    errMsg = MelnoRo.Localizations.ckLocalizations.LInvalid
                    Return False
                End If
                ' From here on, every exit records a timestamp: a success below or a failure in
                ' the Finally. A failure is therefore also cached until the window ends.
                needsCloudEvent = True

                Select Case _sAppLicType

                    ' COMMUNITY and FREE keep whatever server mode and limits the cloud reply
                    ' supplied; nothing is preset locally for them.
                    Case "COMMUNITY", "FREE"
                        If Not AddEventOnCloud("License", 0, "", "", errMsg) Then
                            ' Check licence on Dralanex legacy cloud
                            hasError = True
                            Return False
                        End If

                    ' ONLINE additionally needs a positive image limit from the cloud and then
                    ' forces server mode on, so a reply that grants no images blocks work.
                    Case "ONLINE"
                        If Not AddEventOnCloud("License", 0, "", "", errMsg) Then
                            ' Check licence on Dralanex legacy cloud
                            hasError = True
                            Return False
                        End If
                        ' DralanexCloud license controls rights as services registry
                        If GetMaxImagesPerBatch() < 1 Then
                            errMsg = MelnoRo.Localizations.ckLocalizations.LProcessingLimitCrossed
                            Return False
                        End If
                        _bServerMode = True

                    ' After the cloud confirms a subscription, the limits are reset to 0
                    ' (unlimited) and server mode is forced on, overriding any limits the reply
                    ' contained.
                    Case "SUBSCRIPTION"
                        ' Subscriptions are validated on the cloud - Check on each cache period
                        If Not AddEventOnCloud("CheckSub", 0, "", "", errMsg) Then
                            ' Check licence on Dralanex legacy cloud
                            hasError = True
                            Return False
                        End If

                        _bServerMode = True
                        _iMaxWorkSet = 0
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    ' STANDARD is the only locally licensed type with fixed caps: 10 worksets, 500
                    ' images and 10 recognition templates, and no server mode.
                    Case "STANDARD"
                        _bServerMode = False
                        _iMaxWorkSet = 10
                        _iMaxImgPerBatch = 500
                        _iMaxImgRecognitionTemplates = 10

                    Case "PROFESSIONAL"
                        _bServerMode = False
                        _iMaxWorkSet = 0
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    Case "ENTERPRISE", "STANDALONE"
                        _bServerMode = False
                        _iMaxWorkSet = 0
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    ' The server types turn server mode on and differ only in the workset cap: 0
                    ' (unlimited), 1, 5 or 10. Case is ignored, so "SERVER-5WORKSETS" matches
                    ' "SERVER-5WORKSETs".
                    Case "SERVER"
                        _bServerMode = True
                        _iMaxWorkSet = 0
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    Case "SERVER-1WORKSET"
                        _bServerMode = True
                        _iMaxWorkSet = 1
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    Case "SERVER-5WORKSETs"
                        _bServerMode = True
                        _iMaxWorkSet = 5
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    Case "SERVER-10WORKSETs"
                        _bServerMode = True
                        _iMaxWorkSet = 10
                        _iMaxImgPerBatch = 0
                        _iMaxImgRecognitionTemplates = 0

                    ' An unrecognised type is rejected after needsCloudEvent was set, so a failure
                    ' time is recorded. Its cache window is zero, though, so the next call checks
                    ' again anyway.
                    Case Else
                        errMsg = MelnoRo.Localizations.ckLocalizations.LInvalid
                        Return False
                End Select

                _licAllowWork = True
                If needsCloudEvent Then RegisterLicenseCheckSuccess()
                Return True
            End SyncLock

        Catch ex As Exception
            errMsg = ex.Message
            Return False
        Finally
            ' On failure the limits become 1 worksets, -1 images and 1 template and work is
            ' blocked. hasError is set only where AddEventOnCloud failed, and that method has
            ' already raised a restriction in its own Finally, so raising another here would
            ' notify subscribers twice.
            If Not String.IsNullOrWhiteSpace(errMsg) Then
                _iMaxWorkSet = 1
                _iMaxImgPerBatch = -1
                _iMaxImgRecognitionTemplates = 1
                _licAllowWork = False

                If needsCloudEvent Then RegisterLicenseCheckFailure()

                If Not hasError Then
                    RaiseRestriction(MelnoRo.Localizations.ckLocalizations.LProcessingLimitCrossed)
                End If
                ckConfig.TrackLog($"LicenseChk", 1, errMsg)
            End If
        End Try
    End Function

    ''' <summary>
    ''' The timestamp uses the same millisecond conversion as IsAvailable, so the stored value can
    ''' be subtracted directly from a fresh reading.
    ''' </summary>
    Private Sub RegisterLicenseCheckSuccess()
        _licLastLicenseCheckOk = True
        _licLastLicenseCheckTicks = (Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000))
    End Sub

    Private Sub RegisterLicenseCheckFailure()
        _licLastLicenseCheckOk = False
        _licLastLicenseCheckTicks = (Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000))
    End Sub

    ''' <summary>
    ''' Starts processing restriction and raise warning events to GUI and stops the processing.
    ''' Extra restriction actions to be implemented in subclasses
    ''' </summary>
    Public Sub RaiseRestriction(restriction As String)
        ' Restrictions are propagated to the event subscriptors
        RaiseEvent LicenseRestrictionDetected(restriction)

        ' Ensure restrictions stops workset processing. Even in services restrictions blocks the processing.
        Select Case WorksetProcessingState
            Case "Stopping", "Stopped", "", "Idle"
                ' Licence limits crossed, but we have already stopped the workset processing
            Case Else
                WorksetProcessStop(restriction)
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' Cloud licenses must first report a "Login" event. A failure that is only the
    ''' processing-limit message still lets the login continue, since the restriction has already
    ''' been raised, and any other failure rejects it. The configured authentication mode then
    ''' selects Windows/LDAP, Elvenix or internal users, each of which fills UserName and the admin
    ''' flags its own way.
    ''' </summary>
    Public Function Login(userName As String, userPass As String, ntDomain As String, Optional ByRef errMsg As String = "") As Boolean
        Try

            If _sAppLicType = "COMMUNITY" OrElse _sAppLicType = "FREE" OrElse _sAppLicType = "ONLINE" OrElse _sAppLicType = "SUBSCRIPTION" Then
                If Not AddEventOnCloud("Login", 0, "0", "", errMsg) Then
                    If errMsg <> MelnoRo.Localizations.ckLocalizations.LProcessingLimitCrossed Then
                        errMsg = Replace(MelnoRo.Localizations.ckLocalizations.ThUserCredentialsLoginCommunityOnlineFailed, "%sAppLicType%", _sAppLicType)
                        Return False
                    End If
                End If
            End If
            Dim sCapConfig As ThDralanexConfig = oDralanexConfig
            ' The shared credential object is switched to this instance before authentication, so
            ' it changes even when the login then fails.
            oUserCredential = Me
            Dim bAdmin As Boolean = False
            Select Case sCapConfig.AuthenticationMode

                ' Binds to LDAP with the supplied credentials and looks up the account by
                ' samAccountName. Each memberOf DN is cut down to the text between its first '='
                ' and its first ',', so "CN=Scanners,OU=Groups,DC=corp" gives "Scanners". That
                ' name is looked up wrapped in pipes, so the configured group lists must be
                ' pipe-delimited with a pipe at both ends, such as "|Scanners|Admins|".
                Case AuthenticationMode.Windows
                    Dim WadminGRP As String = sCapConfig.AuthenticationDomainAdminGroups
                    Dim WuserGRP As String = sCapConfig.AuthenticationDomainUserGroups
                    Dim directoryEntry As DirectoryEntry

                    Try
                        directoryEntry = New DirectoryEntry("LDAP://" & ntDomain, userName, userPass)
                        Dim search As DirectorySearcher = New DirectorySearcher(directoryEntry)

                        search.Filter = ("(samAccountName=" & (EscapeLdapFilterValue(userName) & ")"))
                        Dim result As SearchResult = search.FindOne()

                        ' An account the search does not find returns False with no message, so
                        ' nothing is logged for it.
                        If (result Is Nothing) Then
                            Return False
                        End If

                        Dim directoryEntry2 As DirectoryEntry = result.GetDirectoryEntry
                        Dim NumGroups As Integer = result.Properties("memberOf").Count
                        Dim fGroup As String = ""
                        Dim comma As Int32 = -1
                        Dim equal As Int32 = -1
                        Dim grp As Integer = 0
                        Dim bGrpAllowed As Boolean = False
                        ' Try to find groups for domain or local computer
                        For grp = 0 To NumGroups - 1
                            fGroup = CType(result.Properties("memberOf")(grp), String)
                            equal = fGroup.IndexOf("=", 1)
                            comma = fGroup.IndexOf(",", 1)
                            ' A DN with no '=' after its first character ends the scan of the
                            ' remaining groups. A DN with '=' but no ',' gives a negative
                            ' Substring length, which throws and is reported as a WindowsLogin
                            ' failure.
                            If equal = -1 Then Exit For
                            If (InStr(WuserGRP, "|" & fGroup.Substring(equal + 1, comma - equal - 1) & "|", CompareMethod.Text) > 0 OrElse
                                InStr(WadminGRP, "|" & fGroup.Substring(equal + 1, comma - equal - 1) & "|", CompareMethod.Text) > 0) Then
                                bGrpAllowed = True
                                ' An admin group match returns at once with bIsAdmin set. A user
                                ' group match records the name and keeps scanning, so a later
                                ' admin group can still grant admin rights.
                                If InStr(WadminGRP, "|" & fGroup.Substring(equal + 1, comma - equal - 1) & "|", CompareMethod.Text) > 0 Then
                                    bIsAdmin = True
                                    Me.UserName = userName
                                    Return True
                                Else
                                    Me.UserName = userName
                                End If
                            End If
                        Next
                        ' A bound account that belongs to no configured group falls out of the
                        ' Select and returns False with an empty errMsg.
                        If bGrpAllowed Then Return True
                    Catch ex As Exception
                        errMsg = "WindowsLogin: " & ex.Message
                        Return False
                    End Try

                ' ElvenixConnect stores the endpoint and the password for later calls. Admin
                ' status comes from the configured user list, compared with UCase so case is
                ' ignored. Login returns True whatever ElvenixProfileDownload returns; a failure
                ' there only leaves its message in errMsg for the Finally to log.
                Case AuthenticationMode.Elvenix
                    If Not ElvenixConnect(sCapConfig.AuthenticationElvenixProxy, sCapConfig.AuthenticationElvenixPreviousURL, sCapConfig.AuthenticationElvenixEndPoint, userName, userPass, errMsg) Then
                        Return False
                    End If
                    Me.UserSystem = AuthenticationMode.Elvenix
                    Me.UserName = userName
                    For Each sAdmin As String In sCapConfig.AuthenticationElvenixAdminUsers
                        If UCase(sAdmin) = UCase(userName) Then
                            bIsAdmin = True
                            Exit For
                        End If
                    Next
                    ElvenixProfileDownload(True, errMsg)
                    Return True

                ' Any mode other than Windows or Elvenix uses the internal password store.
                ' UserName is recorded even when the password is rejected, so a failed internal
                ' login still leaves the attempted name in the object.
                Case Else
                    'internal user
                    If Functions.Security.InternalAuthenticator.LoginInternalPwdUser(userName, userPass, bAdmin, errMsg) Then
                        bIsAdmin = bAdmin
                        Me.UserName = userName
                        LoadInternalWorksetRights(sCapConfig, Me.UserName)
                        Return True
                    Else
                        Me.UserName = userName
                        Return False
                    End If
            End Select
            Return False
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        Finally
            ' Runs on every exit, so a message left by a sub-step is logged even when the login
            ' succeeded.
            If Not String.IsNullOrWhiteSpace(errMsg) Then
                TrackLog("ckUser", 1, errMsg)
            End If

        End Try
    End Function

    ''' <summary>
    ''' The list is always cleared first, so an unknown user, a missing configuration or an
    ''' exception leaves no rights at all. The first user whose UserID matches, ignoring case, is
    ''' used, and its pipe list is trimmed and deduplicated: " A|B||A " gives ["A", "B"]. An empty
    ''' UserWorksets value ends the search with no rights.
    ''' </summary>
    Private Sub LoadInternalWorksetRights(sCapConfig As ThDralanexConfig, userName As String)
        Try
            UserWorksetRights.Clear()
            If sCapConfig Is Nothing OrElse sCapConfig.AuthenticationDralanexUsers Is Nothing Then Return
            For Each oUser As ThDralanexUser In sCapConfig.AuthenticationDralanexUsers
                If String.Equals(oUser.UserID, userName, StringComparison.OrdinalIgnoreCase) Then
                    If String.IsNullOrWhiteSpace(oUser.UserWorksets) Then Return
                    ' Rights are stored as a pipe separated list
                    For Each right As String In oUser.UserWorksets.Split("|"c)
                        Dim rightTrimmed As String = right.Trim()
                        If rightTrimmed <> "" Then
                            If Not UserWorksetRights.Contains(rightTrimmed) Then UserWorksetRights.Add(rightTrimmed)
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
            UserWorksetRights.Clear()
            TrackLog("ckUser", 1, $"LoadInternalWorksetRights: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Sends three create-right stored procedure requests through the generic SQL helper, in a
    ''' fixed order. Each criteria string names the procedure and its parameters as name,type,value
    ''' groups separated by '|'. The first failure stops the sequence, so rights created before it
    ''' stay created.
    ''' </summary>
    Public Function ElvenixCreateDefaultRights(ByRef errMsg As String) As Boolean
        Try
            Dim thPrefix As String = "ElvenixIntegrated"
            Dim criteriaTh As String
            Dim oDataSet As DataSet = Nothing
            ' create Right 1
            criteriaTh = "StoredProcedureName=(ISP_CK_CREATE_RIGHT) StoredProcedureParams=(RIGHT_NAME_PARAM,string,DRALANEX_ADM|RIGHT_DESC_PARAM,string,Administrar Dralanex)"
            If Not SqlGenericConnectAndGetRecordSet("ThubanExecSP", thPrefix, criteriaTh, oDataSet, errMsg) Then
                Return False
            End If
            ' create Right 2
            criteriaTh = "StoredProcedureName=(ISP_CK_CREATE_RIGHT) StoredProcedureParams=(RIGHT_NAME_PARAM,string,DRALANEX_CONFIG_ADD|RIGHT_DESC_PARAM,string,Agregar Configuraciones)"
            If Not SqlGenericConnectAndGetRecordSet("ThubanExecSP", thPrefix, criteriaTh, oDataSet, errMsg) Then
                Return False
            End If
            ' create Right 3
            criteriaTh = "StoredProcedureName=(ISP_CK_CREATE_RIGHT) StoredProcedureParams=(RIGHT_NAME_PARAM,string,DRALANEX_CONFIG_DEL|RIGHT_DESC_PARAM,string,Eliminar Configuraciones)"
            If Not SqlGenericConnectAndGetRecordSet("ThubanExecSP", thPrefix, criteriaTh, oDataSet, errMsg) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        Finally
            If Not String.IsNullOrWhiteSpace(errMsg) Then
                TrackLog("ckUser", 1, errMsg)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Fetches the user's profile rows, each a RIGHT_NAME with a RIGHT_VALUE. When the first call
    ''' fails, the same call is sent again with an extra ResultSet parameter and the alternative
    ''' notation flag is set. Three names set the admin flags; any other non-empty name is a workset
    ''' name, added to UserWorksetRights when granted "Y". When onlyRights is False, each such name
    ''' is also synchronised, whatever its value. The default rights are then created.
    ''' </summary>
    Public Function ElvenixProfileDownload(onlyRights As Boolean, ByRef errMsg As String) As Boolean
        Try
            Dim sCapConfig As ThDralanexConfig = oDralanexConfig
            Dim oDataSet As DataSet = Nothing
            Dim criteriaTh As New List(Of ThFieldValueDefinition)
            criteriaTh.Add(New ThFieldValueDefinition("IDUSER", UserName))
            If Not ThubanHttpWebExecuteSpToDataset(sCapConfig.AuthenticationElvenixProxy, sCapConfig.AuthenticationElvenixPreviousURL, sCapConfig.AuthenticationElvenixEndPoint, UserName, ElvenixHTTPPasswordDecrypted, "ISP_CK_GETUSERPROFILE", criteriaTh, oDataSet, 1, errMsg) Then
                ' Try PL/SQL (ORACLE integrated services for Elvenix - ISP_CK_GETUSERPROFILE v3 integrated with ElvenixAPI through oracle DB links)
                criteriaTh.Add(New ThFieldValueDefinition("ResultSet", "", "ResultSet"))
                If Not ThubanHttpWebExecuteSpToDataset(sCapConfig.AuthenticationElvenixProxy, sCapConfig.AuthenticationElvenixPreviousURL, sCapConfig.AuthenticationElvenixEndPoint, UserName, ElvenixHTTPPasswordDecrypted, "ISP_CK_GETUSERPROFILE", criteriaTh, oDataSet, 1, errMsg) Then
                    Return False
                End If
                ElvenixHTTPSPUseOracleNotation = True
            End If

            ' save Role Iaia config 
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                Dim sFieldName As String = CStr(oRow("RIGHT_NAME"))
                Dim sFieldValue As String = CStr(oRow("RIGHT_VALUE"))
                Select Case sFieldName

                    Case "DRALANEX_CONFIG_ADD"
                        bAdminConfigAdd = (sFieldValue = "Y")

                    Case "DRALANEX_CONFIG_DEL"
                        bAdminConfigDel = (sFieldValue = "Y")

                    Case "DRALANEX_ADM"
                        bIsAdmin = (sFieldValue = "Y")
                    Case Else
                        If sFieldName <> "" Then
                            If sFieldValue = "Y" AndAlso Not UserWorksetRights.Contains(sFieldName) Then UserWorksetRights.Add(sFieldName)
                            If Not onlyRights Then
                                If Not DralanexConfigSyncronizeDralanexCloud("ElvenixIntegrated", sFieldName, "", False, errMsg) Then
                                    ' A failed synchronisation stops at that row, so the flags and
                                    ' rights set from earlier rows remain in the object.
                                    errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncCloudFailed & CStr(oRow.ItemArray(0)) & vbCrLf & vbCrLf & "Err: " & errMsg
                                    Return False
                                End If
                            End If
                        End If
                End Select
            Next

            If Not ElvenixCreateDefaultRights(errMsg) Then
                DralanexTrackLog("DRALANEX", NameOf(ElvenixProfileDownload), 5, 5, errMsg)
                Return False
            End If

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        Finally
            If Not String.IsNullOrWhiteSpace(errMsg) Then
                TrackLog("ckUser", 1, errMsg)
            End If
        End Try
    End Function

    ''' <summary>
    ''' An endpoint starting with "[SecFile]:" is first resolved through
    ''' ElvenixDetectSecFilesAndRedirections. If it still starts with that prefix afterwards,
    ''' resolution is treated as failed. The connection settings are stored only after a successful
    ''' HTTP login, and the password goes through the ElvenixHTTPPassword setter, so it is protected
    ''' or discarded according to bElvenixRememberLogin.
    ''' </summary>
    Public Function ElvenixConnect(thHttpProxyServer As String, thHttpPreviousUrl As String, thHttpEndPoint As String, thHttpUser As String, thHttpPassword As String, ByRef errMsg As String) As Boolean
        'Wrapper para mantener compatibilidad con algunas rutinas internas de elvenix. 
        'Procede a invocar la rutina genérica
        If thHttpEndPoint.StartsWith("[SecFile]:") Then
            Dim dralanexRoot As String = ""
            Dim encodeParams As String = ""
            DraviVo.ThImgOps.ThGdip.ElvenixDetectSecFilesAndRedirections(thHttpProxyServer, thHttpPreviousUrl, thHttpEndPoint, dralanexRoot, encodeParams, False)
            If thHttpEndPoint.StartsWith("[SecFile]:") Then
                errMsg = thHttpEndPoint & "not found"
                Return False
            End If
        End If
        If ElvenixHttpLogin(thHttpProxyServer, thHttpPreviousUrl, thHttpEndPoint, thHttpUser, thHttpPassword, 1, errMsg) Then
            ElvenixHttpProxyServer = thHttpProxyServer
            ElvenixHttpPreviousURL = thHttpPreviousUrl
            ElvenixHttpEndPoint = thHttpEndPoint
            ElvenixHttpUser = thHttpUser
            ElvenixHTTPPassword = thHttpPassword
            UserName = thHttpUser
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Uses the stored connection to run a class search. Only the success of the call matters; the
    ''' list of classes is discarded.
    ''' </summary>
    Public Function ElvenixTestIntegratedConnection(ByRef errMsg As String) As Boolean
        Dim lClass As New List(Of String)
        If Not ThubanJsonServices.ThubanUserGetClasses(ElvenixHttpProxyServer, ElvenixHttpPreviousURL, ElvenixHttpEndPoint, ElvenixHttpUser, ElvenixHTTPPasswordDecrypted, "search", lClass, 1, errMsg) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Calls the stored procedure over the stored connection and appends one ThFieldValue per
    ''' "result" element, read in the same KEY/VALUE layout as AddEventOnCloud. outputFields must be
    ''' an existing list supplied by the caller, and pairs already in it are kept.
    ''' </summary>
    Public Function ElvenixExecSP(storedProcedure As String, inputParams As List(Of ThFieldValueDefinition), outputFields As List(Of ThFieldValue), errMsg As String) As Boolean
        Try
            Dim XMLDocument As XmlDocument = Nothing
            If Not ThubanHttpWebExecuteSP(ElvenixHttpProxyServer, ElvenixHttpPreviousURL, ElvenixHttpEndPoint, ElvenixHttpUser, oUserCredential.oAddressBook.DecodeConfig(ElvenixHTTPPassword), storedProcedure, inputParams, XMLDocument, 3, errMsg) Then
                Return False
            End If
            For Each oNode As XmlNode In XMLDocument.ChildNodes
                If TypeOf oNode Is XmlElement Then
                    For Each resultNode As XmlNode In oNode.ChildNodes   ' El node capta es "result"
                        If String.Equals(resultNode.LocalName, "result", StringComparison.OrdinalIgnoreCase) Then
                            Dim rField As New ThFieldValue
                            For Each Node As XmlNode In resultNode.ChildNodes ' Los fields tiene subnodes

                                Select Case Node.LocalName.ToUpperInvariant()

                                    Case "KEY"
                                        rField.FieldName = Node.InnerText

                                    Case "VALUE"
                                        rField.FieldValue = Node.InnerText

                                End Select
                            Next
                            outputFields.Add(rField)
                        End If
                    Next
                End If
            Next
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Example: "A=1|B=x=y|junk" sends A="1" and B="x=y", because each piece is split at its first
    ''' '=', while "junk" has no '=' and is skipped. Every parameter is sent with the type "String",
    ''' and the response document is not read.
    ''' </summary>
    Public Function ElvenixExecSPWithCriteriaStream(storedProcedure As String, criteriaStream As String, ByRef errMsg As String) As Boolean
        Dim oFields As New List(Of ThFieldValueDefinition)
        Dim xmlDoc As XmlDocument = Nothing
        Try
            For Each param As String In Split(criteriaStream, "|")
                If InStr(param, "=") > 0 Then
                    Dim field As New ThFieldValueDefinition(Mid(param, 1, InStr(param, "=") - 1), Mid(param, InStr(param, "=") + 1), "String")
                    oFields.Add(field)
                End If
            Next

            If ThubanHttpWebExecuteSP(ElvenixHttpProxyServer, ElvenixHttpPreviousURL, ElvenixHttpEndPoint, ElvenixHttpUser, oUserCredential.oAddressBook.DecodeConfig(ElvenixHTTPPassword), storedProcedure, oFields, xmlDoc, 3, errMsg) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

#Region "Capture Elvenix directories"
    ''' <summary>
    ''' Collects the top-level files of each pipe-separated directory (subfolders are not included)
    ''' into one list, zips them under a fresh GUID name in the Temp folder, and uploads the archive
    ''' as a ZIP item over the stored connection. A directory that does not exist makes GetFiles
    ''' throw, which returns False with the exception message.
    ''' </summary>
    Public Function ElvenixCompressAndPublishDirectories2Elvenix(listOfDirs As String, elvenixItemClass As String, elvenixItemFields As String, failIfMultipleMatches As Boolean, elvenixItemName As String, elvenixItemFieldsUpdatePrevious As String, ByRef errMsg As String) As Boolean
        Try
            Dim path As String = RootPathGet() & "\Temp\"
            Dim zipFn As String = Guid.NewGuid.ToString
            Dim aFiles2Zip As New List(Of String)
            Dim uploadType As String = "ZIP"
            For Each sDir As String In Split(listOfDirs, "|")
                For Each sDoc As String In Directory.GetFiles(sDir)
                    aFiles2Zip.Add(sDoc)
                Next
            Next
            If DralanexCompressFiles(path, zipFn, aFiles2Zip, errMsg) Then
                If ThubanHttpWebItemUpdateOrCreate(ElvenixHttpProxyServer, ElvenixHttpPreviousURL, ElvenixHttpEndPoint, ElvenixHttpUser, oUserCredential.oAddressBook.DecodeConfig(ElvenixHTTPPassword), elvenixItemClass, elvenixItemFields, failIfMultipleMatches, elvenixItemName, elvenixItemFields, elvenixItemFieldsUpdatePrevious, path & zipFn, uploadType, 1, errMsg) Then
                    Return True
                Else
                    errMsg = MelnoRo.Localizations.ckLocalizations.Thuban_CheckConectionFailed & errMsg
                End If
            Else
                errMsg = MelnoRo.Localizations.ckLocalizations.ThCaptikaConfigThubanConfigZipFailed & vbCrLf & errMsg
            End If
            Return False
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Acceso a los worksets administrados por CK - 20180403"
    ' Get a list of worksets based on config constraints
    Public Function WorksetsGetList(onlyServices As Boolean, onlyInAgenda As Boolean) As List(Of String)
        Dim sCriteriaValue As String = ""
        Try
            Dim DralanexRoot As String = RootPathGet()
            Dim alOut As New List(Of String)
            Dim maxWorksets As Integer = oUserCredential.GetMaxWorksets()

            ' Make sure the root directory exists
            If IO.Directory.Exists(DralanexRoot) Then
                ' XML files in the batches directory are workset definitions
                Dim aBatches() As String = Directory.GetFiles(RootPathGet() & "Batches")

                For Each sBatch As String In aBatches
                    If IO.Path.GetExtension(sBatch).ToUpper = ".XML" Then
                        Dim worksetName = Path.GetFileNameWithoutExtension(sBatch)

                        If maxWorksets > 0 AndAlso alOut.Count >= maxWorksets Then Exit For
                        If worksetName <> "" Then
                            If onlyServices Then
                                Dim sChkService As String = ""
                                ' A workset counts as a service only when chkService reads "True",
                                ' ignoring case. A missing key, or any error reading its XML,
                                ' excludes it rather than stopping the listing.
                                If Not WorksetGetConfig(worksetName, "chkService", sChkService, sCriteriaValue) OrElse sChkService <> "True" Then
                                    Continue For
                                End If
                            End If
                            If Not onlyInAgenda OrElse WorksetVerifyAgenda(worksetName, 0, sCriteriaValue) Then
                                alOut.Add(worksetName)
                                ' Create the working folder of a workset that only has its config (workset import)
                                If Not Directory.Exists(DralanexRoot & "Batches" & Path.DirectorySeparatorChar & worksetName) Then
                                    Directory.CreateDirectory(DralanexRoot & "Batches" & Path.DirectorySeparatorChar & worksetName)
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            Return alOut
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The whole workset XML is loaded on every call. The keys are then scanned with = instead of a
    ''' dictionary lookup, which makes the key match case-insensitive under Option Compare Text. A
    ''' missing key returns False, and callers give that different meanings: WorksetVerifyAgenda
    ''' treats a missing schedule switch as "no schedule".
    ''' </summary>
    Public Function WorksetGetConfig(worksetName As String, configKey As String, ByRef configValue As String, ByRef errMsg As String) As Boolean
        Try
            If String.IsNullOrEmpty(worksetName) Then
                errMsg = "WorksetGetConfig: Invalid (void) workset name"
                Return False
            End If
            Dim sXmlFn = RootPathGet() & "Batches" & Path.DirectorySeparatorChar & worksetName & ".xml"
            If Not File.Exists(sXmlFn) Then
                errMsg = "Workset XML Definition not found: " & sXmlFn
                Return False
            End If

            Dim dOut As New Dictionary(Of String, String)
            If Not ConfigXMLGet(sXmlFn, dOut, errMsg) Then Return False

            For Each kv In dOut
                If kv.Key = configKey Then
                    configValue = kv.Value
                    Return True
                End If
            Next
            errMsg = "WorksetGetConfig: config key '" & configKey & "' not found in workset '" & worksetName & "'"
            Return False
        Catch e As Exception
            errMsg = "WorksetGetConfig: " & e.Message
            TrackEx(e)
            Return False
        End Try
    End Function

    ' Helper - not exposed on the Interface - Remove aged directories and files
    Public Function WorksetCleanDirsWithAgeCriteria(dirName As String, ageHours As Integer, ByRef errMsg As String) As Boolean
        Try
            For Each sDir In Directory.GetDirectories(dirName)
                Try
                    Dim deleteIt As Boolean = False
                    If DateDiff(DateInterval.Hour, Directory.GetCreationTime(sDir), Now) > ageHours AndAlso
                    DateDiff(DateInterval.Hour, Directory.GetLastWriteTime(sDir), Now) > ageHours Then
                        deleteIt = True
                        For Each sFile In Directory.GetFiles(sDir)
                            If DateDiff(DateInterval.Hour, File.GetCreationTime(sFile), Now) < ageHours OrElse
                               DateDiff(DateInterval.Hour, File.GetLastWriteTime(sFile), Now) < ageHours Then
                                deleteIt = False
                                Exit For
                            End If
                        Next
                        If deleteIt Then
                            Directory.Delete(sDir, True)
                            DralanexTrackLog("DRALANEX", "WorksetCleanDir", 6, 6, "Deleting directory:" & sDir)
                        End If
                    End If
                Catch ex As Exception
                    DralanexTrackLog("DRALANEX", "WorksetCleanDir", 3, 3, "Error deleting directory:" & sDir & " ErrDesc: " & ex.Message)
                End Try
            Next
            For Each sFile In Directory.GetFiles(dirName)
                Try
                    If DateDiff(DateInterval.Hour, File.GetCreationTime(sFile), Now) > ageHours OrElse
                               DateDiff(DateInterval.Hour, File.GetLastWriteTime(sFile), Now) > ageHours Then
                        File.Delete(sFile)
                        DralanexTrackLog("DRALANEX", "WorksetCleanDir", 6, 6, "Deleting file:" & sFile)
                    End If
                Catch ex As Exception
                    DralanexTrackLog("DRALANEX", "WorksetCleanDir", 3, 3, "Error deleting file:" & sFile & " ErrDesc: " & ex.Message)
                End Try
            Next
            DralanexTrackLog("DRALANEX", "WorksetCleanDir", 5, 5, "Directory cleaned:" & dirName)
            Return True
        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "WorksetCleanDir", 3, 3, "ErrDesc: " & ex.Message)
            Return False
        End Try
    End Function

    ' Interface function to delete aged directories and files
    Public Function WorksetCleanDirs(Optional ByVal deepClean As Boolean = False, Optional ByRef errMsg As String = "") As Boolean
        Dim stage As String = "VerifyDirs"
        Try

            Dim DralanexRoot As String = RootPathGet()
            Dim result As String = ""
            DralanexRootCreateSubdirs(DralanexRoot, result)
            stage = "ControlConcurrency"
            Try
                ' When both processes are running, deep cleaning is switched off and a message is
                ' logged, but the ordinary age-based cleaning still runs.
                Dim oDralanex() As Process = Process.GetProcessesByName("Dralanex")
                Dim oDralanexService() As Process = Process.GetProcessesByName("PrilaBex")
                If oDralanex.Length > 0 AndAlso oDralanexService.Length > 0 Then
                    errMsg = "Service and DesktopApp are running at the same time"
                    DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Stage: " & errMsg)
                    deepClean = False ' Deep clean is REALLY dangerous if you run it with both applications concurrently
                End If
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Stage: " & errMsg)
            End Try
            ' GetConfig reads the configuration again. If it returns Nothing, this property access
            ' throws and the outer Catch reports the stage as ControlConcurrency.
            Dim cleanAge As Integer = GetConfig().CleanAgeTempDir

            'Eliminar el directorios de datos temporales
            stage = "TempDir"
            Try
                Dim dataPath As String = DralanexRoot & "Temp"
                If Directory.Exists(dataPath) Then
                    ' A deep clean removes the whole Temp tree at once; otherwise only entries
                    ' older than CleanAgeTempDir hours are removed.
                    If deepClean Then
                        Directory.Delete(dataPath, True)
                    Else
                        WorksetCleanDirsWithAgeCriteria(dataPath, cleanAge, errMsg)
                    End If
                End If
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Tmp.Stage: " & errMsg)
            End Try

            'Eliminar el directorio del cache por workset
            Try
                stage = "TempCache"
                If Directory.Exists(DralanexRoot & "TempCache") Then
                    ' Each cache subfolder is named after its workset, and that name gets the
                    ' workset's own cache age. An age left at 0 removes any entry whose times have
                    ' crossed at least one hour boundary.
                    For Each dirPath In Directory.GetDirectories(DralanexRoot & "TempCache")
                        Dim wsName As String = IO.Path.GetFileName(dirPath.TrimEnd("\"c))
                        Dim cacheWorksetAge As Integer = 0
                        Dim errCacheMsg As String = ""
                        Call CheckCacheEnabled(wsName, cacheWorksetAge, errCacheMsg)
                        WorksetCleanDirsWithAgeCriteria(dirPath, cacheWorksetAge, errMsg)
                    Next
                End If
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Cache.Stage: " & errMsg)
            End Try

            'Eliminar assemblys de tipo customización
            Try
                stage = "ScriptingDll"
                Dim dataPath As String = DralanexRoot & "Customize"
                If Directory.Exists(dataPath) Then
                    Try
                        Dim aFiles() As String = Directory.GetFiles(dataPath)
                        For Each sFile As String In aFiles
                            ' Under Option Compare Text this also matches ".dll". A file still
                            ' locked, for example a component in use by a running workset, is left
                            ' for a later run.
                            If Path.GetExtension(sFile) = ".DLL" Then
                                ' Test for lock-file before trying to delete. Could fail with a workset regeneration with dynamic components /scripts
                                If Not FileIsLocked(sFile) Then
                                    File.Delete(sFile)
                                End If
                            End If
                        Next

                    Catch ex As Exception
                        errMsg = ex.Message
                        DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Dll.Stage: " & errMsg)
                    End Try
                End If
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Dll.Stage: " & errMsg)
            End Try

            'Eliminar el directorios de jobs temporales
            Try
                stage = "JobsTemp"
                Dim dataPath As String = DralanexRoot & "JobsTemp"
                If Directory.Exists(dataPath) Then
                    ' A deep clean empties JobsTemp by deleting and recreating it; otherwise the
                    ' age-based cleaning uses CleanAgeTempDir.
                    If deepClean Then
                        Directory.Delete(dataPath, True)
                        Directory.CreateDirectory(dataPath)
                    Else
                        WorksetCleanDirsWithAgeCriteria(dataPath, cleanAge, errMsg)
                    End If
                End If
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "Jobs.Stage: " & errMsg)
            End Try

            'Eliminar el directorio de entrada al API
            Try
                stage = "APIDone"
                Dim dataPath As String = DralanexRoot & "JobsAPIDone"
                ' Finished API jobs have their own retention setting, CleanJobsDone, separate from
                ' the temporary folders.
                Dim cleanDone As Integer = GetConfig().CleanJobsDone
                If Directory.Exists(dataPath) Then
                    WorksetCleanDirsWithAgeCriteria(dataPath, cleanDone, errMsg)
                End If
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "WorksetClean", 3, 3, "JobsDone.Stage: " & errMsg)
            End Try

            ' Eliminar directorios de Batch que no tengan la definición .XML
            stage = "EmptyBatches"
            ' Services skip this stage. Any subfolder of a workset's batch folder without
            ' BatchDefinition.xml is deleted. Listing Batches is not inside a Try, so a missing
            ' Batches folder reaches the outer Catch with stage EmptyBatches and returns False.
            If Not ckConfig.runningAsService Then
                For Each sDir In Directory.GetDirectories(DralanexRoot & "Batches")
                    For Each sSubDir In Directory.GetDirectories(sDir)
                        Try
                            If Not File.Exists(Path.Combine(sSubDir, "BatchDefinition.xml")) Then
                                Directory.Delete(sSubDir, True)
                                DralanexTrackLog("DRALANEX", "WorksetCleanDir", 3, 1, "EmptyBatches: " & sSubDir & ". ErrDesc: Directory without .XML")
                            End If
                        Catch ex As Exception
                            DralanexTrackLog("DRALANEX", "WorksetCleanDir", 3, 1, "EmptyBatches: " & sSubDir & ". ErrDesc: " & ex.Message)
                        End Try
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            DralanexTrackLog("DRALANEX", $"WorksetClean.{stage}", 3, 1, errMsg)
            Return False
        End Try
    End Function

    ' Delete and recreate Batches and ImageTemplates
    Public Function WorksetCleanConfigs(ByRef errMsg As String) As Boolean
        Try
            Dim DralanexRoot As String = RootPathGet()
            If Directory.Exists(DralanexRoot) Then
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(DralanexRoot & "Batches", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(DralanexRoot & "ImageTemplates", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

                Directory.CreateDirectory(DralanexRoot & "Batches")
                Directory.CreateDirectory(DralanexRoot & "ImageTemplates")
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            DralanexTrackLog("DRALANEX", "WorksetCleanConfigs", 3, 1, errMsg)
            Return False
        End Try
    End Function


#End Region

#Region "API for Processing Worksets Instructions"
    ''' <summary>
    ''' Wrapper to process all worksets
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WorksetProcessAll(ByRef errMsg As String) As Boolean
        Try
            ' Guardian global state is general behavior in dynamic workset state control
            GuardianPurge()
            ' Workset blacklist is dynamic workset (file) state control
            ckWorksetProcess.BlackListPurge(100000)

            'Delegar en el framework para controlar multithread
            If ckConfig.oDralanexConfig.ServiceWorksetThreads > 1 Then
                Return WorksetProcessAllMultiThread(ckConfig.oDralanexConfig.ServiceWorksetThreads, errMsg)
            Else
                Return WorksetProcessAllSingleThread(errMsg)
            End If
        Catch ex As Exception
            errMsg = "WorksetProcessAll.Err: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Worksets into the configurated service directory are processed automatically in a serial pattern
    ''' </summary>
    ''' <remarks></remarks>
    Public Function WorksetProcessAllSingleThread(ByRef errMsg As String) As Boolean
        ''VERIFICAR ESTADO

        Dim alWorksets As New List(Of String)
        Try
            If WorksetProcessingState = "Stopping" OrElse Not IsAvailable(errMsg) Then
                errMsg = If(errMsg = "", "WorksetProcessAll.Err: Halted by user", errMsg)
                WorksetProcessingStateMsg = errMsg
                WorksetProcessingState = "Stopped"
                Return False
            End If
            If WorksetProcessingState <> "Idle" AndAlso WorksetProcessingState <> "" AndAlso WorksetProcessingState <> "Stopped" Then
                errMsg = "Process already running"
                Return False
            End If
            If WorksetProcessingState = "Stopping" Then
                WorksetProcessingStateMsg = ""
                WorksetProcessingState = "Stopped"
                ' Workset processing stoped by user
                errMsg = "Halted by user"
                Return False
            End If

            WorksetProcessingState = "Queuing"
            WorksetProcessingStateMsg = "Getting workset list..."
            ' Get list of worksets
            alWorksets = WorksetsGetList(True, False)
            If alWorksets Is Nothing Then
                errMsg = "WorksetProcessAll.GetList: no workset to process!"
                Return False
            Else
                For Each workset In alWorksets

                    If WorksetProcessingState = "Stopping" OrElse WorksetProcessingState = "Stopped" OrElse Not IsAvailable(errMsg) Then
                        errMsg = If(errMsg = "", "WorksetProcessAll.Err: Halted by user", errMsg)
                        WorksetProcessingStateMsg = errMsg
                        WorksetProcessingState = "Stopped"
                        Return False
                    End If
                    ' The 20 here is only a starting value: WorksetVerifyAgenda overwrites it,
                    ' with 20 when no schedule applies or the NoItems of the matching schedule
                    ' line.
                    Dim workItems As Integer = 20
                    If WorksetVerifyAgenda(workset, workItems, errMsg) Then
                        ' Go for the workset processing
                        WorksetProcess(workset, workItems, errMsg)
                    End If
                Next

            End If
            Return True

        Catch ex As Exception
            errMsg = "WorksetProcessAllSingleThread.Err: " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            If WorksetProcessingState = "Stopping" Then
                errMsg = If(errMsg = "", "Halted by user", errMsg)
                WorksetProcessingStateMsg = errMsg
                WorksetProcessingState = "Stopped"
            End If
            If WorksetProcessingState <> "Stopped" Then WorksetProcessingState = "Idle"
            If WorksetProcessingState <> "Stopped" Then
                WorksetProcessingStateMsg = ""
            End If
            If WorksetProcessAllSingleThread Then
                DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Fin procesamiento...")
            Else
                DralanexTrackLog("DRALANEX", "WorksetProcess", 3, 1, "El procesamiento se ha detenido Error: " & errMsg)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Requires server mode and runs at least two worksets at once. Each launch pass reloads the
    ''' workset list and starts one thread per eligible workset; GoTo Reloop after every start means
    ''' at most one thread is started per pass. The inner loop then reaps finished threads, honours
    ''' a stop once all threads have ended, goes back to launching when some workset not running has
    ''' work on its agenda, and otherwise waits until every thread has finished.
    ''' </summary>
    Public Function WorksetProcessAllMultiThread(iWorksetParallelprocess As Integer, ByRef errMsg As String) As Boolean
        Dim workItems As Integer
        Dim pendingItems As Integer
        Try
            'Multithread requires servers
            If Not IsServerModeEnabled() Then
                errMsg = "License Server Failed. You need a license server to run Dralanex as Services"
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, errMsg)
                Return False
            End If
            'Raise the minium number of threads
            If iWorksetParallelprocess < 2 Then
                iWorksetParallelprocess = 2
            End If

            'Crear una lista con el número de WorkSets permitidos en paralelo
            Dim dThreads As New Dictionary(Of String, System.Threading.Thread)

Reloop:
            While True

                ''VERIFICAR ESTADO
                Dim alWorksets As List(Of String) = WorksetsGetList(True, False)
                Dim threadRemoved As Boolean
                Try
                    If alWorksets Is Nothing Then
                        errMsg = "WorksetProcessAllMultiThread.GetList: no workset to process!"
                        Return True
                    End If

                    'Lanza el número de threads hasta alcanzar el límite configurado
                    For Each workset In alWorksets
                        ' A workset is launched only while no stop is pending, a thread slot is
                        ' free, it is not already running and its agenda allows it now. The thread
                        ' procedure checks the agenda again to find out how many items to take.
                        If WorksetProcessingState <> "Stopping" AndAlso WorksetProcessingState <> "Stopped" AndAlso dThreads.Count < iWorksetParallelprocess AndAlso
                           Not dThreads.ContainsKey(workset) AndAlso WorksetVerifyAgenda(workset, workItems, errMsg) Then
                            ' Worksets treatment consumes a lot of resources
                            ' We need to create a real thread for each workset
                            Dim ThreadWorkset As New System.Threading.Thread(AddressOf WorksetProcessThread)
                            dThreads.Add(workset, ThreadWorkset)
                            ThreadWorkset.Start(workset)
                            ' Remove the workset from the list and look for the next one
                            alWorksets.Remove(workset)
                            ' The jump leaves the For Each straight after the list was changed, so
                            ' the modified list is never enumerated again, and Reloop starts with
                            ' a freshly loaded list.
                            GoTo Reloop
                        End If
                    Next
                Catch ex As Exception
                End Try

CheckThreads:
                While True
                    'Monitorear el estado de los threads
                    threadRemoved = False
                    For Each item As KeyValuePair(Of String, System.Threading.Thread) In dThreads
                        If Not item.Value.IsAlive Then
                            ' Removing an entry invalidates the dictionary enumerator, so the scan
                            ' restarts from CheckThreads immediately instead of continuing.
                            dThreads.Remove(item.Key)
                            GoTo CheckThreads
                        End If
                    Next

                    If threadRemoved Then Thread.Sleep(1000)

                    ' A stop is reported only after every running thread has finished, so no
                    ' workset is abandoned half done.
                    If (WorksetProcessingState = "Stopping" OrElse WorksetProcessingState = "Stopped") AndAlso dThreads.Count = 0 Then
                        WorksetProcessingStateMsg = "Halted by user"
                        WorksetProcessingState = "Stopped"
                        'Workset processing stoped by user
                        errMsg = "WorksetProcessAllMultiThread.Err: Halted by user"
                        Return False
                    End If

                    'Relanza el siguiente workset que tenga trabajo pendiente y un thread disponible
                    For Each workset In alWorksets
                        ' Any workset that is not running and whose agenda now allows work sends
                        ' control back to Reloop after a short pause; this is how worksets that
                        ' become due while others run get picked up.
                        If WorksetProcessingState <> "Stopping" AndAlso WorksetProcessingState <> "Stopped" AndAlso dThreads.Count <= iWorksetParallelprocess AndAlso
                           Not dThreads.ContainsKey(workset) AndAlso
                           WorksetVerifyAgenda(workset, pendingItems, errMsg) Then
                            Thread.Sleep(300)
                            GoTo Reloop
                        End If
                    Next

                    If dThreads.Count > 0 Then
                        Thread.Sleep(300)
                    Else
                        Exit While
                    End If
                End While

                Exit While
            End While

            Return True

        Catch ex As Exception
            errMsg = "WorksetProcessAsync_FileSystem.Err: " & ex.Message
            TrackEx(ex)
        Finally
            If WorksetProcessingState = "Stopping" Then
                WorksetProcessingStateMsg = "Halted by user"
                WorksetProcessingState = "Stopped"
                'Workset processing stoped by user
                errMsg = "WorksetProcessAll.Err: Halted by user"
            End If
            If WorksetProcessingState <> "Stopped" Then WorksetProcessingState = "Idle"
            WorksetProcessingStateMsg = ""
            If WorksetProcessAllMultiThread Then
                DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Fin procesamiento...")
            Else
                DralanexTrackLog("DRALANEX", "WorksetProcess", 3, 1, "El procesamiento se ha detenido Error: " & errMsg)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuest stop of batch processing from Client side
    ''' </summary>
    ''' <returns>True if Stop method execution ok</returns>
    ''' <remarks>Worksets processing instructions interface</remarks>
    Public Function WorksetProcessStop(Optional stopMessage As String = "Stop requested by user") As Boolean
        Try
            WorksetProcessingStateMsg = stopMessage
            WorksetProcessingState = "Stopping"
            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For the evt,the publish workset destinations check is base on test capture
    ''' </summary>
    ''' <param name="worksetOrigin"></param>
    ''' <param name="workset"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WorksetCheckDestination(worksetOrigin As String, workset As String, ByRef errMsg As String) As Boolean
        Dim oServiceBatch As New ThBatch
        Try
            oServiceBatch.bPreventSaving = True
            If Not oServiceBatch.BatchStartup(workset, "JobsTemp", workset & "_" & Guid.NewGuid.ToString, errMsg) Then
                errMsg = "WorksetProcess.Startup: " & errMsg
                oServiceBatch.TrackLog("DRALANEX", "CheckServicesInit", 3, 3, "Workset: " & workset & " Error: " & errMsg)
                Return False
            End If
            If Not oServiceBatch.CheckPublishDestinations(worksetOrigin, errMsg) Then
                oServiceBatch.TrackLog("DRALANEX", "CheckServices", 3, 3, "Workset: " & workset & " Error: " & errMsg)
                Return False
            End If
            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        Finally
            oServiceBatch.BatchDelete(True, "")
        End Try
    End Function

    ''' <summary>
    ''' Processes a workset
    ''' </summary>
    ''' <param name="workset">Workset name (Case sensitive)</param>
    ''' <param name="processWorkitems">Maximum number of input items to be processed</param>
    ''' <returns>True if the workset has been properly processed, False if something went wrong</returns>
    Public Function WorksetProcess(workset As String, Optional processWorkitems As Integer = 20, Optional ByRef errMsg As String = "") As Boolean
        Dim oBatch As ThBatch = Nothing
        Dim captureFilter As String = ""
        Dim sBatchName As String
        Dim sFileName As String = ""
        Dim iOkitems As Integer = 0, iDocs As Integer = 0, iPages As Integer = 0
        Dim t0 As Date = Now()
        Try
            errMsg = ""

            If Not IsServerModeEnabled() Then
                errMsg = "License Server Failed. You need a license server to run Dralanex as Services"
                DralanexTrackLog("DRALANEX", "WorksetProcess.Lic", 1, 1, errMsg)
                Return False
            End If
            Dim dConfig As Dictionary(Of String, String) = Nothing
            If Not ConfigWorksetGet(workset, dConfig) Then
                errMsg = "Unable to get config dictionary for workset"
                DralanexTrackLog("DRALANEX", "WorksetProcess.GetConfigs", 1, 1, "Workset: " & workset & " Error: " & errMsg)
                Return False
            End If

            ' Processing is skipped when the guardian rejects the workset's run restriction; the
            ' guardian's text is returned in errMsg.
            If dConfig.ContainsKey("cmbServiceRunRestrictions") AndAlso
                     Not GuardianAPICheckState(dConfig.Item("cmbServiceRunRestrictions"), errMsg) Then
                Return False
            End If
            Dim def2Aut As String = ""
            If dConfig.ContainsKey("txtCodeScript") AndAlso dConfig.Item("txtCodeScript") <> "" Then
                'Support for batch release instructions, execute PowerScripts to debug or to customize behavior
                If Not ckScripting.DralanexScripting.ExecuteScripting(dConfig.Item("txtCodeScript"), "SrvWorksetProcess_BeforeCapture", Nothing, Nothing, False, def2Aut, 0, 0, "", errMsg, 0) Then
                    DralanexTrackLog("DRALANEX", "Scripting", 1, 1, "Workset: " & workset & " BeforeCaptureError: " & errMsg)
                    Return False
                End If
            End If

            ' From here the workset's name travels in every state-change event, until the Finally
            ' clears it.
            WorkestProcessingName = workset
            If WorksetProcessingState = "Stopping" Then
                WorksetProcessingStateMsg = "Halted by user"
                WorksetProcessingState = "Stopped"
                'Workset processing stoped by user
                errMsg = "WorksetProcessAll.Err: Halted by user"
                Return False
            End If
            ' Check configuration for workset as PUBLISH SOURCE

            If dConfig.ContainsKey("chkElvenixImport") AndAlso dConfig.Item("chkElvenixImport") = "True" Then
                captureFilter = "Elvenix"
            ElseIf dConfig.ContainsKey("chkEmailInput") AndAlso dConfig.Item("chkEmailInput") = "True" Then
                captureFilter = "Email"
            ElseIf dConfig.ContainsKey("chkSharepointInput") AndAlso dConfig.Item("chkSharepointInput") = "True" Then
                captureFilter = "Sharepoint"
            ElseIf dConfig.ContainsKey("chkFTPInput") AndAlso dConfig.Item("chkFTPInput") = "True" Then
                captureFilter = "FTP"
            Else
                captureFilter = "File"
            End If

            ' For payload destination ensure send permissions before initiating the capture
            If Not WorksetCheckDestination(captureFilter, workset, errMsg) Then
                Return False
            End If

            Select Case captureFilter
                Case "File"
                    Return WorksetProcessAsyncFileSystem(workset, processWorkitems, errMsg)
                Case "Elvenix"
                    Return WorksetProcessAsyncElvenix(workset, processWorkitems, errMsg)
            End Select

            For wI As Integer = 1 To processWorkitems
                errMsg = ""
                If WorksetProcessingState = "Stopping" Then
                    WorksetProcessingStateMsg = "Halted by user"
                    WorksetProcessingState = "Stopped"
                    'Workset processing stoped by user
                    errMsg = "WorksetProcessAll.Err: Halted by user"
                    Return False
                End If
                sFileName = ""

                'Creación de objetos de trabajo
                oBatch = New ThBatch
                oBatch.bPreventSaving = True

                ' Create the batch definition
                sBatchName = workset & "_" & Guid.NewGuid.ToString
                If Not oBatch.BatchStartup(workset, "JobsTemp", sBatchName, errMsg) Then
                    errMsg = "WorksetProcess.Startup: " & errMsg
                    DralanexTrackLog("DRALANEX", "WorksetProcess.Startup", 1, 1, "Workset: " & workset & " Error: " & errMsg)
                    Return False
                End If
                oBatch.BatchState = "CAPTURING"
                Dim bResult As Boolean

                Select Case captureFilter
                    Case "Elvenix"
                        bResult = oBatch.CaptureFromElvenix(errMsg, False, 1, sFileName)

                    Case "Sharepoint"
                        bResult = oBatch.CaptureFromSharepoint(errMsg, False, 1, sFileName)

                    Case "Email"
                        Return oBatch.CaptureFromMail(errMsg, False, processWorkitems, True, sFileName)

                    Case "File" 'Local file system capture filters - Override default to persist
                        oBatch.oThBatchReleaseInstructions.CaptureFileSystem.bInputDeleteOnImport = False
                        bResult = oBatch.CaptureFromFileSystem(oBatch.oThBatchReleaseInstructions.CaptureFileSystem, 1, sFileName, errMsg)

                    Case "FTP"
                        Return oBatch.CaptureFromFtp(errMsg, False, processWorkitems, True, sFileName, False)
                End Select
                'Resultados de la captura
                If bResult AndAlso oBatch.Documents.Count = 0 Then
                    'Empty elvenix result set, end of capture
                    Exit For
                End If
                If bResult AndAlso sFileName = "" Then
                    bResult = False
                    errMsg = "Unable to captured ItemID"
                End If
                If Not bResult Then
                    ' A "CODE: 10-MSG" reply or the no-documents-to-import message is treated as
                    ' the normal end of input, so the item is not moved or reported as failed,
                    ' although the method still returns False.
                    If Not errMsg.Contains("CODE: 10-MSG") AndAlso errMsg <> "No se han encontrado documentos para importar de Elvenix" Then
                        WorksetProcessError(errMsg, oBatch, captureFilter, sFileName, True, True)
                    End If
                    Return False
                End If
                'Validación de la captura
                Dim iNoPages As Integer = 0
                Dim iNoImages As Integer = 0
                Dim sValidationMsg As String = ""
                If Not oBatch.BatchValidate(0, errMsg, iNoPages, iNoImages, sValidationMsg) Then
                    WorksetProcessError(errMsg, oBatch, captureFilter, sFileName, True, True)
                    ' A failed validation or publish hands the batch to WorksetProcessError, which
                    ' moves or reports the item and deletes the batch, and the loop then moves on
                    ' to the next item.
                    Continue For
                End If

                'Publicación de la captura
                Dim iItemID As Long = iNoPages, iFailItemID As Long = iNoImages
                If Not oBatch.BatchPublish("", iItemID, iFailItemID, sValidationMsg, errMsg) Then
                    WorksetProcessError(errMsg, oBatch, captureFilter, sFileName, True, True)
                    Continue For
                End If

                iOkitems += 1
                iPages += oBatch.PageCounter
                iDocs += oBatch.DocumentsCount

                'Manejo de la persistencia
                Select Case captureFilter
                    Case "Elvenix"
                    Case "File"
                        If IO.File.Exists(sFileName) Then
                            IO.File.Delete(sFileName)
                            If IO.File.Exists(sFileName) Then
                                DralanexTrackLog("DRALANEX", "WorksetProcess.DeleteProcessed", 1, 1, "Workset: " & workset & " Batch: " & sBatchName & " FileName: " & sFileName & " archivo procesado no pudo ser depurado!")
                            End If
                        Else
                            DralanexTrackLog("DRALANEX", "WorksetProces.DeleteProcessed", 1, 1, "Workset: " & workset & " Batch: " & sBatchName & " FileName: " & sFileName & " archivo no encontrado para su depuración")

                        End If
                End Select
                'Eliminar batch
                If Not oBatch.BatchDelete(True, errMsg) Then
                    errMsg = "WorksetProcess.Delete: " & errMsg
                    DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & " Batch: " & sBatchName & " FileName: " & sFileName & " Error: " & errMsg)
                Else
                    oBatch = Nothing
                End If
            Next


            DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Workset: " & workset & " Ok Items:" & iOkitems & " Docs: " & iDocs & " Pages: " & iPages &
                            " Sec/Pages: " & Format(DateDiff(DateInterval.Second, t0, Now) / iPages, "###0.00"))
            Return True
        Catch ex As Exception
            errMsg = "WorksetProcess.Err: " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            Try
                If oBatch IsNot Nothing Then
                    If Directory.Exists(oBatch.WorkingPath) Then
                        If oBatch.BatchDelete(True, errMsg) Then
                            oBatch = Nothing
                        Else
                            errMsg = "WorksetProcess.DeleteF: " & errMsg
                            DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & " Batch: " & sBatchName & " FileName: " & sFileName & " Error: " & errMsg)
                        End If
                    End If
                Else
                    oBatch = Nothing
                End If
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & " Batch: " & sBatchName & " FileName: " & sFileName & " Error: " & errMsg)
            End Try
            ' Runs on every exit once the Try has been entered, including the early license and
            ' configuration failures, so the workset is recorded as processed even when nothing
            ' was done.
            ckWorksetProcess.WorksetProcessingAdd(workset)
            WorkestProcessingName = ""
        End Try
    End Function

    ''' <summary>
    ''' Thread procedure used by the multi-thread loop. It checks the agenda again to get the item
    ''' count and skips the workset when the agenda no longer allows it. The thread discards the
    ''' Boolean result, and failures reach only the log.
    ''' </summary>
    Public Function WorksetProcessThread(state As Object) As Boolean
        Try
            Dim workset As String = CStr(state)
            Dim workItems As Integer = 20
            Dim criteriaStream As String = ""
            If WorksetVerifyAgenda(workset, workItems, criteriaStream) Then
                Return WorksetProcess(workset, workItems)
            Else
                Return False
            End If
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function


#Region "Processing Worksets with FileSystem Trigger"

    ''' <summary>
    ''' Processes workitems into a Inputdirectory
    ''' </summary>
    ''' <param name="workset">Workset name</param>
    ''' <param name="processWorkitems">Maximum number of input items to be processed</param>
    ''' <param name="forceThisFolder">Rare parameter to decide to override published INPUT folder</param>
    ''' <returns>True if the process ends properly</returns>
    Public Function WorksetProcessAsyncFileSystem(workset As String, Optional processWorkitems As Integer = 20, Optional ByRef errMsg As String = "",
                                                  Optional forceThisFolder As String = "", Optional jobRequest As Boolean = False) As Boolean
        Dim iOkItems As Integer = 0
        Dim errMark As String = "LicenseCheck"
        Dim oCapBatch As New ThBatch
        Dim t0 As Date = Now()
        Try
            If Not IsServerModeEnabled() Then
                errMsg = "License Server Failed. You need a license server to run Dralanex as Services"
                DralanexTrackLog("DRALANEX", "WorksetProcess.Lic", 1, 1, "Workset: " & workset & "  " & errMsg)
                Return False
            End If

            'Obtener el Input 
            errMark = "CaptureFolderChk"
            Dim inputFolder As String = ""
            If forceThisFolder <> "" Then
                inputFolder = forceThisFolder
            Else
                oCapBatch.BatchGetConfig(workset, "txtInputFolder", inputFolder, errMsg)
            End If
            If Not Directory.Exists(inputFolder) Then
                errMsg = "Input folder not found: " & inputFolder
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & "  " & errMsg)
                Return False
            End If

            Dim bCaptureNested As Boolean = False
            Dim sCaptureNested As String = ""
            sCaptureNested = ""
            oCapBatch.BatchGetConfig(workset, "chkInputEnableNested", sCaptureNested, errMsg)
            bCaptureNested = ParseBoolean(sCaptureNested)

            ' An empty folder without nested capture is a normal end and returns True; with nested
            ' capture the subfolders still have to be visited.
            If (Directory.GetFiles(inputFolder).Count = 0 AndAlso Not bCaptureNested) Then
                Return True ' End of process
            End If

            'Obtener parametros del workset
            errMark = "WorksetConfigGet"
            Dim aFileFilters As New List(Of String)
            Dim bCheckWriteAccess As Boolean = False
            Dim iCheckFileSize As Integer = 0
            Dim iCheckFileAging As Integer = 0
            Dim sCheckFileFlag As String = ""
            Dim iSimplyMT As Integer = 4
            Dim bSimplyMT As Boolean = False
            Dim sSimplyMTReprocessTimer As String = "43200"

            ' Job requests use a fixed list of image formats, ignore the access, size, age and
            ' flag criteria, and always run up to 5 in parallel.
            If jobRequest Then
                'acceoptar archivos PDF, TIF, JPG, PNG
                aFileFilters.Add(".PDF")
                aFileFilters.Add(".TIF")
                aFileFilters.Add(".JPEG")
                aFileFilters.Add(".JPG")
                aFileFilters.Add(".BMP")
                aFileFilters.Add(".PNG")
                'no verificar acceso, file long, file age, file flag
                bSimplyMT = True ' Job requests has to go in Parallel Worksets Processing
                iSimplyMT = 5
            Else
                Dim sFileFilters As String = ""
                oCapBatch.BatchGetConfig(workset, "clbInputAcceptedFiles", sFileFilters, errMsg)
                ' Without a configured list the accepted files default to ".PDF|.TIF|.TIFF".
                If sFileFilters = "" Then sFileFilters = ".PDF|.TIF|.TIFF"
                For Each sFileFilter As String In Split(sFileFilters, "|")
                    aFileFilters.Add(sFileFilter)
                Next

                Dim sCheckWriteAccess As String = ""
                oCapBatch.BatchGetConfig(workset, "chkInputFSCriteriaAccess", sCheckWriteAccess, errMsg)
                bCheckWriteAccess = ParseBoolean(sCheckWriteAccess)

                Dim sCheckFileAging As String = ""
                oCapBatch.BatchGetConfig(workset, "nupInputFSCriteriaAging", sCheckFileAging, errMsg)
                iCheckFileAging = ParseInt(sCheckFileAging, iCheckFileAging)

                Dim sCheckFileSize As String = ""
                oCapBatch.BatchGetConfig(workset, "nupInputFSCriteriaSize", sCheckFileSize, errMsg)
                iCheckFileSize = ParseInt(sCheckFileSize, iCheckFileSize)

                oCapBatch.BatchGetConfig(workset, "txtInputFSCriteriaFlag", sCheckFileFlag, errMsg)

                Dim sMultiThread As String = ""
                oCapBatch.BatchGetConfig(workset, "nupServiceMultithreading", sMultiThread, errMsg)
                iSimplyMT = ParseInt(sMultiThread, iSimplyMT)

                sMultiThread = ""
                oCapBatch.BatchGetConfig(workset, "chkServiceMultithreading", sMultiThread, errMsg)
                bSimplyMT = ParseBoolean(sMultiThread)

                oCapBatch.BatchGetConfig(workset, "nupServiceReprocessTimer", sSimplyMTReprocessTimer, errMsg)
            End If

            ' Captura los archivos por WORKSET y no por hilo independiente
            Dim dCapturaActiva As New Dictionary(Of String, System.Threading.Thread)
            ' Multithreading switched off, or a configured count of 1, gives exactly one file at a
            ' time.
            If Not bSimplyMT OrElse iSimplyMT = 1 Then iSimplyMT = 1

            Dim bLaunchNext As Boolean = True
            ' The loop ends only when no thread is active and a pass found nothing new to launch,
            ' or the item budget is used up. Example with 3 files, a budget of 20 and 2 threads:
            ' the first pass starts two, the third waits for a slot, and once all three have gone
            ' the next pass finds nothing to launch and the loop exits.
            Do Until dCapturaActiva.Count = 0 AndAlso (Not bLaunchNext OrElse iOkItems > processWorkitems)
                errMark = "CreateWorkingArray"
                bLaunchNext = False
                Try
                    For Each sDirectory In Directory.GetFiles(inputFolder) ' Documents only, not directories

                        ' The cheap test comes first, so a file already being processed skips the
                        ' blacklist and availability checks. The reprocess timer decides how soon
                        ' a file seen before may be taken again.
                        If Not dCapturaActiva.ContainsKey(sDirectory) AndAlso
                            ckWorksetProcess.BlackListCheck(workset, sDirectory, Path.GetFileNameWithoutExtension(sDirectory), ParseReprocessTimer(sSimplyMTReprocessTimer), True, errMsg) AndAlso
                            ThImgOps.ThGdip.FileCheckAvailability(sDirectory, bCheckWriteAccess, iCheckFileSize, iCheckFileAging, sCheckFileFlag) Then
                            If WorksetProcessingState = "Stopping" Then
                                Exit For
                            End If
                            If iOkItems + dCapturaActiva.Count < processWorkitems Then
                                bLaunchNext = True
                            End If
                            ' Launching stops for this pass when the item budget or the thread
                            ' limit is reached, or when CPU load stays too high;
                            ' WorksetProcessAsyncCheckCpu waits, and returns False only when a
                            ' stop is requested or it fails.
                            If iOkItems + dCapturaActiva.Count >= processWorkitems OrElse dCapturaActiva.Count >= iSimplyMT OrElse
                               Not WorksetProcessAsyncCheckCpu(workset, dCapturaActiva) Then
                                Exit For
                            End If
                            Dim oThBatch As New ThBatch
                            oThBatch.WorkingPath = sDirectory
                            If jobRequest Then
                                ' A job request's workset name is the part of the file name before
                                ' its first '_', so "Invoices_1234.pdf" belongs to workset
                                ' "Invoices". A name without '_' makes Mid throw, which ends this
                                ' pass and is logged by the Catch below.
                                oThBatch.WorksetName = Mid(Path.GetFileName(sDirectory), 1, InStr(Path.GetFileName(sDirectory), "_") - 1)
                                oThBatch.BatchName = Path.GetFileNameWithoutExtension(sDirectory)
                                oThBatch.oJobRequest = New prireVia.Worksets.ckJobStartRequest
                            Else
                                oThBatch.WorksetName = workset
                            End If

                            Dim newThread As New System.Threading.Thread(AddressOf WorksetProcessAsyncFileSystemThread)
                            dCapturaActiva.Add(sDirectory, newThread)
                            newThread.Start(oThBatch)
                            Thread.Sleep(100)
                        Else
                            Thread.Sleep(50)
                        End If
                    Next
                Catch ex As Exception
                    TrackEx(ex)
                End Try
                errMark = "CheckWorkingArray"
                ' ToList takes a snapshot so that finished entries can be removed while the loop
                ' runs. Every finished file counts towards iOkItems, whether it succeeded or not.
                For Each curThread In dCapturaActiva.ToList
                    If Not File.Exists(curThread.Key) OrElse Not curThread.Value.IsAlive Then
                        If File.Exists(curThread.Key) Then
                            DralanexTrackLog("DRALANEX", "WorksetProcessAsync_FileSystem", 1, 1, "File " & curThread.Key & " exists but processing thread ended")
                        End If
                        iOkItems += 1
                        dCapturaActiva.Remove(curThread.Key)
                        Thread.Sleep(200)
                    End If
                    Thread.Sleep(200)
                Next
                errMark = "CheckWorkingState"
                If WorksetProcessingState = "Stopping" AndAlso dCapturaActiva.Count = 0 Then
                    WorksetProcessingStateMsg = "Halted by user"
                    WorksetProcessingState = "Stopped"
                    'Workset processing stoped by user
                    errMsg = "WorksetProcessAll.Err: Halted by user"
                    Return False
                End If
            Loop

            'Processing nested subDir 
            errMark = "Nested processing"
            If bCaptureNested Then
                For Each subDir As String In Directory.GetDirectories(inputFolder)
                    ' The subfolder is passed as the forced folder, and jobRequest is left at
                    ' False, so nested folders always use the configured filters and criteria.
                    If Not WorksetProcessAsyncFileSystem(workset, processWorkitems, errMsg, subDir) Then
                        Return False
                    End If
                Next
            End If

            errMark = ""

            Return True

        Catch ex As Exception
            errMsg = "WorksetProcessAsync_FileSystem.Err: " & errMark & ":" & ex.Message
            TrackEx(ex)
            Return False
        Finally
            ' The function name holds the value being returned. "[JobAPI]" runs skip the summary
            ' line; every other failure is logged with the last stage reached.
            If WorksetProcessAsyncFileSystem Then
                If workset <> "[JobAPI]" Then
                    DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Workset: " & workset & " Ok Items: " & iOkItems & " Items/Sec: " &
                                    Format(DateDiff(DateInterval.Second, t0, Now) / iOkItems, "###0.00"))
                End If
            Else
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & " Stage: " & errMark & " Err: " & errMsg)
            End If
            WorkestProcessingName = ""
        End Try
    End Function

    ''' <summary>
    ''' Thread procedure for one file. An empty stage runs the whole pipeline, and the error text is
    ''' dropped, so failures are visible only through WorksetProcessError's log and error folder.
    ''' </summary>
    Public Sub WorksetProcessAsyncFileSystemThread(state As Object)
        Dim sTemp As String = ""
        Dim oCapBatch As ThBatch = CType(state, ThBatch)
        Dim sStage As String = ""
        WorksetProcessAsyncFileSystemBase(oCapBatch, sStage, sTemp)

    End Sub

    ''' <summary>
    ''' Runs one input file through startup, blacklist check, capture, validation and publish, then
    ''' deletes both the source file and the batch. toStage "CAPTURE" or "VALIDATE" stops after that
    ''' step and leaves the batch in place for the caller. ckBatch is passed ByRef and set to
    ''' Nothing once the batch has been deleted, so the caller can tell that it is gone.
    ''' </summary>
    Public Function WorksetProcessAsyncFileSystemBase(ByRef ckBatch As ThBatch, ByRef toStage As String, ByRef errMsg As String) As Boolean
        Try
            Dim sBatchName As String
            Dim inputFilePath As String = ckBatch.WorkingPath
            Dim worksetName As String = ckBatch.WorksetName
            Dim captureFilter As String = "File"
            ' A batch name supplied by the caller is kept, as WorksetProcessFile does with its job
            ' id; otherwise a workset-prefixed GUID name is generated.
            If ckBatch.BatchName = "" Then
                sBatchName = worksetName & "_" & Guid.NewGuid.ToString
            Else
                sBatchName = ckBatch.BatchName
            End If


            If Not ckBatch.BatchStartup(worksetName, "JobsTemp", sBatchName, errMsg) Then
                errMsg = "WorksetProcess.Startup: " & errMsg
                WorksetProcessError(errMsg, ckBatch, captureFilter, inputFilePath, True, True, errMsg)
                Return False
            End If
            ' From here WorkingPath is the batch folder under JobsTemp, built from BatchName as it
            ' stands after startup. The source path stays in inputFilePath.
            ckBatch.WorkingPath = Path.Combine(RootPathGet(), "JobsTemp", ckBatch.BatchName) & Path.DirectorySeparatorChar
            ckBatch.BatchState = "CAPTURING"
            ' Create a batch instance

            Dim sReprocessTimer As String = ""
            ckBatch.BatchGetConfig(worksetName, "nupServiceReprocessTimer", sReprocessTimer, errMsg)
            ' A file the blacklist rejects at this point has its new batch deleted and is skipped,
            ' without being moved to the error folder.
            If Not ckWorksetProcess.BlackListCheck(worksetName, inputFilePath, ckBatch.BatchName, ParseReprocessTimer(sReprocessTimer), False, errMsg) Then
                ckBatch.BatchDelete(True, errMsg)
                Return False
            End If
            ' Initialize the CaptureFileSystemSettings
            Dim oFileSystemSettings As CaptureFileSystemSettings = ckBatch.oThBatchReleaseInstructions.CaptureFileSystem
            ' override settings to use original file
            oFileSystemSettings.bInputDeleteOnImport = False


            Dim captureResult As Boolean = ckBatch.AddFile(inputFilePath, oFileSystemSettings, errMsg) 'Add to a batch a file
            ' A file that yields no documents deletes its batch and returns True, but the source
            ' file stays in the input folder.
            If captureResult AndAlso ckBatch.Documents.Count = 0 Then
                ' Empty media file
                If ckBatch.BatchDelete(True, errMsg) Then
                    ckBatch = Nothing
                Else
                    errMsg = "WorksetProcess.Capture: " & errMsg
                    DralanexTrackLog("DRALANEX", "WorksetProcess.Capture", 1, 1, "Workset: " & worksetName & " Batch: " & sBatchName & " FileName: " & inputFilePath & " Error: " & errMsg)
                End If
                Return True
            End If
            If captureResult AndAlso inputFilePath = "" Then
                captureResult = False
                errMsg = "WorksetProcess.Capture: Unable to captured ItemID"
            End If
            If Not captureResult Then
                WorksetProcessError(errMsg, ckBatch, captureFilter, inputFilePath, True, True, errMsg)
                Return False
            End If
            If toStage = "CAPTURE" Then
                Return True
            End If

            ' Execute recognition instructions and Extract fields
            Dim iNoPages As Integer = 0
            Dim iNoImages As Integer = 0
            Dim sValidationMsg As String = ""
            If Not ckBatch.BatchValidate(0, errMsg, iNoPages, iNoImages, sValidationMsg) Then
                WorksetProcessError(errMsg, ckBatch, captureFilter, inputFilePath, True, True)
                Return False
            End If
            If toStage = "VALIDATE" Then
                Return True
            End If
            'Verificación de la captura por medio de los documentos a generar (Split)
            If ckBatch.oJobRequest IsNot Nothing Then
                ' Job requests publish the complete batch into JobsAPIDone, which is where API
                ' callers collect the results.
                ckBatch.oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchComplete = True
                ckBatch.oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchCompletePath = RootPathGet() & "JobsAPIDone"
            End If

            If Not ckBatch.BatchPublish("", iNoPages, iNoImages, sValidationMsg, errMsg) Then
                WorksetProcessError(errMsg, ckBatch, captureFilter, inputFilePath, True, True, errMsg)
                Return False
            End If

            'Manejo de la persistencia
            If File.Exists(inputFilePath) Then
                File.Delete(inputFilePath)
                If File.Exists(inputFilePath) Then
                    DralanexTrackLog("DRALANEX", NameOf(WorksetProcess), 5, 1, "Workset: " & worksetName & " Batch: " & sBatchName & " FileName: " & inputFilePath & " Error: procesed file deletion failed")
                End If
            Else
                DralanexTrackLog("DRALANEX", "WorksetProces", 5, 5, "Workset: " & worksetName & " Batch: " & sBatchName & " FileName: " & inputFilePath & " Error: procesed file don't exists to be deleted")

            End If
            'Eliminar batch
            If ckBatch.BatchDelete(True, errMsg) Then
                ckBatch = Nothing
            Else
                errMsg = "WorksetProcess.Delete: " & errMsg
                DralanexTrackLog("DRALANEX", NameOf(WorksetProcess), 1, 1, "Workset: " & worksetName & " Batch: " & sBatchName & " FileName: " & inputFilePath & " Error: " & errMsg)
            End If

            Return True
        Catch ex As Exception
            errMsg = "WorksetProcessAsync_FileSystemThread: " & ex.Message
            TrackEx(ex)
            Return False
        End Try

    End Function

#End Region

#Region "Processing Worksets with Elvenix Trigger"
    ''' <summary>
    ''' Loads the workset's capture instructions and forwards them to the overload that runs the
    ''' query; missing instructions return False with errMsg left unchanged.
    ''' </summary>
    Public Function WorksetProcessAsyncElvenixGetList(workset As String, ByRef oDataSet As DataSet, processWorkitems As Integer, ByRef errMsg As String) As Boolean
        Try
            Dim oCapSettings As New Dralanex.Capture.CaptureThubanSettings
            If oCapSettings.GetInstructions(workset) Then
                Return WorksetProcessAsyncElvenixGetList(oCapSettings, workset, oDataSet, processWorkitems, errMsg)
            Else
                Return False
            End If
        Catch ex As Exception
            errMsg = "WorksetProcessAsync_ElvenixGetList: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs whichever query the instructions select, in this order: workflow tray, SQL criteria,
    ''' then field criteria. Every query goes through the "[SecFile]:" endpoint with empty proxy,
    ''' user and password. Results land in oDataSet, and WorksetProcessAsyncElvenix reads their
    ''' ITEM_ID column. A failed query without a message of its own reports that no item was found.
    ''' </summary>
    Public Function WorksetProcessAsyncElvenixGetList(oCaptureInstructions As Dralanex.Capture.CaptureThubanSettings, workset As String, ByRef oDataSet As DataSet, processWorkitems As Integer, ByRef errMsg As String) As Boolean
        'FASE 1 - Get List
        Try

            Dim thSearchStr As String = ""      'Elvenix search content
            Dim ThToDataSet As Boolean = False
            Dim sFoundItems As String = ""

            With oCaptureInstructions
                If .bWorkflowTray Then
                    ThToDataSet = ThubanJsonServices.ThubanTrayGet("",
                                           "",
                                           "[SecFile]:" & .SecFile,
                                           "",
                                           "",
                                           .WorkflowTray,
                                           0, 0, .NoItems,
                                           "", "", sFoundItems, oDataSet, 3, errMsg)

                ElseIf .bSQLCriteria Then
                    Dim storedProcedure As String = ""
                    Dim oFields As New List(Of ThFieldValueDefinition)
                    ' Before the stored procedure and its parameters are extracted, "[%UserName%]"
                    ' is replaced by the current UserName and "[%PCName%]" by the DNS host name.
                    If SqlGenericExtractParamsForElvenixExecSP(Replace(Replace(.SQLCriteria,
                                                            "[%UserName%]", UserName),
                                                            "[%PCName%]", System.Net.Dns.GetHostName),
                                                     storedProcedure, oFields, errMsg) Then
                        ThToDataSet = ThubanHttpWebExecuteSpToDataset("", "", "[SecFile]:" & .SecFile, "", "", storedProcedure, oFields, oDataSet, 3, errMsg)
                    Else
                        Return False
                    End If
                ElseIf .bFieldsCriteria Then
                    If .FieldsCriteriaClass = "" Then
                        errMsg = "CkBatch.CaptureFromElvenix: Class name not declared!"
                        Return False
                    End If
                    thSearchStr = .FieldsCriteria

                    ' Interactive deciphering of the search string happens only when ServerMode is
                    ' False.
                    If Not ServerMode Then UiCommonDecipherStringInteract(thSearchStr)
                    ThToDataSet = ThubanJsonServices.ThubanSearchToDataset("",
                                                  "",
                                                  "[SecFile]:" & .SecFile,
                                                  "",
                                                  "",
                                                  .FieldsCriteriaClass,
                                                  thSearchStr,
                                                  .FieldsBringThis,
                                                  True,
                                                  processWorkitems,
                                                  oDataSet,
                                                  3,
                                                  errMsg)
                Else
                    errMsg = "CkBatch.CaptureFromElvenix: Capture method not declared!"
                    Return False
                End If
            End With

            If ThToDataSet Then
                Return True
            Else
                If errMsg = "" Then
                    errMsg = "No item found with these criterias"
                End If
                Return False
            End If

        Catch ex As Exception
            errMsg = "WorksetProcessAsync_ElvenixGetList: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

    ' Check the CPU usage and wait while it is over the limit
    Public Function WorksetProcessAsyncCheckCpu(ByRef workset As String, ByRef itemsProcessing As Dictionary(Of String, Threading.Thread)) As Boolean
        Try
            Dim maxCPU As Decimal = 80
            Dim tLog As Date = Now()
            Dim reevalMs As Integer = 2000 ' Release one thread at a time and check again
            If ckCPUmonitor.state = "IDLE" Then ckCPUmonitor.Start(reevalMs)
            Dim addMinimum As Integer = 5
            If workset = "[JobAPI]" Then
                addMinimum = 5
            Else
                addMinimum = 10
            End If

            Do Until ckCPUmonitor.CPUUssage + addMinimum <= ckCPUmonitor.CPULimit OrElse WorksetProcessingState = "Stopping"
                If WorksetProcessingState = "Stopping" Then Return False
                DralanexTrackLog("DRALANEX", "WorksetProcess", 5, 5, "Workset: " & workset & " CPUCheck: MainThreads to " & itemsProcessing.Count & " due to heavy CPU usage: " & ckCPUmonitor.CPUUssage & " Waiting(s): " & DateDiff(DateInterval.Second, tLog, Now))
                System.Threading.Thread.Sleep(reevalMs)
            Loop
            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries the item list, keeps the ITEM_ID values the blacklist allows, and processes each one
    ''' on its own thread running WorksetProcessAsyncElvenixBase, within the multithreading limit
    ''' and the item budget. A "10-MSG" reply means an empty queue and returns True. A reply with no
    ''' tables returns False.
    ''' </summary>
    Public Function WorksetProcessAsyncElvenix(workset As String, Optional processWorkitems As Integer = 20, Optional ByRef errMsg As String = "") As Boolean
        Dim oCapBatch As New ThBatch
        Dim errMark As String = "LicenseCheck"
        Dim iOkItems As Integer = 0
        Dim t0 As Date = Now()
        Try
            'Lic control 
            If Not IsServerModeEnabled() Then
                errMsg = "License Server Failed. You need a license server to run Dralanex as Services"
                DralanexTrackLog("DRALANEX", "WorksetProcess.Lic", 1, 1, "Workset: " & workset & "  " & errMsg)
                Return False
            End If

            'FASE 1: Get List of items to be processed
            errMark = "CaptureElvenixChk"
            Dim oDataSet As New DataSet
            If Not WorksetProcessAsyncElvenixGetList(workset, oDataSet, processWorkitems, errMsg) Then
                If errMsg <> "10-MSG" Then
                    errMsg = "Capture process list from Elvenix failed: " & errMsg
                    DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & "  " & errMsg)
                Else
                    DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Workset: " & workset & "  no items to proccess")
                    Return True
                End If
                Return False
            End If
            Dim FilePaths As New List(Of String)

            ' No result when Workflow has raised some type of problem on validation 
            If oDataSet.Tables.Count = 0 Then
                errMsg = "No items to process" & errMsg
                DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Workset: " & workset & "  " & errMsg)
                Return False
            End If

            ' In each table only the ITEM_ID column is read, and other columns are ignored. The
            ' reprocess timer is read again for every table that has one.
            For Each dataResult As DataTable In oDataSet.Tables
                For Each col As DataColumn In dataResult.Columns
                    If col.ColumnName = "ITEM_ID" Then
                        Dim sReprocessTimer As String = "43200"
                        oCapBatch.BatchGetConfig(workset, "nupServiceReprocessTimer", sReprocessTimer, errMsg)
                        For Each row As DataRow In dataResult.Rows
                            Dim FoundStr As String = CStr(row("ITEM_ID"))
                            If ckWorksetProcess.BlackListCheck(workset, FoundStr, Path.GetFileNameWithoutExtension(FoundStr), ParseReprocessTimer(sReprocessTimer), True, errMsg) Then
                                FilePaths.Add(FoundStr)
                            End If

                        Next
                        Exit For
                    End If
                Next
            Next

            oCapBatch.WorksetName = workset

            Dim iSimplyMT As Integer = 4
            Dim sSimplyMT As String = ""

            oCapBatch.BatchGetConfig(workset, "nupServiceMultithreading", sSimplyMT, errMsg)
            iSimplyMT = ParseInt(sSimplyMT, iSimplyMT)

            sSimplyMT = ""
            oCapBatch.BatchGetConfig(workset, "chkServiceMultithreading", sSimplyMT, errMsg)
            ' Multithreading switched off means one item at a time, whatever count is configured.
            If Not ParseBoolean(sSimplyMT) Then
                iSimplyMT = 1
            End If

            Dim dCapturaActiva As New Dictionary(Of String, System.Threading.Thread)
            'Capturar nuevos directorios - primera OBTENCIÓN EN NODO
            Do
ReSearch:
                Try
                    'FASE 1: ITERACIÓN DE RESULTADOS AGREGANDOLOS AL BATCH
                    errMark = "CreateWorkingArray"

                    Dim SubprocessWorksetInSeparetedThreads As Boolean = False
                    Dim iLaunchAsyncTasks As Integer = 0
                    Dim activeElvenixTask As New List(Of Task)
                    If iLaunchAsyncTasks <> 0 OrElse SubprocessWorksetInSeparetedThreads Then
                        For Each searchPath As String In FilePaths
                            If WorksetProcessingState = "Stopping" OrElse iOkItems + dCapturaActiva.Count < processWorkitems Then Exit For
                            Dim oThBatch As New ThBatch
                            oThBatch.WorkingPath = searchPath
                            oThBatch.WorksetName = workset
                            oThBatch.bPreventSaving = True
                            If SubprocessWorksetInSeparetedThreads Then
                                ' Execute de pasada de interfaces y uso de scripting
                                Dim activeTask As New Task(Sub() WorksetProcessAsyncElvenixThread(oThBatch), TaskCreationOptions.LongRunning)
                                activeTask.Start()
                                activeElvenixTask.Add(activeTask)
                            Else
                                ' Ejecuta el proceso del batch
                                ThreadPool.QueueUserWorkItem(AddressOf WorksetProcessAsyncFileSystemThread, oThBatch)
                            End If
                            Thread.Sleep(50)
                        Next

                        If SubprocessWorksetInSeparetedThreads Then
                            Task.WaitAll(activeElvenixTask.ToArray)
                        Else
                            Do While ThreadPoolCompat.PendingWorkItemCount() <> 0
                                Thread.Sleep(500)
                            Loop
                        End If

                        ' This option is the only way to release the batches and the folder can be deleted
                        Return True
                    Else

                        errMark = "CreateWorkingArray"
                        ' A thread is started for each remaining item while no stop is pending,
                        ' the budget has room, the thread limit is not reached and the CPU allows
                        ' it.
                        If WorksetProcessingState <> "Stopping" AndAlso iOkItems + dCapturaActiva.Count < processWorkitems AndAlso dCapturaActiva.Count <= iSimplyMT Then
                            For Each searchPath As String In FilePaths ' Documents only, not directories
                                If WorksetProcessingState = "Stopping" OrElse iOkItems + dCapturaActiva.Count >= processWorkitems OrElse dCapturaActiva.Count >= iSimplyMT OrElse
                                   dCapturaActiva.ContainsKey(searchPath) OrElse
                                   Not WorksetProcessAsyncCheckCpu(workset, dCapturaActiva) Then Exit For
                                Dim oThBatch As New ThBatch
                                oThBatch.WorkingPath = searchPath
                                oThBatch.WorksetName = workset
                                oThBatch.bPreventSaving = True
                                Dim newThread As New System.Threading.Thread(AddressOf WorksetProcessAsyncElvenixThread)
                                dCapturaActiva.Add(searchPath, newThread)
                                newThread.Start(oThBatch)
                                ' The started item leaves FilePaths, and the jump out of the For
                                ' Each happens before the changed list is enumerated again.
                                FilePaths.Remove(searchPath)
                                GoTo ReSearch

                            Next
                        End If
                    End If

                Catch ex As Exception

                End Try

CheckWorkingArray:
                'Verifica el estatus del procesamiento
                errMark = "CheckWorkingArray"
                ' Removing an entry invalidates the enumerator, so the jump restarts the scan.
                ' Every ended thread counts towards iOkItems, whether it succeeded or not.
                For Each curThread In dCapturaActiva
                    If Not curThread.Value.IsAlive Then
                        iOkItems += 1
                        dCapturaActiva.Remove(curThread.Key)
                        Thread.Sleep(200)
                        GoTo CheckWorkingArray
                    End If
                    Thread.Sleep(200)
                Next
                errMark = "CheckWorkingState"
                If WorksetProcessingState = "Stopping" AndAlso dCapturaActiva.Count = 0 Then
                    WorksetProcessingStateMsg = "Halted by user"
                    WorksetProcessingState = "Stopped"
                    'Workset processing stoped by user
                    errMsg = "WorksetProcessAll.Err: Halted by user"
                    Return False
                End If
                errMark = "CheckPendingWork"
                ' Recheck for new items to be processes and free working threads
                If WorksetProcessingState <> "Stopping" AndAlso iOkItems + dCapturaActiva.Count < processWorkitems AndAlso dCapturaActiva.Count <= iSimplyMT Then
                    For Each searchPath As String In FilePaths ' Documents only, not directories
                        If Not dCapturaActiva.ContainsKey(searchPath) Then
                            Thread.Sleep(200)
                            GoTo ReSearch
                        Else
                            Thread.Sleep(20)
                            If WorksetProcessingState = "Stopping" Then Exit For
                        End If
                    Next
                End If


                If dCapturaActiva.Count > 0 Then
                    Thread.Sleep(200)
                    GoTo CheckWorkingArray
                Else
                    Exit Do
                End If
            Loop

            errMark = ""


            Return True
        Catch ex As Exception
            ' The Catch has no Return, so an exception ends the method with the default value
            ' False, and the Finally logs it.
            TrackEx(ex)
            errMsg = "WorksetProcessAsync_FileSystem.Err: " & ex.Message
        Finally
            If WorksetProcessAsyncElvenix Then
                'Workset Elvenix captura, calcular los valores
                DralanexTrackLog("DRALANEX", "WorksetProcess", 4, 4, "Workset: " & workset & " Ok Items: " & iOkItems & " Items/Sec: " & Format(DateDiff(DateInterval.Second, t0, Now) / iOkItems, "###0.00"))
            Else
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & workset & " Stage: " & errMark & " Err: " & errMsg)
            End If
            WorkestProcessingName = ""
        End Try
    End Function

    ''' <summary>
    ''' Thread procedure for one item ID. The full pipeline runs and its error text is dropped, as
    ''' in the file-system thread procedure.
    ''' </summary>
    Public Sub WorksetProcessAsyncElvenixThread(state As Object)
        Dim sTemp As String = ""
        Dim oCapBatch As ThBatch = CType(state, ThBatch)
        Dim sStage As String = ""
        WorksetProcessAsyncElvenixBase(oCapBatch, sStage, sTemp)
    End Sub

    ''' <summary>
    ''' On entry WorkingPath holds the remote item ID, not a file path. A new batch is started in
    ''' JobsTemp, the blacklist is checked, and the item's content is fetched into the batch by its
    ''' FieldIDU; validation and publishing follow. There is no source file to delete, and the
    ''' remote item is answered only on failure, through WorksetProcessError.
    ''' </summary>
    Public Function WorksetProcessAsyncElvenixBase(ByRef ckBatch As ThBatch, ByRef toStage As String, ByRef errMsg As String) As Boolean
        Dim tLog As Date = Now()
        Try

            Dim sBatchName As String
            Dim iddu As String = ckBatch.WorkingPath
            Dim worksetName As String = ckBatch.WorksetName
            Dim captureFilter As String = "Elvenix"
            ckBatch.bPreventSaving = True
            sBatchName = worksetName & "_" & Guid.NewGuid.ToString
            If Not ckBatch.BatchStartup(worksetName, "JobsTemp", sBatchName, errMsg) Then
                errMsg = "WorksetProcess.Startup: " & errMsg
                Return False
            End If
            ckBatch.WorkingPath = RootPathGet() & "JobsTemp\" & ckBatch.BatchName & "\"
            ckBatch.BatchState = "CAPTURING"
            ' Create a batch instance
            Dim sReprocessTimer As String = ""
            ckBatch.BatchGetConfig(worksetName, "nupServiceReprocessTimer", sReprocessTimer, errMsg)
            If Not ckWorksetProcess.BlackListCheck(worksetName, iddu, ckBatch.BatchName, ParseReprocessTimer(sReprocessTimer), False, errMsg) Then
                ckBatch.BatchDelete(True, errMsg)
                Return False
            End If

            Dim oCapSettings As New Dralanex.Capture.CaptureThubanSettings
            If Not oCapSettings.GetInstructions(worksetName) Then
                Return False
            End If

            Dim captureResult As Boolean = ElvenixHttpWebItemsGetIDUToBatch("", "", "[SecFile]:" & oCapSettings.SecFile, "", "", iddu, oCapSettings.FieldIDU, ckBatch, 0, 3, errMsg)
            If captureResult AndAlso ckBatch.Documents.Count = 0 Then
                ' Empty media file
                If ckBatch.BatchDelete(True, errMsg) Then
                    ckBatch = Nothing
                Else
                    errMsg = "WorksetProcess.Capture: " & errMsg
                    DralanexTrackLog("DRALANEX", "WorksetProcess.Capture", 1, 1, "Workset: " & worksetName & " Batch: " & sBatchName & " FileName: " & iddu & " Error: " & errMsg)
                End If
                Return True
            End If
            If captureResult AndAlso iddu = "" Then
                captureResult = False
                errMsg = "WorksetProcess.Capture: Unable to captured ItemID"
            End If
            If Not captureResult Then
                WorksetProcessError(errMsg, ckBatch, captureFilter, iddu, True, True)
                Return False
            End If

            If toStage = "CAPTURE" Then
                Return True
            End If

            ' Execute recognition instructions and Extract fields
            Dim iNoPages As Integer = 0
            Dim iNoImages As Integer = 0
            Dim sValidationMsg As String = ""
            If Not ckBatch.BatchValidate(0, errMsg, iNoPages, iNoImages, sValidationMsg) Then
                WorksetProcessError(errMsg, ckBatch, captureFilter, iddu, True, True)
                Return False
            End If

            If toStage = "VALIDATE" Then
                Return True
            End If

            If Not ckBatch.BatchPublish("", iNoPages, iNoImages, sValidationMsg, errMsg) Then
                WorksetProcessError(errMsg, ckBatch, captureFilter, iddu, True, True)
                Return False
            End If

            'Eliminar batch
            If ckBatch.BatchDelete(True, errMsg) Then
                ckBatch = Nothing
            Else
                errMsg = "WorksetProcess.Delete: " & errMsg
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & worksetName & " Batch: " & sBatchName & " FileName: " & iddu & " Error: " & errMsg)
            End If

            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "WorksetProcessAsync_FileSystemThread: " & ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Servicio genérico de manejo de errores - Hereda el estado de un ThBatch que canceló la ejecución"

    ' Manejo de errores que borra el archivo si se ha configurado para mover el archivo a un directorio
    Public Function WorksetProcessError(sTrackErrmMsg As String, oBatch As ThBatch, itemType As String, itemId As String, bDeleteBatch As Boolean, bTrackLog As Boolean, Optional ByRef errMsg As String = "") As Boolean
        Try
            If bTrackLog Then
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & oBatch.WorksetName & " Batch: " & oBatch.BatchName & " FileName: " & itemId & " Error: " & sTrackErrmMsg)
            End If

            Dim sErrPath As String = ""
            ' Job requests always fail into JobsAPIError. Other batches use the workset's
            ' txtInputFSErrorDir setting.
            If oBatch.oJobRequest Is Nothing Then
                oBatch.BatchGetConfig(oBatch.WorksetName, "txtInputFSErrorDir", sErrPath, errMsg)
            Else
                sErrPath = RootPathGet() & "JobsAPIError" & Path.DirectorySeparatorChar
            End If

            ' Without a configured folder, non-Elvenix items fall back to Error\<batch name>.
            ' Elvenix items keep the empty path, and then nothing is moved locally.
            If sErrPath = "" Then
                If itemType <> "Elvenix" Then
                    sErrPath = Path.Combine(RootPathGet(), "Error", oBatch.BatchName) & Path.DirectorySeparatorChar
                End If
            End If

            'Eliminar el archivo de la posición de origen 20180409
            If sErrPath <> "" Then
                Select Case itemType
                    Case "Email"
                        WorksetProcessEmailError(oBatch.WorksetName, oBatch.BatchName, itemId, sErrPath, errMsg)

                    Case "Elvenix"
                        ' For Elvenix items, the file that gets moved is the original file path of
                        ' the first document in the batch.
                        Dim sErrFile As String = oBatch.DocumentGet(1).DocumentOriginalFilePath
                        WorksetProcessFileError(oBatch.WorksetName, oBatch.BatchName, sErrFile, sErrPath, oBatch, sTrackErrmMsg)
                    Case Else
                        WorksetProcessFileError(oBatch.WorksetName, oBatch.BatchName, itemId, sErrPath, oBatch, sTrackErrmMsg)
                End Select
            End If

            ' Contestar a Elvenix en caso de ítem procedente de Elvenix
            If itemType = "Elvenix" AndAlso itemId <> "" Then
                WorksetProcessThError(oBatch, oBatch.WorksetName, oBatch.BatchName, itemId, sTrackErrmMsg, True, errMsg)
            End If

            If bDeleteBatch AndAlso Not oBatch.BatchDelete(True, errMsg) Then
                errMsg = "WorksetProcess.DeleteOnValidate: " & errMsg
            End If
            Return True
        Catch ex As Exception
            errMsg = "WorksetProcessError: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

    ' Return based on error path as FileSystem
    Public Function WorksetProcessEmailError(worksetName As String, batchName As String, mailId As String, sErrPath As String, ByRef errMsg As String) As Boolean
        Try
            Dim fn As String = "" ' File name
            Dim fe As String = "" ' File extension
            Dim err2 As String = ""
            If sErrPath = "" Then
                sErrPath = RootPathGet() & "Error\" & worksetName & "\"
            End If
            If Not Directory.Exists(sErrPath) Then Directory.CreateDirectory(sErrPath)
            fn = mailId
            fe = ".EML"
            err2 = sErrPath & fn & fe

            'Control de consecutivo en los nombres de archivo
            Dim iFID As Integer = 0
            Do While File.Exists(err2)
                iFID += 1
                If iFID > 9999 Then
                    err2 = sErrPath & fn & "_9999_" & Date.Now.ToString("yyyy-MM-dd HH.mm.ss") & fe
                Else
                    ' StrDup pads the counter to four digits: 7 becomes "0007" and 123 becomes
                    ' "0123". iFID is at least 1 here, so the empty branch of If is never taken.
                    err2 = sErrPath & fn & If(iFID = 0, "", "_" & StrDup(4 - Len(iFID.ToString), "0") & iFID.ToString) & fe
                End If
            Loop

            Return True
        Catch ex As Exception
            errMsg = "WorksetProcess.ErrMail: " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            If Not WorksetProcessEmailError Then
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & worksetName & " Batch: " & batchName & " Mail: " & mailId _
                          & " & Error: " & errMsg)
            End If
        End Try
    End Function

    ' Return Elvenix ITEM used by Dralanex to processing the item with Elvenix Webservices
    Public Function WorksetProcessThError(ByRef oThBatch As ThBatch, worksetName As String, batchName As String, elvenixIdu As String,
                                            sTrackErrmMsg As String, forceUpdate As Boolean, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim oCapSettings As New Dralanex.Capture.CaptureThubanSettings
            If Not oCapSettings.GetInstructions(worksetName) Then
                Return False
            End If
            With oCapSettings
                If .UpdateErrorFieldsUpdate <> "" Then
                    Dim errMsg1 As String = ""
                    Dim errMsg2 As String = Replace(.UpdateErrorFieldsUpdate, "[%ErrorMsg%]",
                                                    Left(sTrackErrmMsg, 150).Replace("|", " ").Replace("=", " ")).Replace("vbCrLf", " ").Replace(System.Environment.NewLine, " ")
                    errMsg2 = Replace(errMsg2, Chr(34), "")
                    'note may not contain special chars \ / : * ? " < > |
                    If Not ThubanHttpWebItemUpdate("", "", "[SecFile]:" & .SecFile, "", "", elvenixIdu, errMsg2, "", "", 3, errMsg1) Then
                        errMsg = errMsg & " ERROR UPDATING STATE1: " & errMsg1
                        ' When the update fails and forceUpdate is set, the
                        ' Batch_WorksetProcessThError script is fired. If the script fails, the
                        ' update is retried with only the first field of the string:
                        ' "STATE=ERR|NOTE=…" is retried as "STATE=ERR".
                        If forceUpdate Then
                            Dim bDef2Aut As Boolean = False
                            Dim sDef2Aut As String = ""

                            If Not oThBatch.ScriptingFire("Batch_WorksetProcessThError", Nothing, Nothing, bDef2Aut, sDef2Aut, 0, 0, "") Then
                                errMsg = "Scripting.Batch_WorksetProcessThError: " & sDef2Aut & errMsg
                                ' Non policy failure - Elvenix could have truncated the error field (255 char max length on some Elvenix instances)
                                If errMsg2.Contains("|") Then
                                    errMsg2 = errMsg2.Substring(0, InStr(errMsg2, "|") - 1)
                                    If ThubanHttpWebItemUpdate("", "", "[SecFile]:" & .SecFile, "", "", elvenixIdu, errMsg2, "", "", 3, errMsg1) Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                        Return False
                    End If
                End If
            End With
            Return True
        Catch ex As Exception
            errMsg = "WorksetProcess.ErrTh: " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            If Not WorksetProcessThError Then
                DralanexTrackLog("DRALANEX", "WorksetProcess", 1, 1, "Workset: " & worksetName & " Batch: " & batchName & " ElvenixIDU: " & elvenixIdu & " & Error: " & errMsg)
            End If
        End Try
    End Function

    ' Manejo de errores que borra el archivo si se ha configurado para mover el archivo a un directorio
    Public Function WorksetProcessFileError(worksetName As String, batchName As String, filePath As String, ByRef sErrPath As String,
                                            ByRef oThBatch As ThBatch, ByRef errMsg As String) As Boolean
        Dim fn As String = "" ' File name
        Dim captureWholeBatch As Boolean = False
        Try

            If filePath = "" OrElse Not File.Exists(filePath) Then
                errMsg = "File not found: " & filePath
                Return False
            Else
                If sErrPath = "" Then
                    sErrPath = RootPathGet() & "Error\" & worksetName & "\"
                Else
                    If sErrPath.StartsWith("[DralanexBatch]") Then
                        captureWholeBatch = True
                        sErrPath = sErrPath.Substring(Len("[DralanexBatch]"))
                    End If
                    If Right(sErrPath, 1) <> Path.DirectorySeparatorChar Then sErrPath = sErrPath & Path.DirectorySeparatorChar
                End If

                If Not Directory.Exists(sErrPath) Then Directory.CreateDirectory(sErrPath)

                If captureWholeBatch Then
                    If oThBatch.BatchCopyToFileSystem(sErrPath, "", errMsg) Then
                        ' The entire batch has been exported to the provided path
                        File.Delete(filePath)
                        Return True
                    Else
                        Return False
                    End If


                Else
                    fn = Path.GetFileNameWithoutExtension(filePath)
                    Dim fe As String = Path.GetExtension(filePath)
                    Dim err2 As String = sErrPath & Path.GetFileName(filePath)

                    'Control de consecutivo en los nombres de archivo
                    Dim iFID As Integer = 0
                    Do While File.Exists(err2)
                        iFID += 1
                        If iFID > 9999 Then
                            err2 = sErrPath & fn & "_9999_" & Date.Now.ToString("yyyy-MM-dd HH.mm.ss") & fe
                        Else
                            err2 = sErrPath & fn & If(iFID = 0, "", "_" & StrDup(4 - Len(iFID.ToString), "0") & iFID.ToString) & fe
                        End If
                    Loop

                    File.Move(filePath, err2)
                    Dim errFile As String = sErrPath & Path.GetFileNameWithoutExtension(err2) & ".err"
                    ' The .err file takes the base name of the moved file, so a file renamed to
                    ' a_0001.pdf is described by a_0001.err.
                    If errMsg <> "" Then File.WriteAllText(errFile, "FilePath:" & filePath & " Error:" & errMsg)
                    Return True
                End If

            End If
        Catch ex As Exception
            errMsg = "Error handling errors: " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            If Not WorksetProcessFileError Then
                DralanexTrackLog("DRALANEX", "WorksetErrorFile", 1, 1, "Workset: " & worksetName & " Batch: " & batchName _
                           & " FileName: " & fn & " & Error: " & errMsg)
            End If
        End Try

    End Function
#End Region

#End Region


#Region "Manejo de agendas"

    ' Dado un nombre de workset y las agendas configuradas en su archivo .XML, el resultado de la función determina si
    ' el WORKSET debe ser procesado .RESULT = TRUE si así es, errMsg describe cualquier anomalia que suceda
    Public Function WorksetVerifyAgenda(worksetName As String, ByRef iNoItems As Integer, ByRef errMsg As String) As Boolean
        Try
            iNoItems = 20
            Dim sAgenda As String = ""
            ' A missing rbServiceScheduleOn key counts as "no schedule" and allows the workset,
            ' while a missing schedule text with the switch on blocks it.
            If Not WorksetGetConfig(worksetName, "rbServiceScheduleOn", sAgenda, errMsg) Then
                Return True
            End If
            If sAgenda <> "True" Then Return True

            Dim sSchedule As String = ""
            If Not WorksetGetConfig(worksetName, "txtServiceScheduleComplete", sSchedule, errMsg) Then
                Return False
            End If
            For Each sAgendaLine As String In Split(sSchedule, "|")
                Dim Day As String = ""
                If Not DataExtractConfig(sAgendaLine, "Day", Day) Then Return False
                Dim [From] As String = ""
                If Not DataExtractConfig(sAgendaLine, "From", [From]) Then Return False
                Dim [To] As String = ""
                If Not DataExtractConfig(sAgendaLine, "To", [To]) Then Return False
                Dim EachSec As String = ""
                If Not DataExtractConfig(sAgendaLine, "EachSec", EachSec) Then Return False
                Dim NoItems As String = ""
                If Not DataExtractConfig(sAgendaLine, "NoItems", NoItems) Then Return False

                'Comprobacion de agenda diaria
                If Day <> "All" Then
                    Select Case Now.DayOfWeek
                        Case DayOfWeek.Monday
                            If Day <> "Mon" AndAlso Day <> "Week" Then Continue For
                        Case DayOfWeek.Tuesday
                            If Day <> "Tue" AndAlso Day <> "Week" Then Continue For
                        Case DayOfWeek.Wednesday
                            If Day <> "Wed" AndAlso Day <> "Week" Then Continue For
                        Case DayOfWeek.Thursday
                            If Day <> "Thu" AndAlso Day <> "Week" Then Continue For
                        Case DayOfWeek.Friday
                            If Day <> "Fri" AndAlso Day <> "Week" Then Continue For
                        Case DayOfWeek.Saturday
                            If Day <> "Sat" AndAlso Day <> "Wknd" Then Continue For
                        Case DayOfWeek.Sunday
                            If Day <> "Sun" AndAlso Day <> "Wknd" Then Continue For
                    End Select
                End If
                ' Both hours are inclusive, so From 8 To 17 covers 08:00 through 17:59. An empty
                ' From means 0 and an empty To means 23. A matching line with NoItems 0 leaves
                ' iNoItems at 0 and lets the next lines be tried.
                If Now.Hour >= ParseInt([From], 0) AndAlso Now.Hour <= ParseInt([To], 23) AndAlso
                   ckWorksetProcess.WorksetProcessingCheck(worksetName, ParseInt(EachSec, 0), errMsg) Then
                    iNoItems = ParseInt(NoItems, 0)
                    If iNoItems > 0 Then Return True
                End If
            Next
            Return False
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

#End Region

#Region "Worksets"
    ''' <summary>
    ''' Creates a job under JobsAPI: a fresh GUID becomes the job id, a folder of that name must not
    ''' exist yet, a saved batch is started under JobsAPI with that name, and the input file, when
    ''' given, is copied into the batch's working path. An empty inputFilePath creates the job
    ''' without a document. The ByRef sJobId and jobFolder return the id and the folder path.
    ''' </summary>
    Public Function WorksetCreateNewJob(inputFilePath As String, worksetName As String,
                                         Optional ByRef sJobId As String = "",
                                         Optional ByRef jobFolder As String = "",
                                         Optional ByRef errMsg As String = "") As Boolean
        Try
            'Crear el directorio de APIs
            If Not Directory.Exists(RootPathGet() & "JobsAPI\") Then
                Directory.CreateDirectory(RootPathGet() & "JobsAPI\")
            End If

            'Preparar el directorio (sin archivo de entrada, el trabajo se crea sin documento: el llamador lo agrega)
            If inputFilePath <> "" AndAlso Not File.Exists(inputFilePath) Then
                errMsg = "Job input file can not be accessed " & inputFilePath
                Return False
            Else
                'Crear el directorio de procesamiento en JobsAPI
                sJobId = Guid.NewGuid().ToString
                jobFolder = RootPathGet() & "JobsAPI\" & sJobId
                If Directory.Exists(jobFolder) Then
                    errMsg = "Job directory already exists " & jobFolder
                    Return False
                End If

                ' Crear el archivo de parámetros
                Dim oCapBatch As New ThBatch

                oCapBatch.WorkingPath = RootPathGet() & "JobsAPI\"
                oCapBatch.WorksetName = worksetName
                oCapBatch.bPreventSaving = False
                oCapBatch.BatchStartup(worksetName, "JobsAPI", sJobId, errMsg)
                oCapBatch.BatchSave(False)

                'Agregar el documento
                If inputFilePath <> "" Then File.Copy(inputFilePath, oCapBatch.WorkingPath & Path.GetFileName(inputFilePath))

            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

#Region "Local File System"
    ' Add new capabilities based on a single file, the original file persist in its original folder location
    ' be sure to DELETE inputFileName if you want to implement an asynchronous pattern
    Public Function WorksetProcessBase64(base64image As String, sWorksetName As String,
                                          Optional sFieldList As String = "",
                                          Optional ByRef errMsg As String = "") As Boolean

        Try
            Dim sPath As String = ""
            Dim jobId As String = ""
            If Not WorksetCreateNewJob("", sWorksetName, sPath, jobId, errMsg) Then
                Return False
            Else
                'Crear el archivo base64
                Dim document As String = jobId & "\base64image.jpg"
                If Not ImgOpsBase64ToFileSystem(base64image, document, errMsg) Then
                    errMsg = "Error writing doc from base64: " & errMsg
                    Return False
                End If

                'Invocar la ejecución
                Dim oPublish As New ThBatch
                oPublish.WorkingPath = document ' inputFilePath
                oPublish.WorksetName = sWorksetName
                oPublish.bPreventSaving = True
                Dim toStage As String = ""
                Return WorksetProcessAsyncFileSystemBase(oPublish, toStage, errMsg)
            End If
        Catch ex As Exception
            errMsg = "WorksetProcessBase64: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Procesa un archivo local
    ''' </summary>
    ''' <param name="filePath">Path del archivo a procesar</param>
    ''' <param name="fileExtension">Extension del archivo</param>
    ''' <param name="sWorksetName">Nombre del workset</param>
    ''' <param name="sFieldList">Lista de campos</param>
    ''' <param name="errMsg">Mensaje de error</param>
    ''' <returns>True si el procesamiento ha concluido exitosamente</returns>
    Public Function WorksetProcessFile(filePath As String,
                                       fileExtension As String,
                                       sWorksetName As String,
                                       Optional sFieldList As String = "",
                                       Optional ByRef errMsg As String = "") As Boolean

        Try
            Dim sPath As String = ""
            Dim sJobFolder As String = ""

            'Crear el directorio de trabajo para el archivo
            If Not WorksetCreateNewJob(filePath, sWorksetName, sPath, sJobFolder, errMsg) Then Return False
            'Crear una copia del archivo local
            Dim document As String = sJobFolder & "\base64image." & fileExtension
            If Not File.Exists(filePath) Then
                errMsg = "File not found: " & filePath
                Return False
            Else
                File.Copy(filePath, document)
                'Invocar la ejecucion
                Dim oPublish As New ThBatch
                oPublish.WorkingPath = document
                oPublish.BatchName = sPath
                oPublish.WorksetName = sWorksetName
                oPublish.bPreventSaving = True
                Dim thisStage As String = ""
                Return WorksetProcessAsyncFileSystemBase(oPublish, thisStage, errMsg)
            End If
        Catch ex As Exception
            errMsg = "WorksetProcessFile: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

#End Region


#Region "File system image recognition for servers solution hub"
    ''' <summary>
    ''' Prepares the file like WorksetProcessFile but stops the pipeline after validation, converts
    ''' the validated batch into the CkDocumentBase64 list returned in response, and then deletes
    ''' the batch. As in WorksetProcessBase64, jobId receives the job folder, which is where the
    ''' working copy is written.
    ''' </summary>
    Public Function WorksetRecognizeFile(filePath As String,
                                         fileExtension As String,
                                         sWorksetName As String,
                                         recognitionConfigSets As List(Of String),
                                         Optional fieldList As String = "",
                                         Optional ByRef response As Object = Nothing,
                                         Optional ByRef errMsg As String = "") As Boolean
        Try
            'Create the input working directory
            Dim sPath As String = ""
            Dim jobId As String = ""

            If Not WorksetCreateNewJob(filePath, sWorksetName, sPath, jobId, errMsg) Then Return False

            Dim document As String = jobId & "\base64image." & fileExtension
            If Not File.Exists(filePath) Then
                errMsg = "File not found: " & filePath
                Return False
            Else
                File.Copy(filePath, document)

                'Invocar la ejecucion the recognition
                Dim oPublish As New ThBatch
                oPublish.WorkingPath = document
                oPublish.WorksetName = sWorksetName
                oPublish.bPreventSaving = True

                Dim thisStage As String = "VALIDATE"
                If Not WorksetProcessAsyncFileSystemBase(oPublish, thisStage, errMsg) Then Return False

                Dim oCkPages2Parse As New List(Of prireVia.Common.CkDocumentBase64)
                If oPublish.BatchPublish2CkObjects(oCkPages2Parse, errMsg) Then
                    response = oCkPages2Parse
                Else
                    Return False
                End If


                'Eliminar batch
                If oPublish.BatchDelete(True, errMsg) Then
                    oPublish = Nothing
                Else
                    errMsg = "WorksetRecognizeFile.Delete: " & errMsg
                    DralanexTrackLog("DRALANEX", NameOf(WorksetRecognizeFile), 1, 1, "Workset: " & sWorksetName & " Batch: " & sWorksetName & " FileName: " & filePath & " Error: " & errMsg)
                End If


            End If
            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

#End Region

#Region "Publish folder to DRALANEX service"
    ''' <summary>
    ''' Starts a batch under a GUID name, sets the fields given as "Name=Value|Name=Value", adds the
    ''' images of the folder and publishes the batch. The reply is then filled from the workset
    ''' settings: NextWorkset from cmbMobileToStep, Fields from txtReturnFields resolved against the
    ''' first document, and Result "END" when there is no next workset, otherwise "OK". batchName
    ''' receives the error text of every batch call. oResponse must be an existing instance; with
    ''' the default Nothing the first assignment throws and False is returned.
    ''' </summary>
    Public Function PublishFolder(sFolderPath As String, sWorksetName As String,
                                  Optional sFieldList As String = "",
                                  Optional ByRef oResponse As WorksetResponse = Nothing,
                                  Optional ByRef errMsg As String = "") As Boolean

        Dim branchName As String = Guid.NewGuid.ToString
        Dim batchName As String = ""
        Dim failItemID As Integer = 0
        Dim okItemId As Integer = 0
        Dim itemsFailed As String = ""
        Try
            If String.IsNullOrEmpty(sWorksetName) Then
                errMsg = "PublishFolder: Parameter workset name is empty"
                Return False
            End If
            Dim oBatch As New ThBatch
            If Not oBatch.BatchStartup(sWorksetName, "JobsTemp", branchName, batchName) Then
                errMsg = "PublishFolder: Error on batch startup: " & batchName
                Return False
            End If
            Try
                If sFieldList <> "" Then
                    For Each sField In Split(sFieldList, "|")
                        ' A field without '=' gives Mid a negative length, which throws; the inner
                        ' Catch then returns False and quotes the whole field list.
                        Dim fieldName As String = Mid(sField, 1, InStr(sField, "=") - 1)
                        Dim fieldValue As String = Mid(sField, InStr(sField, "=") + 1)
                        oBatch.FieldSetValue(fieldName, fieldValue)
                    Next
                End If

            Catch ex As Exception
                errMsg = "PublishFolder: Error reading Fields: " & sFieldList & " Error: " & ex.Message
                Return False
            End Try

            If Not oBatch.AddImagesFromDirSimple(sFolderPath, False, batchName) Then
                errMsg = "PublishFolder: Error on add images: " & batchName

                Return False
            End If


            If Not oBatch.BatchPublish("", failItemID, okItemId, itemsFailed, batchName) Then Throw New Exception("BatchPublish: sFieldError: " & itemsFailed & " - sError: " & batchName)

            Dim cmbMobileToStep As String = ""
            If oBatch.BatchGetConfig("", "cmbMobileToStep", cmbMobileToStep, batchName) Then
                oResponse.NextWorkset = cmbMobileToStep
            End If

            Dim sReturnFields As String = ""
            If oBatch.BatchGetConfig("", "txtReturnFields", sReturnFields, batchName) Then
                sReturnFields = oBatch.DocumentGet(1).FieldDecipherString(sReturnFields, 1)
                oResponse.Fields = sReturnFields
            End If

            If oResponse.NextWorkset = "" Then
                oResponse.Result = "END"
            Else
                oResponse.Result = "OK"
            End If

            If oBatch.BatchDelete(True, batchName) Then
                Return True
            Else
                errMsg = "BatchDelete: " & batchName
                Return False
            End If


        Catch ex As Exception
            errMsg = "PublishFolder: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Uses the Visual Basic FileSystem helper, where newName is only the new folder name and not a
    ''' path. Any failure is logged and returns False.
    ''' </summary>
    Public Function FolderRename(directoryPath As String, newName As String) As Boolean
        ' This should be added on File System utils
        Try
            Microsoft.VisualBasic.FileIO.FileSystem.RenameDirectory(directoryPath, newName)
            Return True
        Catch ex As Exception
            TrackEx(ex)
        End Try
        Return False
    End Function

    ' Diagnose a file's availability to be changed or read by data capture process (SERVICES)
    Public Function FileCheckAvailability(filePath As String, bCheckWriteAccess As Boolean, iCheckFileSize As Integer, iCheckFileAging As Integer, sCheckFileFlag As String) As Boolean
        Return ThImgOps.ThGdip.FileCheckAvailability(filePath, bCheckWriteAccess, iCheckFileSize, iCheckFileAging, sCheckFileFlag)

    End Function

    ' Devuelve la lista de procesos en cola (Backlog) o procesando (pending)
    Public Function BatchGetLists(worksetName As String, Optional filterAsync As Boolean = True) As List(Of String)
        Try
            Dim oWorksets As New List(Of String)
            Dim sPath As String = RootPathGet() & "Batches\"
            If Directory.Exists(sPath & worksetName) Then

                For Each sDir In Directory.GetDirectories(sPath & worksetName)
                    If File.Exists(sDir & "\BatchDefinition.xml") Then
                        ' Batch.XML describe the current batch status
                        If Not filterAsync OrElse (filterAsync AndAlso Not File.Exists(sDir & "\AsyncProcessing.xml")) Then
                            Dim oDInfo = New DirectoryInfo(sDir)
                            oWorksets.Add(oDInfo.Name)
                        End If
                    End If
                Next
            End If
            Return oWorksets
        Catch ex As Exception
            TrackEx(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the configuration again on every call instead of using the shared copy, and returns
    ''' Nothing when loading fails. WorksetCleanDirs reads a property of the result directly.
    ''' </summary>
    Public Function GetConfig() As ThDralanexConfig
        Dim oCapSettings As ThDralanexConfig = Nothing
        Dim okSettings As String = ""
        Dim strEncode As String = ""
        If DralanexConfigGet(oCapSettings, okSettings, strEncode, False) Then
            Return oCapSettings
        Else
            Return Nothing
        End If
    End Function

#Region "Pending implementations"
    'Mark as Deprecated and limit the usage to Interface Launchers 


    Public Function OpenInterfaceScan(elvenixURL As String, elvenixUser As String, elvenixPass As String, elvenixItemID As String, ByRef errMsg As String) As Boolean
        Try
            ElvenixConnect("", "", elvenixURL, elvenixUser, elvenixPass, errMsg)
            Return True
        Catch ex As Exception
            TrackEx(ex)
        End Try
        Return False
    End Function
#End Region

#End Region

End Class
