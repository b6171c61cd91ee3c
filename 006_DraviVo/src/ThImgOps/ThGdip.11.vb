' Shared helpers that post XML over HTTP to web services, read the replies as XML, and two small
' form helpers. SoapWebServiceExecute fills placeholders in a SOAP envelope, posts it, loads the
' reply and can pass it to a validation script; SoapWebServiceExecuteScripting runs that same
' script on a reply already received. ThubanHttpWebExecuteSpToDataset sends a stored-procedure
' call either to ThubanJsonServices or through ThubanHttpWebExecuteSP, which authenticates with a
' cookie from ThubanHTTPAuthenticateTruPreviousPage or with Basic credentials, and then turns the
' key/value reply into a DataTable. The request methods resend after an exception up to
' noOfRetries attempts and report failure through the ByRef errMsg rather than throwing. Option
' Compare Text makes the file's plain =, >, Like and Select Case string tests case-insensitive,
' and several checks rely on it.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Text
Imports System.Windows
Imports System.Xml
Imports NTwain
Imports DraviVo.ThWorksets
Imports MelnoRo.Localizations

Namespace ThImgOps
    Partial Public Class ThGdip

        ''' <summary>
        ''' Posts a SOAP envelope and returns True when the reply has a root element and either no
        ''' validation script is given or the script runs and leaves blnShowError False; on success
        ''' oXMLResult holds the parsed reply.
        ''' </summary>
        Public Shared Function SoapWebServiceExecute(ByVal sWebServiceEndPoint As String, ByVal sWebServiceSOAPAction As String, ByVal sUserName As String, ByVal sUserPass As String, oThDocument As DraviVo.ThDocument, iDocPageNum As Integer, strEnvelope As String, vbScripting As String, ByRef oXMLResult As System.Xml.XmlDocument, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "", Optional iScriptingCodeErrLine As Integer = 0) As Boolean
            Dim sEndPointSOAPPath As String
            Dim sScriptErrMsg As String
            ' Declared above the RetryRequest label so the count survives each GoTo back into the
            ' Try.
            Dim iNoOfRetries As Integer = 0

' Every retry starts again from here, so the whole request, including the placeholder
' substitution, is built and sent again.
RetryRequest:
            Try

                ''_________________________________________________________________________________________________
                '' initialization
                ''_______________________________________
                '' Variables
                '' Initiate HTTPWebRequest and WebResponse objects
                '' Declare and build the SOAP Envolope Text Message
                Dim byteEnvolope As Byte()
                Dim SoapRequest As HttpWebRequest
                Dim point_input As IO.Stream
                Dim myUTF8Encoding As New UTF8Encoding()

                ' Sets the process-wide callback, so ValidateServerCertificate decides on server
                ' certificates for this and every later HttpWebRequest in the process.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

                ' Start 1 with count -1 replaces every occurrence, and vbTextCompare also matches
                ' "[username]". The user name and password go in XML-escaped, so &, < and > in them
                ' cannot break the envelope.
                strEnvelope = Replace(strEnvelope, "[UserName]", System.Security.SecurityElement.Escape(sUserName), 1, -1, vbTextCompare)
                strEnvelope = Replace(strEnvelope, "[UserPass]", System.Security.SecurityElement.Escape(sUserPass), 1, -1, vbTextCompare)
                ' Without a document, only the [UserName] and [UserPass] placeholders are filled
                ' in.
                If Not oThDocument Is Nothing Then
                    strEnvelope = oThDocument.FieldDecipherString(strEnvelope, iDocPageNum)
                End If

                ' The byte count, not the string length, is the ContentLength, because non-ASCII
                ' characters take more than one byte in UTF-8.
                byteEnvolope = myUTF8Encoding.GetBytes(strEnvelope)
                SoapRequest = HttpWebRequest.Create(sWebServiceEndPoint)
                SoapRequest.ContentType = "text/xml; charset=UTF-8"
                SoapRequest.Headers.Add("SOAPACTION", sWebServiceSOAPAction)
                ' With write buffering off, the ContentLength set below must be known before
                ' GetRequestStream is called, which is why the body is encoded first.
                SoapRequest.AllowWriteStreamBuffering = False
                SoapRequest.Method = "POST"
                SoapRequest.ContentLength = byteEnvolope.Length

                point_input = SoapRequest.GetRequestStream()
                point_input.Write(byteEnvolope, 0, byteEnvolope.Length)
                point_input.Close()

                ''_________________________________________________________________________________________________
                '' create a request
                ''_______________________________________
                '' Variables
                '' Initiate stream object and stream reader object
                '' Get the SOAP Respond into XMLResult
                Dim strXMLResult As String
                ' The reader, its stream and the response are closed once the reply is read, so the
                ' connection goes back to the pool.
                Using SoapResponse As HttpWebResponse = SoapRequest.GetResponse()
                    Dim point_output As IO.Stream = SoapResponse.GetResponseStream()
                    Using readStream As New StreamReader(point_output)
                        strXMLResult = readStream.ReadToEnd
                    End Using
                End Using
                ' Under Option Compare Text this is True for any non-empty reply; an empty reply
                ' skips parsing and ends in Return False.
                If strXMLResult > "" Then

                    oXMLResult = New System.Xml.XmlDocument()
                    oXMLResult.LoadXml(strXMLResult)

                    ' A loaded XmlDocument has exactly one XmlElement child, its root, so the body
                    ' of this loop decides the result on the first element it meets; declarations
                    ' or comments before it are skipped.
                    For Each oXMLresultselement As Object In oXMLResult.ChildNodes
                        ' The runtime type name is "System.Xml.XmlElement"; the match against
                        ' "System.XML.XmlElement" holds only because of Option Compare Text.
                        If oXMLresultselement.GetType().ToString = "System.XML.XmlElement" Then
                            'esecuta scripting para validar que la respuesta no tenga un error
                            '___________________________________________________________________
                            If Not vbScripting = "" Then
                                ' This inner Try keeps an exception from the script out of the
                                ' outer Catch, so a failing script is logged and returns False
                                ' instead of resending the request.
                                Try
                                    Dim errorcodeLine As Integer = 0
                                    Dim blnShowError As Boolean = False
                                    Dim strErrorCode As String = ""
                                    Dim oListVariablesName As New List(Of String)
                                    Dim oListVariables As New List(Of Object)
                                    oListVariablesName.Add("oDralanexDocument")
                                    oListVariables.Add(oThDocument)
                                    oListVariablesName.Add("oXMLDOCWebServiceResult")
                                    ' The script receives the raw reply text under the name
                                    ' oXMLDOCWebServiceResult, not the parsed XmlDocument.
                                    oListVariables.Add(strXMLResult.ToString)
                                    If Not ckScripting.DralanexScripting.ExecuteScripting(vbScripting, "WebServiceValidation", oListVariablesName, oListVariables, blnShowError, strErrorCode, 0, 0, "", sScriptErrMsg, errorcodeLine) Then
                                        errMsg = String.Concat(ckLocalizations.ThThumbs_ScriptingError, vbNewLine, sScriptErrMsg)
                                        iScriptingCodeErrLine = errorcodeLine
                                        Return False
                                    Else
                                        ' ExecuteScripting returning True means only that the
                                        ' script ran; the script itself signals a rejected reply
                                        ' by setting blnShowError, and its strErrorCode becomes
                                        ' errMsg.
                                        If blnShowError = False Then
                                            Return True '' la validacion esta OK
                                        Else
                                            errMsg = strErrorCode
                                            Return False '' la validacion del error, debe hacer caer el workflow
                                        End If
                                    End If
                                Catch ex As Exception
                                    errMsg = "Scripting: " & ex.Message
                                    DralanexTrackLog("DRALANEX", "ThGdip.WebServiceExecuteScripting", 3, 1, errMsg)
                                    Return False
                                End Try
                            Else
                                Return True
                            End If
                        End If
                    Next
                End If
                ' Reached only when the reply was empty.
                Return False
            Catch ex As Exception
                ' Any exception here, including a reply that is not well-formed XML, counts as a
                ' failed attempt; with the default 3 the request is sent at most three times
                ' before errMsg is filled and logged.
                iNoOfRetries += 1
                If iNoOfRetries < noOfRetries Then
                    Err.Clear()
                    GoTo RetryRequest
                Else
                    errMsg = String.Concat("SOAP_WebServiceExecute: ", ex.Message, vbNewLine & vbNewLine & "URL: " & sEndPointSOAPPath)
                    DralanexTrackLog("DRALANEX", "ThGdip.WebServiceExecute", 3, 1, errMsg)
                    Return False
                End If
            End Try
        End Function
        ''' ******************************************************************************
        ''' <param name="errMsg"> Descriccion del error si lo hubiera </param>
        ''' <returns>Return boolean</returns>
        ''' *****************************************************************************
        Public Shared Function SoapWebServiceExecuteScripting(ByRef oThDocument As DraviVo.ThDocument, ByRef response As String, vbScripting As String, Optional ByRef errMsg As String = "", Optional ByRef iScriptingCodeErrLine As Integer = 0) As Boolean
            Dim sScriptErrMsg As String
            ''_________________________________________________________________________________________________
            '' execute the request
            Try

                '' check the response is not empty
                If response = "" Then
                    Return True
                ElseIf vbScripting = "" Then
                    Return True
                End If
                Dim oXMLresult As System.Xml.XmlDocument
                oXMLresult = New System.Xml.XmlDocument()
                oXMLresult.LoadXml(response)

                '' exist the result XML, try to check for scripting error
                For Each oXMLresultselement As Object In oXMLresult.ChildNodes
                    If oXMLresultselement.GetType().ToString = "System.XML.XmlElement" Then
                        Dim errorcodeLine As Integer = 0
                        Dim blnShowError As Boolean = False
                        Dim strErrorCode As String = ""
                        Dim oListVariablesName As New List(Of String)
                        Dim oListVariables As New List(Of Object)
                        oListVariablesName.Add("oDralanexDocument")
                        oListVariables.Add(oThDocument)
                        oListVariablesName.Add("oXMLDOCWebServiceResult")
                        oListVariables.Add(response.ToString)
                        If Not ckScripting.DralanexScripting.ExecuteScripting(vbScripting, "WebServiceValidation", oListVariablesName, oListVariables, blnShowError, strErrorCode, 0, 0, "", sScriptErrMsg, errorcodeLine) Then
                            errMsg = String.Concat(ckLocalizations.ThThumbs_ScriptingError, vbNewLine, sScriptErrMsg)
                            iScriptingCodeErrLine = errorcodeLine
                            Return False
                        Else
                            If blnShowError = False Then
                                Return True '' la validacion esta OK
                            Else
                                errMsg = strErrorCode
                                Return False '' la validacion del error, debe hacer caer el workflow
                            End If
                        End If
                    End If
                Next

            Catch ex As Exception
                errMsg = "Scripting: " & ex.Message
                DralanexTrackLog("DRALANEX", "ThGdip.WebServiceExecuteScripting", 4, 4, errMsg)
            End Try
        End Function
        ''' ******************************************************************************
        ''' <summary>Ejecuta una llamada HttpWebExecute a un Web Service </summary>
        ''' <param name="sProxyServer">Nombre del proxyrserver</param>
        ''' <param name="errMsg"> Descriccion del error si lo hubiera </param>
        ''' <returns>Return boolean</returns>
        ''' *****************************************************************************
        Public Shared Function ThubanHttpWebExecuteSP(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal thubanUser As String, ByVal thubanPass As String, ByVal storeProcedureName As String, ByVal storeProcedureParams As List(Of ThFieldValueDefinition), ByRef oXMLResult As System.Xml.XmlDocument, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

            Dim iNoOfRetries As Integer = 0
            Dim sEndPointPath As String
            Dim sendstoredProcedureParams As String ''<inputParamsDef> 
            Dim storepParamTypes As String ''<inputParamsDef> 
            Dim sendstoredProcedureParamValues As String ''<inputParamsValues> 
            Dim sResultCookie As String

RetryRequest:
            Try
                sendstoredProcedureParams = ""
                sendstoredProcedureParamValues = ""

                ' When the detection call answers "REDIRECT", the JSON service path in the
                ' endpoint is swapped for the XML one before the URL is built.
                If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, True) = "REDIRECT" Then
                    sWebServiceEndPoint = Replace(sWebServiceEndPoint, "/jsonServices", "/http-services", 1, -1, vbTextCompare)
                End If

                '' Declare and build the Envolope XML Message
                ''_________________________________________________________________________________________________
                '' initialization

                Dim strEndPointElements As String = sWebServiceEndPoint & "?service=adminService&method=executeSP"
                sEndPointPath = ThubanHttpCleanUrl(strEndPointElements)

                '' Generate the InputParameters nodes of the SP
                ''_________________________________________________________________________________________________
                For Each param As ThFieldValueDefinition In storeProcedureParams
                    ' Under Option Compare Text these cases ignore case, so "Integer" matches
                    ' "integer" just as "string" matches "String"; for example "decimal" gives
                    ' code 3.
                    Select Case param.FieldDefinition
                        Case "String", "string"
                            storepParamTypes = 12
                            ' Writes back into the caller's parameter object, so its
                            ' FieldDefinition reads "String" after the call.
                            param.FieldDefinition = "String"
                        Case "integer"
                            storepParamTypes = 4
                        Case "decimal"
                            storepParamTypes = 3
                        Case "date"
                            storepParamTypes = 91
                        Case "boolean"
                            storepParamTypes = 16
                        Case "ResultSet"
                            storepParamTypes = -10
                    End Select
                    sendstoredProcedureParams &= "<stor:inputParamsDef><stor:key>" & System.Security.SecurityElement.Escape(param.FieldName) & "</stor:key><stor:value>" & storepParamTypes & "</stor:value></stor:inputParamsDef>"
                    ' A ResultSet parameter (code -10) is declared but sends no value.
                    If storepParamTypes <> -10 Then
                        sendstoredProcedureParamValues &= "<stor:inputParamsValues><cor:key>" & System.Security.SecurityElement.Escape(param.FieldName) & "</cor:key><cor:value>" & System.Security.SecurityElement.Escape(param.FieldValue) & "</cor:value><cor:dataType>" & System.Security.SecurityElement.Escape(param.FieldDefinition) & "</cor:dataType></stor:inputParamsValues>"
                    End If
                Next

                ''_________________________________________________________________________________________________
                '' initialization
                Dim strEnvolope As String '' String Envolope to be send
                ' Every caller-supplied text is escaped with SecurityElement.Escape, so &, <, >,
                ' quotes and apostrophes in names, values or credentials cannot break the XML.
                strEnvolope = "<stor:ExecuteStoredProcedureRequest xmlns:stor=""http://vivatia.com/core/schemas/storedProcedure"" xmlns:aut=""http://vivatia.com/core/schemas/authentication"" xmlns:cor=""http://vivatia.com/core/schemas/coreComplexTypes"" > <aut:Authentication><aut:user>" & System.Security.SecurityElement.Escape(thubanUser) & "</aut:user><aut:password>" & System.Security.SecurityElement.Escape(thubanPass) & "</aut:password></aut:Authentication><stor:spName>" & System.Security.SecurityElement.Escape(storeProcedureName) & "</stor:spName><!--Zero or more repetitions:-->" & sendstoredProcedureParams & "<!--Zero or more repetitions:-->" & sendstoredProcedureParamValues & "</stor:ExecuteStoredProcedureRequest>"

                '' Execute the WebService, get the SOAPResponse
                ''_________________________________________________________________________________________________

                '' Variables
                '' Initiate HTTPWebRequest and WebResponse objects
                Dim byteEnvolope As Byte()
                Dim HttpRequest As HttpWebRequest
                Dim myUTF8Encoding As New UTF8Encoding()

                byteEnvolope = myUTF8Encoding.GetBytes(strEnvolope)
                HttpRequest = HttpWebRequest.Create(sEndPointPath)
                HttpRequest.ContentType = "text/xml; charset=UTF-8"
                HttpRequest.AllowWriteStreamBuffering = False
                HttpRequest.Method = "POST"
                HttpRequest.ContentLength = byteEnvolope.Length

                HttpRequest.Timeout = 10000 '' el problema con los Cookies puede ser la espera del Timeout del servidor... le he dado un timeout de 10 segundos para que "salte" el timeout y no me deje la cookie del Token gastado en memoria

                HttpRequest.AllowWriteStreamBuffering = False
                HttpRequest.Method = "POST"

                ' A non-empty sWebSealPkmsLogin means a form login is posted first and its session
                ' cookie is sent; otherwise credentials go in an HTTP Basic header.
                If sWebSealPkmsLogin <> "" Then '' Needs WebSeal previous login
                    ' If that login fails, no request is sent and the login's errMsg is returned
                    ' as is, without a retry.
                    If ThubanHTTPAuthenticateTruPreviousPage(sWebSealPkmsLogin, thubanUser, thubanPass, sResultCookie, errMsg) = False Then
                        Return (False)
                    End If
                    HttpRequest.Headers.Set("Cookie", sResultCookie)
                Else ''With Basic Authentication
                    ' The user and password are joined with a colon and Base64-encoded; for user
                    ' "a" and password "b", "a:b" becomes "YTpi".
                    Dim loginBuffer As Byte() = (New UTF8Encoding).GetBytes(thubanUser & ":" & thubanPass)
                    HttpRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(loginBuffer)
                End If

                ' Applied after the headers and before the request stream is opened, since the
                ' proxy must be set before the connection is made.
                ThubanHttpSetProxy(sProxyServer, HttpRequest)

                Dim point_input As IO.Stream = HttpRequest.GetRequestStream()
                point_input.Write(byteEnvolope, 0, byteEnvolope.Length)
                point_input.Close()

                Dim strXMLResult As String
                ' The reader, its stream and the response are closed also when the read fails, so the
                ' connection goes back to the pool.
                Using HttpResponse As HttpWebResponse = HttpRequest.GetResponse()
                    Dim point_output As IO.Stream = HttpResponse.GetResponseStream()
                    Using readStream As New StreamReader(point_output)
                        strXMLResult = readStream.ReadToEnd
                    End Using
                End Using

                ' Under Option Compare Text this is True for any non-empty reply; an empty reply
                ' falls through to Return False.
                If strXMLResult > "" Then
                    oXMLResult = New System.Xml.XmlDocument()
                    oXMLResult.LoadXml(strXMLResult)

                    For Each oXMLresultselement As Object In oXMLResult.ChildNodes
                        If UCase(oXMLresultselement.GetType().ToString) = UCase("System.XML.XmlElement") Then
                            For Each oXMLresultItem As Object In oXMLresultselement.childnodes
                                ' Like with no wildcard characters is a plain case-insensitive
                                ' equality, so this finds a direct child of the root named CodRet
                                ' in any case.
                                If UCase(oXMLresultItem.LocalName) Like UCase("CodRet") Then
                                    If oXMLresultItem.innerText = "00" Then '00: todo va OK
                                        Return (True) '' succes
                                    Else '' algun error ha sucedido
                                        Try
                                            ' A non-"00" code keeps the loop going and ends in
                                            ' Return False; errMsg then holds all the reply's text
                                            ' joined together.
                                            errMsg = oXMLResult.InnerText
                                            If InStr(errMsg, "java.sql.SQLException: ", CompareMethod.Text) > 0 Then
                                                ' The marker is 23 characters long, so Mid keeps
                                                ' only what follows it: in "X java.sql.SQLException:
                                                ' bad" the marker starts at 3 and Mid from 26
                                                ' returns "bad".
                                                errMsg = Mid(errMsg, InStr(errMsg, "java.sql.SQLException: ", CompareMethod.Text) + 23)
                                            ElseIf errMsg = "" Then
                                                errMsg = ckLocalizations.SQL_NoRecordFound
                                            End If
                                        Catch ex As Exception
                                            errMsg = strXMLResult ''en caso de error lo saco en crudo
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
                Return (False)

            Catch ex As Exception
                ' With noOfRetries 3 the request is tried three times; with 0 or 1 only once. A
                ' failed form login returns above and is not retried.
                iNoOfRetries += 1
                If iNoOfRetries < noOfRetries Then
                    Err.Clear()
                    GoTo RetryRequest
                Else
                    errMsg = String.Concat("Thuban_HTTPWebExecuteSP: ", ex.Message, vbNewLine & vbNewLine & "URL: " & sEndPointPath)
                    Return (False)
                End If
            End Try
        End Function


        ''' ******************************************************************************
        ''' <summary>Ejecuta una llamada HttpWebExecute a un Web Service </summary>
        ''' <param name="sProxyServer">Nombre del proxyrserver</param>
        ''' <param name="errMsg"> Descriccion del error si lo hubiera </param>
        ''' <returns>Return boolean</returns>
        ''' *****************************************************************************
        Public Shared Function ThubanHttpWebExecuteSpToDataset(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal thubanUser As String, ByVal thubanPass As String, ByVal storeProcedureName As String, ByVal storeProcedureParams As List(Of ThFieldValueDefinition), ByRef oDataSetResult As System.Data.DataSet, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

            Try
                ' A missing endpoint fails at once with a fixed message, before any network call.
                If sWebServiceEndPoint Is Nothing OrElse sWebServiceEndPoint = "" Then

                    errMsg = "No SecFile Or ThURLServer specified"
                    Return False
                End If
                ' Its return value is ignored here; the route is chosen below only from how the
                ' endpoint text ends.
                ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, False)

                '' redireccion a JSON communication if it set in the server
                If sWebServiceEndPoint.EndsWith("/jsonServices") Then
                    Return ThubanJsonServices.ThubanExecSP(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, storeProcedureName, storeProcedureParams, oDataSetResult, noOfRetries, errMsg)
                Else
                    Dim oXMLResult As System.Xml.XmlDocument

                    ' On failure errMsg comes from ThubanHttpWebExecuteSP and oDataSetResult is
                    ' left unset.
                    If Not ThubanHttpWebExecuteSP(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, storeProcedureName, storeProcedureParams, oXMLResult, noOfRetries, errMsg) Then
                        Return (False)
                    End If
                    ' Holds the column whose reappearance starts a new row; it is set to the first
                    ' result's key.
                    Dim rowColumn As String = ""
                    Dim oDataTable As New DataTable("RESULT")
                    Dim oDataRowTemp As System.Data.DataRow
                    For Each oXMLresultselement As Object In oXMLResult.ChildNodes
                        If UCase(oXMLresultselement.GetType().ToString) = UCase("System.XML.XmlElement") Then
                            For Each oXMLresultItem As Object In oXMLresultselement.childnodes
                                If UCase(oXMLresultItem.localname) = UCase("result") Then
                                    Dim oFieldValue As New ThFieldValue
                                    ' Restarts at 1 for every result, so an empty key always
                                    ' becomes "Column1".
                                    Dim iRowPart As Integer = 1
                                    For Each oXMLresultItemRow As Object In oXMLresultItem.childnodes
                                        If UCase(oXMLresultItemRow.localname) = UCase("key") Then
                                            oFieldValue.FieldName = oXMLresultItemRow.innertext
                                            If oFieldValue.FieldName = "" Then
                                                oFieldValue.FieldName = "Column" & iRowPart
                                            End If
                                            iRowPart += 1
                                        End If
                                        If UCase(oXMLresultItemRow.localname) = UCase("value") Then
                                            If oXMLresultItemRow.innertext Is Nothing Then
                                                oFieldValue.FieldValue = ""
                                            Else
                                                ''si el value tiene tags en su interior se concatenan, ojo
                                                oFieldValue.FieldValue = oXMLresultItemRow.innertext
                                            End If

                                        End If
                                    Next
                                    ' While only one row exists, any key that is already a column
                                    ' becomes the row marker. For results ID=1, NAME=a, ID=2,
                                    ' NAME=b: ID starts row 1, NAME is added as a column, the
                                    ' second ID is already a column and starts row 2, and NAME
                                    ' fills it, giving two rows of two columns.
                                    If rowColumn = "" Then
                                        rowColumn = oFieldValue.FieldName
                                    Else
                                        If oDataTable.Rows.Count = 1 Then ''filas
                                            If oDataTable.Columns.Contains(oFieldValue.FieldName) Then
                                                rowColumn = oFieldValue.FieldName
                                            End If
                                        End If
                                    End If
                                    If rowColumn = oFieldValue.FieldName Then
                                        oDataRowTemp = oDataTable.NewRow
                                        oDataTable.Rows.Add(oDataRowTemp)
                                    End If
                                    ' Columns are created only while the first row is being
                                    ' filled; keys that first appear in later rows get no column.
                                    If oDataTable.Rows.Count < 2 Then
                                        oDataTable.Columns.Add(oFieldValue.FieldName)
                                    End If
                                    ' Values are written to the row most recently added.
                                    If Not oDataRowTemp Is Nothing Then
                                        If oFieldValue.FieldValue Is Nothing Then
                                            oDataRowTemp(oFieldValue.FieldName) = ""
                                        Else
                                            oDataRowTemp(oFieldValue.FieldName) = oFieldValue.FieldValue
                                        End If
                                    End If


                                End If

                            Next
                        End If
                    Next
                    ' The DataSet is created only after the whole reply has been read, so an
                    ' exception leaves oDataSetResult unchanged.
                    oDataSetResult = New DataSet
                    oDataSetResult.Tables.Add(oDataTable)
                    Return True
                End If
            Catch ex As Exception
                ' Without a Return here the function yields False, the default of a Boolean
                ' function.
                errMsg = ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Posts a login form to sPreviousUrl and returns in cookie the first name=value pair of
        ''' the reply's Set-Cookie header, for ThubanHttpWebExecuteSP to send as its Cookie header.
        ''' </summary>
        Public Shared Function ThubanHTTPAuthenticateTruPreviousPage(ByVal sPreviousUrl As String, _
                                                           ByVal sUser As String, ByVal sPass As String, _
                                                           ByRef cookie As String, ByRef errMsg As String) As Boolean

            Try

                sPreviousUrl = ThubanHttpCleanUrl(sPreviousUrl)
                ''POST AUTHENTICATE to get Cookie
                Dim HttpRequest As HttpWebRequest = HttpWebRequest.Create(sPreviousUrl)

                HttpRequest.Method = "POST"
                HttpRequest.ContentType = "application/x-www-form-urlencoded"
                ' EscapeDataString turns the user name and password into ASCII-only
                ' percent-encoded text, so ASCII encoding loses nothing and & or = in them cannot
                ' split the form fields.
                Dim data As Byte() = _
                        New ASCIIEncoding().GetBytes("username=" & Uri.EscapeDataString(sUser) & "&password=" & Uri.EscapeDataString(sPass) & "&login-form-type=pwd")
                Dim oUserPass As Stream = HttpRequest.GetRequestStream()
                oUserPass.Write(data, 0, data.Length)
                oUserPass.Close()

                'Doenst Need a Response, just the cookie
                Dim oHttpResponse As HttpWebResponse = CType(HttpRequest.GetResponse, System.Net.HttpWebResponse) : oHttpResponse.Close()
                cookie = oHttpResponse.Headers.Get("Set-Cookie").ToString()
                ' Keeps the text before the first semicolon: "SESS=abc; Path=/" has ";" at
                ' position 9, so Substring(0, 8) gives "SESS=abc". A missing header or one without
                ' ";" throws, and the Catch returns False.
                cookie = cookie.Substring(0, InStr(cookie, ";") - 1)
                Return True
            Catch ex As Exception
                errMsg = "Thuban_HTTPAuthenticateTruPreviousPage: no Cookie created" & vbNewLine & ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns a new recognition form for the given workset; showing and disposing it is the
        ''' caller's task.
        ''' </summary>
        Public Shared Function GetFormRecognition(worksetName As String) As frmImageRecongnition
            Return New frmImageRecongnition(worksetName)
        End Function
        ''' <summary>
        ''' Loads a base script for the given language into the editor, asking first when the editor
        ''' is not empty; returns False only when the user declines.
        ''' </summary>
        Public Shared Function UiScriptingLoad(ByRef txtCodeScript As System.Windows.Forms.RichTextBox, ByVal baseScript As String, ByVal language As String) As Boolean
            ' An empty editor is filled without asking.
            If txtCodeScript.Text <> "" Then
                If ShowMsg(ckLocalizations.ScriptingChangeConde, MessageBoxButtons.YesNo, "Dralanex Software", MessageBoxIcon.None, Nothing) <> MsgBoxResult.Yes Then
                    Return False
                End If
            End If

            Dim strScriptCode As String = ckScripting.DralanexScripting.getBaseScript(baseScript, language)
            ' When no base script is found, the existing text stays as it is, yet the editor is
            ' still enabled and True is returned.
            If strScriptCode <> "" Then
                txtCodeScript.Text = strScriptCode
            End If
            txtCodeScript.Enabled = True
            Return True
        End Function


    End Class

End Namespace
