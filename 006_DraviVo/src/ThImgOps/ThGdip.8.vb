' Routes a connection type and connection string to ODBC, SQL Server or the Elvenix HTTP and JSON
' services, and returns either a Boolean test result or a filled DataSet. Protected connection
' strings are decrypted first. "[SecFile]:Name" references stand in for full connection details:
' they are either forwarded to the service helpers or resolved by ElvenixDetectSecFiles into
' proxy, previous URL, endpoint, user and password. Stored-procedure parameters are parsed in two
' places with the same "|" and "," splitting rules. Handled failures come back as False or as an
' error string plus a ByRef message. Option Compare Text makes = comparisons, Select Case labels
' and InStr case-insensitive, while StartsWith, Contains and EndsWith stay case-sensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.IO
Imports System.Management
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.OracleClient
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Client.Utilities
Imports NTwain
Imports NTwain.Data
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports PdfSharp.Pdf
Imports PdfSharp.Fonts.OpenType
Imports System.Drawing.Imaging
Imports Softek.LP.Enums
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices.ComTypes
Imports System.Xml.Serialization
Imports System.Security.AccessControl
Imports System.Runtime.CompilerServices
Imports Microsoft.SharePoint.Client.Taxonomy
Imports System.Windows.Forms
Imports System.Runtime.Serialization.DataContractSerializer
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports System.IO.Packaging
Imports DraviVo.ThImgOps


