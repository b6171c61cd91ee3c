' Creates the working-root folder tree, loads and caches the general configuration, sends log
' records to a remote HTTP endpoint, and packs and lists configuration zip files.
' DralanexConfigGet stores what it reads in ckConfig.oDralanexConfig, and later calls return that
' cached object unless bForce is set. Its Finally block then applies license-based overrides on
' every call, including cached ones. The shared constructor installs CaptikaTrackLogElvenix as
' ckConfig's log sink, and that method can only send once oUserCredential and its address book are
' assigned. Option Compare Text makes every string =, <> and Select Case in the file
' case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports MelnoRo.Localizations.ckLocalizations
Imports Functions
Imports Functions.ckConfig

Namespace ThImgOps
    Partial Public Class ThGdip

        ''' <summary>
        ''' Native entry points return status codes (0 means success for the GDI+ calls).
        ''' ExactSpelling stops the runtime from searching for A/W-suffixed names, so each name must
        ''' match its export exactly.
        ''' </summary>
        <DllImport("gdiplus.dll", EntryPoint:="GdipCreateBitmapFromGdiDib", ExactSpelling:=True)>
        Friend Shared Function GdipCreateBitmapFromGdiDib(ByVal bitmapInfo As IntPtr, ByVal bitmapData As IntPtr, ByRef bitmap As IntPtr) As Integer
        End Function
        <DllImport("gdiplus.dll", EntryPoint:="GdipDisposeImage", ExactSpelling:=True)>
        Friend Shared Function GdipDisposeImage(ByVal image As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' CharSet.Unicode marshals fileName as a wide string, which is the form the GDI+ save call
        ''' expects. The encoder GUID is passed by reference but marked In, so nothing is copied
        ''' back.
        ''' </summary>
        <DllImport("gdiplus.dll", EntryPoint:="GdipSaveImageToFile", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
        Friend Shared Function GdipSaveImageToFile(ByVal image As IntPtr, ByVal fileName As String, <[In]()> ByRef encoderClsid As Guid, ByVal encoderParams As IntPtr) As Integer
        End Function
        <DllImport("kernel32.dll", EntryPoint:="GlobalLock", ExactSpelling:=True)>
        Friend Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
        End Function
        <DllImport("kernel32.dll", EntryPoint:="GlobalFree", ExactSpelling:=True)>
        Friend Shared Function GlobalFree(ByVal hMem As IntPtr) As IntPtr
        End Function
        ''' <summary>
        ''' SizeParamIndex:=3 ties the marshalled length of pBuffer to cbSize, the fourth parameter
        ''' counting from zero. The detected type comes back through ppwzMimeOut.
        ''' </summary>
        <DllImport("urlmon.dll", EntryPoint:="FindMimeFromData", CharSet:=CharSet.Auto)>
        Private Shared Function FindMimeFromData(ByVal pBC As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl As String, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.I1, SizeParamIndex:=3)> ByVal pBuffer As Byte(), ByVal cbSize As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzMimeProposed As String, ByVal dwMimeFlags As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByRef ppwzMimeOut As String, ByVal dwReserved As Integer) As Integer
        End Function

        Private Const BUFFER_SIZE As Long = 4096
        ''' <summary>
        ''' Shared by the remote log method and the Finally block of DralanexConfigGet. While it is
        ''' Nothing, remote logging fails with a message, and the license type is taken from
        ''' ThCrypto.IaiaCheck instead.
        ''' </summary>
        Public Shared oUserCredential As ThUserCredentials
        Public Shared dGeneralLog2ElvenixLastErr As Date
        Public Shared bGeneralAutoUpgrade As Boolean = True
        ''' <summary>
        ''' Runs once, on first use of ThGdip. Until then ckConfig has no Elvenix log sink or user
        ''' name provider from this class. Errors are swallowed so that type initialization never
        ''' fails.
        ''' </summary>
        Shared Sub New()
            Try
                'Inicializo unos valores para esta clase
                ckConfig.ThubanLogSink = AddressOf CaptikaTrackLogElvenix
                ' AddressOf evaluates UserIdentity.Current at this point, so the delegate stays
                ' bound to that instance. If evaluating it throws, the log sink set on the
                ' previous line remains in place and the user-name provider stays unset.
                ckConfig.UserNameProvider = AddressOf UserIdentity.Current.GetUserName
            Catch ex As Exception
            End Try
        End Sub
