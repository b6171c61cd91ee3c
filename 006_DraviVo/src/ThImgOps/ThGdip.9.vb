Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices

Imports DralanexApp
Imports MelnoRo.Agent.ScriptingServices
Imports MelnoRo.Localizations
Imports DralanexOCR

Namespace ThImgOps
    Partial Public Class ThGdip

#Region "REFACTORING"



#End Region



        ''' <summary>
        ''' Logs in with one authenticated POST to the web-service endpoint and reads the reply as
        ''' text; on a redirect it hands the whole login to the JSON login instead. Each pass of the
        ''' loop is one attempt. With the default noOfRetries of 1, the first exception outside the
        ''' inner GetResponse guard ends the call with False, since retry becomes 1 and 1 &lt; 1
        ''' fails.
        ''' </summary>
        Public Shared Function ElvenixHttpLogin(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal elvenixUser As String, ByVal elvenixPass As String, Optional ByRef noOfRetries As Integer = 1, Optional ByRef errMsg As String = "") As Boolean
            Dim sUrl As String
            Dim sUrlClean As String

            Dim soapString As String
            Dim oSOAPEncoding As System.Text.ASCIIEncoding
            Dim SOAPByteArray As Byte()

            Dim oHttpRequest As System.Net.HttpWebRequest
            Dim oStream As Stream

            Dim oReply As System.Net.HttpWebResponse
            Dim oResponseStream As System.IO.Stream
            Dim oResponseStreamReader As System.IO.StreamReader
            Dim sReply As String
            Dim sCookie As String
            ' Counts failed attempts. It is compared with noOfRetries after being raised, so
            ' noOfRetries is the total number of attempts, not the number of extra ones.
            Dim retry As Integer = 0

            Do While True
                Try

                    ' REDIRECTION
                    If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, False) = "REDIRECT" Then
                        ' The redirect check runs at the start of every attempt, so a retry can
                        ' also switch to the JSON login. That path returns its result directly and
                        ' none of the HTTP steps below run.
                        Return ThubanJsonServices.ThubanLogin(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, "", noOfRetries, errMsg)
                    End If

                    ' The callback is set on the process-wide ServicePointManager, so it applies
                    ' to every later HTTPS request in the application, not only this one.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
                    oSOAPEncoding = New System.Text.ASCIIEncoding

                    ' An empty endpoint is rejected before any URL is built. The check comes after
                    ' the redirect detection, which has already received the endpoint.
                    If sWebServiceEndPoint = "" Then
                        errMsg = ckLocalizations.ThubanHTTPInvalidURL
                        Return False
                    End If

                    ' The operation is chosen by the query string; the posted SOAP envelope is the
                    ' same fixed one the items query sends.
                    sUrl = sWebServiceEndPoint & "?service=resourceservice&id=NONE&method=deleteresource"

                    sUrlClean = ThubanHttpCleanUrl(sUrl)

                    soapString = "<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:axis=""http://axis.apache.org""><soapenv:Header/><soapenv:Body><axis:getVersion soapenv:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""/></soapenv:Body></soapenv:Envelope>"

                    ' The envelope holds only ASCII characters, so its ASCII bytes are identical
                    ' to the UTF-8 bytes the ContentType declares.
                    SOAPByteArray = oSOAPEncoding.GetBytes(soapString)

                    oHttpRequest = DirectCast(System.Net.WebRequest.Create(sUrlClean), System.Net.HttpWebRequest)
                    ' With write buffering off, ContentLength must be set before GetRequestStream
                    ' and must equal the bytes written, or the request fails.
                    oHttpRequest.AllowWriteStreamBuffering = False

                    oHttpRequest.Method = "POST"
                    oHttpRequest.ContentType = "text/xml; charset=UTF-8"
                    oHttpRequest.ContentLength = SOAPByteArray.Length

                    ' When a login page is given, a cookie is first obtained from it, and a
                    ' failure there ends the call with whatever errMsg that call left, without a
                    ' retry. Otherwise the credentials go as HTTP Basic.
                    If sWebSealPkmsLogin <> "" Then
                        If ThubanHTTPAuthenticateTruPreviousPage(sWebSealPkmsLogin, elvenixUser, elvenixPass, sCookie, errMsg) = False Then
                            Return False
                        End If
                        oHttpRequest.Headers.Set("Cookie", sCookie)
                    Else
                        Dim utf8 As New System.Text.UTF8Encoding
                        ' Basic credentials are "user:password" in UTF-8, then Base64; for user
                        ' "ab" and password "cd" the header becomes "Basic YWI6Y2Q=".
                        Dim parameterBytes As Byte() = utf8.GetBytes(elvenixUser & ":" & elvenixPass)
                        oHttpRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(parameterBytes)
                    End If

                    ' The proxy is applied after the headers and before the request stream is
                    ' opened, because opening the stream starts sending the request.
                    ThubanHttpSetProxy(sProxyServer, oHttpRequest)

                    ' Closing the stream completes the body; the response is read only after that.
                    oStream = oHttpRequest.GetRequestStream()
                    oStream.Write(SOAPByteArray, 0, SOAPByteArray.Length)
                    oStream.Close()

                    Try
                        ' Failing to get a response returns False at once with a "ThLogin" message
                        ' and is not retried. This includes an HTTP error status, which
                        ' HttpWebRequest raises as a WebException.
                        oReply = DirectCast(oHttpRequest.GetResponse(), System.Net.HttpWebResponse)
                    Catch ex As Exception
                        errMsg = "ThLogin: " & ex.Message
                        Return False
                    End Try

                    oResponseStream = oReply.GetResponseStream()

                    oResponseStreamReader = New System.IO.StreamReader(oResponseStream)

                    ' The whole reply is read before the response is closed; neither the reader
                    ' nor the stream is used after this.
                    sReply = oResponseStreamReader.ReadToEnd() : oReply.Close()

                    If Left(sReply, 5) = "ERROR" Then
                        Return True
                    Else
                        ' The full server reply is appended after blank lines, so the user sees
                        ' the server's own text below the fixed message.
                        errMsg = "Usuario\Clave incorrecta, bloqueada o requiere cambio" & vbNewLine & vbNewLine & vbLf & sReply
                        Return False
                    End If

                Catch ex As Exception
                    ' Err.Clear resets the VB Err object. Continue Do restarts at the redirect
                    ' check, so authentication and the request are rebuilt from scratch on every
                    ' attempt.
                    retry += 1
                    If retry < noOfRetries Then
                        Err.Clear()
                        Continue Do
                    End If
                    errMsg = "Elvenix_GetItem: " & ex.Message
                    Return False
                End Try
                Exit Do
            Loop

        End Function

        ''' <summary>
        ''' Runs a search through searchService, with class, show fields and criteria carried in the
        ''' query string, and on success parses the reply into oXMLResult. Retries work as in the
        ''' login but allow three attempts by default. An empty reply leaves the loop, so the
        ''' function returns its default False without setting errMsg or oXMLResult.
        ''' </summary>
        Public Shared Function ElvenixHttpItemsQuery(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal elvenixUser As String, ByVal elvenixPass As String, ByVal queryClass As String, ByVal queryShowFields As String, ByVal queryCriteria As String, ByRef oXMLResult As System.Xml.XmlDocument, Optional ByVal noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

            Dim sUrl As String
            Dim sUrlClean As String
            Dim retry As Integer = 0

            Dim soapString As String
            Dim oSOAPEncoding As System.Text.ASCIIEncoding
            Dim SOAPByteArray As Byte()

            Dim oHttpRequest As System.Net.HttpWebRequest
            Dim oStream As Stream

            Dim oResponseStream As System.IO.Stream
            Dim oResponseStreamReader As System.IO.StreamReader
            Dim sReply As String
            Dim sCookie As String

            ' Escaped once, before the retries: the criteria values reach the service as they are.
            queryCriteria = ThubanHttpEscapeSigns(queryCriteria)

            ' The redirect check, the certificate callback and URL building sit outside the Try,
            ' so exceptions there go straight to the caller and are never retried.
            Do While True

                ' REDIRECTION
                If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, True) = "REDIRECT" Then
                    sWebServiceEndPoint = Replace(sWebServiceEndPoint, "/jsonServices", "/http-services", , , CompareMethod.Text)
                End If

                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

                ' Both "|" and "&" become "%26", so separators reach the service as an encoded
                ' ampersand instead of splitting the URL's own parameters; "A=1|B=2" becomes
                ' "A=1%26B=2". The result holds neither character, so repeating this on a retry
                ' gives the same string.
                queryShowFields = Trim(Replace(Replace(queryShowFields, "|", "%26"), "&", "%26"))
                queryCriteria = Trim(Replace(Replace(queryCriteria, "|", "%26"), "&", "%26"))

                ' Only show fields and criteria are encoded; queryClass is placed in the URL as
                ' given.
                sUrl = sWebServiceEndPoint & "?service=searchService&clase=" & queryClass & "&showFields=" & queryShowFields & "&includeResources=false&criterias=" & queryCriteria
                sUrlClean = ThubanHttpCleanUrl(sUrl)

                Try

                    soapString = "<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:axis=""http://axis.apache.org""><soapenv:Header/><soapenv:Body><axis:getVersion soapenv:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""/></soapenv:Body></soapenv:Envelope>"

                    oHttpRequest = DirectCast(System.Net.WebRequest.Create(sUrlClean), System.Net.HttpWebRequest)
                    oSOAPEncoding = New System.Text.ASCIIEncoding
                    SOAPByteArray = oSOAPEncoding.GetBytes(soapString)

                    oHttpRequest.AllowWriteStreamBuffering = False
                    oHttpRequest.Method = "POST"
                    oHttpRequest.ContentType = "text/xml; charset=UTF-8"
                    oHttpRequest.ContentLength = SOAPByteArray.Length

                    ' Authentication follows the login method: a cookie failure returns False at
                    ' once, outside the retry count.
                    If sWebSealPkmsLogin <> "" Then
                        If ThubanHTTPAuthenticateTruPreviousPage(sWebSealPkmsLogin, elvenixUser, elvenixPass, sCookie, errMsg) = False Then
                            Return False
                        End If

                        oHttpRequest.Headers.Set("Cookie", sCookie)
                    Else
                        Dim utf8 As New System.Text.UTF8Encoding
                        Dim parameterBytes As Byte() = utf8.GetBytes(elvenixUser & ":" & elvenixPass)
                        oHttpRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(parameterBytes)
                    End If

                    ThubanHttpSetProxy(sProxyServer, oHttpRequest)

                    oStream = oHttpRequest.GetRequestStream()
                    oStream.Write(SOAPByteArray, 0, SOAPByteArray.Length)
                    oStream.Close()

                    ' Only the response stream is kept. Here a non-success status throws into the
                    ' retry path, unlike the login, where GetResponse failures return at once.
                    oResponseStream = DirectCast(oHttpRequest.GetResponse(), System.Net.HttpWebResponse).GetResponseStream()

                    oResponseStreamReader = New System.IO.StreamReader(oResponseStream)

                    sReply = oResponseStreamReader.ReadToEnd() : oResponseStream.Close()

                    ' Under Option Compare Text this test is true for any non-empty reply. LoadXml
                    ' throws on text that is not well-formed XML, and that counts as a failed
                    ' attempt and is retried.
                    If sReply > "" Then
                        oXMLResult = New System.Xml.XmlDocument
                        oXMLResult.LoadXml(sReply)
                        Return True
                    End If

                Catch ex As Exception
                    retry = 1 + retry
                    If retry < noOfRetries Then
                        Err.Clear()
                        Continue Do
                    End If
                    ' The final message includes the cleaned URL, so the exact query sent can be
                    ' checked.
                    errMsg = "Elvenix_HttpItemQuery: " & ex.Message & ControlChars.NewLine & ControlChars.NewLine & "URL: " & sUrlClean
                    Return False
                End Try
                ' Reached only when the reply was empty; leaving the loop ends the function with
                ' its default False.
                Exit Do
            Loop

        End Function

        ''' <summary>
        ''' Runs the items query and builds a fresh batch with one document per result element. Each
        ''' document takes its id, class and name from the element's first three attributes, and
        ''' every field in its inner XML becomes a document value. A field definition is created on
        ''' the batch the first time a name appears, so later documents reuse it. No files are
        ''' downloaded.
        ''' </summary>
        Public Shared Function ElvenixHttpItemsQueryToBlankBatch(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal elvenixUser As String, ByVal elvenixPass As String, ByVal queryClass As String, ByVal queryShowFields As String, ByVal queryCriteria As String, ByRef oBatch As ThBatch, Optional ByVal noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

            Dim oXMLResult As System.Xml.XmlDocument
            Dim fieldName As String
            Dim fieldValue As String

            Dim thDoc As ThDocument
            Dim fBefore As Boolean

            Try

                ' errMsg comes from the query unchanged, and the query's own retries use
                ' noOfRetries.
                If ElvenixHttpItemsQuery(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, queryClass, queryShowFields, queryCriteria, oXMLResult, noOfRetries, errMsg) = False Then
                    Return False
                End If

                ' Zero result elements counts as a failure, so a True return always comes with a
                ' batch holding at least one document.
                If oXMLResult.SelectNodes("/searchResults/*").Count = 0 Then
                    errMsg = "No se ha encontrado items para procesar"
                    Return False
                End If

                oBatch = New ThBatch

                ' 
                ' Crea el Batch con los documentos
                '   Los documentos encontrados en Elvenix son simpre Docs con 1 pagina  
                '
                If oXMLResult.SelectNodes("/searchResults/*").Count >= 1 Then
                    ' The XPath is evaluated again for the loop; each child element of
                    ' searchResults is one item, whatever its tag name.
                    For Each oElvenixNode As System.Xml.XmlNode In oXMLResult.SelectNodes("/searchResults/*")

                        ' Attributes are read by position, so the reply must list item id, class
                        ' and name as the first three attributes, in that order. An element with
                        ' fewer attributes throws, and the whole call returns False.
                        Dim itemID As String = oElvenixNode.Attributes(0).Value
                        Dim itemClass As String = oElvenixNode.Attributes(1).Value
                        Dim docName As String = oElvenixNode.Attributes(2).Value

                        thDoc = New ThDocument With {.DocumentName = docName, .ElvenixItemClass = itemClass, .ElvenixItemID = itemID}
                        ' The document is linked to its parent batch before it is added to the
                        ' batch's list.
                        thDoc.BatchParentSet(oBatch)
                        oBatch.Documents.Add(thDoc)

                        ' Pasa los campos
                        Dim fieldsStr As String = oElvenixNode.InnerXml
                        ' The inner XML is cut at each "/>", so each piece holds one self-closed
                        ' field element, such as <field name="CODE" value="A&amp;B" ; the piece
                        ' after the last "/>" is usually empty.
                        Dim fields As String() = Split(fieldsStr, "/>")

                        ' let's set the fields
                        For Each fieldLine As String In fields
                            ' The name is the text between the 13-character marker <field name="
                            ' and the next quote. For the piece above, Mid starts just after the
                            ' marker and Left keeps CODE; a piece without the marker yields an
                            ' empty name.
                            If InStr(fieldLine, "<field name=""", CompareMethod.Text) > 0 Then
                                fieldName = Mid(fieldLine, InStr(fieldLine, "<field name=""", CompareMethod.Text) + Len("<field name="""))
                                fieldName = Left(fieldName, InStr(fieldName, """", CompareMethod.Text) - 1)
                            Else
                                fieldName = ""
                            End If

                            ' The value runs from value=" up to the next quote. Quotes inside
                            ' values appear as &quot; in the inner XML, so they do not cut it
                            ' short. For the example, the raw A&amp;B decodes to A&B.
                            If InStr(fieldLine, "value=""", CompareMethod.Text) > 0 Then
                                fieldValue = Mid(fieldLine, InStr(fieldLine, "value=""", CompareMethod.Text) + Len("value="""))
                                fieldValue = Left(fieldValue, InStr(fieldValue, """", CompareMethod.Text) - 1)
                                fieldValue = System.Net.WebUtility.HtmlDecode(fieldValue) ' the XML text keeps its escapes (&amp; &quot; &lt; &gt;)
                            Else
                                fieldValue = ""
                            End If

                            ' This is a linear search of the batch definitions; under Option
                            ' Compare Text the match is case-insensitive, so "Code" and "CODE"
                            ' share one definition.
                            fBefore = False
                            For Each fld As ThField In oBatch.FieldsDefinition
                                If fld.FieldName = fieldName Then
                                    fBefore = True
                                    Exit For
                                End If
                            Next
                            If fBefore = False Then
                                ' New names become Text fields with Document scope; nothing is
                                ' inferred from the value.
                                Dim newField As New ThField With {.FieldName = fieldName, .FieldType = "Text", .FieldScope = "Document"}
                                oBatch.FieldsDefinition.Add(newField)
                            End If

                            thDoc.FieldSetValue(fieldName, fieldValue, 1)
                        Next
                    Next
                End If

                Return True

            Catch ex As Exception
                ' Any exception, including a missing attribute, returns False with only the
                ' exception message and no prefix.
                errMsg = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns search results as a DataSet. On a redirect, the JSON search builds it directly
        ''' and is the only path that uses iMaxItems. Otherwise the HTTP query fills a blank batch,
        ''' which SqlGenericConvertBatch2DataSet converts; when that conversion returns False, the
        ''' function ends with its default False.
        ''' </summary>
        Public Shared Function ElvenixHttpItemsQueryToDataSet(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal elvenixUser As String, ByVal elvenixPass As String, ByVal queryClass As String, ByVal queryShowFields As String, ByVal queryCriteria As String, ByRef oDataSetResult As DataSet, Optional bIncludeElvenixData As Boolean = False, Optional ByVal iMaxItems As Integer = 1000, Optional ByVal noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
            Try
                If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, False) = "REDIRECT" Then
                    ' The JSON search takes the criteria before the show fields, the reverse of
                    ' this method's own parameter order.
                    Return ThubanJsonServices.ThubanSearchToDataset(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, queryClass, queryCriteria, queryShowFields, bIncludeElvenixData, iMaxItems, oDataSetResult, noOfRetries, errMsg)
                End If

                Dim oBatch As ThBatch
                ' Reached only when not redirected; ElvenixHttpItemsQuery then runs its own
                ' redirect check on each attempt.
                If ElvenixHttpItemsQueryToBlankBatch(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, queryClass, queryShowFields, queryCriteria, oBatch, noOfRetries, errMsg) = False Then
                    Return False
                End If
                If SqlGenericConvertBatch2DataSet(oBatch, oDataSetResult, bIncludeElvenixData, errMsg) = True Then
                    Return True
                End If
            Catch ex As Exception
                errMsg = "Elvenix_HTTPItemsQueryToDataSet: " & ex.Message
                Return False
            End Try

        End Function

        '
        ' To get 1 single Document
        '
        Public Shared Function ElvenixHttpWebItemsGetIDUToBatch(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal elvenixUser As String, ByVal elvenixPass As String, ByVal docIDU As String, ByVal saveItemIDInField As String, ByRef oBatch As ThBatch, insertIntoDoc As Integer, Optional ByVal noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
            ' Only the redirected case fetches anything: the JSON document get receives the IDU,
            ' saveItemIDInField and insertIntoDoc and fills oBatch. Without a redirect the
            ' function returns False and leaves errMsg as it was.
            Try
                If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, False) = "REDIRECT" Then
                    Return ThubanJsonServices.ThubanDocumentGet(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, docIDU, True, saveItemIDInField, oBatch, insertIntoDoc, noOfRetries, errMsg)
                End If

                ' We don't look to MultiElvenix/HTTP-Services

                Return False

            Catch ex As Exception
                ' The error is written both to errMsg and to the track log before False is
                ' returned.
                errMsg = "ThGdip.HTTPWebItemsGetList2Batch. Err: " & ex.Message
                DralanexTrackLog("DRALANEX", "ThGdip.HTTPWebItemsGetList2Batch", 1, 1, errMsg)
                Return False
            Finally
                ' Finally runs after every Return above, whatever value was returned, so a batch
                ' holding exactly one document gets "TH: " plus the IDU as its origin name, e.g.
                ' "TH: 12345".
                If oBatch.DocumentsCount = 1 Then
                    oBatch.batchOriginName = "TH: " & docIDU
                End If
            End Try
        End Function

        ''' <summary>
        ''' Searches items and downloads each item's file into oThBatch, passing iInsertIntoDocNo to
        ''' the add calls. Returned field values are copied into matching Elvenix field definitions.
        ''' A redirect hands the whole task to the JSON search. The batch is saved once, after the
        ''' last item or when maxItems is reached; a failure on any item returns False at once
        ''' without saving, though items added before it stay in oThBatch.
        ''' </summary>
        Public Shared Function ElvenixHttpWebItemsGetListToBatch(ByVal sProxyServer As String, ByVal sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, ByVal elvenixUser As String, ByVal elvenixPass As String, ByVal queryClass As String, ByVal queryCriteria As String, ByVal bringThisFields As String, ByVal setIDUInThisField As String, ByVal maxItems As Integer, ByRef oThBatch As ThBatch, iInsertIntoDocNo As Integer, Optional ByVal noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

            Try

                If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, False) = "REDIRECT" Then
                    Return ThubanJsonServices.ThubanSearchToBatch(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, queryClass, queryCriteria, bringThisFields, setIDUInThisField, maxItems, oThBatch, iInsertIntoDocNo, noOfRetries, errMsg)
                End If

                Dim itemName As String

                Dim fieldName, fieldValue As String
                Dim itemsProcessed As Integer = 0

                Dim thDoc As ThDocumentPage

                Dim oXMLResult As System.Xml.XmlDocument

                fieldName = ""
                fieldValue = ""
                itemsProcessed = 0

                ' The criteria must contain "=" somewhere: "CODE=5" passes, while "CODE" fails
                ' with a message before any request is made.
                If InStr(queryCriteria, "=") < 1 Then
                    errMsg = "Criterios de busqueda mal definidos"
                    Return False
                End If

                If bringThisFields = "" Then
                    ' With no show fields given, the field named before the first "=" is
                    ' requested, so "CODE=5" gives "CODE". Given fields have "|" turned into "%26"
                    ' here, and the query's second encoding leaves that unchanged.
                    bringThisFields = Mid(queryCriteria, 1, InStr(queryCriteria, "=") - 1)
                Else
                    bringThisFields = Replace(bringThisFields, "|", "%26")
                End If

                ' Run the items query against Elvenix
                If ElvenixHttpItemsQuery(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, queryClass, bringThisFields, queryCriteria, oXMLResult, noOfRetries, errMsg) = False Then
                    ' The query's own message is kept after the prefix, so errMsg carries both.
                    errMsg = "Busqueda en Elvenix Fallo.  Err: " & errMsg
                    Return False
                End If

                If oXMLResult.SelectNodes("/searchResults/*").Count = 0 Then
                    errMsg = "No se ha encontrado items para procesar"
                    Return False
                End If

                ' 
                ' Crea el Batch con los documentos
                '   Los documentos encontrados en Elvenix son simpre Docs con 1 pagina  
                '
                If oXMLResult.SelectNodes("/searchResults/*").Count >= 1 Then

                    ' Each result element is one item. Its first attribute is taken as the item
                    ' id, which is used to download the file and, if requested, stored in a field.
                    For Each oSelectNode As System.Xml.XmlNode In oXMLResult.SelectNodes("/searchResults/*")

                        ' El ID unico de Elvenix
                        itemName = oSelectNode.Attributes(0).Value

                        ' Each download goes to a new GUID-named file with no extension in the
                        ' Temp folder under the configured root, so items never overwrite each
                        ' other; the file is not deleted here.
                        Dim tempFileName As String = Functions.ckConfig.RootPathGet() & "Temp\" & Guid.NewGuid.ToString()

                        If ThubanHttpWebItemGet(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, itemName, tempFileName, noOfRetries, errMsg) = False Then
                            errMsg = "Error recuperando item de Elvenix: " & itemName & vbCrLf & errMsg
                            Return False
                        End If

                        ' the file is added to the batch according to its format (TIF or PDF)
                        Dim strFormat As String = ImgOpsFileIsPdforTif(tempFileName)

                        ' Verificamos si la pagina obtenida es TIFF 
                        '
                        If strFormat = "TIF" Then
                            ' The format comes from the downloaded content, and a TIF is added
                            ' from its extension-less path. thDoc gets no other assignment in this
                            ' method and is read below through DocumentParentGet.
                            If oThBatch.AddImagesFromMultiTif(tempFileName, iInsertIntoDocNo, True, thDoc, 0, False, 0D, False, True, errMsg) = True Then
                                ' ok
                            Else
                                errMsg = "Error recuperando de Elvenix Item " & itemName & " " & errMsg
                                Return False
                            End If

                            ' The file stays the same tempfilename only. no changes needed
                            '
                        ElseIf strFormat = "PDF" Then
                            ' RenameFile takes only the new file name, so the bare name is taken
                            ' from the path and ".pdf" is appended, e.g. Temp\abc becomes
                            ' Temp\abc.pdf. tempFileName is then updated to match.
                            FileIO.FileSystem.RenameFile(tempFileName, FileIO.FileSystem.GetFileInfo(tempFileName).Name & ".pdf")
                            tempFileName = tempFileName & ".pdf"

                            If oThBatch.AddImagesFromPDF(tempFileName, iInsertIntoDocNo, "", True, thDoc, 0, False, 0D, False, True, errMsg) = True Then
                                ' ok
                            Else
                                errMsg = "Error recuperando de Elvenix Item " & itemName & " " & errMsg
                                Return False
                            End If

                        Else
                            ' Any other format fails the whole call and leaves the downloaded file
                            ' in place.
                            errMsg = "Formato de documento descargado de Elvenix IDU " & itemName & " no reconocido"
                            Return False
                        End If

                        ' Set the ID on the Elvenix Field
                        '       so the user can refer to that id on the outbound files
                        If setIDUInThisField <> "" Then
                            ' The value is set on the document that owns the page just added, not
                            ' on the page itself.
                            thDoc.DocumentParentGet.FieldSetValue(setIDUInThisField, itemName, 1)
                        End If

                        ' Field pieces are parsed exactly as in ElvenixHttpItemsQueryToBlankBatch.
                        Dim fields As String() = Split(oSelectNode.InnerXml, "/>")

                        ' let's set the fields
                        For Each fieldLine As String In fields

                            If InStr(fieldLine, "<field name=""", CompareMethod.Text) > 0 Then
                                fieldName = Mid(fieldLine, InStr(fieldLine, "<field name=""", CompareMethod.Text) + Len("<field name="""))
                                fieldName = Left(fieldName, InStr(fieldName, """", CompareMethod.Text) - 1)
                            Else
                                fieldName = ""
                            End If

                            If InStr(fieldLine, "value=""", CompareMethod.Text) > 0 Then
                                fieldValue = Mid(fieldLine, InStr(fieldLine, "value=""", CompareMethod.Text) + Len("value="""))
                                fieldValue = Left(fieldValue, InStr(fieldValue, """", CompareMethod.Text) - 1)
                                fieldValue = System.Net.WebUtility.HtmlDecode(fieldValue) ' the XML text keeps its escapes (&amp; &quot; &lt; &gt;)
                            Else
                                fieldValue = ""
                            End If

                            ' field on ElvenixFields must exists as a New Field on the Dest Batch
                            ' if not I wouldn't be able to set a value for it
                            '
                            For Each fld1 As ThField In oThBatch.GetElvenixFieldsDefinitions
                                ' Unlike the blank-batch path, no definition is created here. A
                                ' returned field is stored only when a matching Elvenix definition
                                ' exists, compared case-insensitively under Option Compare Text;
                                ' all other fields are dropped.
                                If fld1.FieldName = fieldName Then
                                    ' refresh the value
                                    thDoc.DocumentParentGet.FieldSetValue(fld1.FieldName, fieldValue, 1)
                                End If
                            Next


                        Next

                        ' An item is counted only after it is fully added. With maxItems 2 the
                        ' batch holds two items when saved, and with maxItems 0 or less the first
                        ' item already reaches the limit.
                        itemsProcessed = itemsProcessed + 1
                        If itemsProcessed >= maxItems Then
                            oThBatch.BatchSave(False)
                            Return True
                        End If

                    Next ' Next Item 

                    ' Reached after the last result when the limit was not hit; both exits save
                    ' with the same False argument.
                    oThBatch.BatchSave(False)
                    Return True

                Else
                    errMsg = "No se han encontrado documentos en Elvenix con el criterio ingresado!"
                    Return False
                End If

            Catch ex As Exception
                ' Logged under the same tag and message prefix as the single-document method.
                errMsg = "ThGdip.HTTPWebItemsGetList2Batch. Err: " & ex.Message
                DralanexTrackLog("DRALANEX", "ThGdip.HTTPWebItemsGetList2Batch", 1, 1, errMsg)
                Return False
            End Try
        End Function

    End Class
End Namespace
