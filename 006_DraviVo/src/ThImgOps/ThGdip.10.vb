Option Compare Text

Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports MelnoRo.CaptikaDataBase
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Media
Imports System.Data
Imports System.Management
Imports System.Text
Imports System.Xml


Imports System.IO.Compression
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.WebRequestMethods
Imports System.Web
Imports Microsoft.SharePoint.Client
Imports System.Net.Security

Namespace ThImgOps
Partial Public Class ThGdip

    ''' <summary>
    ''' Percent-encodes spaces, Ñ/ñ and the accented Spanish vowels as single-byte codes, so "A B/É"
    ''' becomes "A%20B/%C9". Because sUrl is ByRef, the caller's variable is rewritten as well as
    ''' returned; each caller in this class passes a local URL and stores the result back into it.
    ''' </summary>
    Public Shared Function ThubanHttpCleanUrl(ByRef sUrl As String) As String
        sUrl = Replace(sUrl, " ", "%20")
        sUrl = Replace(sUrl, "Ñ", "%D1")
        sUrl = Replace(sUrl, "ñ", "%F1")
        sUrl = Replace(sUrl, "Á", "%C1")
        sUrl = Replace(sUrl, "É", "%C9")
        sUrl = Replace(sUrl, "Í", "%CD")
        sUrl = Replace(sUrl, "Ó", "%D3")
        sUrl = Replace(sUrl, "Ú", "%DA")
        sUrl = Replace(sUrl, "á", "%E1")
        sUrl = Replace(sUrl, "é", "%E9")
        sUrl = Replace(sUrl, "í", "%ED")
        sUrl = Replace(sUrl, "ó", "%F3")
        sUrl = Replace(sUrl, "ú", "%FA")
        ThubanHttpCleanUrl = sUrl
    End Function

    ' %, &, # and + are escaped so that a name or value in the query reaches the service as it is.
    Public Shared Function ThubanHttpEscapeSigns(sValue As String) As String
        ' "%" is replaced first because the later steps add "%" signs of their own; if it came
        ' last, "%26", "%23" and "%2B" would turn into "%2526" and so on. Example: "R&D 5%+1"
        ' becomes "R%26D 5%25%2B1", and the space is left for ThubanHttpCleanUrl.
        Return Replace(Replace(Replace(Replace(sValue, "%", "%25"), "&", "%26"), "#", "%23"), "+", "%2B")
    End Function

    ''' <summary>
    ''' Rewrites a "|"-separated list of name=value entries in place and drops each entry whose only
    ''' "=" is its last character, which is a name with an empty value. Example: "A=1|B=|C=x=|D"
    ''' becomes "A=1|C=x=|D". "C=x=" stays because its first "=" is not at the end, and "D" has no
    ''' "=" at all. Order and duplicates are kept.
    ''' </summary>
    Public Shared Sub ThubanRemoveBlankFields(ByRef fieldList As String)

        Dim tmpFields As String = ""

        Try

            ' Wrapping the list in "|" produces empty leading and trailing pieces. Those pieces,
            ' and any "||" gaps, are skipped by the empty check below, so an empty input ends as
            ' "".
            For Each fieldName As String In Split("|" & fieldList & "|", "|")

                If fieldName <> "" Then
                    ' InStr gives the 1-based position of the first "=", so it equals Len only
                    ' when the entry's single "=" is its last character. A lone "=" is dropped by
                    ' the same test.
                    If Right(fieldName, 1) <> "=" OrElse (Right(fieldName, 1) = "=" AndAlso InStr(fieldName, "=") <> Len(fieldName)) Then
                        ' A separator is added only after the first kept entry, so the result
                        ' never starts or ends with "|".
                        tmpFields = IIf(tmpFields = "", "", tmpFields & "|") & fieldName
                    End If
                End If


            Next

            ' The caller's list is replaced only after the whole loop has finished; if anything
            ' throws, the empty catch leaves it as it was.
            fieldList = tmpFields

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Looks up fieldName in a "|"-separated name=value list, using the same empty-value filter as
    ''' ThubanRemoveBlankFields, and returns the text between the entry's first and second "=".
    ''' Example: in "A=1|B=|C=x=y", "C" gives "x" and "B" is skipped as blank. Under Option Compare
    ''' Text the name match ignores case. When no entry matches, the function ends without assigning
    ''' a value and returns Nothing, which VB string comparison treats as equal to "".
    ''' </summary>
    Public Shared Function ThubanGetFieldFromList(ByRef fieldList As String, ByVal fieldName As String) As String

        Dim tmpValues() As String

        Try

            For Each tmpField As String In Split("|" & fieldList & "|", "|")

                If tmpField <> "" Then
                    If Right(tmpField, 1) <> "=" OrElse (Right(tmpField, 1) = "=" AndAlso InStr(tmpField, "=") <> Len(tmpField)) Then
                        tmpValues = Split(tmpField, "=")
                        If tmpValues(0) = fieldName Then
                            ' A matching entry that has no "=" (for example "D" looked up as "D")
                            ' has no element 1. The index error is caught below and "" is
                            ' returned.
                            Return tmpValues(1)
                        End If
                    End If
                End If


            Next

        Catch ex As Exception
            ThubanGetFieldFromList = ""
        End Try

    End Function

    ''' <summary>
    ''' Sets myReq's proxy and credentials from a keyword or a proxy spec. It returns True when the
    ''' setting was applied; any exception is logged as a warning and gives False. The callers in
    ''' this class invoke it with Call and ignore the result, so a failure leaves the request with
    ''' the proxy it was created with. It must run before GetRequestStream, because HttpWebRequest
    ''' rejects proxy changes once the request has started.
    ''' </summary>
    Public Shared Function ThubanHttpSetProxy(sProxyServer As String, ByRef myReq As System.Net.HttpWebRequest) As Boolean
        'Se pueden asignar las siguientes palabras claves:
        '1. NONE (ó cadena vacia) --> no aplica
        '2. AUTO --> permite que la descarga se haga de forma puenteada a través del proxy por defecto
        '3. AUTO-DEFAULTCREDENTIALS --> idéntico al anterior con autenticación de Windows
        '4. AUTO-DEFAULTCREDENTIALS-BUFFER --> idéntico al anterior con buffer de escritura activado
        '5. DEFAULTCREDENTIALS --> permite que la descarga se haga de forma directa a través de la subred interna autenticando con el usuario con el que se ejecuta la aplicación
        '6. Configuración de servidor proxy autenticado por usuario y contraseña => IP:Puerto|Usuario|Password|Dominio

        Try

            ' Under Option Compare Text, Select Case compares without regard to case, so "auto"
            ' takes the same branch as "AUTO".
            Select Case sProxyServer
                ' Nothing is changed here: the request keeps the proxy it was created with.
                Case "", "NONE"
                    'Si es el servidor de origen el que devuelve los datos
                    Return True
                Case "AUTO"
                    ' myReq.Proxy still holds the proxy assigned when the request was created. Its
                    ' GetProxy gives the proxy address for this request's URI; a Nothing result
                    ' means no proxy can be resolved, and False is returned.
                    Dim defaultProxy As IWebProxy = myReq.Proxy
                    Dim wProxy As New WebProxy()
                    Dim proxyURL As String
                    If defaultProxy.GetProxy(myReq.RequestUri()) Is Nothing Then
                        Return False
                    End If

                    proxyURL = defaultProxy.GetProxy(myReq.RequestUri()).ToString

                    Dim webProxyUri As New Uri(proxyURL)

                    ' The resolved address is copied into a new WebProxy that has no credentials,
                    ' so the request goes through that fixed proxy instead of the original proxy
                    ' object.
                    wProxy.Address = webProxyUri
                    myReq.Proxy = wProxy
                    Return True

                ' Resolves the proxy the same way as AUTO, but both the proxy and the target
                ' server receive the credentials of the account running the process.
                Case "AUTO-DEFAULTCREDENTIALS"
                    Dim defaultProxy As IWebProxy = myReq.Proxy
                    Dim wProxy As New WebProxy()
                    Dim proxyURL As String
                    If defaultProxy.GetProxy(myReq.RequestUri()) Is Nothing Then
                        Return False
                    End If

                    proxyURL = defaultProxy.GetProxy(myReq.RequestUri()).ToString

                    Dim webProxyUri As New Uri(proxyURL)

                    wProxy.Address = webProxyUri
                    wProxy.Credentials = CredentialCache.DefaultCredentials
                    myReq.Credentials = CredentialCache.DefaultCredentials

                    myReq.Proxy = wProxy
                    Return True

                ' Like AUTO-DEFAULTCREDENTIALS, but with no Nothing check: if GetProxy gives
                ' Nothing, ToString raises and the logged False path follows. Callers set
                ' AllowWriteStreamBuffering to False before calling this method, so the True set
                ' here is the value the request is sent with.
                Case "AUTO-DEFAULTCREDENTIALS-BUFFER"
                    Dim defaultProxy As IWebProxy = myReq.Proxy
                    Dim wProxy As New WebProxy()
                    Dim proxyURL As String

                    proxyURL = defaultProxy.GetProxy(myReq.RequestUri()).ToString

                    Dim webProxyUri As New Uri(proxyURL)

                    wProxy.Address = webProxyUri
                    wProxy.Credentials = CredentialCache.DefaultCredentials
                    myReq.Credentials = CredentialCache.DefaultCredentials

                    myReq.Proxy = wProxy
                    myReq.AllowWriteStreamBuffering = True

                    Return True

                ' Only the server credentials are set; the proxy stays as it was created.
                Case "DEFAULTCREDENTIALS"
                    myReq.Credentials = CredentialCache.DefaultCredentials                      ' pasas la credencial de session
                    Return True

                Case Else

                    ' A value without "|" is taken as the proxy address itself, such as
                    ' "host:8080". Local addresses bypass it, and both the proxy and the server
                    ' get the default credentials.
                    If InStr(sProxyServer, "|") = 0 Then
                        Dim myProxy As New WebProxy(sProxyServer, True)
                        myProxy.Credentials = CredentialCache.DefaultCredentials                      ' Si tiene PEM = "SSO"

                        myReq.Credentials = CredentialCache.DefaultCredentials
                        myReq.Proxy = myProxy
                    Else
                        Dim tmpVals() As String
                        ' A value with "|" must have four parts: address|user|password|domain,
                        ' such as "host:8080|usr|pwd|DOM". With fewer parts the index error ends
                        ' in the logged False path. Only the proxy receives these credentials; the
                        ' request's own credentials are not set.
                        tmpVals = Split(sProxyServer, "|")
                        '                           'IP:Puerto        /       ' Usuario      /     Password      /      Dominio

                        '                           'Else tiene PEM = "USUARIO|PASSWORD|xxx|xxx"
                        Dim myProxy As New WebProxy(tmpVals(0), True)
                        myProxy.Credentials = New NetworkCredential(tmpVals(1), tmpVals(2), tmpVals(3))

                        myReq.Proxy = myProxy
                    End If

                    Return True

            End Select

        Catch ex As Exception
            DralanexTrackLog("CAPTIKA", "ThGdip.HttpSetProxy", MelnoRo.CaptikaLog.eTipo.PROCESO, MelnoRo.CaptikaLog.eNivel.ADVERTENCIA, ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Versión web del ThubanClsItemGet.ItemGet
    ''' </summary>
    ''' <param name="sWebSealPkmsLogin"></param>
    ''' <param name="sWebServiceEndPoint"></param>
    ''' <param name="thubanUser">must have permitions on Server and Thuban Database</param>
    ''' <param name="thubanPass"></param>
    ''' <param name="itemID"></param>
    ''' <param name="destinationPath">C:\temp</param>
    ''' <param name="sProxyServer">NONE, AUTO, AUTO-DEFAULTCREDENTIALS, AUTO, or specific proxy formatted address ('proxy address|user|pass|domain'</param>
    ''' <param name="noOfRetries"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ThubanHttpWebItemGet(sProxyServer As String, sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, thubanUser As String, thubanPass As String, itemID As String, ByRef destinationPath As String, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

        ' Downloads one stored item by ID into destinationPath and returns True on success. retry
        ' counts failed tries, so noOfRetries is the total number of tries. With 3, the first two
        ' failures are retried and the third stores errMsg and returns False; 0 or 1 gives a
        ' single try. There is no pause between tries.
        Dim retry As Integer = 0

        'See if downloader to use will be jsonServices depending on url
        If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass) = "REDIRECT" Then
            ' When a redirection is reported, each "/jsonServices" in the endpoint becomes
            ' "/http-services", ignoring case. This changes the suffix that the check inside the
            ' loop looks for, so the call stays on this HTTP path instead of going to
            ' ThubanJsonServices.
            sWebServiceEndPoint = Replace(sWebServiceEndPoint, "/jsonServices", "/http-services", , , CompareMethod.Text)
        End If

        Dim sUrl As String

        'As in sample in service document
        sUrl = sWebServiceEndPoint & "?service=resourceservice" & "&id=" & itemID & "&method=getresource"

        'To pass certificate through
        sUrl = ThubanHttpCleanUrl(sUrl)

        ' This sets the process-wide callback, so ValidateServerCertificate decides certificate
        ' acceptance for every later HTTPS request in the process that goes through
        ' ServicePointManager, not only for this download.
        ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        While True
            Try

                ' The suffix test ignores case under Option Compare Text. Because the call to
                ' ThubanJsonServices is inside the Try, an exception it raises is counted and
                ' retried like any other failure.
                If Right(sWebServiceEndPoint, Len("/jsonServices")) = "/jsonServices" Then

                    Return ThubanJsonServices.ThubanDocumentGetStream(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, itemID, destinationPath, noOfRetries, errMsg)
                    'En ThubanDocumentGetStream saca más info y controla respuestas de error. Aquí simplificamos

                End If

                '-- Start here ------------------------------------------
                Dim webResponse As WebResponse
                Dim webStream As System.IO.Stream, reader As System.IO.StreamReader

                ' Any earlier file at destinationPath is removed before each try, so a failed try
                ' leaves no old content under that name.
                If System.IO.File.Exists(destinationPath) Then System.IO.File.Delete(destinationPath)

                Dim myReq As System.Net.HttpWebRequest
                Dim sSOAPRequest As String

                ' The service takes every parameter from the query string. This fixed envelope
                ' only gives the POST a body, and it is sent as ASCII bytes.
                sSOAPRequest = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                    "<soapenv: Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:axis=""http://axis.apache.org"">" & _
                    "<soapenv:Header/><soapenv:Body>" & _
                    "<axis:getVersion soapenv:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""/>" & _
                    "</soapenv:Body></soapenv:Envelope>"

                myReq = System.Net.HttpWebRequest.Create(sUrl)
                Dim postData() As Byte
                postData = (New System.Text.ASCIIEncoding()).GetBytes(sSOAPRequest)

                ' With write buffering off, ContentLength must be set before the request stream is
                ' opened, and exactly that many bytes must then be written. The single Write of
                ' postData below keeps to that.
                myReq.AllowWriteStreamBuffering = False
                myReq.Method = "POST"
                myReq.ContentType = "text/xml; charset=UTF-8"

                myReq.ContentLength = postData.Length

                'SI ES PKMS
                Dim cookieData As String = ""
                ' With a PKMS login URL, a session cookie from
                ' ThubanHTTPAuthenticateTruPreviousPage authenticates the request; a failed login
                ' returns False at once without using the retries. Otherwise HTTP Basic
                ' authentication is sent: "user:pass" encoded as UTF-8 and then Base64, so "u:p"
                ' becomes "Basic dTpw".
                If sWebSealPkmsLogin <> "" Then
                    'Obtenemos token y cookie
                    If Not ThubanHTTPAuthenticateTruPreviousPage(sWebSealPkmsLogin, thubanUser, thubanPass, cookieData, errMsg) Then Return False
                    myReq.Headers.Set("Cookie", cookieData)
                Else
                    Dim auth As New System.Text.UTF8Encoding()
                    Dim authorization As Byte()
                    authorization = auth.GetBytes(thubanUser & ":" & thubanPass)
                    myReq.Headers("Authorization") = "Basic " + Convert.ToBase64String(authorization)

                End If

                ' Runs after the headers are set and before the connection opens. Its result is
                ' ignored, so a bad proxy spec only shows up later as a connection failure, which
                ' goes through the retry logic.
                Call ThubanHttpSetProxy(sProxyServer, myReq)

                ' GetRequestStream opens the connection, and the body must be written and closed
                ' before GetResponse. GetResponse raises a WebException for error status codes, so
                ' those also go to the retry path.
                webStream = myReq.GetRequestStream()
                webStream.Write(postData, 0, postData.Length)
                webStream.Close()

                webResponse = myReq.GetResponse()

                webStream = webResponse.GetResponseStream

                reader = New System.IO.StreamReader(webStream)

                ' This registration makes code page 1252 available on runtimes that only include
                ' the Unicode encodings; without it, GetEncoding(1252) throws there.
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                Dim tmpEncoding As Encoding = Encoding.GetEncoding(1252)

                Dim readerOK As System.IO.StreamReader
                ' The response is decoded as Windows-1252 and written back to the file with the
                ' same encoding, so single-byte text keeps its byte values.
                readerOK = New System.IO.StreamReader(webStream, tmpEncoding)

                ' False means any existing file is overwritten. The whole response is held in
                ' memory as one string before it is written.
                Dim sw As New StreamWriter(destinationPath, False, tmpEncoding)
                sw.Write(readerOK.ReadToEnd)
                sw.Close()
                sw.Dispose()

                readerOK.Close()

                '-- End here ------------------------------------------

                Return True

            Catch ex As Exception
                ' Err.Clear only resets VB's Err object. The next pass builds a new request and
                ' repeats authentication and proxy setup from the start.
                retry = retry + 1
                If retry < noOfRetries Then
                    Err.Clear()
                Else
                    ' Only the last try's exception text is kept, followed by the request URL.
                    errMsg = "Thuban_HttpItemGet: " & ex.Message & vbNewLine & vbNewLine & "URL: " & sUrl
                    Return False
                End If
            End Try
        End While


    End Function

    ''' <summary>
    ''' Finds an item by QueryCriteria and updates it, or creates it when nothing matches.
    ''' QueryCriteria has the form "TYPE=VALUE", and the part before the first "=" chooses the
    ''' search. "[Integrated]" endpoints and reported redirections are passed whole to
    ''' ThubanJsonServices. The function returns True only when the final update or create call
    ''' does.
    ''' </summary>
    Public Shared Function ThubanHttpWebItemUpdateOrCreate(sProxyServer As String, sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, thubanUser As String, thubanPass As String, queryClass As String, QueryCriteria As String, bFailIFMultipleMatches As Boolean, thubanItemName As String, thubanItemFields As String, thubanItemFieldsUpdatePrevious As String, tHubanItemFilePath As String, ByVal thubanItemExtension As String, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

        If sWebServiceEndPoint = "[Integrated]" OrElse ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass) = "REDIRECT" Then
            Return ThubanJsonServices.ThubanDocumentUpdateOrCreate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, queryClass, QueryCriteria, bFailIFMultipleMatches, thubanItemName, thubanItemFields, thubanItemFieldsUpdatePrevious, tHubanItemFilePath, thubanItemExtension, noOfRetries, errMsg)
        End If

        ' InStr is 0 when there is no "=", so "NAME" alone is rejected here, while "=x" passes
        ' with an empty type.
        If InStr(QueryCriteria, "=") < 1 Then
            errMsg = "Criterios de busqueda mal definidos"
            Return False
        End If
        Dim tmpQueryType As String = Mid(QueryCriteria, 1, InStr(QueryCriteria, "=") - 1)
        Dim tmpQueryValue As String

        ' Example: "INDEX_ITEM_ID=123" updates item "123" directly with no search, while
        ' "INDEX_ITEM_ID=" jumps to creating a new item.
        If tmpQueryType = "INDEX_ITEM_ID" Then
            tmpQueryValue = Mid(QueryCriteria, InStr(QueryCriteria, "=") + 1)
            If tmpQueryValue = "" Then GoTo itemNotFoundCreateItem
            If ThubanHttpWebItemUpdate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, tmpQueryValue, thubanItemFields, tHubanItemFilePath, thubanItemExtension, noOfRetries, errMsg) = True Then Return True
            Return False
        End If

        Dim rootTemp As XmlDocument


        ' The whole QueryCriteria string is passed along with its type. The matches are the child
        ' elements of the searchResults root in rootTemp.
        If ElvenixHttpItemsQuery(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, queryClass, tmpQueryType, QueryCriteria, rootTemp, noOfRetries, errMsg) = True Then
            ' No match leads to creation. With one match, or with several when
            ' bFailIFMultipleMatches is False, only the first element is used: both branches of
            ' the loop body return, so a second node is never reached.
            If rootTemp.SelectNodes("/searchResults/*").Count = 0 Then
                GoTo itemNotFoundCreateItem
            ElseIf rootTemp.SelectNodes("/searchResults/*").Count = 1 Or (bFailIFMultipleMatches = False And rootTemp.SelectNodes("/searchResults/*").Count > 1) Then

                For Each xNode As Xml.XmlNode In rootTemp.SelectNodes("/searchResults/*") 'Solo devolverá I nodo de item
                    Dim argFullPath As String

                    argFullPath = ckConfig.RootPathGet & "Config\ConfigFile.zip"

                    ' The item ID is the first attribute of the result element, so the attribute
                    ' order in the service's XML matters.
                    tmpQueryValue = xNode.Attributes(0).Value

                    ' When thubanItemFieldsUpdatePrevious is set, the existing item gets only
                    ' those fields and no file. thubanItemFields and the file are not applied to
                    ' it.
                    If thubanItemFieldsUpdatePrevious <> "" Then
                        If ThubanHttpWebItemUpdate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, tmpQueryValue, thubanItemFieldsUpdatePrevious, "", "", noOfRetries, errMsg) = True Then Return True
                        Return False
                    End If
                    If ThubanHttpWebItemUpdate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, tmpQueryValue, thubanItemFields, tHubanItemFilePath, thubanItemExtension, noOfRetries, errMsg) = True Then Return True
                    Return False

                Next

            Else
                ' Several matches with bFailIFMultipleMatches True store this message and end at
                ' the final Return False.
                errMsg = "Hay más de una configuración disponible en Thuban!"
            End If

        Else
            ' A failed query that filled errMsg stops here. A failed query that left errMsg empty
            ' goes on to create the item.
            If errMsg <> "" Then Return False
' This label is also reached by GoTo for an empty INDEX_ITEM_ID value and for a search with no
' matches.
itemNotFoundCreateItem:

            If ThubanHttpWebItemCreate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, queryClass, thubanItemName, thubanItemFields, tHubanItemFilePath, thubanItemExtension, noOfRetries, errMsg) = True Then Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Actualiza el documento, cargándole el fichero y actualizando los campos indicados, si la ruta al fichero (filePath) está vacía, solo actuliza los campos
    ''' </summary>
    ''' <param name="sWebSealPkmsLogin"></param>
    ''' <param name="sWebServiceEndPoint"></param>
    ''' <param name="thubanUser"></param>
    ''' <param name="thubanPass"></param>
    ''' <param name="itemID"></param>
    ''' <param name="itemFields"></param>
    ''' <param name="filePath">si ruta al fichero es vacía, sólo se actualizan los campos</param>
    ''' <param name="extension">sólo es relevante cuando se sube un fichero</param>
    ''' <param name="noOfRetries"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ThubanHttpWebItemUpdate(sProxyServer As String, sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, thubanUser As String, thubanPass As String, itemID As String, itemFields As String, filePath As String, ByVal extension As String, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean

        ' Sends new field values, and optionally a new file, to an existing item by ID. Retries
        ' follow the same counting as ThubanHttpWebItemGet. Success needs a response body of
        ' exactly "UPDATE_OK", compared without case under Option Compare Text.
        Dim retry As Integer = 0
        Dim fileData() As Byte
        If ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass) = "REDIRECT" Then

            Return ThubanJsonServices.ThubanDocumentUpdate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, itemID, itemFields, filePath, extension, noOfRetries, errMsg)

        End If

        ' Fields are cleaned and encoded once, before the loop. Blank entries are dropped, then %,
        ' &, # and + are escaped, and then "|" becomes %7C. Example: "NAME=A&B|EMPTY=|CODE=1"
        ' becomes "NAME=A%26B%7CCODE=1". Escaping must come first, or the "%" of %7C would itself
        ' become %257C.
        ThubanRemoveBlankFields(itemFields)

        itemFields = ThubanHttpEscapeSigns(itemFields)
        itemFields = Trim(Replace(itemFields, "|", "%7C"))

        ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        While True
            Dim sUrl As String, sSOAPRequest As String
            Dim postData() As Byte
            Dim myReq As System.Net.HttpWebRequest
            Dim webResponse As WebResponse
            Dim webStream As System.IO.Stream, reader As System.IO.StreamReader
            Dim result As String

            Try

                ' By this point the separators are already %7C, so the whole list counts as one
                ' entry. It is removed only if its single "=" is its last character.
                ThubanRemoveBlankFields(itemFields)

                itemID = Trim(itemID)
                itemFields = Trim(itemFields)

                ' An empty filePath updates fields only and posts the fixed SOAP envelope as
                ' text/xml. Otherwise the file's bytes are the body, sent as
                ' application/octet-stream, and extension is added to the query string.
                If filePath = "" Then

                    sUrl = sWebServiceEndPoint & "?service=resourceService" & "&id=" & itemID & "&fields=" & itemFields
                    sUrl = ThubanHttpCleanUrl(sUrl)

                    sSOAPRequest = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                        "<soapenv:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:axis=""http://axis.apache.org"">" & _
                        "<soapenv:Header/><soapenv:Body>" & _
                        "<axis:getVersion soapenv:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""/>" & _
                        "</soapenv:Body></soapenv:Envelope>"

                    postData = (New System.Text.ASCIIEncoding()).GetBytes(sSOAPRequest)

                    myReq = System.Net.HttpWebRequest.Create(sUrl)
                    myReq.ContentType = "text/xml; charset=UTF-8"

                Else

                    ' The file is read whole into memory on every try. A missing or locked file
                    ' raises an exception and is retried like a network error.
                    fileData = System.IO.File.ReadAllBytes(filePath)

                    sUrl = sWebServiceEndPoint & "?service=resourceService" & "&id=" & itemID & "&fields=" & itemFields & "&extension=" & extension
                    sUrl = ThubanHttpCleanUrl(sUrl)

                    postData = fileData
                    myReq = System.Net.HttpWebRequest.Create(sUrl)
                    myReq.ContentType = "application/octet-stream"


                End If

                ' As in ThubanHttpWebItemGet, write buffering is off, so ContentLength must equal
                ' the number of bytes written to the request stream.
                myReq.AllowWriteStreamBuffering = False
                myReq.Method = "POST"
                myReq.ContentLength = postData.Length

                myReq.AllowWriteStreamBuffering = False
                myReq.Method = "POST"

                Dim cookieData As String = ""
                If sWebSealPkmsLogin <> "" Then

                    ' A failed PKMS login returns False at once, without retrying. Otherwise Basic
                    ' credentials are sent, built as in ThubanHttpWebItemGet.
                    If Not ThubanHTTPAuthenticateTruPreviousPage(sWebSealPkmsLogin, thubanUser, thubanPass, cookieData, errMsg) Then Return False
                    myReq.Headers.Set("Cookie", cookieData)
                Else
                    Dim auth As New System.Text.UTF8Encoding()
                    Dim authorization As Byte()
                    authorization = auth.GetBytes(thubanUser & ":" & thubanPass)
                    myReq.Headers("Authorization") = "Basic " + Convert.ToBase64String(authorization)

                End If

                Call ThubanHttpSetProxy(sProxyServer, myReq)


                webStream = myReq.GetRequestStream()
                webStream.Write(postData, 0, postData.Length)
                webStream.Close()

                webResponse = myReq.GetResponse()
                webStream = webResponse.GetResponseStream

                reader = New System.IO.StreamReader(webStream)
                ' Closing the response releases the connection before the result is checked.
                result = reader.ReadToEnd : webResponse.Close()

                ' Any other body, including an empty one, is passed to the caller as errMsg and
                ' returns False without retrying.
                If result = "UPDATE_OK" Then
                    Return True
                Else
                    errMsg = result
                    Return False
                End If


            Catch ex As Exception
                retry = retry + 1
                If retry < noOfRetries Then
                    Err.Clear()
                Else
                    errMsg = "Thuban_HttpItemUpdate: " & ex.Message & vbNewLine & vbNewLine & "URL: " & sUrl
                    Return False
                End If
            End Try
        End While

    End Function

    ''' <summary>
    ''' Creates a new item of class thubanItemClass with the given name and fields, with or without
    ''' a file. Retries follow the same counting as ThubanHttpWebItemGet. "[Integrated]" endpoints
    ''' and redirections go to ThubanJsonServices.thubanDocumentCreate, which receives the fields
    ''' but not thubanItemName.
    ''' </summary>
    Public Shared Function ThubanHttpWebItemCreate(sProxyServer As String, sWebSealPkmsLogin As String, ByVal sWebServiceEndPoint As String, thubanUser As String, thubanPass As String, thubanItemClass As String, ByVal thubanItemName As String, thubanItemFields As String, filePath As String, ByVal thubanItemExtension As String, Optional noOfRetries As Integer = 3, Optional ByRef errMsg As String = "") As Boolean
        Dim fileData() As Byte

        Dim retry As Integer = 0

        If sWebServiceEndPoint = "[Integrated]" OrElse ElvenixDetectSecFilesAndRedirections(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass) = "REDIRECT" Then

            Return ThubanJsonServices.thubanDocumentCreate(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, thubanUser, thubanPass, thubanItemClass, thubanItemFields, filePath, thubanItemExtension, "", noOfRetries, errMsg)

        End If

        ' Unlike the update, the name is escaped too and the fields are not trimmed. Escaping
        ' again comes before the "|" to %7C step, so that step's "%" is not escaped.
        ThubanRemoveBlankFields(thubanItemFields)

        thubanItemName = ThubanHttpEscapeSigns(thubanItemName)
        thubanItemFields = ThubanHttpEscapeSigns(thubanItemFields)
        thubanItemFields = Replace(thubanItemFields, "|", "%7C")

        ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        While True
            Dim sUrl As String, sSOAPRequest As String
            Dim postData() As Byte
            Dim myReq As System.Net.HttpWebRequest
            Dim webResponse As WebResponse
            Dim webStream As System.IO.Stream, reader As System.IO.StreamReader
            Dim result As String

            Try

                ' Without a file, the class, name and fields go to documentService as query
                ' parameters, with the fixed SOAP envelope as the body.
                If filePath = "" Then

                    sUrl = sWebServiceEndPoint & "?service=documentService" & "&clase=" & thubanItemClass & "&name=" & thubanItemName & "&fields=" & thubanItemFields
                    sUrl = ThubanHttpCleanUrl(sUrl)

                    sSOAPRequest = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                    "<soapenv:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:axis=""http://axis.apache.org"">" & _
                    "<soapenv:Header/><soapenv:Body>" & _
                    "<axis:getVersion soapenv:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""/>" & _
                    "</soapenv:Body></soapenv:Envelope>"

                    postData = (New System.Text.ASCIIEncoding()).GetBytes(sSOAPRequest)

                    myReq = System.Net.HttpWebRequest.Create(sUrl)
                    myReq.ContentType = "text/xml; charset=UTF-8"

                Else

                    fileData = System.IO.File.ReadAllBytes(filePath)

                    Dim tmpCoverID As String
                    ' The cover ID is looked up with the "|" separators that were turned into %7C above.
                    tmpCoverID = ThubanGetFieldFromList(Replace(thubanItemFields, "%7C", "|"), "THUBAN_COVERCREATE_IDU")

                    ' A THUBAN_COVERCREATE_IDU field with a value sends the file to prescanService
                    ' under that cover ID, instead of to documentService with class and name.
                    ' Example: fields "THUBAN_COVERCREATE_IDU=77|X=1" give coverID 77. The
                    ' looked-up value keeps its other escapes, so it goes into the URL as it is.
                    If tmpCoverID <> "" Then
                        sUrl = sWebServiceEndPoint & "?service=prescanService" & "&coverID=" & tmpCoverID & "&fields=" & thubanItemFields & "&extension=" & thubanItemExtension
                        sUrl = ThubanHttpCleanUrl(sUrl)
                    Else
                        sUrl = sWebServiceEndPoint & "?service=documentService" & "&clase=" & thubanItemClass & "&name=" & thubanItemName & "&fields=" & thubanItemFields & "&extension=" & thubanItemExtension
                        sUrl = ThubanHttpCleanUrl(sUrl)
                    End If

                    postData = fileData
                    myReq = System.Net.HttpWebRequest.Create(sUrl)
                    myReq.ContentType = "application/octet-stream"


                End If

                ' Write buffering is off here too, so ContentLength must match the file or
                ' envelope bytes written below.
                myReq.AllowWriteStreamBuffering = False
                myReq.Method = "POST"
                myReq.ContentLength = postData.Length

                myReq.AllowWriteStreamBuffering = False
                myReq.Method = "POST"

                Dim cookieData As String = ""
                If sWebSealPkmsLogin <> "" Then

                    If Not ThubanHTTPAuthenticateTruPreviousPage(sWebSealPkmsLogin, thubanUser, thubanPass, cookieData, errMsg) Then Return False
                    myReq.Headers.Set("Cookie", cookieData)
                Else
                    Dim auth As New System.Text.UTF8Encoding()
                    Dim authorization As Byte()
                    authorization = auth.GetBytes(thubanUser & ":" & thubanPass)
                    myReq.Headers("Authorization") = "Basic " + Convert.ToBase64String(authorization)

                End If

                ' The proxy is set after the authentication headers and before the connection
                ' opens; its result is ignored.
                Call ThubanHttpSetProxy(sProxyServer, myReq)

                webStream = myReq.GetRequestStream()
                webStream.Write(postData, 0, postData.Length)
                webStream.Close()

                ' GetResponse raises a WebException for error status codes, so the server's
                ' refusals go to the retry path.
                webResponse = myReq.GetResponse()
                webStream = webResponse.GetResponseStream

                reader = New System.IO.StreamReader(webStream)
                ' The body is read but its content is not checked, so any response that
                ' GetResponse accepts counts as a successful creation.
                result = reader.ReadToEnd : webResponse.Close()

                Return True

            Catch ex As Exception
                retry = retry + 1
                If retry < noOfRetries Then
                    Err.Clear()
                Else
                    ' The message names the operation and gives the last URL tried, which includes
                    ' the class, the name and the escaped fields.
                    errMsg = "Thuban_HttpItemCreate: " & ex.Message & vbNewLine & vbNewLine & "URL: " & sUrl

                    Return False
                End If
            End Try
        End While

    End Function

End Class
End Namespace