#Region "Manejo de Arbol"
        ''' <summary>
        ''' Subfolder names are appended straight to rootPath, so it must end with a separator. For
        ''' example, "C:\Root\" gives "C:\Root\Batches", but "C:\Root" would give "C:\RootBatches".
        ''' Folders that already exist are left alone. On an exception, any folders created before
        ''' the failure remain, errMsg gets the message, and the error is logged.
        ''' </summary>
        Public Shared Function DralanexRootCreateSubdirs(ByVal rootPath As String, ByRef errMsg As String) As Boolean
            Try
                ' An empty root returns False without touching errMsg and without logging.
                If rootPath = "" Then Return False
                'En el root siempre creo los subdirectorios de la plataforma
                If Not System.IO.Directory.Exists(rootPath & "Batches") Then System.IO.Directory.CreateDirectory(rootPath & "Batches")
                If Not System.IO.Directory.Exists(rootPath & "Temp") Then System.IO.Directory.CreateDirectory(rootPath & "Temp")
                If Not System.IO.Directory.Exists(rootPath & "ImageTemplates") Then System.IO.Directory.CreateDirectory(rootPath & "ImageTemplates")
                If Not System.IO.Directory.Exists(rootPath & "Workbenches") Then System.IO.Directory.CreateDirectory(rootPath & "Workbenches")
                If Not System.IO.Directory.Exists(rootPath & "Config") Then System.IO.Directory.CreateDirectory(rootPath & "Config")
                If Not System.IO.Directory.Exists(rootPath & "Customize") Then System.IO.Directory.CreateDirectory(rootPath & "Customize")
                If Not System.IO.Directory.Exists(rootPath & "AppUpdate") Then System.IO.Directory.CreateDirectory(rootPath & "AppUpdate")
                If Not System.IO.Directory.Exists(rootPath & "KodakProfiles") Then System.IO.Directory.CreateDirectory(rootPath & "KodakProfiles")
                If Not System.IO.Directory.Exists(rootPath & "DigitalSignatures") Then System.IO.Directory.CreateDirectory(rootPath & "DigitalSignatures")
                If Not System.IO.Directory.Exists(rootPath & "Logs") Then System.IO.Directory.CreateDirectory(rootPath & "Logs")
                If Not System.IO.Directory.Exists(rootPath & "Error") Then System.IO.Directory.CreateDirectory(rootPath & "Error")
                If Not System.IO.Directory.Exists(rootPath & "JobsAPIQueue") Then System.IO.Directory.CreateDirectory(rootPath & "JobsAPIQueue")
                If Not System.IO.Directory.Exists(rootPath & "JobsAPIError") Then System.IO.Directory.CreateDirectory(rootPath & "JobsAPIError")
                If Not System.IO.Directory.Exists(rootPath & "JobsAPIDone") Then System.IO.Directory.CreateDirectory(rootPath & "JobsAPIDone")
                If Not System.IO.Directory.Exists(rootPath & "JobsTemp") Then System.IO.Directory.CreateDirectory(rootPath & "JobsTemp")
                If Not System.IO.Directory.Exists(rootPath & "Demos") Then System.IO.Directory.CreateDirectory(rootPath & "Demos")
                If Not System.IO.Directory.Exists(rootPath & "Models") Then System.IO.Directory.CreateDirectory(rootPath & "Models")
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("CAPTIKA", "ThGDip.RootCreateSubdirs", 1, 1, errMsg)
                Return False
            End Try
        End Function
#End Region


