' Downloads a configuration zip from an HTTP item store or a SharePoint library and unpacks it
' into the application root folder. The download methods fetch the zip first, then call
' DralanexConfigSyncronizeClearPrevious, and only then call PackagingUncompress.
' PackagingAddFileToZip and PackagingUncompress wrap System.IO.Packaging, and PackagingCopyStream
' does the chunked copying for the add methods. The file also holds helpers that parse rectangle
' strings and fonts, list signature files, and build a ThField list from ListView columns. Option
' Compare Text makes every string = comparison and every string Select Case in this file
' case-insensitive.
Option Compare Text

Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports MelnoRo.Localizations.ckLocalizations
Imports System.Management
Imports Newtonsoft.Json
Imports System.IO.Packaging
Imports Microsoft.SharePoint.Client

Namespace ThImgOps
    Partial Public Class ThGdip

        ''' <summary>
        ''' Checks the inputs and the edition, picks connection settings for thubanSrv, and queries
        ''' for exactly one matching configuration row. It then resolves the local zip path,
        ''' downloads and unpacks the zip, and returns False with the reason in errMsg at the first
        ''' step that fails.
        ''' </summary>
        Public Shared Function DralanexConfigSyncronizeDralanexCloud(thubanSrv As String, configName As String, Optional zipConfigPath As String = "", Optional bShowAlertIfInstalled As Boolean = False, Optional ByRef errMsg As String = "") As Boolean
            Try
                If configName Is Nothing OrElse configName = "" Then
                    errMsg = "No ConfigName provided!"
                    Return False
                End If

                ' Edition gate: "COMMUNITY" and "FREE" are rejected before any network work is
                ' done.
                If oUserCredential.GetAplicType = "COMMUNITY" OrElse oUserCredential.GetAplicType = "FREE" Then
                    errMsg = "Captika syncronization is not enabled for Free editions"
                    Return False
                End If

                ' The two cloud server names also need the AllowCloudConfigurations general
                ' setting to exist, and no other server name is checked here.
                If thubanSrv = "ThubanCloud" OrElse thubanSrv = "ThubanCloudDemos" Then
                    If Not ckConfig.ConfigGeneralSettingsExists("AllowCloudConfigurations") Then
                        errMsg = "Thuban Cloud has been disabled contact Telmeren for more information"
                        Return False
                    End If
                End If

                Dim ThubanProxy As String
                Dim ThubanURLBase As String
                Dim ThubanEndPoint As String
                Dim ThubanHTTPUser As String
                Dim ThubanHTTPPass As String
                Dim ThubanConnectionStringDecoded As String

                ' Each branch fills the five connection values and a filter of pipe-separated
                ' KEY=VALUE pairs. For example, configName "Main" with "ThubanCloudDemos" gives
                ' "C_ISLA=Main|C_LICENCIA=CloudDemos|E_ESTADO=ACTIVO".
                Select Case thubanSrv
                    Case "ThubanCloud"
                        ThubanProxy = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanProxy)
                        ThubanURLBase = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanPreviousURL)
                        ThubanEndPoint = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanEndPoint)
                        ThubanHTTPUser = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserName)
                        ThubanHTTPPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserPass)
                        ' The C_LICENCIA filter value is the result of ThCrypto.IaiaGet passed
                        ' through StringToHex, so it changes with whatever IaiaGet returns.
                        ThubanConnectionStringDecoded = "C_ISLA=" & configName & "|C_LICENCIA=" & StringToHex(ThCrypto.IaiaGet()) & "|E_ESTADO=ACTIVO"

                    Case "ThubanCloudDemos"
                        ThubanProxy = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanProxy)
                        ThubanURLBase = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanPreviousURL)
                        ThubanEndPoint = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanEndPoint)
                        ThubanHTTPUser = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserName)
                        ThubanHTTPPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oThubanLegacy.ThubanUserPass)
                        ThubanConnectionStringDecoded = "C_ISLA=" & configName & "|C_LICENCIA=CloudDemos|E_ESTADO=ACTIVO"

                    ' Any other server name uses the user's own Elvenix HTTP settings as stored,
                    ' and only the password goes through DecodeConfig.
                    Case Else
                        ThubanProxy = oUserCredential.ElvenixHttpProxyServer
                        ThubanURLBase = oUserCredential.ElvenixHttpPreviousURL
                        ThubanEndPoint = oUserCredential.ElvenixHttpEndPoint
                        ThubanHTTPUser = oUserCredential.ElvenixHttpUser
                        ThubanHTTPPass = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.ElvenixHTTPPassword)
                        ThubanConnectionStringDecoded = "C_ISLA=" & configName & "|E_ESTADO=ACTIVO"

                End Select

                Dim oDs As DataSet = Nothing

                ' Queries SD_CAPTIKA_CONFIGS with the filter and asks for C_HASH. On failure
                ' errMsg has already been filled by the query and is returned unchanged.
                If Not ElvenixHttpItemsQueryToDataSet(ThubanProxy, ThubanURLBase, ThubanEndPoint, ThubanHTTPUser, ThubanHTTPPass,
                                                     "SD_CAPTIKA_CONFIGS", "C_HASH", ThubanConnectionStringDecoded, oDs, True, 1000, 3, errMsg) Then
                    Return False
                End If

                ' Exactly one matching row is required, so zero matches and several matches both
                ' fail, and the message reports the row count.
                If oDs.Tables.Count <> 1 OrElse oDs.Tables(0).Rows.Count <> 1 Then
                    errMsg = "Se han encontrado " & oDs.Tables(0).Rows.Count & " configuraciones en Thuban!"
                    Return False
                End If

                If Not Directory.Exists(ckConfig.RootPathGet & "Config") Then
                    Directory.CreateDirectory(ckConfig.RootPathGet & "Config")
                End If

                ' ITEM_ID identifies the item to download, and C_HASH becomes the cache file name.
                Dim ThubanItemId As String = oDs.Tables(0).Rows(0)("ITEM_ID").ToString
                Dim ConfigZipHash As String = oDs.Tables(0).Rows(0)("C_HASH").ToString

                ' When the caller supplies zipConfigPath, the whole download and unpack block is
                ' skipped. The method then returns True after only the query and folder checks.
                If zipConfigPath = "" Then
                    If ConfigZipHash = "" Then
                        ' With no hash the file name is fixed and gets overwritten on each sync,
                        ' so no earlier download can be reused.
                        zipConfigPath = ckConfig.RootPathGet & "Config\ConfigCaptikaDownload.zip" 'We cannot cache config as there are not ConfigHash
                    Else
                        ' For example, hash "ab12" gives RootPathGet & "Config\ab12.zip", and an
                        ' existing file with that name means this exact package was downloaded
                        ' before.
                        zipConfigPath = ckConfig.RootPathGet & "Config\" & ConfigZipHash & ".zip"
                        'Check if config has been downloaded previously
                        If IO.File.Exists(zipConfigPath) Then
                            ' Without the alert flag, a cached zip counts as current: the method
                            ' returns True without downloading or unpacking again.
                            If Not bShowAlertIfInstalled Then
                                Return True
                            End If

                            ' With the alert flag, running as a service or answering No returns
                            ' False, while Yes deletes the cached zip so it is fetched again.
                            ' Replace substitutes every %ConfigName% occurrence, ignoring case.
                            If Not ckConfig.runningAsService AndAlso ShowMsg(Replace(CaptikaConfigAlreadyDownloadedAlert, "%ConfigName%", configName, 1, -1, CompareMethod.Text), MessageBoxButtons.YesNo) = MsgBoxResult.Yes Then
                                IO.File.Delete(zipConfigPath)
                            Else
                                Return False
                            End If
                        End If
                    End If

                    'Get Web config
                    If Not ThubanHttpWebItemGet(ThubanProxy, ThubanURLBase, ThubanEndPoint, ThubanHTTPUser, ThubanHTTPPass, ThubanItemId, zipConfigPath, 3, errMsg) Then
                        ' The download error from ThubanHttpWebItemGet is wrapped so the caller
                        ' can tell a download failure from a query failure.
                        errMsg = "Failed getting file. Err: " & errMsg
                        Return False

                    End If
                    'Clear previous, once the new configuration is downloaded
                    DralanexConfigSyncronizeClearPrevious(ckConfig.oDralanexConfig, errMsg)

                    ' The previous configuration is cleared only after the download succeeds, so a
                    ' failed download leaves the existing files in place. Unpacking then writes
                    ' into the root folder.
                    If Not PackagingUncompress(zipConfigPath, ckConfig.RootPathGet(), errMsg) Then Return False

                End If

                Return True

            Catch ex As Exception
                ' Unexpected exceptions, for example from folder creation or file deletion, become
                ' False with the method name as prefix.
                errMsg = "DralanexConfigSyncronizeDralanexCloud: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Connects with the SharePoint settings in oCaptikaCfg and requires exactly one document
        ''' matching the library criteria. It copies that document over zipConfigPath, clears the
        ''' previous configuration and unpacks into the root folder.
        ''' </summary>
        Public Shared Function DralanexConfigSincronizeSharepoint(ByRef oCaptikaCfg As ThDralanexConfig, zipConfigPath As String, ByRef errMsg As String) As Boolean
            Try
                Dim Dll As New DllLibSharepoint()
                Dim oClientContext As Object = Nothing
                Dim bConnected As Boolean

                With oCaptikaCfg

                    Dim SpConnectionMode As Long

                    ' Maps the login schema name to a numeric mode, using the values shown in the
                    ' inline comments. An unrecognised schema leaves SpConnectionMode at 0, the
                    ' same as "Integrated".
                    Select Case .ConfigurationEngineSharepointLoginSchema
                        Case "LoginForms"
                            SpConnectionMode = 1 'ThSharepointConnectionMode.LoginForms 
                        Case "Network"
                            SpConnectionMode = 2 'ThSharepointConnectionMode.Network 
                        Case "Integrated"
                            SpConnectionMode = 0 'ThSharepointConnectionMode.Integrated 
                        Case Else
                    End Select

                    ' oClientContext is filled by reference here and reused by DocumentsGet, so
                    ' the query depends on a successful connect.
                    bConnected = DllLibSharepoint.ConnectSharepoint(SpConnectionMode, .ConfigurationEngineSharepointSiteURL, .ConfigurationEngineSharepointLoginUser, .ConfigurationEngineSharepointLoginPassword, oClientContext, 1, errMsg)
                    If bConnected Then

                        Dim this_files As New List(Of String)
                        Dim bOk As Boolean

                        ' Entries collected in this_files are later used as source paths for
                        ' File.Copy.
                        bOk = DllLibSharepoint.DocumentsGet(oClientContext, .ConfigurationEngineSharepointLibrary, .ConfigurationEngineSharepointCriteria, 1, Nothing, this_files, "", errMsg)

                        If bOk Then
                            ' Zero or several documents is a failure, reported with the same
                            ' connection-failed prefix as a failed query.
                            If this_files.Count = 1 Then
                                ' Overwrite is True, so a zip left by an earlier sync is replaced.
                                ' Clearing and unpacking happen only after the copy succeeds.
                                IO.File.Copy(this_files(0), zipConfigPath, True)
                                DralanexConfigSyncronizeClearPrevious(oCaptikaCfg, errMsg)
                                If Not PackagingUncompress(zipConfigPath, ckConfig.RootPathGet(), errMsg) Then Return False
                                Return True
                            Else
                                errMsg = Sharepoint_ConnectionFailed & errMsg
                                Return False
                            End If
                        Else
                            errMsg = Sharepoint_ConnectionFailed & errMsg
                            Return False
                        End If
                    Else
                        ' A failed connect also appends the site URL to help identify which site
                        ' was tried.
                        errMsg = Sharepoint_ConnectionFailed & errMsg & vbNewLine & vbNewLine & "URL: " & .ConfigurationEngineSharepointSiteURL
                        Return False
                    End If
                End With
                Return False

            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Parses "Per,x,y,w,h", "Fix,x,y,w,h" or plain "x,y,w,h", and "|" is accepted as a
        ''' separator. For example, "Per|10|20|300|400" gives X=10, Y=20, Width=300, Height=400, and
        ''' "5,6,70,80" gives X=5, Y=6, Width=70, Height=80.
        ''' </summary>
        Public Shared Function DralanexStringToRectangle(stringCoordinates As String) As Rectangle
            Dim cdArray() As String
            Dim cd As Rectangle

            Try
                ' A null or empty input falls back to the default "Per,0,0,10000,10000".
                If stringCoordinates = Nothing OrElse stringCoordinates = "" Then stringCoordinates = "Per,0,0,10000,10000"
                cdArray = Split(stringCoordinates.Replace("|", ","), ",")
                ' The prefix matches in any case, so "per" is accepted. "Per" and "Fix" are parsed
                ' the same way here and the prefix itself is dropped.
                If cdArray.Count = 5 AndAlso (cdArray(0) = "Per" OrElse cdArray(0) = "Fix") Then ' Case of a PageSensor Scalable
                    cd.X = CInt(cdArray(1))
                    cd.Y = CInt(cdArray(2))
                    cd.Width = CInt(cdArray(3))
                    cd.Height = CInt(cdArray(4))
                Else
                    ' Without a recognised five-item prefix, the first four items are read as X,
                    ' Y, Width and Height, and any extra items are ignored.
                    cd.X = CInt(cdArray(0))
                    cd.Y = CInt(cdArray(1))
                    cd.Width = CInt(cdArray(2))
                    cd.Height = CInt(cdArray(3))
                End If
            Catch ex As Exception
            End Try

            ' If an item is not numeric or too few items exist, the exception is swallowed. Fields
            ' assigned before the failure keep their values and the rest stay 0.
            Return cd
        End Function

        ''' <summary>
        ''' Adds one file to the package under a subfolder, creating the zip if it is missing. For
        ''' example, directoryFile "Config" and fileToAdd "C:\x\a.xml" give the entry
        ''' ".\Config\a.xml".
        ''' </summary>
        Shared Function PackagingAddFileToZip(ByVal zipFilename As String, ByVal fileToAdd As String, ByVal directoryFile As String) As Boolean

            Try
                Using zip As Package = ZipPackage.Open(zipFilename, FileMode.OpenOrCreate)
                    Dim destFilename As String = ".\" & directoryFile & "\" & Path.GetFileName(fileToAdd)
                    Dim uri As Uri = PackUriHelper.CreatePartUri(New Uri(destFilename, UriKind.Relative))
                    ' A part with the same URI is deleted first, so adding the same file again
                    ' replaces it.
                    If zip.PartExists(uri) Then
                        zip.DeletePart(uri)
                    End If
                    ' The content type is built from the zip file's own extension, for example
                    ' "data/.zip" for "cfg.zip".
                    Dim part As PackagePart = zip.CreatePart(uri, "data/" & Path.GetExtension(zipFilename), CompressionOption.Normal)
                    Using fileStream As New FileStream(fileToAdd, FileMode.Open, FileAccess.Read)
                        Using dest As Stream = part.GetStream()
                            PackagingCopyStream(fileStream, dest)
                        End Using
                    End Using
                End Using

                Return True
            Catch ex As Exception
                ' Any failure, including a missing source file, returns False without any detail.
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Works like the three-argument overload, but places the file at the package root with an
        ''' empty content type.
        ''' </summary>
        Shared Function PackagingAddFileToZip(zipFilename As String, fileToAdd As String) As Boolean
            Try
                Using zip As Package = ZipPackage.Open(zipFilename, FileMode.OpenOrCreate)
                    Dim destFilename As String = ".\" & Path.GetFileName(fileToAdd)
                    Dim uri As Uri = PackUriHelper.CreatePartUri(New Uri(destFilename, UriKind.Relative))
                    If zip.PartExists(uri) Then
                        zip.DeletePart(uri)
                    End If
                    Dim part As PackagePart = zip.CreatePart(uri, "", CompressionOption.Normal)
                    Using fileStream As New FileStream(fileToAdd, FileMode.Open, FileAccess.Read)
                        Using dest As Stream = part.GetStream()
                            PackagingCopyStream(fileStream, dest)
                        End Using
                    End Using
                End Using

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the input in chunks sized to the smaller of the file length and BUFFER_SIZE, so
        ''' small files do not allocate a full buffer. An empty file gives a zero-length buffer, the
        ''' first Read returns 0 and nothing is written.
        ''' </summary>
        Shared Function PackagingCopyStream(inputStream As FileStream, outputStream As Stream)
            Dim bufferSize As Long = If(inputStream.Length < BUFFER_SIZE, inputStream.Length, BUFFER_SIZE)
            Dim buffer As Byte() = New Byte(bufferSize - 1) {}
            Dim bytesRead As Integer = 0
            Dim bytesWritten As Long = 0

            ' PackagingInlineAssignHelper stores the result of Read in bytesRead and returns it,
            ' so the loop can test and capture the count in one expression. Only bytesRead bytes
            ' are written, so the last partial chunk comes out exact.
            While (PackagingInlineAssignHelper(bytesRead, inputStream.Read(buffer, 0, buffer.Length))) <> 0
                outputStream.Write(buffer, 0, bytesRead)
                bytesWritten += bufferSize
            End While
        End Function

        ''' <summary>
        ''' Assigns value to target by reference and returns the same value. Being generic, it works
        ''' for any type.
        ''' </summary>
        Shared Function PackagingInlineAssignHelper(Of T)(ByRef target As T, value As T) As T
            target = value
            Return value
        End Function

        ''' <summary>
        ''' Extracts every part under targetDirectory, creating folders and overwriting files. It
        ''' returns False at the first entry that would land outside the root, and entries already
        ''' written stay. Exceptions are not caught here, so they reach the caller.
        ''' </summary>
        Shared Function PackagingUncompress(zipFileName As String, targetDirectory As String, ByRef errMsg As String) As Boolean
            Dim this_zipPath As String
            ' A null or empty target means the current directory. The trailing separator stops the
            ' prefix check from matching a sibling folder, so "C:\App\" is not a prefix of
            ' "C:\App2\x".
            Dim this_targetRoot As String = Path.GetFullPath(If(String.IsNullOrEmpty(targetDirectory), ".", targetDirectory))
            If Not this_targetRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                this_targetRoot &= Path.DirectorySeparatorChar
            End If

            Using z As Package = ZipPackage.Open(zipFileName, FileMode.Open, FileAccess.Read)
                ' Loop through each part in the ZipPackage.
                For Each oPart As ZipPackagePart In z.GetParts

                    ' Part URIs use "/", which is converted first, and percent escapes are then
                    ' decoded. For example, "/Config/My%20File.xml" becomes "\Config\My File.xml"
                    ' on Windows.
                    this_zipPath = oPart.Uri.OriginalString.Replace("/", Path.DirectorySeparatorChar)

                    this_zipPath = Uri.UnescapeDataString(this_zipPath)

                    'Remove starts / or \
                    If this_zipPath.StartsWith(Path.DirectorySeparatorChar.ToString()) Then
                        ' The leading separator is removed because Path.Combine would treat a
                        ' rooted entry as absolute and drop the target root.
                        this_zipPath = this_zipPath.TrimStart(Path.DirectorySeparatorChar)
                    End If

                    ' GetFullPath resolves ".." segments before the containment check. An entry
                    ' "..\x.txt" therefore resolves to the root's parent and is rejected.
                    this_zipPath = Path.GetFullPath(Path.Combine(this_targetRoot, this_zipPath))

                    ' The prefix comparison ignores case, matching how Windows paths compare.
                    If Not this_zipPath.StartsWith(this_targetRoot, StringComparison.OrdinalIgnoreCase) Then
                        errMsg = "PackagingUncompress: invalid entry path " & oPart.Uri.OriginalString
                        Return False
                    End If

                    'create folder if not exists
                    If Not Directory.Exists(Path.GetDirectoryName(this_zipPath)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(this_zipPath))
                    End If

                    'unzip file data
                    Using oStream As New FileStream(this_zipPath, FileMode.Create)
                        ' FileMode.Create truncates an existing file, so the extracted content
                        ' replaces it completely.
                        ckConfig.CopyStream(oPart.GetStream(), oStream)
                    End Using

                Next

                ' The unpacked file count is logged only when the package had at least one part.
                If z.GetParts.Any Then 'if parts>0 then we have archived something
                    DralanexTrackLog("CAPTIKA", "ck.ConfigUpdate", 3, 3, z.GetParts.Count & " Configurations files unpacked")
                End If
                z.Close()
            End Using

            Return True
        End Function

        ''' <summary>
        ''' Returns the names, without extension, of the .xml files in the DigitalSignatures folder.
        ''' The extension check ignores case. A missing folder gives an empty list, and an exception
        ''' returns whatever was collected so far.
        ''' </summary>
        Public Shared Function DigitalSignatureGetList(Optional errMsg As String = "") As List(Of String)
            Try
                DigitalSignatureGetList = New List(Of String)

                Dim sFolder As String = ckConfig.RootPathGet() & "DigitalSignatures"

                If IO.Directory.Exists(sFolder) Then ' If signatures folder exists

                    For Each sFile In IO.Directory.GetFiles(sFolder)
                        If UCase(Path.GetExtension(sFile)) = ".XML" Then
                            DigitalSignatureGetList.Add(Path.GetFileNameWithoutExtension(sFile))
                        End If
                    Next
                End If
            Catch ex As Exception
                errMsg = "DigitalSignature_GetList: " & ex.Message
            End Try
        End Function

        Public Shared Function DigitalSignatureSignatureGet(signatureName) As ThCaptikaSignInstructions
            Try
                ' The path is built the same way DigitalSignatureGetList finds files, so its names
                ' can be passed here directly, and a missing file returns Nothing.
                Dim signArchive As String = ckConfig.RootPathGet() & "DigitalSignatures\" & signatureName & ".xml"

                If Not IO.File.Exists(signArchive) Then
                    Return Nothing
                End If

                If IO.File.Exists(signArchive) Then
                    Using Reader As StreamReader = New StreamReader(signArchive)
                        Return New ThCaptikaSignInstructions
                    End Using
                End If
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Builds a ThField per ListView row, naming each column by the Tag text after the first
        ''' "_". Rows sharing a FieldName update a single ThField, with the later row winning. A
        ''' failing row is recorded in errMsg while the others continue, and any recorded error
        ''' makes the result False.
        ''' </summary>
        Public Shared Function DralanexGetFieldsListFromListview(ByVal oListview As ListView, ByRef oThFields As List(Of ThField), Optional ByRef errMsg As String = "") As Boolean
            Dim FieldName As String
            Dim FieldDesc As String
            Dim FieldScope As String
            Dim FieldType As String
            Dim FieldMask As String
            Dim FieldMinSize As String
            Dim FieldMaxSize As String
            Dim FieldValueList As String
            Dim FieldDefault As String
            Dim FieldConfig As String
            Dim FieldBarcodeZone As String 'Delimited by commas "Left, Right, Top, Bottom, Bins:65"
            Dim FieldAccess As String
            Dim FieldAction As String

            Try
                ' The caller's list is replaced with a new one, so its earlier contents are not
                ' merged.
                oThFields = New List(Of ThField)
                errMsg = ""

                For Each oLvItem As ListViewItem In oListview.Items()
                    Try

                        Dim this_field As ThField = Nothing
                        Dim bFound As Boolean = False
                        Dim this_fieldBarcodeList As New List(Of String)

                        For Each oLvCol As ColumnHeader In oListview.Columns
                            FieldName = oLvItem.SubItems(0).Text

                            ' For example, Tag "lv_FieldMask" gives "FieldMask". A tag without "_"
                            ' makes InStr return 0, so the whole tag is used. Columns with unknown
                            ' keys are ignored.
                            Select Case Mid(CStr(oLvCol.Tag), InStr(CStr(oLvCol.Tag), "_") + 1, 100)
                                Case "FieldName"
                                    FieldName = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldDesc"
                                    FieldDesc = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldScope"
                                    FieldScope = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldType"
                                    FieldType = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldMask"
                                    FieldMask = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldMinSize"
                                    FieldMinSize = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldMaxSize"
                                    FieldMaxSize = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldValueList"
                                    FieldValueList = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldDefault"
                                    FieldDefault = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldConfig"
                                    FieldConfig = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldBarcode"
                                    ' Barcode names are split on commas with empty items dropped,
                                    ' so "EAN13,,QR" gives "EAN13" and "QR".
                                    For Each Item In Split(oLvItem.SubItems(oLvCol.Index).Text, ",")
                                        If Item <> "" Then this_fieldBarcodeList.Add(Item)
                                    Next

                                Case "FieldBarcodeZone"
                                    FieldBarcodeZone = oLvItem.SubItems(oLvCol.Index).Text

                                Case "FieldAction"
                                    ' Spanish and English labels map to action codes, and an empty
                                    ' value gives CUT-CLEARFIELDS. Any other value is logged and
                                    ' also treated as CUT-CLEARFIELDS.
                                    Select Case oLvItem.SubItems(oLvCol.Index).Text
                                        Case "Ninguna", "None"
                                            FieldAction = "DONT-CUT"
                                        Case "Al detectar valor: Cortar y blanquear demás campos", "If value detected: Cut and clear other fields", ""
                                            FieldAction = "CUT-CLEARFIELDS"
                                        Case "Al detectar valor:  Cortar y conservar demás campos", "If value detected: Cut and keep other fields"
                                            FieldAction = "CUT-KEEPFIELDS"
                                        Case "Si cambia valor: Cortar y blanquear demás campos", "If value change: Cut on release batch"
                                            FieldAction = "CUT-IFCHANGED-CLEARFIELDS"
                                        Case "Si cambia valor: Cortar y conservar demás campos", "If value change: Cut and keep other fields"
                                            FieldAction = "CUT-IFCHANGED-KEEPFIELDS"
                                        Case Else
                                            DralanexTrackLog("CAPTIKA", "ThGdip.GetFieldsListFromListview", ThEnumTlLevl.tlError, ThEnumTlTarget.tlLogFile, "Invalid FieldAccess value: " & oLvItem.SubItems(oLvCol.Index).Text)
                                            FieldAction = "CUT-CLEARFIELDS"
                                    End Select

                                Case "FieldAccess"
                                    FieldAccess = oLvItem.SubItems(oLvCol.Index).Text
                                    ' Spanish and English labels are normalised, and an empty
                                    ' value gives Mandatory. Any other value is logged and treated
                                    ' as Write.
                                    Select Case oLvItem.SubItems(oLvCol.Index).Text
                                        Case "Escritura", "Write"
                                            FieldAccess = "Write"
                                        Case "Lectura", "Read"
                                            FieldAccess = "Read"
                                        Case "Sin Acceso", "No Access"
                                            FieldAccess = "No Access"
                                        Case "Obligatorio", "Mandatory", ""
                                            FieldAccess = "Mandatory"
                                        Case Else
                                            DralanexTrackLog("CAPTIKA", "ThGDip.GetFieldsListFromListView", ThEnumTlLevl.tlError, ThEnumTlTarget.tlLogFile, "Invalid FieldAccess value: " & oLvItem.SubItems(oLvCol.Index).Text)
                                            FieldAccess = "Write"
                                    End Select
                            End Select
                        Next 'Columns

                        ' The FieldName search ignores case, so "Total" and "TOTAL" update the
                        ' same ThField.
                        For i As Integer = 0 To oThFields.Count - 1
                            If oThFields(i).FieldName = FieldName Then
                                this_field = oThFields(i)
                                bFound = True
                                Exit For
                            End If
                        Next

                        If Not bFound Then
                            this_field = New ThField
                            oThFields.Add(this_field)
                        End If

                        this_field.FieldName = FieldName
                        this_field.FieldDesc = FieldDesc
                        this_field.FieldScope = FieldScope
                        this_field.FieldType = FieldType
                        this_field.FieldMask = FieldMask
                        this_field.FieldMinSize = FieldMinSize
                        this_field.FieldMaxSize = FieldMaxSize
                        this_field.FieldValueList = FieldValueList
                        this_field.FieldDesc = FieldDesc
                        this_field.FieldAccess = FieldAccess
                        this_field.FieldDefault = FieldDefault
                        ' On a duplicate name the barcode list is replaced, not appended to.
                        this_field.FieldBarcodes = this_fieldBarcodeList
                        this_field.FieldBarcodeZone = FieldBarcodeZone
                        this_field.FieldConfig = FieldConfig
                        this_field.FieldAction = FieldAction
                    Catch ex As Exception
                        ' Per-row errors are joined line by line, each prefixed with its field
                        ' name.
                        If errMsg <> "" Then errMsg = errMsg & vbNewLine
                        errMsg = errMsg & "FieldName: " & FieldName & " " & ex.Message
                    End Try
                Next

                If errMsg <> "" Then
                    errMsg = "Error on the following fields: " & vbNewLine & errMsg
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                ' Reached only for failures outside the per-row handler, such as enumerating the
                ' ListView.
                errMsg = "Captika_GetFieldsListFromListview.Field (" & FieldName & "): " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Replaces oFont with the font parsed from an invariant string such as "Arial, 12pt".
        ''' Parsing happens only when oFont is already set. On a parse failure the exception is
        ''' tracked and oFont keeps its old value.
        ''' </summary>
        Public Shared Sub FontGetFromString(ByRef oFont As Font, fontString As String)
            Dim fc As New FontConverter()
            Try
                If oFont IsNot Nothing Then
                    oFont = CType(fc.ConvertFromInvariantString(fontString), Font)
                End If
            Catch ex As Exception
                ckConfig.TrackEx(ex)
            End Try
        End Sub
    End Class
End Namespace