Namespace ThImgOps
Partial Public Class ThGdip


    'Elvenix. Conections with a specific user AND ADDS CREDENTIALS





    '==================================================GENERICS REGION==================================================
    Public Shared Function SqlGenericTestConnection(ByVal connectionType As String, ByVal connectionString As String, Optional ByVal disposeConection As Boolean = True,
    Optional ByRef oConnection As Object = Nothing, Optional ByRef errDesc As String = "") As Boolean

        ' Decryption, the prefix handling and the branch call all sit inside the Try, so an
        ' exception anywhere becomes a False result with a prefixed message in errDesc. The
        ' Finally below then runs on every exit path.
        Try
            'Decrypting Sensitive Connection Strings
            If Functions.Security.Secrets.IsProtected(connectionString) Then
                ' The decrypted value replaces the parameter only locally, because
                ' connectionString is ByVal, so the caller's protected string is left as it was.
                connectionString = Functions.Security.Secrets.Decrypt(connectionString, Functions.Security.SecretOrigin.WorksetEcb, "Workset.ConnectionString")
            End If
            ' A type such as "[SecFile]:Main" carries the secfile reference itself. It overwrites
            ' connectionString, discarding whatever was passed, even a just-decrypted value. The
            ' test then runs through the SQL Server branch with "[SecFile]:Main" as the connection
            ' string.
            If connectionType.StartsWith("[SecFile]:") = True Then
                connectionString = connectionType
                connectionType = "MS SQL Server"
            End If
            ' Under Option Compare Text these Case labels match regardless of case, so "odbc" and
            ' "ODBC" take the same branch.
            Select Case connectionType
                Case "ODBC"
                    ' OdbcGetConection fills the ByRef oConnection. It is closed here only when
                    ' the caller asked for disposal; otherwise it stays open for the caller.
                    If OdbcGetConection(connectionString, oConnection, errDesc) = False Then Return False
                    If disposeConection Then oConnection.close()
                    Return True
                ' These exact type names need no connection string. The test checks the integrated
                ' credentials held on oUserCredential and ignores connectionString.
                Case "ElvenixQuery", "ElvenixExecSp", "ElvenixTray", "ElvenixWFTray"
                    If oUserCredential.ElvenixTestIntegratedConnection(errDesc) = False Then Return False
                    Return True
                ' Nothing is opened for this type, so it always reports success.
                Case "VBObjectExplorer"
                    Return True
                ' An empty connection type is handled as SQL Server.
                Case "MS SQL Server", ""
                    If SqlGetConection(connectionString, oConnection, errDesc) = False Then Return False
                    If disposeConection Then oConnection.close()
                    Return True
                Case Else
                    'Connection Strings from SecFile Elvenix from local File 
                    Dim txtSchema As String = ""
                    If connectionType.StartsWith("ElvenixQuery") Then
                        ' Skips the prefix plus one separator character. For example
                        ' "ElvenixQuery Finance" becomes "Finance" and then "[SecFile]:Finance".
                        txtSchema = connectionType.Substring(Len("ElvenixQuery") + 1)
                    ElseIf connectionType.StartsWith("ElvenixExecSp") Then
                        txtSchema = connectionType.Substring(Len("ElvenixExecSp") + 1)
                    End If

                    ' When connectionType starts with neither prefix, txtSchema is still empty
                    ' here, so the reference passed on is just "[SecFile]:".
                    txtSchema = "[SecFile]:" & txtSchema
                    Dim DBConString As List(Of String) = New List(Of String)

                    ' The secfile-based connection is tested with a "search" call to
                    ' ThubanUserGetClasses. Only its Boolean outcome decides the result, and any
                    ' error text it sets comes back through errDesc.
                    If ThubanJsonServices.ThubanUserGetClasses("", "", txtSchema, "", "", "search", DBConString, 1, errDesc) = False Then
                        Return False
                    End If
                    Return True
            End Select

        Catch ex As Exception
            errDesc = "SQL_ConnectAndGetRecordSet: " & ex.Message
            Return False
        Finally
            ' Finally runs even after the Return statements above. With disposeConection = True
            ' the caller always gets Nothing back, so a caller that wants to keep the open
            ' connection must pass False. The ODBC and SQL branches close their connection before
            ' the reference is dropped.
            If disposeConection = True Then 'Close the connection and lost all references
                oConnection = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Fills oDataSet from the back end chosen by connectionType. ODBC and SQL Server run sqlString
    ''' directly. The THUBANQUERY, THUBANEXECSP and THUBANTRAY branches instead read keyed settings
    ''' out of sqlString with DataExtractConfig and call the Elvenix services. In Case Else,
    ''' prefixed types are rewritten into a "[SecFile]:" connection string and either jump to the
    ''' matching branch label or fall through to the SQL Server path.
    ''' </summary>
    Public Shared Function SqlGenericConnectAndGetRecordSet(ByVal connectionType As String, ByVal connectionString As String, ByVal sqlString As String, ByRef oDataSet As DataSet, ByRef errDes As String) As Boolean

        'If sqlString does't conatain a "SELECT" command then q datasset must be created with the basig inMemory Table Structure

        Dim oConnectionObject As Object = Nothing 'This object would be casted automatically to the exact subclass, depending o the connectiontype

        Try
            'Decrypting Sensitive Connection Strings
            If Functions.Security.Secrets.IsProtected(connectionString) Then
                connectionString = Functions.Security.Secrets.Decrypt(connectionString, Functions.Security.SecretOrigin.WorksetEcb, "Workset.ConnectionString")
            End If
            ' Created before the Select, so every branch works on, and leaves the caller with, a
            ' new DataSet instead of the one passed in. The helpers fill this same instance.
            oDataSet = New DataSet 'Make sure that every reference to oDataset will go to the same time (use like oDataset.MergeTable(tbl))

            'Prepare for ".ConnectionType" other than SQL Server
            Select Case UCase(connectionType)
                Case "ODBC"
                    If OdbcGetConection(connectionString, oConnectionObject, errDes) = False Then GoTo ConfigError
                    ' A failed read closes the connection before jumping to ConfigError, and a
                    ' successful read closes it before returning. Either way the ODBC connection
                    ' opened here does not outlive the call.
                    If OdbcGetRecordSet(oConnectionObject, sqlString, oDataSet, errDes) = False Then
                        oConnectionObject.Close()
                        GoTo ConfigError
                    End If
                    oConnectionObject.Close()
                    Return True
                Case "THUBANQUERY" 'Build a Elvenix SQL Query based on Class and Parameter definitions
' This label is also reached by GoTo from Case Else. On that path connectionString has already
' been rewritten to "[SecFile]:Name", so the secfile call below is always taken.
SQLElvenixQuery:
                    'Generate a SQL FROM ClassName where ClassName in ("A","B"...)
                    'Parameter definition: JSSON(FieldName1 = Alias1 | FieldName2= Alias2...
                    Dim ThClass As String = ""
                    Dim FieldDefs As String = "" 'List of considered fields on the query from Elvenix DB
                    Dim ClassFilter As String = "" 'Contidiuon of Testings 

                    ' All three settings are mandatory. A missing one stops the query before any
                    ' service call, with errDes naming that setting.
                    If DataExtractConfig(sqlString, "ElvenixClass", ThClass) = False Then
                        errDes = "Error reading parameter: ElvenixClass"
                        Return False
                    End If
                    If DataExtractConfig(sqlString, "FieldsToQuery", FieldDefs) = False Then
                        errDes = "Error reading parameter: FieldsToQuery"
                        Return False
                    End If
                    If DataExtractConfig(sqlString, "FieldsCriteria", ClassFilter) = False Then
                        errDes = "Error reading parameter: FieldsCriteria"
                        Return False
                    End If

                    'Strip Down unwanted Thumbnails if not allowed
                    Dim StripDownThumbnails As String = ""
                    Dim ShowElvenixData As Boolean = True

                    ' ShowElvenixData is optional. If the setting is absent it stays True, and
                    ' only the value False, in any case because of Option Compare Text, turns it
                    ' off.
                    If DataExtractConfig(sqlString, "ShowElvenixData", StripDownThumbnails) Then
                        If StripDownThumbnails = "False" Then ShowElvenixData = False
                    End If


                    ' A secfile reference is forwarded as the endpoint with empty proxy, previous
                    ' URL, user and password. Any other connection string is not used at all, and
                    ' the logged-in user's HTTP settings from oUserCredential are sent instead.
                    If connectionString.StartsWith("[SecFile]:") Then
                        If Not ElvenixHttpItemsQueryToDataSet("", "", connectionString, "", "", ThClass, FieldDefs, ClassFilter, oDataSet, ShowElvenixData, 1000, 3, errDes) Then
                            Return False
                        Else
                            Return True
                        End If
                    End If


                    If Not ElvenixHttpItemsQueryToDataSet(oUserCredential.ElvenixHttpProxyServer, oUserCredential.ElvenixHttpPreviousURL, oUserCredential.ElvenixHttpEndPoint, oUserCredential.ElvenixHttpUser, oUserCredential.ElvenixHTTPPasswordDecrypted, ThClass, FieldDefs, ClassFilter, oDataSet, ShowElvenixData, 1000, 3, errDes) Then
                        Return False
                    Else
                        Return True
                    End If


                Case "THUBANEXECSP" 'Build a Elvenix SQL Query based on Class and Parameter definitions
' This label is also the GoTo target from Case Else for "ElvenixExecSp Name" types, with
' connectionString already set to "[SecFile]:Name".
SQLElvenixExecSp:
                    'Generate a SQL FROM ClassName where ClassName in ("A","B"...)
                    'Parameter definition: JSSON(FieldName1 = Alias1 | FieldName2= Alias2...

                    Dim StoredProcedureName As String = ""
                    Dim ExecParams As String = "" 'List of considered fields on the query from Elvenix DB

                    If DataExtractConfig(sqlString, "StoredProcedureName", StoredProcedureName) = False Then
                        errDes = "Error reading parameter: StoredProcedureName"
                        Return False
                    End If
                    If DataExtractConfig(sqlString, "StoredProcedureParams", ExecParams) = False Then
                        errDes = "Error reading parameter: StoredProcedureParams"
                        Return False
                    End If
                    Dim oParams As New List(Of ThFieldValueDefinition)

                    ' Items are separated by "|" and their parts by ",". An item without any
                    ' comma, such as the empty piece after a trailing "|", is skipped silently. An
                    ' item with only two parts, for example "Id,5", is an error.
                    Dim SubParams() As String = Split(ExecParams, "|")
                    For Each SubParam In SubParams 'Params separator
                        If InStr(SubParam, ",") > 0 Then 'Param Component separator
                            Dim oSubParams = Split(SubParam, ",")
                            ' Extra parts are joined back into the third one so that a value can
                            ' contain commas. For example, "Note,text,a,b" splits into four parts
                            ' and ends up as "Note", "text" and "a,b".
                            If oSubParams.Count <> 3 Then

                                If oSubParams.Count > 3 Then  'Special Value fix: Some values include coma replacements, so may exceds g (0,!Coma!,'sometext')
                                    For g As Integer = 3 To oSubParams.Count - 1 'replace all elements greater than 3 to the third element
                                        oSubParams(2) = oSubParams(2) + "," + oSubParams(g)
                                    Next
                                Else
                                    errDes = "Error reading sub-parameter: " & SubParam
                                    Return False
                                End If

                            End If
                            ' By default, CR/LF pairs are stripped from the first and third parts.
                            ' When the general setting ExecSpRepectBreaks exists, they are kept as
                            ' written. The second part is never altered and always goes to the
                            ' constructor's last argument.
                            If Functions.ckConfig.ConfigGeneralSettingsExists("ExecSpRepectBreaks") Then
                                Dim oParam As New ThFieldValueDefinition(oSubParams(0), oSubParams(2), oSubParams(1))
                                oParams.Add(oParam)
                            Else
                                ' Build the parameters
                                Dim oParam As New ThFieldValueDefinition(Replace(oSubParams(0), vbCrLf, ""), Replace(oSubParams(2), vbCrLf, ""), oSubParams(1))
                                oParams.Add(oParam)
                            End If

                        End If
                    Next
                    'Selecting the web service ...

                    If connectionString = "ElvenixCloud" Then
                        ' The service target depends on connectionString. "ElvenixCloud" decodes
                        ' the oElvenixLegacy address-book entries. "ElvenixIntegrated" and any
                        ' unrecognised value use the current user's HTTP settings. A "[SecFile]:"
                        ' reference is forwarded as the endpoint with the other four values empty.
                        ' The equality tests ignore case under Option Compare Text.
                        If ThubanHttpWebExecuteSpToDataset(oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixProxy), oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixPreviousURL), oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixEndPoint), oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixUserName), oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixUserPass), StoredProcedureName, oParams, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If
                        'Using current connection Exec...
                    ElseIf connectionString = "ElvenixIntegrated" Then
                        If ThubanHttpWebExecuteSpToDataset(oUserCredential.ElvenixHttpProxyServer, oUserCredential.ElvenixHttpPreviousURL, oUserCredential.ElvenixHttpEndPoint, oUserCredential.ElvenixHttpUser, oUserCredential.ElvenixHTTPPasswordDecrypted, StoredProcedureName, oParams, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If
                        'Based on a elvenix[SecFile]
                    ElseIf connectionString.StartsWith("[SecFile]:") Then
                        If ThubanHttpWebExecuteSpToDataset("", "", connectionString, "", "", StoredProcedureName, oParams, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else

                        'Just Attempting to execute ElvenixExecSP in another Elvenix Classses (not intended to be used in WF)
                        If ThubanHttpWebExecuteSpToDataset(oUserCredential.ElvenixHttpProxyServer, oUserCredential.ElvenixHttpPreviousURL, oUserCredential.ElvenixHttpEndPoint, oUserCredential.ElvenixHttpUser, oUserCredential.ElvenixHTTPPasswordDecrypted, StoredProcedureName, oParams, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If

                    End If
                Case "THUBANTRAY"
                    Dim TrayName As String = ""

                    ' TrayToExecute is the only setting read from sqlString in this branch. All
                    ' connection details come from connectionString or from oUserCredential.
                    If DataExtractConfig(sqlString, "TrayToExecute", TrayName) = False Then
                        errDes = "Error reading parameter: StoredProcedureName"
                        Return False
                    End If

                    If connectionString = "ElvenixCloud" Then
                        'Get Elvenix_Cloud Valus from Cue
                        Dim ElvenixProxy = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixProxy)
                        ' These are the same five oElvenixLegacy values as in the ExecSp branch,
                        ' decoded through DecodeConfig into locals before the tray request.
                        Dim ElvenixPreviousURL = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixPreviousURL)
                        Dim elvenixWebService = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixEndPoint)
                        Dim elvenixUser = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixUserName)
                        Dim elvenixPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixUserPass)

                        Dim elvenixClass As String = ""
                        If ThubanJsonServices.ThubanTrayGet(ElvenixProxy, ElvenixPreviousURL, elvenixWebService, elvenixUser, elvenixPass, TrayName, 0, 0, 0, "", "", elvenixClass, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If
                        'Using current connection Exec...
                    ElseIf connectionString = "ElvenixIntegrated" Then
                        Dim elvenixClass As String = ""
                        If ThubanJsonServices.ThubanTrayGet(oUserCredential.ElvenixHttpProxyServer, oUserCredential.ElvenixHttpPreviousURL, oUserCredential.ElvenixHttpEndPoint, oUserCredential.ElvenixHttpUser, oUserCredential.ElvenixHTTPPasswordDecrypted, TrayName, 0, 0, 0, "", "", elvenixClass, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If

                        'Connection string with explicit web service parameters
                    ElseIf connectionString.Contains("ElvenixWebService") AndAlso connectionString.Contains("ElvenixUser") AndAlso connectionString.Contains("(") AndAlso connectionString.Contains(")") Then
                        Dim secFile As Boolean = False

                        Dim elvenixProxy As String = ""
                        Dim elvenixPkmsLogon As String = ""
                        Dim elvenixWebService As String = ""
                        Dim elvenixUser As String = ""
                        Dim elvenixPass As String = ""

                        If DataExtractConfig(connectionString, "ElvenixWebService", elvenixWebService) = False Then
                            errDes = "Error reading parameter: ElvenixWebService"
                            Return False
                        End If

                        ' When the web service value is itself a "[SecFile]:" reference, the
                        ' proxy, ElvenixWebSeal, user and password settings are not read and stay
                        ' empty, so only the reference reaches ThubanTrayGet. Otherwise all four
                        ' are mandatory.
                        If elvenixWebService.StartsWith("[SecFile]:") Then
                            secFile = True
                        End If
                        If Not secFile Then
                            If DataExtractConfig(connectionString, "ElvenixProxy", elvenixProxy) = False Then
                                errDes = "Error reading parameter: ElvenixProxy"
                                Return False
                            End If
                            If DataExtractConfig(connectionString, "ElvenixWebSeal", elvenixPkmsLogon) = False Then
                                errDes = "Error reading parameter: ElvenixWebSeal"
                                Return False
                            End If
                            If DataExtractConfig(connectionString, "ElvenixUser", elvenixUser) = False Then
                                errDes = "Error reading parameter: ElvenixUser"
                                Return False
                            End If
                            If DataExtractConfig(connectionString, "ElvenixPass", elvenixPass) = False Then
                                errDes = "Error reading parameter: ElvenixPass"
                                Return False
                            End If
                        End If
                        Dim elvenixClass As String = ""

                        If ThubanJsonServices.ThubanTrayGet(elvenixProxy, elvenixPkmsLogon, elvenixWebService, elvenixUser, elvenixPass, TrayName, 0, 0, 0, "", "", elvenixClass, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        'Using current connection Exec...
                        Dim elvenixClass As String = ""
                        If ThubanJsonServices.ThubanTrayGet(oUserCredential.ElvenixHttpProxyServer, oUserCredential.ElvenixHttpPreviousURL, oUserCredential.ElvenixHttpEndPoint, oUserCredential.ElvenixHttpUser, oUserCredential.ElvenixHTTPPasswordDecrypted, TrayName, 0, 0, 0, "", "", elvenixClass, oDataSet, 3, errDes) Then
                            Return True
                        Else
                            Return False
                        End If

                    End If

                Case Else
                    ' A sqlString that begins with "ConnectionSecFile=" after trimming supplies
                    ' the connection type itself. It overrides the connectionType argument before
                    ' the prefix checks below.
                    If sqlString IsNot Nothing AndAlso sqlString.Trim.StartsWith("ConnectionSecFile=") = True Then
                        If DataExtractConfig(sqlString, "ConnectionSecFile", connectionType) = False Then
                            errDes = "Error reading parameter: ElvenixProxy"
                            Return False

                        End If
                    End If
                    Dim txtSchema As String = ""
                    ' The emptiness check comes after that override, so an empty connectionType
                    ' argument is accepted when sqlString provides one.
                    If connectionType Is Nothing OrElse connectionType = "" Then
                        errDes = "No ConnectionType specified"
                        Return False
                    End If
                    ' The prefix plus one separator character is skipped. For example,
                    ' "ElvenixExecSp Payroll" gives "[SecFile]:Payroll" as the connection string
                    ' and then jumps back into the ExecSp case above. StartsWith is
                    ' case-sensitive, so only this exact casing qualifies.
                    If connectionType.StartsWith("ElvenixQuery") Then
                        'SQLGeneric_ConnectAndGetRecordSet (Custom_Connection_from_SecFile)
                        txtSchema = connectionType.Substring(Len("ElvenixQuery") + 1)
                        txtSchema = "[SecFile]:" & txtSchema
                        connectionString = txtSchema
                        GoTo SQLElvenixQuery
                    ElseIf connectionType.StartsWith("ElvenixExecSp") Then
                        'SQLGeneric_ConnectAndExecute(Custom_Connection_from_SecFile)
                        txtSchema = connectionType.Substring(Len("ElvenixExecSp") + 1)
                        txtSchema = "[SecFile]:" & txtSchema
                        connectionString = txtSchema
                        GoTo SQLElvenixExecSp
                    ElseIf connectionType.StartsWith("Database ") Then
                        txtSchema = connectionType.Substring(Len("Database") + 1)
                        connectionString = "[SecFile]:" & txtSchema
                        If sqlString IsNot Nothing AndAlso InStr(sqlString, "SQL=(", CompareMethod.Text) > 0 AndAlso sqlString.EndsWith(")") = True Then
                            ' With sqlString "SQL=(SELECT 1)", InStr returns 1 and Mid from
                            ' position 6 gives "SELECT 1)". The last character is then cut,
                            ' leaving "SELECT 1". Any text before "SQL=(" is discarded.
                            sqlString = Mid(sqlString, InStr(sqlString, "SQL=(", CompareMethod.Text) + 5)
                            sqlString = Mid(sqlString, 1, Len(sqlString) - 1)
                        Else
                            errDes = "Error reading SQL parameter in [SecFile] schema"
                            Return False
                        End If
                    ElseIf connectionType.StartsWith("[SecFile]:") Then
                        'SQLGeneric_ConnectAndGetRecordSet (Custom_Connection_from_SecFile)
                        connectionString = connectionType
                    End If


' Types that match none of the prefixes arrive here with connectionString unchanged, so they run
' as a plain SQL Server query.
SQLConnectGeneric:
                    ' AndAlso skips the read if the open fails. In that case oConnectionObject may
                    ' not hold an open connection, which is why the Close on the failure path sits
                    ' in its own Try.
                    If SqlGetConection(connectionString, oConnectionObject, errDes) AndAlso SqlGetRecordSet(oConnectionObject, sqlString, oDataSet, errDes) Then
                        oConnectionObject.Close()
                        Return True
                    Else
                        Try
                            oConnectionObject.Close()
                        Catch ex As Exception
                            'Nothing to do
                        End Try
                        GoTo ConfigError
                    End If
            End Select

            Return False

' Both ODBC and SQL Server failures end here, and errDes keeps whatever the failing helper set.
ConfigError:
            Return False

        Catch ex As Exception
            errDes = "SQL_ConnectAndGetRecordSet: " & ex.Message
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Reads the same StoredProcedureName and StoredProcedureParams settings as the ExecSp branch
    ''' above and applies the same "|" and "," splitting rules, but calls no service. CR/LF pairs
    ''' are always stripped here, because the ExecSpRepectBreaks setting is not consulted.
    ''' Exceptions are also written to the DRALANEX track log.
    ''' </summary>
    Public Shared Function SqlGenericExtractParamsForElvenixExecSP(ByVal sqlString As String, ByRef sStoredProcedureName As String, ByRef oParams As List(Of ThFieldValueDefinition), ByRef errDes As String) As Boolean
        Try

            If DataExtractConfig(sqlString, "StoredProcedureName", sStoredProcedureName) = False Then
                errDes = "Error reading parameter: StoredProcedureName"
                Return False
            End If
            Dim ExecParams As String = "" 'List of considered fields on the query from Elvenix DB
            If DataExtractConfig(sqlString, "StoredProcedureParams", ExecParams) = False Then
                errDes = "Error reading parameter: StoredProcedureParams"
                Return False
            End If

            ' The list is replaced only after both settings have been read. On a missing setting
            ' the caller's list is left as it was, while a later sub-parameter error leaves a
            ' partly filled new list.
            oParams = New List(Of ThFieldValueDefinition)

            Dim SubParams() As String = Split(ExecParams, "|")
            For Each SubParam In SubParams 'Params separator
                If InStr(SubParam, ",") > 0 Then 'Param Component separator
                    Dim oSubParams = Split(SubParam, ",")
                    If oSubParams.Length <> 3 Then
                        If oSubParams.Length > 3 Then  'Special Value fix: Some values include coma replacements, so may exceds g (0,!Coma!,'sometext')
                            For g As Integer = 3 To oSubParams.Length - 1 'replace all elements greater than 3 to the third element
                                oSubParams(2) += "," + oSubParams(g)
                            Next
                        Else
                            errDes = "Error reading sub-parameter: " & SubParam
                            Return False
                        End If

                    End If
                    ' Build the parameters
                    Dim oParam As New ThFieldValueDefinition(Replace(oSubParams(0), vbCrLf, ""), Replace(oSubParams(2), vbCrLf, ""), oSubParams(1))
                    oParams.Add(oParam)
                End If
            Next

            Return True

        Catch ex As Exception
            errDes = "Error parsing ElvenixExcSP: " & ex.Message
            DralanexTrackLog("DRALANEX", "SQLGeneric_ExtractParamsForElvenixExecSP.Err", 3, eLogVerbose.Err, errDes)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Builds one table named RESULT, with an untyped column per named field definition, optionally
    ''' preceded by ITEM_ID, ITEM_CLASS and ITEM_NAME, and one row per document. oDataset is
    ''' replaced only when the whole conversion succeeds; on failure the caller keeps the original.
    ''' </summary>
    Public Shared Function SqlGenericConvertBatch2DataSet(ByVal oThBatch As DraviVo.ThBatch, ByRef oDataset As DataSet, Optional bIncludeElvenixData As Boolean = False, Optional ByRef sErrDes As String = "") As Boolean
        Try

            Dim ResultDT As New DataTable("RESULT")
            If bIncludeElvenixData Then
                'Add Elvenix System fields :
                ResultDT.Columns.Add("ITEM_ID")
                ResultDT.Columns.Add("ITEM_CLASS")
                ResultDT.Columns.Add("ITEM_NAME")
            End If

            'Add Field columns to datatable
            For Each oThField As ThField In oThBatch.FieldsDefinition
                If oThField.FieldName <> "" Then
                    ResultDT.Columns.Add(oThField.FieldName)
                End If
            Next
            'Add documents Rows
            For Each oThDocument As DraviVo.ThDocument In oThBatch.Documents
                Dim oNewRow As DataRow = ResultDT.NewRow

                If bIncludeElvenixData Then
                    'Add Elvenix System fields :
                    oNewRow.Item("ITEM_ID") = oThDocument.ElvenixItemID
                    oNewRow.Item("ITEM_CLASS") = oThDocument.ElvenixItemClass
                    oNewRow.Item("ITEM_NAME") = oThDocument.ElvenixItemID
                End If

                ' Each document value goes into the column of the same name. A field missing from
                ' FieldsDefinition throws and fails the whole conversion, while fields a document
                ' lacks stay DBNull.
                For Each oThFieldValue As DraviVo.ThFieldValue In oThDocument.Fields
                    If oThFieldValue.FieldName <> "" Then
                        oNewRow.Item(oThFieldValue.FieldName) = oThFieldValue.FieldValue
                    End If
                Next
                ResultDT.Rows.Add(oNewRow)
            Next

            oDataset = New DataSet()
            oDataset.Tables.Add(ResultDT)

            Return True

        Catch ex As Exception
            sErrDes = "SQLGeneric_ConvertBatch2DataSet: " & ex.Message
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Has the shape of a certificate validation callback and accepts a server certificate only
    ''' when no policy error was reported. A name mismatch, a chain error or a missing certificate
    ''' each makes it return False.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    'Elvenix _Cloud _Elvenix.Cloud_Cloud Secfile Processing
    Public Shared Function ElvenixDetectSecFiles(ByRef sProxyServer As String, ByRef sPrevAuthentication As String, ByRef elvenixURL As String, ByRef elvenixUser As String, ByRef elvenixPassword As String, ByRef errMsg As String) As Boolean
        ' Resolves a "[SecFile]:Name" endpoint into real settings in place, overwriting all five
        ' ByRef values from the secfile. An endpoint without that prefix, or an empty one, leaves
        ' every value as passed and returns True.
        Dim elvenixSecFile As String = "" 'Used only for inconditional errors
        Try
            ' The prefix "[SecFile]:" is ten characters long, so Substring(10) is the secfile
            ' name. "[SecFile]:Main" gives "Main", and "[SecFile]:" alone gives an empty name and
            ' fails.
            If elvenixURL <> "" AndAlso elvenixURL.StartsWith("[SecFile]:") Then
                If elvenixURL.Substring(10) = "" Then
                    errMsg = "No SecFile name defined!"
                    Return False
                Else
                    elvenixSecFile = elvenixURL.Substring(10)
                    Dim MyofJobGCsecFile As New Functions.Security.SecFileThuban
                    MyofJobGCsecFile.getObject(elvenixURL.Substring(10), True)
                    ' A secfile counts as not found when its endpoint is still Nothing after
                    ' getObject.
                    If MyofJobGCsecFile.ThubanEndPoint Is Nothing Then
                        errMsg = "Elvenix SecFile not found!" & IIf(elvenixSecFile = "", "", "ThSecFile: " & elvenixSecFile)
                        Return False
                    Else
                        sProxyServer = MyofJobGCsecFile.ThubanProxyServer
                        sPrevAuthentication = MyofJobGCsecFile.ThubanTruPreviousPage
                        elvenixURL = MyofJobGCsecFile.ThubanEndPoint
                        elvenixUser = MyofJobGCsecFile.ThubanUserDecrypted
                        elvenixPassword = MyofJobGCsecFile.ThubanPassDecrypted
                    End If

                End If


            End If
            Return True


        Catch ex As Exception
            errMsg = "Elvenix SecFile not found!" & IIf(elvenixSecFile = "", "", "ThSecFile: " & elvenixSecFile)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object. The value is the string "OK",
    ''' "REDIRECT", or "ERROR SECFILE" followed directly by the message from ElvenixDetectSecFiles.
    ''' The ByRef connection values are resolved from the secfile first and stay resolved whatever
    ''' is returned.
    ''' </summary>
    Public Shared Function ElvenixDetectSecFilesAndRedirections(ByRef sProxyServer As String, ByRef sWebSealPkmsLogin As String, ByRef sWebServiceEndPoint As String, ByRef elvenixUser As String, ByRef elvenixPass As String, Optional bCancelRedirect As Boolean = False)
        'This modified function took from Thubanhttp subs
        'if parameter bCancelRedirect= ture/False (default False) then Will redirect to "/jsonServices" no matter of the configured value secFile or whatever

        Dim oMsg As String = ""
        If ElvenixDetectSecFiles(sProxyServer, sWebSealPkmsLogin, sWebServiceEndPoint, elvenixUser, elvenixPass, oMsg) = False Then
            Return "ERROR SECFILE" & oMsg
        Else
            ' Right with Option Compare Text makes this check case-insensitive. With
            ' bCancelRedirect False, an endpoint ending in "/jsonServices" returns "REDIRECT" and
            ' is left unchanged. With True, the endpoint is rewritten, so ".../app/jsonServices"
            ' becomes ".../app/http-services", and "OK" is returned. Replace with
            ' CompareMethod.Text changes every occurrence, not just the ending.
            If Right(sWebServiceEndPoint, Len("/jsonServices")) = "/jsonServices" Then 'Regarless of conditionals by configuiration, to modern elvenix based classes
                If bCancelRedirect = False Then
                    Return "REDIRECT"
                Else
                    sWebServiceEndPoint = Replace(sWebServiceEndPoint, "/jsonServices", "/http-services", , , CompareMethod.Text)
                End If

            Else
                'ok go ahead
            End If
        End If
        Return "OK"
    End Function

End Class
End Namespace