#Region "Manejo de credenciales para Elvenix"
        ''' <summary>
        ''' Thin pass-through to ckConfig's logger, so code in this class can log without qualifying
        ''' ckConfig.
        ''' </summary>
        Public Shared Function DralanexTrackLog(ByVal captikaApp As String, ByVal sModule As String, ByVal sLogLvl As Integer, ByVal sLogState As Integer, ByVal sLogDescription As String) As Boolean
            Return ckConfig.DralanexTrackLog(captikaApp, sModule, sLogLvl, sLogState, sLogDescription)
        End Function

        ''' <summary>
        ''' Builds one pipe-separated KEY=VALUE record and posts it to the "CAPTIKA_ERRORS" item
        ''' through ThubanHttpWebItemCreate. Fields are cut with Mid: module to 150 characters,
        ''' description to 500, host to 100, license to 150, and version and app name to 25. For
        ''' example, module "X", level 1, state 1 and description "boom" start the record as
        ''' "C_ERRORMODULE=X|N_ERRORLVL=1|N_ERRORSTT=1|C_ERRORDESC=boom". The timestamp, PC name,
        ''' customer, version and app fields follow.
        ''' </summary>
        Public Shared Function CaptikaTrackLogElvenix(ByVal elvenixServer As String, ByVal captikaApp As String, ByVal sModule As String, ByVal sLogLvl As Integer, ByVal sLogState As Integer, ByVal sLogDescription As String, ByRef errMsg As String) As Boolean
            Try
                ' Copying the shared field to a local means the null checks and the later reads
                ' all see the same object, even if the field is reassigned meanwhile.
                Dim oUsr As ThUserCredentials = oUserCredential
                If oUsr Is Nothing Then
                    errMsg = "Sin credenciales de usuario"
                    Return False
                End If
                If oUsr.oAddressBook Is Nothing Then
                    errMsg = "Sin libreta de direcciones"
                    Return False
                End If
                Dim licName As String = Mid(oUsr.GetAppLic2(), 1, 150)
                Dim msgBuffer As String = "C_ERRORMODULE=" & Mid(sModule, 1, 150) & "|N_ERRORLVL=" & sLogLvl & "|N_ERRORSTT=" & sLogState & "|C_ERRORDESC=" & Mid(sLogDescription, 1, 500)
                msgBuffer = msgBuffer & "|F_ERROR=" & System.DateTime.Now.ToString("yyyyMMdd HH:mm:ss")
                msgBuffer = msgBuffer & "|D_PCNAME=" & Mid(System.Net.Dns.GetHostName(), 1, 100)
                msgBuffer = msgBuffer & "|D_CUSTOMER=" & licName
                msgBuffer = msgBuffer & "|C_ERRORVERSION=" & UCase(Mid(ckConfig.DralanexGetVersion(), 1, 25))
                msgBuffer = msgBuffer & "|C_ERRORAPP=" & UCase(Mid(captikaApp, 1, 25))
                ' This default applies only to the non-"Cloud" branch; the Cloud branch replaces
                ' it with the decoded proxy setting.
                Dim Proxy As String = "AUTO-DEFAULTCREDENTIALS-BUFFER"
                Dim PrevUrl As String
                Dim EndPoint As String
                Dim Usr As String
                Dim Pass As String
                ' Under Option Compare Text, "cloud" or "CLOUD" also selects the legacy
                ' address-book settings.
                If elvenixServer = "Cloud" Then
                    Proxy = oUsr.oAddressBook.DecodeConfig(oUsr.oAddressBook.oElvenixLegacy.ElvenixProxy)
                    PrevUrl = oUsr.oAddressBook.DecodeConfig(oUsr.oAddressBook.oElvenixLegacy.ElvenixPreviousURL)
                    EndPoint = oUsr.oAddressBook.DecodeConfig(oUsr.oAddressBook.oElvenixLegacy.ElvenixEndPoint)
                    Usr = oUsr.oAddressBook.DecodeConfig(oUsr.oAddressBook.oElvenixLegacy.ElvenixUserName)
                    Pass = oUsr.oAddressBook.DecodeConfig(oUsr.oAddressBook.oElvenixLegacy.ElvenixUserPass)
                Else
                    PrevUrl = oUsr.oAddressBook.DecodeConfig(oUsr.ElvenixHttpPreviousURL)
                    EndPoint = oUsr.oAddressBook.DecodeConfig(oUsr.ElvenixHttpEndPoint)
                    ' In this branch the user name is used as stored, while the URL, endpoint and
                    ' password each go through DecodeConfig.
                    Usr = oUsr.ElvenixHttpUser
                    Pass = oUsr.oAddressBook.DecodeConfig(oUsr.ElvenixHTTPPassword)
                End If
                ' Any failure text from the HTTP call reaches the caller through the shared errMsg
                ' argument.
                If Not ThubanHttpWebItemCreate(Proxy, PrevUrl, EndPoint, Usr, Pass, "CAPTIKA_ERRORS", "", msgBuffer, "", "", 1, errMsg) Then
                    Return False
                End If
                Return True
            Catch ex As Exception
                ' The exception type name is prefixed so that messages that would otherwise look
                ' alike, such as null references and network errors, can be told apart.
                errMsg = ex.GetType.Name & " " & ex.Message
                Return False
            End Try
        End Function

