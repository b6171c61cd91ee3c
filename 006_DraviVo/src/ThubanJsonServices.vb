' Wraps a JSON-over-HTTP document service. Each public call builds its request body as a string,
' sends it through ThubanJSonEngine and ThubanJsonEngineBase, and parses the reply with
' Newtonsoft.Json. Bodies carry the tokenAuthentication placeholder, which the base engine
' replaces with a session token on every attempt. Tokens come from the shared TokenList cache or
' from ThubanLogin, and an expired-token reply drops the cached entry and logs in again.
' Higher-level methods chain these calls, for example reading a class's field definitions to type
' values before create, update or search, and turning results into DataTables or batch documents.
' Option Compare Text makes every =, <> and Select Case string comparison here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports MelnoRo
Imports DraviVo.ThImgOps
Imports ckServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Thuban0403
Imports ThubanUI

Public Class ThubanJsonServices
    ''' <summary>
    ''' Placeholder put into request bodies. ThubanJSonEngine asks for a token only when the body
    ''' contains this text. ThubanJsonEngineBase replaces it with the current token before every
    ''' attempt, so a token renewed during a retry reaches the next request without rebuilding the
    ''' body.
    ''' </summary>
    Public Shared tokenAuthentication As String = "[{*ElvenixToken*}]"

    ''' <summary>
    ''' Process-wide token cache shared by every method here. Entries are matched on URL and user.
    ''' ThubanLogin adds them, at most one per URL and user pair, and ThubanTokenRemove takes them
    ''' out when the service reports an expired token.
    ''' </summary>
    Private Shared TokenList As New List(Of ElvenixToken)

    ''' <summary>
    ''' Set True while the string-returning ThubanGetToken overload runs; every exit path of that
    ''' overload sets it back to False, including the exception path.
    ''' </summary>
    Public Shared gettingToken As Boolean = True
    Public Shared gettingTokenWithUI As Boolean = True

    ''' <summary>
    ''' Removes every cached token that matches the URL, the user and the given key; an empty key
    ''' matches any token. It returns True once no match is left, and False only if an exception
    ''' escapes, for example from an empty URL.
    ''' </summary>
    Public Shared Function ThubanTokenRemove(tokenUrl As String, tokenUser As String, tokenPass As String,
                                             tokenKey As String, ByRef errMsg As String) As Boolean
        Try
            Dim oThubanToken As ElvenixToken = Nothing
            ' Each successful lookup shrinks TokenList by one entry, so the loop ends when the
            ' lookup finds no more matches. The lookup adds a trailing slash to cached URLs, so
            ' both URL forms are treated as the same URL.
            Do While ThubanGetToken(tokenUrl, tokenUser, tokenPass, tokenKey, oThubanToken, errMsg)
                TokenList.Remove(oThubanToken)
            Loop
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Cache lookup only; it never contacts the service. The URL gets a trailing "/" before
    ''' comparison, so "svc" and "svc/" match the same entry. It returns the first token whose URL
    ''' and user match and whose value equals tokenKey, or any such token when tokenKey is empty.
    ''' </summary>
    Public Shared Function ThubanGetToken(tokenURL As String, tokenUser As String, tokenPass As String,
                                          tokenKey As String, ByRef oThubanToken As ElvenixToken,
                                          ByRef errMsg As String) As Boolean
        If tokenURL.Last <> "/" Then
            tokenURL = tokenURL & "/"
        End If

        For Each oToken As ElvenixToken In TokenList
            ' Normalizes the cached entry in place, so later lookups and ThubanLogin's own
            ' duplicate check see the slash-terminated form.
            If oToken.URL.Last <> "/" Then
                oToken.URL &= "/"
            End If
            If oToken.URL = tokenURL AndAlso oToken.UserID = tokenUser Then
                If tokenKey = "" OrElse tokenKey = oToken.Token Then
                    oThubanToken = oToken
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns a token string for the connection. It tries the cache with an empty key first, so
    ''' any cached token for that URL and user is reused, and it only calls ThubanLogin when nothing
    ''' is cached. errMsg is prefixed with this method's name only for exceptions; login failures
    ''' keep ThubanLogin's message.
    ''' </summary>
    Public Shared Function ThubanGetToken(sProxyServer As String, sPrevAuthentication As String, thubanURL As String, thubanUser As String, thubanPassword As String, ByRef thubanToken As String, ByRef errMsg As String) As Boolean
        Try
            If gettingToken Then
                Do While gettingToken = False
                    System.Threading.Thread.Sleep(1000)
                Loop
            End If
            gettingToken = True
            Dim oToken As ElvenixToken = Nothing
            If ThubanGetToken(thubanURL, thubanUser, thubanPassword, "", oToken, errMsg) Then
                thubanToken = oToken.Token
                gettingToken = False
                Return True
            End If
            ' ThubanLogin may return a cached token instead of the fresh one, because it gives
            ' priority to an existing TokenList entry for the same URL and user.
            If ThubanLogin(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanToken, 1, errMsg) = False Then
                gettingToken = False
                Return False
            End If
            gettingToken = False
            Return True
        Catch ex As Exception
            gettingToken = False
            errMsg = "ThubanJson.GetToken: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overload that starts from a security file reference instead of explicit credentials.
    ''' ElvenixDetectSecFiles fills the proxy, previous-authentication URL, user and password
    ''' through ByRef, with thubanSecFile passed in as the URL. A token is always requested, whether
    ''' or not the body contains the placeholder. thubanEndPoint is passed to the base engine as the
    ''' full request URL. An exception returns False, the Boolean default, and leaves errMsg
    ''' unchanged.
    ''' </summary>
    Public Shared Function ThubanJSonEngine(thubanSecFile As String, thubanEndPoint As String, jsonBody As String, method As String, ByRef response As String,
                                            Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Dim sThubanToken As String = ""

        Try
            Dim sProxyServer As String = ""
            Dim sPrevAuthentication As String = ""
            Dim thubanURL As String = thubanSecFile
            Dim thubanUser As String = ""
            Dim thubanPassword As String = ""

            If Not ThImgOps.ThGdip.ElvenixDetectSecFiles(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, errMsg) Then
                Return False
            End If

            ' The short timeout is passed straight through; this overload never calls
            ' ThubanTimeOutGet.
            Dim iTimeOut As Integer = 1000
            If Not ThubanGetToken(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, sThubanToken, errMsg) Then
                Return False
            End If
            Return ThubanJsonEngineBase(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, "", sThubanToken, method, jsonBody, iTimeOut, noOfRetries, response, errMsg)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resolves the connection data either from the logged-in user's stored credentials
    ''' ("[Integrated]", with the password decoded by DecodeConfig) or through ElvenixDetectSecFiles.
    ''' It then posts json to the service under that URL.
    ''' </summary>
    Public Shared Function ThubanJSonEngine(thubanProxy As String, thubanPrevAuth As String, thubanURL As String, thubanUser As String, thubanPassword As String, service As String, json As String, method As String, ByRef response As String,
                                            Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Dim thubanToken As String = ""

        Try
            ' "[Integrated]" takes all five connection values from the current user's stored
            ' credential and skips security-file detection. Any other URL goes through
            ' ElvenixDetectSecFiles, which can rewrite the ByVal copies before they are used
            ' below.
            If thubanURL = "[Integrated]" Then
                thubanProxy = ThGdip.oUserCredential.ElvenixHttpProxyServer
                thubanPrevAuth = ThGdip.oUserCredential.ElvenixHttpPreviousURL
                thubanURL = ThGdip.oUserCredential.ElvenixHttpEndPoint
                thubanUser = ThGdip.oUserCredential.ElvenixHttpUser
                thubanPassword = ThGdip.oUserCredential.ElvenixHTTPPasswordDecrypted
            ElseIf ThGdip.ElvenixDetectSecFiles(thubanProxy, thubanPrevAuth, thubanURL, thubanUser, thubanPassword, errMsg) = False Then
                Return False
            End If

            ' Rewrites a SOAP-style base to the JSON base. For example, "svc/http-services" is 17
            ' characters: Mid keeps the first 4 ("svc/") and appends "jsonServices", giving
            ' "svc/jsonServices". This runs before the token lookup, so cached tokens are keyed by
            ' the rewritten URL.
            If Strings.Right(thubanURL, 14) = "/http-services" Then
                thubanURL = Strings.Mid(thubanURL, 1, Len(thubanURL) - 13) & "jsonServices"
            End If

            ' Only bodies that contain the placeholder trigger a token fetch. The login body has
            ' no placeholder, so ThubanLogin can call this method without recursing back into
            ' ThubanGetToken.
            If InStr(json, ThubanJsonServices.tokenAuthentication, CompareMethod.Text) > 0 Then
                If Not ThubanGetToken(thubanProxy, thubanPrevAuth, thubanURL, thubanUser, thubanPassword, thubanToken, errMsg) Then
                    Return False
                End If
            End If
            Dim iTimeOut As Integer = 10000
            ' thubanURL is passed where ThubanTimeOutGet expects a method name, so the 10000 start
            ' value is always overwritten. The result is 5000 only when the URL text equals
            ' "thubanLogin" (case-insensitively) and 250000 otherwise.
            ThubanTimeOutGet(thubanURL, iTimeOut)

            ' The slash is added only when a service name follows. For example, URL
            ' "svc/jsonServices" with service "getDocument" gives "svc/jsonServices/getDocument";
            ' with an empty service the URL is left unchanged.
            If service <> "" AndAlso Strings.Right(thubanURL, 1) <> "/" Then
                thubanURL = thubanURL & "/"
            End If

            Dim endpoint As String = thubanURL & service
            ' The base URL, not the endpoint, is passed as thubanURL, so token removal and
            ' re-login inside the retry loop use the same cache key that ThubanGetToken used
            ' above.
            Return ThubanJsonEngineBase(thubanProxy, thubanPrevAuth, thubanURL, thubanUser, thubanPassword, endpoint, "", thubanToken, method, json, iTimeOut, noOfRetries, response, errMsg)
        Catch ex As Exception
            ' The exception path records the error and then returns False, the Boolean default,
            ' because there is no explicit Return.
            errMsg = "ThubanJSonEngine." & service & ": " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1)
        End Try
    End Function

    ''' <summary>
    ''' Sends the request and interprets the reply's "codRet" and "msg" fields. A transport success
    ''' with an empty reply, a reply without codRet, or codRet "00" returns True. codRet "10"
    ''' returns False with errMsg set to "10-MSG", a marker that callers test to mean "nothing
    ''' found". An expired token triggers a refresh and another attempt. Invalid credentials stop
    ''' immediately. Any other failure is retried until the retry budget runs out.
    ''' </summary>
    Public Shared Function ThubanJsonEngineBase(thubanProxy As String, thubanPrevAuth As String, thubanURL As String, thubanUser As String, thubanPassword As String, url As String, controller As String, token As String, method As String, json As String, iTimeOut As String, noOfRetries As Integer, ByRef response As String, ByRef errMsg As String) As Boolean
        response = ""
        Dim thubanCode As String = ""
        Dim thubanMsg As String = ""
        Dim iRetries As Integer = 0
        Dim bFirstFail98 As Boolean = False

        Try
            ' thubanCode is cleared at the end of every pass, so only the retry counter ends the
            ' loop. With noOfRetries = 3, three ordinary failures move iRetries 0→1→2→3 and the
            ' loop stops after 3 attempts. With 0 or 1 the loop makes a single attempt. A first
            ' expired-token reply does not count against the budget.
            Do While thubanCode <> "00" AndAlso (iRetries = 0 OrElse iRetries < noOfRetries)
                ' The placeholder is replaced on every pass with the current value of token, which
                ' the refresh branch below may change.
                Dim bServiceExec = ServiceManager.RestEngineExecute(url, controller, token, method, Nothing, Replace(json, ThubanJsonServices.tokenAuthentication, token, , , vbTextCompare), "", iTimeOut, response, errMsg)
                If response <> "" Then
                    Try
                        ' A reply that isn't JSON is left unparsed, so the code and message stay
                        ' empty and the outcome depends on bServiceExec alone.
                        Dim oJSon As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(response)
                        thubanCode = oJSon.SelectToken("codRet")
                        thubanMsg = oJSon.SelectToken("msg")
                    Catch ex As Exception

                    End Try
                End If

                ' Order matters: every success branch requires bServiceExec, but the expired-token
                ' branch does not, so a transport failure that still carries code "98" or the
                ' expiry message is treated as an expiry.
                If bServiceExec AndAlso response = "" Then
                    Return True
                ElseIf bServiceExec AndAlso thubanCode = "" Then
                    Return True
                ElseIf bServiceExec AndAlso thubanCode = "00" Then
                    Return True
                ElseIf bServiceExec AndAlso thubanCode = "10" Then
                    errMsg = "10-MSG"
                    Return False
                ElseIf thubanCode = "98" OrElse thubanMsg = "The authentication token has expired." Then
                    If bFirstFail98 = True Then
                        iRetries = iRetries + 1
                    Else
                        bFirstFail98 = True
                    End If
                    ThubanTokenRemove(thubanURL, thubanUser, thubanPassword, token, errMsg)
                    If Not ThubanGetToken(thubanProxy, thubanPrevAuth, thubanURL, thubanUser, thubanPassword, token, errMsg) Then
                        Return False
                    End If
                ElseIf thubanMsg.StartsWith("Password Incorrecta") OrElse thubanMsg.StartsWith("User credentials are invalid") Then
                    iRetries = noOfRetries + 1
                Else
                    iRetries = iRetries + 1
                End If
                ' errMsg is rebuilt from its previous value each pass, so after several attempts
                ' it holds nested "ThubanJsonEngineBase: ERR" prefixes with every failed response.
                ' That accumulated text is what callers receive when the loop ends.
                errMsg = "ThubanJsonEngineBase: ERR " & errMsg & IIf(thubanCode <> "", " CODE:" & thubanCode, "") & IIf(thubanMsg <> "", " MSG: " & thubanMsg, "") &
                                              IIf(response <> "", " Response: " & response, "")
                ' Clearing all three values stops a previous attempt's reply from being judged as
                ' the next attempt's result.
                response = ""
                thubanCode = ""
                thubanMsg = ""
            Loop
            Return False
        Catch ex As Exception
            errMsg = "ThubanJsonEngineBase: ERR.ex: " & ex.Message & IIf(response <> "", " Response: " & response, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns a timeout in milliseconds chosen from the given string: 5000 for "thubanLogin" and
    ''' 250000 for anything else. The result is always True.
    ''' </summary>
    Public Shared Function ThubanTimeOutGet(method As String, ByRef iTimeOut As Integer) As Boolean
        If method = "thubanLogin" Then
            iTimeOut = 5000
        Else
            iTimeOut = 250000
        End If
        Return True
    End Function

    ''' <summary>
    ''' Logs in and returns the token in tokenID. The password literal "%{DralanexRequestUser}%"
    ''' outside server mode opens the login dialog unless a token is already cached. Otherwise it
    ''' posts the credentials to "thubanLogin" and caches the result.
    ''' </summary>
    Public Shared Function ThubanLogin(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                       thubanUser As String, thubanPassword As String,
                                       Optional ByRef tokenID As String = "",
                                       Optional noOfRetries As Integer = 3,
                                       Optional ByRef errMsg As String = "") As Boolean
        Dim retry As Integer = 0
        Dim thubanEndPoint = "thubanLogin"
        Dim thPostMethod = "POST"
        Dim response As String = ""

        Try

            'WIN VERSION
            If thubanPassword = "%{DralanexRequestUser}%" AndAlso ThGdip.oUserCredential.ServerMode = False Then
                If gettingTokenWithUI Then
                    Do While gettingTokenWithUI = False
                        System.Threading.Thread.Sleep(1000)
                    Loop
                End If
                Using oLogin As New frmLogin
                    Try
                        gettingTokenWithUI = True
                        Dim oToken As New ElvenixToken
                        ' A cached token for this URL and user (matching tokenID when one was
                        ' given) skips the dialog. In that case it returns True without copying
                        ' the cached token into tokenID.
                        If ThubanGetToken(thubanURL, thubanUser, thubanPassword, tokenID, oToken, errMsg) = False Then
                            oLogin.sProxyServer = sProxyServer
                            oLogin.sProxyServer = sProxyServer
                            oLogin.sPrevAuthetication = sPrevAuthentication
                            oLogin.sElvenixURL = thubanURL
                            oLogin.sElvenixUsr = thubanUser
                            ' The dialog is modal and carries out the login itself. Success is
                            ' read from bLoginOk and the token from sToken; this path does not add
                            ' the token to TokenList.
                            oLogin.ShowDialog()
                            If oLogin.bLoginOk = False Then
                                errMsg = MelnoRo.Localizations.ckLocalizations.ThJson_UserLoginFailed
                                Return False
                            End If
                            tokenID = oLogin.sToken
                            Return True
                        Else
                            Return True
                        End If
                    Catch ex As Exception
                        ' A failure while showing the dialog is only logged; execution then falls
                        ' through to the non-interactive login below.
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ThJson.ThubanLogin", 1, 1, "UILoginRequest:" & ex.Message)
                    Finally
                        gettingTokenWithUI = True
                    End Try
                End Using
            End If

            ' Detection runs again here, so credentials supplied by a security file replace the
            ' arguments before the login body is built.
            If ThGdip.ElvenixDetectSecFiles(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, errMsg) = False Then
                Return False
            End If
            ' Keys are unquoted, and the password is sent as Base64 of its UTF-8 bytes. For
            ' example, "abc" becomes "YWJj". The user name is inserted as it is.
            Dim thubanJSon As String = "{user: """ & thubanUser & """, password: """ & Convert.ToBase64String(New UTF8Encoding().GetBytes(thubanPassword)) & """}"
            ' The body has no token placeholder, so ThubanJSonEngine sends it without asking for a
            ' token. The service name selects the login endpoint.
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, response, noOfRetries, errMsg) = False Then
                Return False
            End If
            Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(response)
            ' The login reply returns the token in its "msg" field, not in a dedicated token
            ' field.
            tokenID = oJSon.SelectToken("msg")

            ' Scans the cache for an existing entry with this URL and user. If one is found, that
            ' cached token replaces the one just received and nothing is added. An exception
            ' during the scan (for example, the list changing while it is read) is retried after
            ' 500 ms; with noOfRetries = 3, the fourth failure returns False.
            Do
                Try
                    For Each thToken In TokenList
                        If thToken.URL = thubanURL AndAlso thToken.UserID = thubanUser Then
                            tokenID = thToken.Token
                            Return True
                        End If
                    Next
                    Exit Do
                Catch ex As Exception
                    errMsg = "ThubanJson.LoginToken: " & ex.Message
                    System.Threading.Thread.Sleep(500)
                    retry = retry + 1
                    If retry > noOfRetries Then
                        Return False
                    End If
                End Try
            Loop


            Dim oThubanToken As New ElvenixToken
            oThubanToken.UserID = thubanUser
            oThubanToken.URL = thubanURL
            oThubanToken.Token = tokenID

            ' Second duplicate check just before adding, so TokenList keeps at most one entry per
            ' URL and user, even if another caller added one after the earlier scan.
            For Each oToken As ElvenixToken In TokenList
                If oToken.URL = oThubanToken.URL AndAlso oToken.UserID = oThubanToken.UserID Then
                    Return True
                End If
            Next

            TokenList.Add(oThubanToken)
            Return True
        Catch ex As Exception
            errMsg = "ThJson.Login: " & ex.Message
            Return False
        End Try
    End Function

    Public Shared Function ThubanUserGetClasses(sProxyServer As String, sPrevAuthentication As String, ThubanURL As String,
                                                thubanUser As String, thubanPassword As String, forAction As String,
                                                ByRef thubanClassesList As List(Of String),
                                                Optional noOfRetries As Integer = 3,
                                                Optional ByRef errMsg As String = "") As Boolean

        Try
            Dim thubanEndPoint As String = "getUserDocumentClasses"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' Keys are unquoted; the placeholder inside the string value is what makes the engine
            ' fetch a token. forAction is passed to the service as it is.
            Dim thubanJSon As String = "{tokenAuthentication: """ & tokenAuthentication & """, forAction: """ & forAction & """}"
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, ThubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) = False Then
                Return False
            End If

            thubanClassesList = New List(Of String)
            Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
            Dim oThubanCLasses = oJSon.SelectToken("classes")

            ' Each element of the "classes" array contributes its "classID". A missing "classes"
            ' array throws, and the exception path returns False.
            For i = 0 To oThubanCLasses.count - 1
                thubanClassesList.Add(oThubanCLasses(i).SelectToken("classID"))
            Next

            Return True
        Catch ex As Exception
            errMsg = "ThJson.GetClasses: " & ex.Message
            Return False
        End Try
    End Function

    Public Shared Function ThubanUserGetClassFields(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                                    thubanUser As String, thubanPassword As String,
                                                    documentClass As String, Optional forUser As String = "", Optional ByRef ckFields As List(Of ThField) = Nothing,
                                                    Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

        'Function getDocumentClassFields
        '{"tokenAuthentication": "[{*ElvenixToken*}]","documentClass": "String","forUser": "String"}
        Try
            Dim thubanEndPoint As String = "getDocumentClassFields"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' forUser is sent even when empty. The dataType values stored below are the service's
            ' raw names (for example "string" or "date"), which thubanDecipherFields and
            ' ThubanDocumentsSearch send back unchanged.
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""documentClass"": """ & documentClass & """, ""forUser"": """ & forUser & """}"

            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                Dim oFields = oJSon.SelectToken("classFields")
                ' The list is replaced only when the class has fields. For a class with none,
                ' ckFields keeps whatever the caller passed, and the method still returns True.
                If oFields.count > 0 Then
                    ckFields = New List(Of ThField)
                End If
                For intField = 0 To oFields.count - 1
                    Dim oNewField As New ThField
                    oNewField.FieldName = oFields(intField).SelectToken("id")
                    oNewField.FieldType = oFields(intField).SelectToken("dataType")
                    oNewField.FieldMaxSize = oFields(intField).SelectToken("maxLength")
                    ckFields.Add(oNewField)
                Next
                ' If the engine call fails, execution leaves the If and returns False (the
                ' default) with the engine's errMsg.
                Return True
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.GetClassFields(" & documentClass & "): " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same request as ThubanUserGetClassFields, but the fields are converted for the batch model.
    ''' Service data types are mapped to "Text", "Date" or "Integer", dates get the mask "yyyyMMdd
    ''' HH:mm:ss", and multivalued fields get a comma-separated FieldValueList. Each field's label
    ''' becomes its description.
    ''' </summary>
    Public Shared Function ThubanUserGetClassFieldsDralanexFormat(sProxyServer As String, sPrevAuthentication As String, ThubanURL As String,
                                                    ThubanUser As String, ThubanPassword As String,
                                                    documentClass As String, Optional forUser As String = "", Optional ByRef CkFields As List(Of ThField) = Nothing,
                                                    Optional NoOfRetries As Integer = 3, Optional ByRef ErrMsg As String = "") As Boolean

        'Function getDocumentClassFields
        '{"tokenAuthentication": "[{*ElvenixToken*}]","documentClass": "String","forUser": "String"}
        Try
            Dim thubanEndPoint As String = "getDocumentClassFields"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""documentClass"": """ & documentClass & """, ""forUser"": """ & forUser & """}"

            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, NoOfRetries, ErrMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                Dim oFields = oJSon.SelectToken("classFields")
                If oFields.count > 0 Then
                    CkFields = New List(Of ThField)
                End If
                For intField = 0 To oFields.count - 1
                    Dim oNewField As New ThField
                    oNewField.FieldName = oFields(intField).SelectToken("id")
                    ' Unknown types, including "decimal", fall back to "Text", so every field gets
                    ' a usable type. Only truly unexpected names are logged, and a failure of that
                    ' logging is ignored.
                    Dim sFieldType = oFields(intField).SelectToken("dataType")
                    If sFieldType = "string" Or sFieldType = "null" Then
                        oNewField.FieldType = "Text"
                    ElseIf sFieldType = "date" Then
                        oNewField.FieldType = "Date"
                        oNewField.FieldMask = "yyyyMMdd HH:mm:ss"
                    ElseIf sFieldType = "integer" Then
                        oNewField.FieldType = "Integer"
                    ElseIf sFieldType = "decimal" Then
                        oNewField.FieldType = "Text"
                    Else
                        Try
                            ThGdip.DralanexTrackLog("DRALANEX", "ThubanJson.thubanUserGetClassFieldsDralanexFormat", 1, 1, "Unexpected data type: " & oFields(intField).SelectToken("dataType"))
                        Catch ex As Exception
                        End Try
                        oNewField.FieldType = "Text"
                    End If
                    ' The multivalued marker decides where the list values come from. An empty
                    ' marker means a single-value field with no list.
                    Dim sFieldMultivalue As String = oFields(intField).SelectToken("multivalued")
                    If sFieldMultivalue <> "" Then
                        ' Inline list. For example, "VALUES:A|B|C" becomes "A,B,C": Mid from
                        ' character 8 drops the prefix and the pipes become commas. Prefix tests
                        ' are case-insensitive under Option Compare Text.
                        If Mid(sFieldMultivalue, 1, 7) = "VALUES:" Then
                            oNewField.FieldValueList = Replace(Mid(sFieldMultivalue, 8, Len(sFieldMultivalue)), "|", ",")
                        ElseIf Mid(sFieldMultivalue, 1, 4) = "SQL:" Then
                            Dim sValueList As New List(Of String)
                            If thubanFieldGetValueList(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, "", documentClass, oNewField.FieldName, False, "", sValueList, 3, ErrMsg) = False Then
                                If ErrMsg <> "10-MSG" Then
                                    ThGdip.DralanexTrackLog("DRALANEX", "ThubanUserGetClassFieldsDralanexFormat.SQL", 4, 4, ErrMsg)
                                End If
                            End If
                            For Each value In sValueList
                                oNewField.FieldValueList = oNewField.FieldValueList & IIf(oNewField.FieldValueList = "", "", ",") & value
                            Next
                        ElseIf Mid(sFieldMultivalue, 1, 3) = "WF:" Then
                            Try
                                Dim sValueList As List(Of String)
                                If thubanFieldGetValueList(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, "", documentClass, oNewField.FieldName, False, "", sValueList, 3, ErrMsg) = False Then
                                    If ErrMsg <> "10-MSG" Then
                                        ThGdip.DralanexTrackLog("DRALANEX", "ThubanUserGetClassFieldsDralanexFormat.WF", 4, 4, ErrMsg)
                                    End If
                                End If
                                For Each value In sValueList
                                    oNewField.FieldValueList = oNewField.FieldValueList & IIf(oNewField.FieldValueList = "", "", ",") & value
                                Next

                            Catch ex As Exception
                            End Try
                        Else
                            ' Any other marker is logged, and the field is kept without a value
                            ' list.
                            ThGdip.DralanexTrackLog("DRALANEX", "ThubanJSONServices.thubanUserGetClassFieldsDralanexFormat", 1, 1, "Field multivalued unexpected :" & sFieldMultivalue)
                        End If
                    End If

                    ' A field without "label" gets no description; the field is still added.
                    Dim sDescr As String = oFields(intField).SelectToken("label")
                    oNewField.FieldDesc = sDescr
                    CkFields.Add(oNewField)
                Next
                Return True
            End If
        Catch ex As Exception
            ErrMsg = "ThubanJson.GetClassFields(" & documentClass & "): " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Asks the service for a field's allowed values and returns them as strings in sValueList. The
    ''' list is replaced only on success. On failure the method returns False (the default); engine
    ''' failures leave the engine's errMsg, and only exceptions get this method's prefix.
    ''' </summary>
    Public Shared Function thubanFieldGetValueList(sProxyServer As String, sPrevAuthentication As String, ThubanURL As String,
                                                    ThubanUser As String, ThubanPassword As String, documentID As String,
                                                    documentClass As String, fieldID As String, Optional isSearch As Boolean = False, Optional auxFields As String = "",
                                                    Optional ByRef sValueList As List(Of String) = Nothing, Optional NoOfRetries As Integer = 3, Optional ByRef ErrMsg As String = "") As Boolean

        ' Function getMultivaluedFieldValues
        '{"tokenAuthentication": "[{*ElvenixToken*}]","documentID": "String","documentClass": "String","fieldID": "String","auxFields": "field:value|field:value","isSearch": "[true|false]"}

        Try
            Dim thubanEndPoint As String = "getMultivaluedFieldValues"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' documentID and auxFields are left out entirely when empty, not sent as empty
            ' strings. auxFields uses the "field:value|field:value" form shown above. isSearch is
            ' concatenated as the Boolean's text.
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, " &
                IIf(documentID = "", "", """documentID"": """ & documentID & """, ") &
                """documentClass"": """ & documentClass & """, " &
                """fieldID"": """ & fieldID & """, " &
                IIf(auxFields = "", "", """auxFields"": """ & auxFields & """, ") &
                """isSearch"": """ & isSearch & """" &
                "}"
            ' A Boolean converts to "True" or "False". This lower-cases the false case, so the
            ' body reads "isSearch": "false", still as a quoted string.
            thubanJSon = Replace(thubanJSon, "False", "false")
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, NoOfRetries, ErrMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                Dim oFields = oJSon.SelectToken("values")
                sValueList = New List(Of String)
                For intField = 0 To oFields.count - 1
                    Dim oNewField As String = oFields(intField)
                    sValueList.Add(oNewField)
                Next
                Return True
            End If
        Catch ex As Exception
            ErrMsg = "ThubanJson.thubanFieldGetValueList(" & documentClass & "." & fieldID & "): " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Turns "NAME=value|NAME2=value" into comma-joined JSON field objects, added after any text
    ''' already in sOutputFields. By default each name is checked against the class definition, and
    ''' its type comes from there. "(NOCHECK)" skips the service call and takes types from name
    ''' prefixes. An empty FieldList returns True at once and leaves every ByRef value unchanged.
    ''' </summary>
    Public Shared Function thubanDecipherFields(FieldList As String, ByRef sProxyServer As String, ByRef sPrevAuthentication As String, ByRef ThubanURL As String, ByRef ThubanUser As String, ByRef ThubanPassword As String, ByRef documentClass As String, ByRef sOutputFields As String, ByRef bCoverCreateMethod As Boolean, ByRef sCoverCreateMethodIdu As String, ByRef errMsg As String) As Boolean
        If String.IsNullOrEmpty(FieldList) Then Return True

        Dim finalFields As New List(Of String)
        ' Existing output is kept as the first element, so repeated calls add to one list instead
        ' of replacing it.
        If Not String.IsNullOrEmpty(sOutputFields) Then
            finalFields.Add(sOutputFields)
        End If

        Dim bCheckFields As Boolean = True

        ' The prefix is removed before splitting, so the first field name does not start with
        ' "(NOCHECK)".
        If FieldList.StartsWith("(NOCHECK)", StringComparison.OrdinalIgnoreCase) Then
            FieldList = FieldList.Substring("(NOCHECK)".Length)
            bCheckFields = False
        End If

        If bCheckFields = False Then
            ' Parseo directo sin validación
            Dim parts As String() = FieldList.Split("|"c)

            For Each part As String In parts
                If String.IsNullOrEmpty(part) Then Continue For

                ' Only the first "=" splits the entry, so values may contain "=". An index of 0
                ' (empty name) or -1 (no "=") skips the entry with a log. In this mode an empty
                ' value is still sent.
                Dim equalIndex As Integer = part.IndexOf("="c)
                If equalIndex <= 0 Then
                    Functions.ckConfig.TrackLog("DRALANEX", 3, $"Field {part} without assigned value")
                    Continue For
                End If

                Dim fieldName As String = part.Substring(0, equalIndex)
                Dim fieldValue As String = part.Substring(equalIndex + 1)
                Dim fieldType As String = "string"

                ' Detectar tipo desde nombre de campo
                If fieldName.StartsWith("(DATE)", StringComparison.OrdinalIgnoreCase) Then
                    fieldName = fieldName.Substring("(DATE)".Length)
                    fieldType = "date"
                ElseIf fieldName.StartsWith("(INTEGER)", StringComparison.OrdinalIgnoreCase) Then
                    fieldName = fieldName.Substring("(INTEGER)".Length)
                    fieldType = "integer"
                End If

                finalFields.Add(BuildJsonField(fieldName, fieldValue, fieldType))
            Next
        Else
            ' Cargar clase y detectar tipos desde Thuban
            Dim classFieldsDefinition As List(Of ThField) = New List(Of ThField)
            ' ThubanUser is passed as forUser, so the definitions are the ones visible to the
            ' connecting user. A failed lookup fails the whole conversion.
            If ThubanUserGetClassFields(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, documentClass, ThubanUser, classFieldsDefinition, 3, errMsg) = False Then
                Return False
            End If

            'bring the definitions
            Dim parts As String() = FieldList.Split("|"c)

            For Each part As String In parts
                Dim equalIndex As Integer = part.IndexOf("="c)
                If String.IsNullOrEmpty(part) Then Continue For

                If equalIndex <= 0 Then
                    Functions.ckConfig.TrackLog("DRALANEX", 3, $"ThubanDecipherFields: Field {part} without assigned value")
                    Continue For
                End If

                Dim fieldName As String = part.Substring(0, equalIndex)
                Dim fieldValue As String = part.Substring(equalIndex + 1)
                ' In checked mode, entries with an empty value are dropped silently. Passing an
                ' empty value therefore cannot blank a field here.
                If fieldValue <> "" Then
                    ' This name is also a control flag. It reports the cover id to the caller
                    ' through the two ByRef values and is never sent as a field, because it is not
                    ' expected among the class fields.
                    If String.Equals(fieldName, "THUBAN_COVERCREATE_IDU", StringComparison.OrdinalIgnoreCase) Then
                        bCoverCreateMethod = True
                        sCoverCreateMethodIdu = fieldValue
                    End If
                    ' The class definition is matched case-insensitively, and its spelling of the
                    ' name and its raw service dataType are the values sent. For example, "qty=5"
                    ' against a class field "QTY" of type "integer" is sent with key "QTY" and
                    ' dataType "integer".
                    Dim fieldDef As ThField = classFieldsDefinition.FirstOrDefault(Function(f) String.Equals(f.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
                    If fieldDef Is Nothing Then
                        If Not String.Equals(fieldName, "THUBAN_COVERCREATE_IDU", StringComparison.OrdinalIgnoreCase) Then
                            Functions.ckConfig.TrackLog("DRALANEX", 3, $"ThubanDecipherFields: Field {fieldName} not found in class {documentClass}, skipped")
                        End If
                        Continue For
                    End If
                    finalFields.Add(BuildJsonField(fieldDef.FieldName, fieldValue, fieldDef.FieldType))
                End If
            Next
        End If


        ' Salida final
        sOutputFields = String.Join(",", finalFields)
        Return True
    End Function

    ''' <summary>
    ''' Builds one field object. JsonConvert.ToString adds the quotes and escapes each part, so a
    ''' value containing a quote or a backslash still gives valid JSON. For example, key A and value
    ''' 1"2 become {"key": "A","value": "1\"2","dataType": "string"}.
    ''' </summary>
    Private Shared Function BuildJsonField(fieldName As String, fieldValue As String, fieldType As String) As String
        '{ "key": "FECHACIERRE", "value": "20250112 00:00:00", "dataType": "string" },
        Return "{""key"": " & Newtonsoft.Json.JsonConvert.ToString(fieldName) & _
           ",""value"": " & Newtonsoft.Json.JsonConvert.ToString(fieldValue) & _
           ",""dataType"": " & Newtonsoft.Json.JsonConvert.ToString(fieldType) & "}"
    End Function


    ''' <summary>
    ''' Creates a document and returns its new id in ThubanID. Field text goes through
    ''' thubanDecipherFields. The file, if any, is embedded as Base64. The body depends on
    ''' FieldList: a THUBAN_COVER_ID entry uses createDocumentByCover, THUBAN_MULTI-INDEX=TRUE sends
    ''' a multi-indexed document without a resource, and anything else is a standard create.
    ''' </summary>
    Public Shared Function thubanDocumentCreate(sProxyServer As String, sPrevAuthentication As String, ThubanURL As String,
                                                ThubanUser As String, ThubanPassword As String, documentClass As String, FieldList As String, DocumentFilePath As String, ExportFormat As String,
                                                Optional ByRef ThubanID As String = "", Optional NoOfRetries As Integer = 3, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            Dim thubanEndPoint As String = "createDocument"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""

            ' --- CABECERA BASE (se rellena después)
            Dim thubanJSon As String = ""

            ' --- CAMPOS
            Dim bCoverCreateSpecialIdu As Boolean = False
            Dim coverId As String = ""
            Dim sFields As String = ""
            ' A field list that decodes to nothing is an error, because every body shape below
            ' needs a non-empty "fields" array.
            If thubanDecipherFields(FieldList, sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, documentClass, sFields, bCoverCreateSpecialIdu, coverId, ErrMsg) Then
                If sFields <> "" Then
                    sFields = "[" & sFields & "]"
                Else
                    ErrMsg = "thubanDocumentCreate: No fields"
                    Return False
                End If
            Else
                Return False
            End If

            ' --- FICHERO
            Dim thubanResource = ""
            ' The whole file is read into memory and sent as Base64 inside the body. ExportFormat
            ' is used as the extension the service stores.
            If DocumentFilePath <> "" Then
                Dim Bytes = File.ReadAllBytes(DocumentFilePath)
                Dim sStreamBase64 = Convert.ToBase64String(Bytes)
                thubanResource = "{""extension"": """ & ExportFormat & """,""stream"": """ & sStreamBase64 & """}"
            End If

            '  THUBAN COVER METHOD
            If FieldList.Contains("|THUBAN_COVER_ID=") OrElse FieldList.StartsWith("THUBAN_COVER_ID=") Then
                bCoverCreateSpecialIdu = True
                ' Wrapping the list in "|" lets the first and last entries match the same pattern.
                ' The lazy group stops at the next "|", so "A=1|THUBAN_COVER_ID=77|B=2" gives
                ' "77". The 500 ms timeout limits the regex run time.
                Dim match = System.Text.RegularExpressions.Regex.Match("|" & FieldList & "|", "\|THUBAN_COVER_ID=(.*?)\|", System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromMilliseconds(500))
                If match.Success Then
                    coverId = match.Groups(1).Value
                End If
                If coverId = "" Then
                    ErrMsg = "thubanDocumentCreate: CoverId retrival failed"
                    Return False
                End If
                thubanEndPoint = "createDocumentByCover"
                thubanJSon = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""coverID"": """ & coverId & """, " &
             IIf(DocumentFilePath = "", "", """resource"": " & thubanResource & ", ") &
             """fields"": " & sFields & " " &
             "}"

            ' THUBAN MULTI INDEXED 
            ElseIf ("|" & FieldList & "|").Contains("|THUBAN_MULTI-INDEX=TRUE|") Then

                ' The multi-indexed body never includes a resource, even when DocumentFilePath is
                ' given.
                thubanJSon = "{""tokenAuthentication"": """ & tokenAuthentication & """, " &
             """documentClass"": """ & documentClass & """, " &
             """isMultiIndexed"": true, " &
             """fields"": " & sFields & " " &
             "}"


            ' STANDARD CREATE
            Else
                ' The resource key is added only when a file path was given, so a document can be
                ' created with index fields only.
                thubanJSon = "{""tokenAuthentication"": """ & tokenAuthentication & """, " &
             """documentClass"": """ & documentClass & """, " &
             """isMultiIndexed"": false, " &
             IIf(DocumentFilePath = "", "", """resource"": " & thubanResource & ", ") &
             """fields"": " & sFields & " " &
             "}"
            End If

            ' Only a successful call sets ThubanID, from the reply's "documentID". On failure the
            ' method returns False (the default) with the engine's errMsg.
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, NoOfRetries, ErrMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                ThubanID = oJSon.SelectToken("documentID")
                Return True
            End If
        Catch ex As Exception
            ErrMsg = "ThubanJson.DocCreate: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Updates a document's fields and, optionally, its file. Unless the field list starts with
    ''' "(NOCHECK)", it first reads the document to learn its class, so thubanDecipherFields can
    ''' check and type the fields against it. Exceptions and failed calls return False.
    ''' </summary>
    Public Shared Function ThubanDocumentUpdate(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                                thubanUser As String, thubanPassword As String,
                                                thubanID As String, fieldList As String, documentFilePath As String, exportFormat As String,
                                                Optional noOfRetries As Integer = 3,
                                                Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim thubanEndPoint As String = "updateDocument"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            Dim thubanClass1 As String = ""
            Dim thubanJSon As String = ""
            Dim thubanResource As String = ""

            ' This test upper-cases the text, so it matches "(NOCHECK)" in any case, like the
            ' case-insensitive test inside thubanDecipherFields.
            If Not fieldList.ToUpper.StartsWith("(NOCHECK)") Then
                Dim thubanCurrentData As String = ""
                If ThubanDocumentGetData(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanID, thubanCurrentData, 3, errMsg) = False Then
                    Return False
                End If
                ' The class is read from document.docClass in the getDocument reply; a reply
                ' without it throws, and the exception path returns False.
                thubanClass1 = Newtonsoft.Json.JsonConvert.DeserializeObject(thubanCurrentData).selecttoken("document").selecttoken("docClass")
            End If
            Dim diffClass As Boolean = False

            Dim thubanFields As String = ""
            ' An empty string is passed for the cover-id ByRef argument, so any
            ' THUBAN_COVERCREATE_IDU value in the list is not returned to this method.
            If thubanDecipherFields(fieldList, sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanClass1, thubanFields, diffClass, "", errMsg) Then
                If thubanFields <> "" Then
                    thubanFields = "[" & thubanFields & "]"
                Else
                    errMsg = "thubanDocumentCreate: No fields"
                    Return False
                End If
            Else
                Return False
            End If

            thubanResource = ""
            If documentFilePath <> "" Then
                Dim Bytes = File.ReadAllBytes(documentFilePath)
                Dim sStreamBase64 = Convert.ToBase64String(Bytes)
                thubanResource = "{""extension"": """ & exportFormat & """,""stream"": """ & sStreamBase64 & """}"
            End If

            ' As with create, "resource" appears only when a file is given. Updating fields alone
            ' does not replace the stored file.
            thubanJSon = "{""tokenAuthentication"": """ & tokenAuthentication & """, " &
             """documentID"": """ & thubanID & """, " &
             IIf(documentFilePath = "", "", """resource"": " & thubanResource & ", ") &
             """fields"": " & thubanFields & "" &
             "}"

            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                thubanID = oJSon.SelectToken("documentID")
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.DocCreate: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the target document, then creates or updates it. "INDEX_ITEM_ID=id" addresses a
    ''' document directly. Any other criteria run a search limited to two results. No match creates
    ''' a new document. A match is updated in place, or, when thubanItemFieldsUpdatePrevious is
    ''' given, first updated with those fields and then followed by a newly created document.
    ''' </summary>
    Public Shared Function ThubanDocumentUpdateOrCreate(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                                thubanUser As String, thubanPassword As String,
                                                queryClass As String, queryCriteria As String, bFailIFMultipleMatches As Boolean, thubanItemName As String, thubanItemFields As String, thubanItemFieldsUpdatePrevious As String, thubanItemFilePath As String, thubanItemExtension As String,
                                                Optional noOfRetries As Integer = 3,
                                                Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim thubanIDU As String = ""
            ' The name must come before the first "=" (position above 1), and the test is
            ' case-insensitive. For example, "INDEX_ITEM_ID=1234" sends id "1234" straight to
            ' update or create, with no search.
            If InStr(queryCriteria, "=", CompareMethod.Text) > 1 AndAlso Mid(queryCriteria, 1, InStr(queryCriteria, "=", CompareMethod.Text) - 1) = "INDEX_ITEM_ID" Then
                thubanIDU = Mid(queryCriteria, InStr(queryCriteria, "=", CompareMethod.Text) + 1)
            Else
                Dim thubanIDUSearchResult As Object = Nothing
                Dim criterias() As String = Split(queryCriteria, "|", , CompareMethod.Text)
                Dim farray As New List(Of String)
                Dim queryCrit As New List(Of String)
                ' Each "name=value" criterion also gives its name as a query field. Criteria
                ' without "=" are still passed to the search but add no field.
                For Each value In criterias
                    queryCrit.Add(value)
                    If InStr(value, "=", CompareMethod.Text) > 0 Then
                        Dim fname As String = value.Substring(0, InStr(value, "=", CompareMethod.Text) - 1)
                        farray.Add(fname)
                    End If
                Next

                ' A maximum of two results is enough to detect more than one match. The search's
                ' "10-MSG" (nothing found) leads on to creation, while any other failure stops
                ' here.
                If ThubanDocumentsSearch(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, queryClass, False, farray, queryCrit, 1, 2, 2, "", "", noOfRetries, thubanIDUSearchResult, errMsg) = False Then
                    If errMsg.Contains("10-MSG") Then
                        'ok, continue to creation section
                    Else
                        Return False
                    End If
                Else
                    ' The id of the last result is kept. With bFailIFMultipleMatches, a second
                    ' result fails before overwriting the first id.
                    For Each idu In thubanIDUSearchResult 'loop to latest
                        If thubanIDU <> "" AndAlso bFailIFMultipleMatches Then
                            errMsg = "ThubanJson.DocCreateOrUpdate: Multiple items to update"
                            Return False
                        End If
                        thubanIDU = idu.selecttoken("id")
                    Next
                End If
            End If

            ' On the create path thubanIDU is passed ByRef, so it receives the new document's id.
            If thubanIDU = "" Then
                Return thubanDocumentCreate(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, queryClass, thubanItemFields, thubanItemFilePath, thubanItemExtension, thubanIDU, noOfRetries, errMsg)
            Else
                ' The previous document gets the "previous" field values (no file), and then a new
                ' document is created with the current values, so the history stays in the older
                ' document.
                If thubanItemFieldsUpdatePrevious <> "" Then 'blank current previous index
                    If ThubanDocumentUpdate(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanIDU, thubanItemFieldsUpdatePrevious, "", "", noOfRetries, errMsg) = False Then
                        Return False
                    End If
                    Return thubanDocumentCreate(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, queryClass, thubanItemFields, thubanItemFilePath, thubanItemExtension, thubanIDU, noOfRetries, errMsg)
                Else
                    Return ThubanDocumentUpdate(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanIDU, thubanItemFields, thubanItemFilePath, thubanItemExtension, noOfRetries, errMsg)
                End If
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.DocCreateOrUpdate: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches a document's full JSON (all fields, no notes or history) and returns the raw reply
    ''' text in ThubanData. Callers read document.docClass, document.fields and document.hasResource
    ''' from it.
    ''' </summary>
    Public Shared Function ThubanDocumentGetData(sProxyServer As String, sPrevAuthentication As String, ThubanURL As String,
                                                 ThubanUser As String, ThubanPassword As String, ItemID As String,
                                                 ByRef ThubanData As String,
                                                 Optional NoOfRetries As Integer = 3, Optional ByRef ErrMsg As String = "") As Boolean
        'JSON Input format
        '{"tokenAuthentication": "[{*ElvenixToken*}]","documentID": "String","allFields": "[true|false]""includeNotes": "[true|false]",includeHistory": "[true|false]"}
        Try
            Dim thubanEndPoint As String = "getDocument"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' True and False are concatenated as Booleans and appear in the body as the words True
            ' and False, without quotes.
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""documentID"": """ & ItemID & """, ""allFields"": " & True & ", ""includeNotes"": " & False & ", ""includeHistory"": " & False & " }"
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, NoOfRetries, ErrMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                ThubanData = responseToken
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ErrMsg = "ThubanJson.DocGetData: " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs a stored procedure through the service and returns the reply's "result" as JSON text.
    ''' Each parameter appears twice in the body: in "inputParamsDef" with a numeric type code, and
    ''' in "inputParamsValues" with its value and type name. Names and values are escaped with
    ''' JsonConvert.ToString.
    ''' </summary>
    Public Shared Function ThubanExecSP(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                        thubanUser As String, thubanPassword As String,
                                        storeProcedureName As String, storeProcedureParams As List(Of ThFieldValueDefinition),
                                        ByRef sResultString As String,
                                        Optional noOfRetries As Integer = 3,
                                        Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim thubanEndPoint As String = "executeStoredProcedure"
            Dim thPostMethod = "POST"
            ' Setting up the variables for Json objects
            Dim sInputParameters As String = ""
            Dim sInputValues As String = ""
            Dim sresponseToken As String = ""

            For Each SPParam As ThFieldValueDefinition In storeProcedureParams
                Dim sFieldName As String = Newtonsoft.Json.JsonConvert.ToString(SPParam.FieldName)
                Dim sFieldValue As String = Newtonsoft.Json.JsonConvert.ToString(SPParam.FieldValue)
                Dim sFieldDef As String

                sFieldDef = """" & SPParam.FieldDefinition & """"

                Dim sParamType As String = ""
                ' Maps the type name to a fixed quoted code. Matching is case-insensitive under
                ' Option Compare Text. Any name not listed leaves sParamType empty, so that
                ' definition is sent as "value=" with nothing after it.
                Select Case SPParam.FieldDefinition
                    Case "String", "string"
                        sParamType = """" & 12 & """"
                    Case "integer"
                        sParamType = """" & 4 & """"
                    Case "decimal"
                        sParamType = """" & 3 & """"
                    Case "date"
                        sParamType = """" & 91 & """"
                    Case "boolean"
                        sParamType = """" & 16 & """"
                    Case "ResultSet"
                        sParamType = """" & -10 & """"
                End Select

                ' Parameter order is kept in both arrays, so the nth definition belongs to the nth
                ' value.
                sInputParameters = sInputParameters & IIf(sInputParameters = "", "", ",") &
                        "{key=" & sFieldName & ",value=" & sParamType & "}"

                sInputValues = sInputValues & IIf(sInputValues = "", "", ",") &
                        "{key=" & sFieldName & ",value=" & sFieldValue & ",dataType=" & sFieldDef & "}"

            Next

            Dim thubanJson As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, " &
             """spName"": """ & storeProcedureName & """, " &
             """inputParamsDef"": [" & sInputParameters & "], " &
             """inputParamsValues"": [" & sInputValues & "] }"

            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJson, thPostMethod, sresponseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(sresponseToken)
                ' codRet must be "00" here, even though the engine also reports success when
                ' codRet is absent. Any other code returns False with the code and the raw reply
                ' in errMsg.
                If oJSon.SelectToken("codRet") = "00" Then
                    sResultString = oJSon.SelectToken("result").ToString
                    Return True
                Else
                    errMsg = "ThubanJson.thubanExecSP: CodRet:" & oJSon.SelectToken("codRet") & sresponseToken
                End If
                Return False
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.thubanExecSP: " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the stored procedure and turns its flat "result" array of key/value pairs into a
    ''' one-table DataSet named "RESULT". A new row starts each time the first key seen comes round
    ''' again.
    ''' </summary>
    Public Shared Function ThubanExecSP(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                        thubanUser As String, thubanPassword As String,
                                        StoreProcedureName As String, storeProcedureParams As List(Of ThFieldValueDefinition),
                                        ByRef oDataSet As DataSet,
                                        Optional noOfRetries As Integer = 3,
                                        Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim sResultString As String = ""
            If ThubanExecSP(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, StoreProcedureName, storeProcedureParams, sResultString, noOfRetries, errMsg) = False Then
                Return False
            End If

            Dim sRow As DataRow

            Dim oResult As JArray = JsonConvert.DeserializeObject(sResultString)

            Dim recNumber As Integer = 1
            Dim firstCol = ""

            Dim oDataTable As New DataTable("RESULT")
            Dim oTFV As New ThFieldValue

            Dim sTokenID As String = Guid.NewGuid().ToString()

            ' Example: [{A,1},{B,2},{A,3},{B,4}]. A starts row 1, and columns A and B are created
            ' while only one row exists. A repeats and starts row 2, giving two rows (1,2) and
            ' (3,4). Columns are only added while the table has one row, so keys that first appear
            ' in a later row have no column.
            For Each oJResult In oResult.Children()
                oTFV.FieldName = oJResult.SelectToken("key")
                ' Entries without a key share one generated column name, created once per call.
                If oTFV.FieldName = "" Then
                    oTFV.FieldName = sTokenID
                End If
                recNumber = recNumber + 1
                oTFV.FieldValue = oJResult.SelectToken("value")

                ' The first key sets the row boundary. While still in the first row, a key that
                ' already has a column moves the boundary to that key, which covers results whose
                ' records repeat a key other than the first one.
                If firstCol = "" Then
                    firstCol = oTFV.FieldName
                ElseIf oDataTable.Rows.Count = 1 AndAlso oDataTable.Columns.Contains(oTFV.FieldName) Then
                    firstCol = oTFV.FieldName
                End If

                If firstCol = oTFV.FieldName Then
                    sRow = oDataTable.NewRow()
                    oDataTable.Rows.Add(sRow)
                End If
                ' Rows.Count is checked after the row for this entry is added, so columns are
                ' created only while exactly one row exists.
                If oDataTable.Rows.Count < 2 Then
                    oDataTable.Columns.Add(oTFV.FieldName)
                End If
                If sRow IsNot Nothing Then
                    If oTFV.FieldValue Is Nothing Then
                        sRow(oTFV.FieldName) = ""
                    Else
                        sRow(oTFV.FieldName) = oTFV.FieldValue
                    End If
                End If

            Next

            oDataSet = New DataSet
            oDataSet.Tables.Add(oDataTable)
            Return True
        Catch ex As Exception
            errMsg = "ThubanJson.thubanExecSP: " & ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Downloads a document's stored file and writes it to disk. The reply's Base64
    ''' "resource.stream" is decoded, and "resource.extension" names the file type. destinationPath
    ''' is ByRef and returns the path actually written.
    ''' </summary>
    Public Shared Function ThubanDocumentGetStream(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                                   thubanUser As String, thubanPassword As String,
                                                   itemID As String, ByRef destinationPath As String,
                                                   Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim thubanEndPoint As String = "getResource"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""documentID"": """ & itemID & """" & "  }"
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                Dim sStream As String = oJSon.SelectToken("resource").SelectToken("stream")
                Dim extension As String = oJSon.SelectToken("resource").SelectToken("extension")
                ' No path gives a unique temp file under the configured root, named "Thuban" plus
                ' a GUID and the extension. A path without an extension gets the service's
                ' extension added.
                If destinationPath = "" Then
                    destinationPath = Functions.ckConfig.RootPathGet() & "Temp\Thuban" & Guid.NewGuid().ToString() & "." & extension
                Else
                    If Path.GetExtension(destinationPath) = "" Then
                        destinationPath = destinationPath & "." & extension
                    End If
                End If
                Dim bytes = Convert.FromBase64CharArray(sStream.ToCharArray(), 0, sStream.ToCharArray().Length)

                ' FileMode.CreateNew throws if the file already exists. The exception path records
                ' errMsg and returns False (the default).
                Using reader As FileStream = New FileStream(destinationPath, FileMode.CreateNew)
                    reader.Write(bytes, 0, bytes.Length)
                    reader.Close()
                End Using

                Return True
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.DocGetStream: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads a document's fields, and optionally its file, into a batch. It creates a batch that
    ''' won't be saved (named after the document class) when none is given. iInsertIntoDoc is a
    ''' 1-based document number; 0 or a number above the count means a new document. At the end it
    ''' fires the Batch_DocumentThubanAdded script event.
    ''' </summary>
    Public Shared Function ThubanDocumentGet(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                             thubanUser As String, thubanPassword As String,
                                             itemID As String, bBringImage As Boolean, saveItemIDInField As String,
                                             ByRef oBatch As ThBatch, iInsertIntoDoc As Integer,
                                             Optional noOfRetries As Integer = 3,
                                             Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim responseToken As String = ""
            If ThubanDocumentGetData(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, itemID, responseToken, 3, errMsg) = False Then
                Return False
            End If
            Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
            Dim oClass = oJSon.SelectToken("document").SelectToken("docClass")
            Dim oFields = oJSon.SelectToken("document").SelectToken("fields")
            Dim oDocument As ThDocument
            If oBatch Is Nothing Then
                Dim oNewBatch As New ThBatch
                oNewBatch.bPreventSaving = True
                oNewBatch.BatchName = oClass
                oNewBatch.FieldsDefinition = New List(Of ThField)
                oBatch = oNewBatch
            End If

            Dim bHasResource As Boolean = oJSon.SelectToken("document").SelectToken("hasResource")
            ' An existing document is chosen only for a 1-based number within range; 0 or a number
            ' past the end starts a new document.
            If iInsertIntoDoc = 0 OrElse iInsertIntoDoc > oBatch.DocumentsCount Then
                oDocument = New ThDocument
                oDocument.BatchParentSet(oBatch)
            Else
                oDocument = oBatch.DocumentGet(iInsertIntoDoc)
            End If

            ' When the file is fetched, AddFileSimple creates the document, so the fields go to
            ' the last document in the batch. In that case an existing document chosen by
            ' iInsertIntoDoc is not used.
            If bHasResource AndAlso bBringImage <> False Then
                Dim sTempFilePath As String = ""
                If ThubanDocumentGetStream(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, itemID, sTempFilePath, 3, errMsg) = False Then
                    errMsg = errMsg & " IDU: "
                    Return False
                End If
                If oBatch.AddFileSimple(sTempFilePath, errMsg) = False Then
                    errMsg = errMsg & " IDU: "
                    Return False
                End If

                oDocument = oBatch.DocumentGet(oBatch.DocumentsCount())
            ElseIf iInsertIntoDoc = 0 OrElse iInsertIntoDoc > oBatch.DocumentsCount Then
                oDocument = New ThDocument
                oDocument.BatchParentSet(oBatch)
                If oBatch.DocumentAdd(oDocument, errMsg) = False Then
                    errMsg = errMsg & " IDU: "
                    Return False
                End If
            End If

            Dim oFieldSection As ThField
            For i = 0 To oFields.count - 1
                Dim fieldName As String = oFields(i).SelectToken("key")
                Dim fieldValue As String = oFields(i).SelectToken("value")

                oBatch.FieldGetDefinition(fieldName, oFieldSection)
                ' Grows a suggestion list with values the server returned that are not in it yet.
                ' Wrapping both sides in commas matches whole entries only: with list "AB,C" and
                ' value "A", ",A," is not found in ",AB,C,", so "A" is added.
                If oFieldSection IsNot Nothing AndAlso oFieldSection.FieldValueList <> "" AndAlso InStr("," & oFieldSection.FieldValueList & ",", "," & fieldValue & ",", CompareMethod.Text) = 0 AndAlso oFieldSection.FieldType = "ListSuggest" Then
                    oFieldSection.FieldValueList = oFieldSection.FieldValueList & "," & fieldValue
                End If

                ' Service dates come as "yyyyMMdd HH:mm:ss" and are stored as "yyyy-MM-dd",
                ' dropping the time. A value in another format makes ParseExact throw, which is
                ' logged and returns False.
                If oFields(i).SelectToken("dataType") = "date" Then
                    Dim parsedDate As DateTime = DateTime.ParseExact(fieldValue, "yyyyMMdd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                    fieldValue = parsedDate.ToString("yyyy-MM-dd")
                End If

                oDocument.FieldSetValue(fieldName, fieldValue, 1)
            Next

            If saveItemIDInField <> "" Then
                oDocument.FieldSetValue(saveItemIDInField, itemID, 1)
            End If

            ' Scripts may veto the load. A False result here returns False with the script's
            ' errMsg.
            If oBatch.ScriptingFire("Batch_DocumentThubanAdded", oDocument, Nothing, False, errMsg, 0, 0, "") = False Then Return False

            Return True
        Catch ex As Exception
            errMsg = "ThubanJSonServices.thubanDocument: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "ThubanJSonServices.thubanDocument", 1, 1, errMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locks or unlocks a document. Success depends only on the engine result; the reply's content
    ''' is not checked.
    ''' </summary>
    Public Shared Function ThubanDocumentBlock(sProxyServer As String, sPrevAuthentication As String, ThubanURL As String,
                                               ThubanUser As String, ThubanPassword As String,
                                               itemID As String, lock As Boolean,
                                               Optional NoOfRetries As Integer = 3, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            Dim thubanEndPoint As String = "lockDocument"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' The Boolean is concatenated as True or False and sent unquoted as the "lock" value.
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""documentID"": """ & itemID & """, ""lock"": " & lock & "}"

            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, ThubanURL, ThubanUser, ThubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, NoOfRetries, ErrMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ErrMsg = "ThubanJson.thubanDocumentBlock( ID " & itemID & "): " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds a new, empty document for a class without contacting anything beyond the field
    ''' lookup. The class's fields in batch format go into the batch's release instructions. The
    ''' batch is marked not to be saved, and the single document is linked to it both ways.
    ''' </summary>
    Public Shared Function thubanDocumentNew(sProxyServer As String, sPrevAuthentication As String,
                                             thubanURL As String,
                                             thubanUser As String, thubanPassword As String,
                                             basedOnClass As String, ByRef oThubanDocument As ThDocument,
                                             Optional NoOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim ckFields As New List(Of ThField)
            ' Empty proxy and previous-authentication values are passed, so ThubanJSonEngine gets
            ' these values from "[Integrated]" credentials or from security-file detection.
            If ThubanUserGetClassFieldsDralanexFormat("", "", thubanURL, thubanUser, thubanPassword, basedOnClass, thubanUser, ckFields, 3, errMsg) = False Then
                Return False
            End If
            ' A class without fields returns False without setting errMsg.
            If ckFields.Count = 0 Then
                Return False
            End If


            Dim oBatch As New ThBatch
            oBatch.bPreventSaving = True
            oBatch.BatchName = basedOnClass
            oBatch.oThBatchReleaseInstructions.FieldsList = ckFields
            oThubanDocument = New ThDocument
            oThubanDocument.BatchParentSet(oBatch)
            oBatch.Documents.Add(oThubanDocument)

            Return True
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "ThubanJSonServices.thubanDocument", 1, 1, ex.Message)
            Return False
        End Try
    End Function

    Public Shared Function ThubanTrayListGet(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                             thubanUser As String, thubanPassword As String, includeWFTray As String,
                                             ByRef trayList As List(Of String),
                                             Optional noOfRetries As Integer = 3,
                                             Optional ByRef errMsg As String = "") As Boolean
        '{"tokenAuthentication": "[{*ElvenixToken*}]","includeWFTrays": "[true|false]"}
        Try
            ' Rewrites the suffix before the engine runs, so the engine's own /http-services
            ' rewrite does not apply. This form keeps the slash: "svc/http-services" becomes
            ' "svc/jsonServices".
            If Strings.Right(thubanURL, Len("/http-services")) = "/http-services" Then
                thubanURL = Strings.Replace(thubanURL, "/http-services", "/jsonServices")
            End If

            Dim thubanEndPoint As String = "getUserTrays"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' includeWFTray is sent as the caller's text, quoted, not as a JSON Boolean.
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, ""includeWFTrays"": """ & includeWFTray & """}"
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                Dim oUserTrays = oJSon.SelectToken("userTrays")
                trayList = New List(Of String)
                For i = 0 To oUserTrays.count - 1
                    Dim oTray = oUserTrays(i).SelectToken("Data")
                    Dim oTrayName = oTray.SelectToken("trayName")
                    ' Only trays reported as having content are listed. The JSON false value
                    ' converts to the text "False", which still equals "false" under Option
                    ' Compare Text.
                    If oTray.SelectToken("noContent") = "false" Then
                        trayList.Add(oTrayName)
                    End If
                Next
                Return True
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.thubanTrayListGet: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a named tray and returns both the raw reply (thubanDataString) and a "RESULT" DataTable
    ''' added to thubanDataset, which is created when Nothing. The table is built from the reply's
    ''' "documents" array by ConvertJsonToDataTable.
    ''' </summary>
    Public Shared Function ThubanTrayGet(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                         thubanUser As String, thubanPassword As String, trayName As String,
                                         Optional ByVal iFrom As Integer = 0, Optional iTo As Integer = 0, Optional imaxResults As Integer = 0,
                                         Optional ByVal sortField As String = "",
                                         Optional ByVal sortDirection As String = "",
                                         Optional ByRef thubanDataString As String = "", Optional ByRef thubanDataset As DataSet = Nothing,
                                         Optional noOfRetries As Integer = 3,
                                         Optional ByRef errMsg As String = "") As Boolean

        Try
            Dim thubanEndPoint As String = "executeTray"
            Dim thPostMethod = "POST"
            Dim responseToken As String = ""
            ' All five paging and sorting keys depend only on iFrom: with iFrom = 0, none are
            ' sent, even if iTo, imaxResults or the sort values are set. The numbers are sent as
            ' quoted strings.
            Dim thubanJSon As String = "{""tokenAuthentication"": """ & tokenAuthentication & """, " &
                """trayToExecute"": {""Type"": ""ThubanTray"", ""Data"": { " &
                """trayName"": """ & trayName & """" &
                "}" &
                "}" &
                IIf(iFrom = 0, "", ",""from"": """ & iFrom & """ ") &
                IIf(iFrom = 0, "", ",""to"": """ & iTo & """ ") &
                IIf(iFrom = 0, "", ",""maxResults"": """ & imaxResults & """ ") &
                IIf(iFrom = 0, "", ",""sortField"": """ & sortField & """ ") &
                IIf(iFrom = 0, "", ",""sortDirection"": """ & sortDirection & """") &
                "}"
            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                thubanDataString = responseToken
                Dim oDataTable As DataTable
                ' Removes string-typed "dataType" members by matching the exact text that
                ' JToken.ToString produces, line break and spacing included. Any other layout
                ' leaves them in place.
                oDataTable = ConvertJsonToDataTable(Replace(oJSon.SelectToken("documents").ToString, "," & vbCrLf & """dataType"":  ""string""", ""))
                If thubanDataset Is Nothing Then
                    thubanDataset = New DataSet
                End If

                thubanDataset.Tables.Add(oDataTable)

                Return True
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.thubanWFTrayDinamicGet(" & trayName & "): " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches a class for documents whose fields equal the given values, and returns the reply's
    ''' "documents" array in oQueryResult. Each "FIELD=value" criterion must name a class field; its
    ''' type comes from the class definition. queryFields lists the fields returned for each
    ''' document. Only resultMax and the sort options reach the request.
    ''' </summary>
    Public Shared Function ThubanDocumentsSearch(sProxyServer As String, sPrevAuthentication As String, thubanURL As String,
                                                 thubanUser As String, thubanPassword As String, documentClass As String,
                                                 orCriteria As Boolean, queryFields As List(Of String), searchCriterias As List(Of String),
                                                 Optional ByVal ResultFrom As Integer = 1, Optional ResultTo As Integer = 1000, Optional resultMax As Integer = 1000, Optional ByVal resultSortField As String = "", Optional ByVal resultSortDirection As String = "",
                                                 Optional noOfRetries As Integer = 3,
                                                 Optional ByRef oQueryResult As Object = Nothing,
                                                 Optional ByRef errMsg As String = "") As Boolean
        Try
            '{"tokenAuthentication": "[{*ElvenixToken*}]","queryClass": "String","orCriteria": "[true|false]","queryFields": ["String"],"searchCriterias": ["String"]}
            Dim thubanEndPoint As String = "searchDocuments"
            Dim thPostMethod = "POST"
            Dim sJsonQueryFields As String = ""
            ' Builds the quoted, comma-separated list for the queryFields array. Names are not
            ' escaped. An empty list gives "[]".
            For Each element In queryFields
                sJsonQueryFields = IIf(sJsonQueryFields = "", """" & element & """", sJsonQueryFields & ",""" & element & """")
            Next

            Dim ckFields As List(Of ThField) = New List(Of ThField)
            Dim responseToken As String = ""
            ' Class field definitions are needed to give each criterion its dataType, so an
            ' unknown class fails the search before the request is sent.
            If ThubanUserGetClassFields(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, documentClass, thubanUser, ckFields, 3, errMsg) = False Then
                Return False
            End If

            Dim sJsonsearchCriterias As String = ""
            Dim singleCriteria As String = ""
            ' A criterion matches a field case-insensitively and needs a non-empty value; the
            ' value is escaped with JsonConvert.ToString. Any criterion that builds nothing,
            ' including an empty string, stops the search with "Criteria not found". All criteria
            ' use "equals" and are joined with commas.
            For Each searchCriteria In searchCriterias
                If searchCriteria <> "" Then
                    Dim singleStr() As String = Split(searchCriteria, "=", , vbTextCompare)
                    For Each ckField In ckFields
                        If ckField.FieldName = singleStr(0) AndAlso singleStr(1) <> "" Then
                            singleStr(1) = Newtonsoft.Json.JsonConvert.ToString(singleStr(1))
                            singleCriteria = "{fieldData:{""key"": """ & singleStr(0) & """,""value"": " & singleStr(1) & ",""dataType"": """ & ckField.FieldType & """},""criteria"": ""equals""}"
                            Exit For
                        End If
                    Next
                End If
                If singleCriteria <> "" Then
                    sJsonsearchCriterias = IIf(sJsonsearchCriterias = "", singleCriteria, IIf(sJsonsearchCriterias = "", sJsonsearchCriterias, sJsonsearchCriterias & ",") & singleCriteria)
                    singleCriteria = ""
                Else
                    errMsg = "Criteria not found: " & searchCriteria
                    Return False
                End If
            Next

            ' An empty searchCriterias list gives no criteria at all and is rejected here.
            If sJsonsearchCriterias = "" Then
                errMsg = "thubanDocumentsSearch: No search criteria fields"
                Return False
            End If

            If resultSortField = "" Then
                resultSortField = "INDEX_ITEM_ID"
            End If
            If resultSortDirection = "" Then
                resultSortDirection = "ASC"
            End If

            ' Keys are unquoted. orCriteria is lower-cased to true or false. With no sort given,
            ' results are sorted by INDEX_ITEM_ID ascending.
            Dim thubanJSon As String = "{tokenAuthentication: """ & tokenAuthentication & """, documentClass: """ & documentClass & """, " &
                    "orCriteria: " & LCase(orCriteria) & ", " &
                    "queryFields: [" & sJsonQueryFields & "]," &
                    "searchCriterias: [" & sJsonsearchCriterias & "]," &
                    "maxResults: " & resultMax &
                    IIf(resultSortField = "", "", ", sortField: """ & resultSortField & """") &
                    IIf(resultSortField = "", "", ", sortDirection: """ & resultSortDirection & """") &
                    "}"

            If ThubanJSonEngine(sProxyServer, sPrevAuthentication, thubanURL, thubanUser, thubanPassword, thubanEndPoint, thubanJSon, thPostMethod, responseToken, noOfRetries, errMsg) Then
                Dim oJSon = Newtonsoft.Json.JsonConvert.DeserializeObject(responseToken)
                oQueryResult = oJSon.SelectToken("documents")
                Return True
            End If
        Catch ex As Exception
            errMsg = "ThubanJson.DocSearch: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches a class and loads each match into oThBatch through ThubanDocumentGet, file
    ''' included, then saves the batch. queryCriteria is "FIELD=value" entries separated by "|". All
    ''' documents go to the same iInsertIntoDocNo position. Loading stops after maxItems documents.
    ''' </summary>
    Public Shared Function ThubanSearchToBatch(sProxyServer As String, sWebSealPkmsLogin As String, sWebServiceEndPoint As String,
                                               thubanUser As String, thubanPass As String,
                                               queryClass As String, queryCriteria As String, bringThisFields As String, setIDUInThisField As String, maxItems As Integer,
                                               ByRef oThBatch As ThBatch, iInsertIntoDocNo As Integer, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim thubanItemsInBatch As Integer = 0
            Dim idu As String = ""

            If InStr(queryCriteria, "=", CompareMethod.Text) < 1 Then
                errMsg = "thubanSearchToBatch: wrong criterias passed: " & queryCriteria
                Return False
            End If
            ' With no fields requested, the name of the first criterion is fetched, for example
            ' "NUM" for "NUM=5|TYPE=A".
            If bringThisFields = "" Then
                bringThisFields = Mid(queryCriteria, 1, InStr(queryCriteria, "=", CompareMethod.Text) - 1)
            Else
                ' "|" is turned into the "%26" separator used by the split below, so both "A|B"
                ' and "A%26B" give the fields A and B.
                bringThisFields = Replace(bringThisFields, "|", "%26")
            End If

            Dim bringFields As List(Of String) = ThGdip.StringToList(bringThisFields, "%26")
            Dim queryCriterias As List(Of String) = ThGdip.StringToList(queryCriteria, "|")

            Dim oQueryResult As Object
            ' Results from 0 to 1000, capped at 1000. Only the cap and default sorting reach the
            ' request.
            If ThubanDocumentsSearch(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, queryClass, False, bringFields, queryCriterias, 0, 1000, 1000, "", "", noOfRetries, oQueryResult, errMsg) = False Then
                Return False
            End If
            Dim oEndTable As JArray = oQueryResult
            If oEndTable.Count = 0 Then
                errMsg = "thubanSearchToBatch: no items found to add!"
                Return False
            End If
            Dim oEndTableChildren = oEndTable.Children()
            For Each thubanEndTableData In oEndTableChildren
                idu = thubanEndTableData("id")
                Dim bBringImage As Boolean = True

                If ThubanDocumentGet(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, idu, bBringImage, setIDUInThisField, oThBatch, iInsertIntoDocNo, noOfRetries, errMsg) = False Then
                    Return False
                End If

                thubanItemsInBatch = thubanItemsInBatch + 1
                ' The count is checked after each load, so maxItems 0 or 1 both load one document.
                ' The batch is saved on this early exit as well as after the loop.
                If thubanItemsInBatch >= maxItems Then
                    oThBatch.BatchSave(False)
                    Return True
                End If
            Next

            oThBatch.BatchSave(False)
            Return True
        Catch ex As Exception
            errMsg = "Err: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "ThubanJson.thubanSearch2Batch", 1, 1, errMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same search as ThubanSearchToBatch but returns a flat "RESULT" table instead of
    ''' loading documents: ITEM_ID, ITEM_CLASS and ITEM_NAME, then one column per field key. Only
    ''' ids and field values are read, so files are never downloaded.
    ''' </summary>
    Public Shared Function ThubanSearchToDataset(sProxyServer As String, sWebSealPkmsLogin As String, sWebServiceEndPoint As String,
                                                 thubanUser As String, thubanPass As String,
                                                 queryClass As String, queryCriteria As String, bringThisFields As String, bIncludeThubanData As Boolean, maxItems As Integer,
                                                 ByRef oDataSet As DataSet, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim idu As String = ""
            Dim hasResource As String = ""
            Dim dQCriteria As String = ""
            Dim dQDateCreation As String = ""

            If InStr(queryCriteria, "=", CompareMethod.Text) < 1 Then
                errMsg = "thubanSearchToBatch: wrong criterias: " & queryCriteria
                Return False
            End If
            If bringThisFields = "" Then
                bringThisFields = Mid(queryCriteria, 1, InStr(queryCriteria, "=", CompareMethod.Text) - 1)
            Else
                bringThisFields = Replace(bringThisFields, "|", "%26")
            End If

            Dim bringFields As List(Of String) = ThGdip.StringToList(bringThisFields, "%26")
            Dim queryCriterias As List(Of String) = ThGdip.StringToList(queryCriteria, "|")

            Dim oQueryResult As Object
            If ThubanDocumentsSearch(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, queryClass, False, bringFields, queryCriterias, 0, 1000, 1000, "", "", noOfRetries, oQueryResult, errMsg) = False Then
                Return False
            End If

            Dim oEndTable As JArray = oQueryResult
            If oEndTable.Count = 0 Then
                errMsg = "thubanSearchToBatch: no items found to add!"
                Return False
            End If

            Dim bHeaderSet As Boolean = False
            Dim oDataTable As New DataTable("RESULT")

            For Each thubanEndTableData In oEndTable.Children()
                idu = thubanEndTableData("id")
                Dim dDocClass As String = thubanEndTableData("docClass")
                Dim dName As String = thubanEndTableData("name")
                Dim dResource As Boolean = thubanEndTableData("hasResource")

                Dim oThubanFields As JToken
                ' Columns come only from the first result's fields. A later result with a key that
                ' has no column makes the assignment throw, which is logged and returns False.
                If bHeaderSet = False Then
                    oDataTable.Columns.Add("ITEM_ID")
                    oDataTable.Columns.Add("ITEM_CLASS")
                    oDataTable.Columns.Add("ITEM_NAME")

                    oThubanFields = thubanEndTableData("fields")
                    For Each oThubanField In oThubanFields.Children()
                        Dim fName As String = oThubanField.SelectToken("key")
                        oDataTable.Columns.Add(fName)
                    Next
                    bHeaderSet = True
                End If

                Dim oRow As DataRow = oDataTable.NewRow
                oRow("ITEM_ID") = idu
                oRow("ITEM_CLASS") = dDocClass
                oRow("ITEM_NAME") = dName

                ' Values are stored as text. The dataType is read but not used, so dates keep the
                ' service format.
                oThubanFields = thubanEndTableData("fields")
                For Each oThubanField In oThubanFields.Children()
                    Dim fieldName As String = oThubanField.SelectToken("key")
                    Dim fieldValue As String = oThubanField.SelectToken("value")
                    Dim fieldDataType As String = oThubanField.SelectToken("dataType")
                    oRow(fieldName) = fieldValue
                Next

                oDataTable.Rows.Add(oRow)
            Next

            oDataSet = New DataSet
            oDataSet.Tables.Add(oDataTable)
            Return True
        Catch ex As Exception
            errMsg = "Err: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "ThubanJson.thubanSearch2DataSet", 1, 1, errMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts a JSON array of documents into a "RESULT" table with ITEM_ID, ITEM_CLASS and
    ''' ITEM_NAME columns, plus one column per key in the first document's "fields". Later documents
    ''' must use only those keys. Each field value is stored as text.
    ''' </summary>
    Public Shared Function ConvertJsonToDataTable(jsonString As String) As DataTable
        Dim dataTable As New DataTable("RESULT")
        ' Despite its name, True means the columns have not been created yet; the first element
        ' creates them and clears the flag.
        Dim isHeaderSet As Boolean = True
        Dim jsonArray = Newtonsoft.Json.JsonConvert.DeserializeObject(jsonString)

        For Each oJson In jsonArray
            If isHeaderSet Then
                dataTable.Columns.Add("ITEM_ID")
                dataTable.Columns.Add("ITEM_CLASS")
                dataTable.Columns.Add("ITEM_NAME")
                If oJson.SelectToken("fields") IsNot Nothing Then
                    For Each o In oJson.SelectToken("fields")
                        dataTable.Columns.Add(o.SelectToken("key").ToString())
                    Next
                End If
                isHeaderSet = False
            End If
            Dim row As DataRow = dataTable.NewRow()
            row("ITEM_ID") = oJson("id").ToString()
            row("ITEM_CLASS") = oJson("docClass").ToString()
            row("ITEM_NAME") = oJson("name").ToString()
            If oJson.SelectToken("fields") IsNot Nothing Then
                For Each o In oJson.SelectToken("fields")
                    row(o.SelectToken("key").ToString()) = o.SelectToken("value").ToString()
                Next
            End If
            dataTable.Rows.Add(row)
        Next

        Return dataTable
    End Function

End Class