#End Region

#Region "Modos de selección de archivos y directorios"
        ''' <summary>
        ''' Returns False whatever the keyboard state.
        ''' </summary>
        Public Shared Function CaptikaChkCtrl() As Boolean
            Return False
        End Function
        Public Shared Function CaptikaChkShft() As Boolean
            Return False
        End Function
        Public Shared Function DralanexChkDown() As Boolean
            Try
                ' Compares for equality, so only Ctrl pressed alone returns True; Ctrl+Shift or
                ' Ctrl+Alt return False.
                If Control.ModifierKeys = Keys.Control Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

#Region "Config"
        ''' <summary>
        ''' Lee la configuración actual de Captika
        ''' </summary>
        ''' <param name="oThCaptikaConfig">Objeto con la data de la configuración general</param>
        ''' <param name="configFilePath">Camino al archivo XML</param>
        ''' <param name="errMsg">Mensaje </param>
        Public Shared Function DralanexConfigGet(ByRef oThCaptikaConfig As ThDralanexConfig, Optional ByRef configFilePath As String = "", Optional ByRef errMsg As String = "", Optional ByVal bForce As Boolean = False) As Boolean
            Try
                ' The cached object is returned by reference, so changes the caller makes to it
                ' also change the cache. bForce=True skips the cache and rereads the file.
                If ckConfig.oDralanexConfig IsNot Nothing AndAlso Not bForce Then
                    'Esta es una modificación que hice para reducir la cantidad de lecturas al disco duro
                    'sobre todo en ambientes de red.
                    'No evaluo la fecha del archivo siempre que exista la config
                    'en memoria
                    oThCaptikaConfig = ckConfig.oDralanexConfig
                    Return True
                End If
                ' configFilePath is ByRef, so the caller gets back the default path resolved here.
                If configFilePath = "" Then configFilePath = ckConfig.DralanexPathConfigGet() & "\Dralanex.cfg"
                ' A missing file is not an error: a new ThDralanexConfig with default values is
                ' used.
                If oThCaptikaConfig Is Nothing Then oThCaptikaConfig = New ThDralanexConfig
                ' The XML is loaded into the object passed in, or into the new default instance.
                ' On a parse failure the method returns early and the cache is not replaced.
                If System.IO.File.Exists(configFilePath) Then
                    If Not ImgOpsCreateObjectFromXml(configFilePath, oThCaptikaConfig, errMsg) Then
                        errMsg = "Captika_ConfigGet: " & ImgOpsErrReadingConfigFile & configFilePath & vbNewLine & "Error: " & errMsg
                        Return False
                    End If
                End If
                oThCaptikaConfig.ConfigFilePath = configFilePath
                'Aquí pudiera traerme un AppModule que sea lógico o fisico
                'y un nombre como WS_INTEROP_NODB, WS_WEBREP_NODB, etc, estos
                'nombres los defino en el archivo cfg y acá me voy a las 
                'tablas Sec_DatabaseServer y Sec_Database, las cuales ya existen pero no las
                'aprovecho al 100%, para saber que bD y que Servidor usar.
                'En este objeto lo que voy a hacer es cargar el Servidor y la BD
                'en los nombres default lógicos de la

                'Una validación temprana
                If oThCaptikaConfig.GeneralWorkingPath = "" Then
                    'Validación inicial
                    oThCaptikaConfig.GeneralWorkingPath = "C:\CaptikaBatches\"
                    'Actualizo esta propiedad y en el momento de hacer el save
                    'se actualizará el RootPathSet de la clase config
                    'que es la que realmente importa
                    oThCaptikaConfig.SaveConfig()
                ElseIf oThCaptikaConfig.GeneralWorkingPath <> ckConfig.RootPathGet() Then
                    ' Keeps ckConfig's root in step with the configured working path when they
                    ' differ. The comparison ignores case.
                    ckConfig.RootPathSet(oThCaptikaConfig.GeneralWorkingPath, errMsg)
                End If
                'Busco el directorio apropiado para el OCR
                If oThCaptikaConfig.OCREngine = "" OrElse Not System.IO.Directory.Exists(oThCaptikaConfig.OCREngine) Then oThCaptikaConfig.OCREngine = ThOCRLib.TesseractGetNewstEngine()
                'Busco el lenguaje de OCR soportado
                If oThCaptikaConfig.OCRLibrary = "" OrElse Not System.IO.File.Exists(oThCaptikaConfig.OCREngine & "tessdata\" & oThCaptikaConfig.OCRLibrary & ".traineddata") Then
                    ' Preference order is "eng", then "spa", then a scan of tessdata. In the scan
                    ' every match overwrites the last, so the final .traineddata file in GetFiles
                    ' order wins. The name is the three characters before the extension:
                    ' "...\tessdata\deu.traineddata" gives Right(15) "deu.traineddata", then
                    ' Left(3) "deu". If no language file is found, OCRLibrary keeps its previous
                    ' value.
                    If System.IO.File.Exists(oThCaptikaConfig.OCREngine & "tessdata\" & "eng.traineddata") Then oThCaptikaConfig.OCRLibrary = "eng" : GoTo ocrSrv
                    If System.IO.File.Exists(oThCaptikaConfig.OCREngine & "tessdata\" & "spa.traineddata") Then oThCaptikaConfig.OCRLibrary = "spa" : GoTo ocrSrv
                    If System.IO.Directory.Exists(oThCaptikaConfig.OCREngine & "tessdata\") Then
                        For Each archi As String In System.IO.Directory.GetFiles(oThCaptikaConfig.OCREngine & "tessdata\")
                            If Microsoft.VisualBasic.Right(archi, 12) = ".traineddata" Then
                                oThCaptikaConfig.OCRLibrary = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(archi, 15), 3)
                            End If
                        Next archi
                    End If
                End If
' Reached through GoTo once "eng" or "spa" is chosen, skipping the directory scan.
ocrSrv:

                ' Only values that IsProtected flags are decrypted, so plain values pass through
                ' unchanged. The object cached below then holds the decrypted values.
                If Functions.Security.Secrets.IsProtected(oThCaptikaConfig.ConfigurationEngineElvenixPass) Then oThCaptikaConfig.ConfigurationEngineElvenixPass = Functions.Security.Secrets.Decrypt(oThCaptikaConfig.ConfigurationEngineElvenixPass, Functions.Security.SecretOrigin.SecFileCbc, "CaptikaConfig.ConfigurationEngineElvenixPass")
                If Functions.Security.Secrets.IsProtected(oThCaptikaConfig.ConfigurationEngineSharepointLoginUser) Then oThCaptikaConfig.ConfigurationEngineSharepointLoginUser = Functions.Security.Secrets.Decrypt(oThCaptikaConfig.ConfigurationEngineSharepointLoginUser, Functions.Security.SecretOrigin.SecFileCbc, "CaptikaConfig.ConfigurationEngineSharepointLoginUser")
                If Functions.Security.Secrets.IsProtected(oThCaptikaConfig.ConfigurationEngineSharepointLoginPassword) Then oThCaptikaConfig.ConfigurationEngineSharepointLoginPassword = Functions.Security.Secrets.Decrypt(oThCaptikaConfig.ConfigurationEngineSharepointLoginPassword, Functions.Security.SecretOrigin.SecFileCbc, "CaptikaConfig.ConfigurationEngineSharepointLoginPassword")

                'Siempre que leo la config la coloco estática para no releerla 
                oDralanexConfig = oThCaptikaConfig
                ' Return sets the function's result before Finally runs, which lets the Finally
                ' block branch on it.
                Return True
            Catch ex As Exception
                errMsg = "Captika_ConfigGet: " & ImgOpsErrReadingConfigFile & ex.Message
                ' The same exception also goes to the Finally block's log call, because errMsg has
                ' already been filled.
                TrackEx(ex, 1, "")
                Return False
            Finally

                ' Inside the function, the bare name DralanexConfigGet reads its pending return
                ' value. On success, including the early cached return, the license overrides
                ' below are applied to ckConfig.oDralanexConfig again on every call.
                If Not DralanexConfigGet Then
                    DralanexTrackLog("Captika", "CaptikaCoreConfigGet", 1, 1, errMsg)
                Else
                    'Esta configuración va a terminar siendo pisada por las credenciales del usuario si es que existe 
                    Dim aplic As String = ""
                    ' When no credentials are loaded, ThCrypto.IaiaCheck fills aplic by reference.
                    ' If the check fails, aplic stays "" and falls through to the Else branch
                    ' below.
                    If oUserCredential Is Nothing OrElse oUserCredential.GetAplicType = "" Then
                        'No tengo bacante de cargar las credenciales
                        Dim u As String = ""
                        Dim p As String = ""
                        If Not ThCrypto.IaiaCheck(u, aplic, p, Nothing) Then DralanexTrackLog("Captika", "CaptikaCoreConfigLGet", 1, 1, errMsg)
                    Else
                        aplic = oUserCredential.GetAppLic2
                    End If
                    ' The comparison ignores case. Free editions get no authentication, cloud
                    ' reports on, "3-Cloud" logging, and no configuration engine. The log entry is
                    ' written only when the engine actually changes.
                    If aplic = "COMMUNITY" OrElse aplic = "FREE" Then
                        oDralanexConfig.AuthenticationMode = AuthenticationMode.None
                        oDralanexConfig.CloudReportsActivate = True
                        oDralanexConfig.GeneralLog2Elvenix = "3-Cloud"
                        If oDralanexConfig.ConfigurationEngine <> ConfigurationEngine.NoEngine Then
                            oDralanexConfig.ConfigurationEngine = ConfigurationEngine.NoEngine
                            DralanexTrackLog("Captika", "CaptikaCoreConfigLGet", 1, 1, "Configuration Engine set to NoEngine for Free editions")
                        End If
                    ElseIf aplic = "ONLINE" Then
                        oDralanexConfig.CloudReportsActivate = True
                        oDralanexConfig.GeneralLog2Elvenix = "3-Cloud"
                    Else 'PAGADORA / Enterprice / Custom
                        ' Any other license value, including an empty one, turns cloud reports off
                        ' and leaves the other settings as read.
                        oDralanexConfig.CloudReportsActivate = False
                    End If
                End If
                ' Runs even on failure, guarded against a missing cache. ElvenixCloud
                ' authentication is never left in effect; it always becomes Internal.
                If oDralanexConfig IsNot Nothing AndAlso oDralanexConfig.AuthenticationMode = AuthenticationMode.ElvenixCloud Then oDralanexConfig.AuthenticationMode = AuthenticationMode.Internal
            End Try
        End Function
#End Region
        ''' <summary>
        ''' zipDestinationPath is joined to zipFileName with no separator, so it needs a trailing
        ''' one. Any existing zip is deleted first, so the archive holds only this call's entries.
        ''' Each list item is sorted by the name of its parent folder, and that name sets both what
        ''' is read and the folder it is stored under in the zip.
        ''' </summary>
        Public Shared Function DralanexCompressFiles(ByVal zipDestinationPath As String, ByVal zipFileName As String, ByVal sFileToCompress As List(Of String), ByRef errMsg As String) As Boolean
            Try
                Dim zipPath As String = zipDestinationPath & zipFileName
                If Not System.IO.Directory.Exists(zipDestinationPath) Then System.IO.Directory.CreateDirectory(zipDestinationPath)
                If System.IO.File.Exists(zipPath) Then System.IO.File.Delete(zipPath)
                For Each file As String In sFileToCompress
                    Dim hermano As String = New System.IO.FileInfo(System.IO.Path.GetDirectoryName(file)).Name
                    Select Case hermano
                        Case "ImageTemplates"
                            ' Here the list item is a template folder, not a file. For example,
                            ' "C:\Root\ImageTemplates\Invoice" adds only its .XML files (compared
                            ' ignoring case) under "ImageTemplates\Invoice".
                            For Each template As String In System.IO.Directory.GetFiles(file)
                                If UCase(System.IO.Path.GetExtension(template)) = ".XML" Then
                                    Dim hermanoChild As String = hermano & "\" & New System.IO.FileInfo(System.IO.Path.GetDirectoryName(template)).Name
                                    PackagingAddFileToZip(zipPath, template, hermanoChild)
                                End If
                            Next
                        Case "Demos"
                            ' A demo folder is added in full, with every file, under
                            ' "Demos\<folder name>".
                            For Each demo As String In System.IO.Directory.GetFiles(file)
                                Dim hermanoChild As String = hermano & "\" & New System.IO.FileInfo(System.IO.Path.GetDirectoryName(demo)).Name
                                PackagingAddFileToZip(zipPath, demo, hermanoChild)
                            Next
                        Case "Azure", "OpenAI", "Amazon", "CaptikaAPI", "Database", "Sharepoint", "Elvenix" 'Para evitar que se devuelva archivos secretos
                            Try
                                ' A file from these folders is added only when its grandparent
                                ' folder is named "SecFiles". It is stored under
                                ' "SecFiles\<parent>". An error on one such file is swallowed, and
                                ' the loop goes on.
                                If "SecFiles" = New System.IO.FileInfo(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(file))).Name Then
                                    Dim hermanoChild As String = "SecFiles\" & hermano
                                    PackagingAddFileToZip(zipPath, file, hermanoChild)
                                End If
                            Catch ex As Exception
                                'Eh chico como me dejan estos archivos
                            End Try
                        Case Else
                            ' GetDirectoryName gives a path with no trailing separator, so files
                            ' count as executable-folder files only when DralanexPathExeGet
                            ' returns the folder in that same form. Those files go under
                            ' "AppUpdate"; all other files go under their parent folder's name.
                            If System.IO.Path.GetDirectoryName(file) = DralanexPathExeGet() Then
                                PackagingAddFileToZip(zipPath, file, "AppUpdate")
                            Else
                                PackagingAddFileToZip(zipPath, file, hermano)
                            End If
                    End Select
                Next
                Return True
            Catch ex As Exception
                errMsg = "Captika_CompressFile: " & ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Lee un zip con la configuración enviada por Mercurio y devuelve el listado de archivos contenidos en ese Zip
        ''' </summary>
        ''' <param name="configHash">Id de la sincronización a leer</param>
        ''' <param name="listOfFiles">Listado de archivos contenidos en el zip</param>
        ''' <param name="errMsg">Mensaje de bajón</param>
        Public Shared Function DralanexConfigSyncronizeGetContentList(ByVal configHash As String, ByRef listOfFiles As List(Of String), ByRef errMsg As String) As Boolean
            Try
                Dim rootPath As String = ckConfig.RootPathGet()
                ' rootPath must end with a separator for this path to be well formed.
                Dim zipConfig As String = rootPath & "Config\" & configHash & ".zip"
                ' A missing zip returns False with errMsg and listOfFiles unchanged.
                If Not System.IO.File.Exists(zipConfig) Then Return False
                listOfFiles = New List(Of String)
                Using neoPack = System.IO.Packaging.Package.Open(zipConfig, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                    For Each fileInPack As System.IO.Packaging.ZipPackagePart In neoPack.GetParts()
                        ' A part URI such as "/Config/a%20b.xml" becomes "\Config\a%20b.xml".
                        ' Mid(...,2) drops the leading separator, and unescaping gives "Config\a
                        ' b.xml", which is then prefixed with the root.
                        Dim actFilePath As String = rootPath & System.Uri.UnescapeDataString(Mid(fileInPack.Uri.OriginalString.Replace("/", System.IO.Path.DirectorySeparatorChar), 2))
                        ' Entries that resolve outside the root, for example through "..", are
                        ' left out silently; nothing is extracted here.
                        If Not PathIsInsideRoot(rootPath, actFilePath) Then Continue For
                        listOfFiles.Add(actFilePath)
                    Next fileInPack
                End Using
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' GetFullPath resolves ".." and "." before the check, and an empty root means the current
        ''' directory. The added separator stops "C:\Root" from matching "C:\RootOther\x". For
        ''' example, root "C:\Root\" and "C:\Root\..\Win\x" resolve to "C:\Win\x", which returns
        ''' False.
        ''' </summary>
        Private Shared Function PathIsInsideRoot(ByVal rootPath As String, ByVal candidatePath As String) As Boolean
            Dim basePath As String = System.IO.Path.GetFullPath(If(rootPath = "", ".", rootPath))
            If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then basePath &= System.IO.Path.DirectorySeparatorChar
            Dim fullPath As String = System.IO.Path.GetFullPath(candidatePath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function DralanexConfigSyncronizeClearPrevious(ByVal oConfig As ThDralanexConfig, ByRef errMsg As String) As Boolean
            Dim rootPath As String
            Try
                rootPath = ckConfig.RootPathGet()
                ' Only .XML files directly inside Batches are deleted, since GetFiles does not
                ' recurse. If Batches is missing, the exception skips the later deletions and the
                ' method returns False.
                If oConfig.ConfigurationEngineDelPreviousBatches Then
                    'Ok, quiero borrar los baches previamente subidos al producir esta nueva configuración para ambientes multioperador
                    'Primero quemo todos los XMLs de los baches.  
                    For Each batchFilePath As String In System.IO.Directory.GetFiles(rootPath & "\Batches")
                        If UCase(System.IO.Path.GetExtension(batchFilePath)) = ".XML" Then System.IO.File.Delete(batchFilePath)
                    Next batchFilePath
                End If
                If oConfig.ConfigurationEngineDelPreviousTemplates Then
                    ' Deletes the whole tree when the flag is set. The doubled separator from a
                    ' root that already ends in "\" is accepted by the file APIs.
                    If System.IO.Directory.Exists(rootPath & "\ImageTemplates") Then System.IO.Directory.Delete(rootPath & "\ImageTemplates", True)
                End If
                If oConfig.ConfigurationEngineDelPreviousWorkbenches Then
                    If System.IO.Directory.Exists(rootPath & "\Workbenches") Then System.IO.Directory.Delete(rootPath & "\Workbenches", True)
                End If
                ' Recreates the folders just removed. The return value of this call does not
                ' change the result of this method; only errMsg may be updated.
                DralanexRootCreateSubdirs(rootPath, errMsg)
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("CAPTIKA", "ThGdip.ConfigSyncronizeClearPrevious", 1, 1, errMsg)
                Return False
            End Try
        End Function

    End Class
End Namespace
