Option Compare Text

Imports DraviVo.Devices
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports DraviVo.OutputAdapters
Imports DraviVo.Printing
Imports DraviVo.Printing.Utils
Imports DraviVo.Devices.Twain
Imports System.Security.AccessControl


Namespace ThImgOps



    Partial Public Class ThGdip





        ''' <summary>
        ''' Synchronizes the local configuration tree from one configured source (a master
        ''' file-system folder, a downloaded Elvenix archive, SharePoint or the cloud) and then
        ''' decides whether the installed executables must be replaced by the external updater.
        ''' DralanexConfigSyncronize drives that flow, using PathIsInsideFolder to keep downloaded
        ''' archives inside the Config folder and FileContentsEqual to compare each staged AppUpdate
        ''' file with its installed counterpart. A separate upgrade path is meant to run in order:
        ''' DralanexLatestVersionCheck queries the active version item,
        ''' DralanexLatestVersionDownloadUrl streams the installer into Config, and
        ''' DralanexLatestVersionApply launches it. FileIsLocked, FileCheckAvailability and
        ''' FileGetOwner are standalone checks on a single file. The synchronization and upgrade
        ''' methods return a Boolean and report failures through a ByRef errMsg and the tracking log
        ''' rather than throwing.
        ''' </summary>
        Public Shared Function DralanexConfigSyncronize(ByRef errMsg As String, Optional ByVal bUpdateApp As Boolean = True, Optional ByVal ownerForm As System.Windows.Forms.Form = Nothing) As Boolean

            ' Filled by DralanexConfigGet below; its ConfigurationEngine value picks which branch
            ' of the Select runs.
            Dim ckConfig As New ThDralanexConfig

            Dim sLocalConfigPath As String = Functions.ckConfig.RootPathGet
            ' Default archive path, overwritten per item in the Elvenix and cloud branches and
            ' passed by reference to the SharePoint branch.
            Dim sTempConfig As String = Functions.ckConfig.RootPathGet & "Config\ConfigDralanexDownload.zip"
            Try

                Dim sDirName As String = ""
                ' Without the engine settings nothing can be synchronized, so a failed read aborts
                ' before any local file is touched.
                If DralanexConfigGet(ckConfig, sDirName, errMsg, False) = False Then
                    errMsg = "ckConfigSyncronize: " & errMsg
                    Return False
                End If

                Select Case ckConfig.ConfigurationEngine

                    Case ConfigurationEngine.FileSystem
                        ' A missing master folder is only logged; execution still falls through to
                        ' the AppUpdate handling after the Select.
                        If Directory.Exists(ckConfig.ConfigurationEngineFSMasterPath) = True Then
                            ' The old local configuration is cleared before copying, so folders
                            ' removed on the master do not linger locally.
                            DralanexConfigSyncronizeClearPrevious(ckConfig, errMsg)

                            For Each sDir As String In System.IO.Directory.GetDirectories(ckConfig.ConfigurationEngineFSMasterPath)
                                Dim ldir As New System.IO.DirectoryInfo(sDir)
                                sDirName = ldir.Name
                                ' Only these six top-level folders are copied; any other folder
                                ' under the master path is ignored.
                                Select Case sDirName
                                    Case "Batches", "ImageTemplates", "Workbenches", "AppUpdate", "KodakProfiles", "Customize"
                                        Functions.ckConfig.DirectoryCopy(sDir, sLocalConfigPath & ldir.Name)
                                End Select
                            Next
                        Else
                            DralanexTrackLog("DRALANEX", "DralanexSyncronize", 3, 1, "Sincronize FS not found: " & ckConfig.ConfigurationEngineFSMasterPath)
                        End If

                    Case ConfigurationEngine.Elvenix
                        ' Keeps the text before the first "=" of the item filter, so "D_NAME=CFG1"
                        ' gives the field list "D_NAME". Without an "=" the length passed to Mid
                        ' is negative, Mid throws, and the outer Catch returns False.
                        Dim sFields As String = Mid(ckConfig.ConfigurationEngineElvenixItemFields, 1, InStr(ckConfig.ConfigurationEngineElvenixItemFields, "=") - 1)
                        Dim ods As DataSet = Nothing
                        If ElvenixHttpItemsQueryToDataSet(ckConfig.ConfigurationEngineElvenixProxyURL, ckConfig.ConfigurationEngineElvenixPreviousURL, ckConfig.ConfigurationEngineElvenixEndPoint, ckConfig.ConfigurationEngineElvenixUser, ckConfig.ConfigurationEngineElvenixPass, ckConfig.ConfigurationEngineElvenixItemClass, sFields, ckConfig.ConfigurationEngineElvenixItemFields, ods, True, 100, 3, errMsg) = False Then
                            errMsg = "DralanexConfigSyncronize.Err: " & errMsg
                            Return False
                        End If
                        ' Exactly one matching item is required; zero or several rows are reported
                        ' as a missing configuration, so the loop below runs once.
                        If ods Is Nothing OrElse ods.Tables.Count <> 1 OrElse ods.Tables(0).Rows.Count <> 1 Then
                            errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncThubanConfigNotFound & ckConfig.ConfigurationEngineElvenixItemFields
                            Return False
                        End If

                        For Each ors As Object In ods.Tables.Item(0).Rows
                            ' The first column of the row names the item; it becomes both the
                            ' download key and the archive file name.
                            Dim sPath As String = ors(0).ToString
                            If System.IO.Directory.Exists(Functions.ckConfig.RootPathGet & "Config") = False Then
                                System.IO.Directory.CreateDirectory(Functions.ckConfig.RootPathGet & "Config")
                            End If
                            sTempConfig = Functions.ckConfig.RootPathGet & "Config\" & sPath & ".zip"
                            ' Rejects item names that resolve outside Config, such as one
                            ' containing "..\", before anything is deleted or written at that
                            ' path.
                            If PathIsInsideFolder(sTempConfig, Functions.ckConfig.RootPathGet & "Config") = False Then
                                errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncDownloadError
                                Return False
                            End If
                            ' A cached archive is reused unless the general settings contain the
                            ' AlwaysDownload flag; the jump then also skips clearing and
                            ' unpacking, going straight to the AppUpdate handling.
                            If System.IO.File.Exists(sTempConfig) = True AndAlso Functions.ckConfig.ConfigGeneralSettingsExists("|ConfigurationEngineElvenixAlwaysDownload|") = False Then
                                GoTo Saltar
                            End If
                            ' The old archive is removed so the download writes a fresh file
                            ' instead of meeting a stale one.
                            If System.IO.File.Exists(sTempConfig) = True Then System.IO.File.Delete(sTempConfig)
                            If ThubanHttpWebItemGet(ckConfig.ConfigurationEngineElvenixProxyURL, ckConfig.ConfigurationEngineElvenixPreviousURL, ckConfig.ConfigurationEngineElvenixEndPoint, ckConfig.ConfigurationEngineElvenixUser, ckConfig.ConfigurationEngineElvenixPass, sPath, sTempConfig, 3, "") = False Then
                                errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncDownloadError
                                Return False
                            End If
                            ' Clearing happens only after a successful download, so a failed
                            ' download leaves the existing configuration in place.
                            DralanexConfigSyncronizeClearPrevious(ckConfig, errMsg)
                            ' The archive is unpacked into the root path, recreating the Config,
                            ' AppUpdate and related folders it contains.
                            If PackagingUncompress(sTempConfig, Functions.ckConfig.RootPathGet, errMsg) = False Then
                                errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncUncompressError
                                Return False
                            End If
                        Next


                    Case ConfigurationEngine.Sharepoint

                        ' The SharePoint helper sets errMsg itself, so its message is passed on
                        ' unchanged.
                        If DralanexConfigSincronizeSharepoint(ckConfig, sTempConfig, errMsg) = False Then
                            Return False
                        End If
                    Case ConfigurationEngine.DralanexCloud
                        ' Each named cloud configuration is fetched in turn; the first failure
                        ' stops the loop, is logged and leaves the later names unsynchronized.
                        For Each s As String In ckConfig.ConfigurationEngineDralanexCloudNames
                            ' Reset so each name gets its own archive path from the helper rather
                            ' than the previous one.
                            sTempConfig = ""
                            If DralanexConfigSyncronizeDralanexCloud("ThubanCloud", s, sTempConfig, False, errMsg) = False Then
                                errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncCloudFailed & s & vbCrLf & vbCrLf & "Err: " & errMsg
                                DralanexTrackLog("DRALANEX", "DralanexSyncronize", 3, 1, errMsg)
                                Return False
                            End If
                        Next


                End Select

' Target of the cached-archive jump; every branch that does not return reaches here.
Saltar:
                'Replace default previous config file
                If File.Exists(Functions.ckConfig.RootPathGet & "AppUpdate\Dralanex.cfg") = True Then
                    ' The configuration file is moved into the executable folder, overwriting the
                    ' current one, even when bUpdateApp is False.
                    My.Computer.FileSystem.MoveFile(Functions.ckConfig.RootPathGet & "AppUpdate\Dralanex.cfg", Functions.ckConfig.DralanexPathExeGet & "\Dralanex.cfg", True)
                End If
                ' With bUpdateApp False the method stops here, so neither the updater nor the
                ' executable comparison is touched.
                If bUpdateApp = False Then Return True
                If File.Exists(Functions.ckConfig.RootPathGet & "AppUpdate\ZalraTec.exe") = True Then
                    ' The updater itself is moved out before the scan below, so it is installed
                    ' directly rather than counted as a file needing an update.
                    My.Computer.FileSystem.MoveFile(Functions.ckConfig.RootPathGet & "AppUpdate\ZalraTec.exe", Functions.ckConfig.DralanexPathExeGet & "\ZalraTec.exe", True)
                End If

                'Try to run the dralanex update only if there are any dralanex executables files different from the local installed.

                Dim bOlderFile As Boolean = False
                Dim oFile As System.IO.FileInfo
                ' Dralanex.cfg and ZalraTec.exe have already been moved out of AppUpdate, so only
                ' the remaining staged files are compared.
                For Each s As String In Directory.GetFiles(Functions.ckConfig.RootPathGet & "AppUpdate\")
                    oFile = New System.IO.FileInfo(s)
                    Dim sLocalfile As String = Functions.ckConfig.DralanexPathExeGet & "\" & oFile.Name
                    Try

                        ' A staged file with no installed copy, or with different bytes, marks an
                        ' update as needed, and the scan stops at the first such file.
                        If System.IO.File.Exists(sLocalfile) = True AndAlso ThGdip.FileContentsEqual(oFile.FullName, sLocalfile) = True Then
                            Continue For
                        Else
                            bOlderFile = True
                            GoTo Continuar
                        End If
                    Catch ex As Exception
                        Functions.ckConfig.TrackEx(ex, 1, "")
                        bOlderFile = True
                        GoTo Continuar
                    End Try
                Next


Continuar:
                ' An update is needed but the updater executable is absent, so the user is warned
                ' and False is returned without closing.
                If bOlderFile = True AndAlso System.IO.File.Exists(Functions.ckConfig.DralanexPathExeGet & "\ZalraTec.exe") = False Then
                    DralanexTrackLog("DRALANEX", "ThGdip.ConfigSyncronize", 1, 1, MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncUpdaterUnreacheable)
                    If Functions.ckConfig.runningAsService = False Then
                        ShowMsg(MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncUpdaterUnreacheable, MessageBoxButtons.OKCancel, "Dralanex Software", 0, ownerForm)
                    End If
                    Return False
                ElseIf bOlderFile = True Then
                    DralanexTrackLog("DRALANEX", "ThGdip.ConfigSyncronize", 1, 1, MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncSystemClose)
                    If Functions.ckConfig.runningAsService = False Then
                        ShowMsg(MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncSystemClose, MessageBoxButtons.OKCancel, "Dralanex Software", 0, ownerForm)
                        Shell(Functions.ckConfig.DralanexPathExeGet & IO.Path.DirectorySeparatorChar & "ZalraTec.exe", AppWinStyle.NormalFocus)
                    End If
                    ' "CLOSE" lets the caller tell a planned shutdown for the updater apart from a
                    ' real failure, since both return False.
                    errMsg = "CLOSE"
                    Return False
                Else
                    Return True
                End If

            Catch ex As Exception
                errMsg = "Dralanex_ConfigSyncronize: " & ex.Message
                DralanexTrackLog("DRALANEX", "DralanexSyncronize", 1, 1, errMsg)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Compares two files byte by byte and returns True only when their contents are identical;
        ''' it can throw if either file cannot be opened.
        ''' </summary>
        Private Shared Function FileContentsEqual(name1 As String, name2 As String) As Boolean

            ' With Option Compare Text this comparison ignores case, so "A.dll" and "a.dll" count
            ' as the same file and are not opened.
            If name1 = name2 Then
                Return True
            End If

            Dim file1byte As Integer
            Dim file2byte As Integer
            Dim fs1 As System.IO.FileStream
            Dim fs2 As System.IO.FileStream

            ' Open the two files.
            fs1 = System.IO.File.OpenRead(name1)
            Try
                ' If the second open fails, the first stream is closed before the exception is
                ' rethrown to the caller.
                fs2 = System.IO.File.OpenRead(name2)
            Catch
                fs1.Close()
                Throw
            End Try

            ' Check the file sizes. If they are not the same, the files
            ' are not the same.
            If fs1.Length <> fs2.Length Then
                ' Close the file
                fs1.Close()
                ' Different lengths settle the answer without reading any content.
                fs2.Close()
                ' Return false to indicate files are different
                Return False
            End If

            ' Read and compare a byte from each file until either a
            ' non-matching set of bytes is found or until the end of
            ' file1 is reached.
            Do
                ' Read one byte from each file.
                file1byte = fs1.ReadByte()
                ' Both streams have the same length, so they reach end of file (-1) together
                ' unless a mismatch stops the loop earlier.
                file2byte = fs2.ReadByte()
            Loop While ((file1byte = file2byte) AndAlso (file1byte <> -1))

            ' Close the files.
            fs1.Close()
            ' After the loop the two values are equal only when both are -1, so a zero difference
            ' means every byte matched.
            fs2.Close()

            ' Return the success of the comparison. "file1byte" is
            ' equal to "file2byte" at this point only if the files are
            ' the same.
            Return ((file1byte - file2byte) = 0)

        End Function

        ''' <summary>
        ''' Tells whether a path, once resolved to a full path, lies inside a folder, comparing
        ''' without regard to case.
        ''' </summary>
        Private Shared Function PathIsInsideFolder(ByVal sFilePath As String, ByVal sFolder As String) As Boolean
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder)
            ' The trailing separator keeps a sibling such as "Config2\x.zip" from matching the
            ' base "Config".
            If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar) Then sBase &= System.IO.Path.DirectorySeparatorChar
            ' GetFullPath resolves "." and ".." first, so "Root\Config\..\x.zip" resolves to
            ' "Root\x.zip" and is rejected.
            Return System.IO.Path.GetFullPath(sFilePath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Reports a file as locked when it cannot be opened for exclusive read-write access.
        ''' </summary>
        Public Shared Function FileIsLocked(ByVal filename As String) As Boolean
            'Try opening the file
            Try
                Using fs As FileStream = File.Open(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
            Catch e As Exception
                Return True
            End Try
            'If we're here, then the file is unlocked
            Return False
        End Function

        ''' <summary>
        ''' Runs up to four independent checks in order (minimum size, exclusive access, minimum
        ''' age, presence of a flag file) and returns False at the first one that fails, logging the
        ''' reason. A size or age of zero or less, False for write access, or an empty flag path
        ''' turns that check off.
        ''' </summary>
        Public Shared Function FileCheckAvailability(ByVal filePath As String, ByVal bCheckWriteAccess As Boolean, ByVal iCheckFileSize As Integer, ByVal iCheckFileAging As Integer, ByVal sCheckFileFlag As String) As Boolean
            Dim fi As System.IO.FileInfo = Nothing
            Try
                If iCheckFileSize > 0 Then
                    Try
                        ' The FileInfo is created lazily and shared with the age check, so it is
                        ' built at most once per call.
                        If fi Is Nothing Then fi = New System.IO.FileInfo(filePath)
                        ' A file smaller than the threshold is treated as still being written;
                        ' with a threshold of 1024, a 600-byte file fails.
                        If fi.Length < iCheckFileSize Then
                            DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileName: " & filePath & " FileSize: " & fi.Length)
                            Return False
                        End If
                    Catch ex2 As Exception
                        DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileName: " & filePath & " FileSizeErr: " & ex2.Message)
                        Return False
                    End Try
                End If

                If bCheckWriteAccess = True Then
                    Try
                        ' A file that another process holds open cannot be opened exclusively, so
                        ' it is reported as unavailable.
                        If ThGdip.FileIsLocked(filePath) = True Then
                            DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileName: " & filePath & " FileAccess: ReadOnly access only")
                            Return False
                        End If
                    Catch ex As Exception
                        DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileName: " & filePath & " FileAccess: " & ex.Message)
                        Return False
                    End Try
                End If

                If iCheckFileAging > 0 Then
                    Try
                        If fi Is Nothing Then fi = New System.IO.FileInfo(filePath)
                        ' Age is whole seconds since the last write; with iCheckFileAging 30, a
                        ' file written 12 seconds ago fails because 12 is less than 30.
                        If DateDiff(DateInterval.Second, fi.LastWriteTime, Now) < iCheckFileAging Then
                            DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileName: " & filePath & " FileAging: " & DateDiff(DateInterval.Second, fi.LastWriteTime, Now) & " secs. ")
                            Return False
                        End If
                    Catch ex As Exception
                        DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileName: " & filePath & " FileAgingErr: " & ex.Message)
                        Return False
                    End Try
                End If

                If sCheckFileFlag <> "" Then
                    Try
                        ' The flag file is a separate path whose presence signals that the main
                        ' file is ready.
                        If IO.File.Exists(sCheckFileFlag) = False Then
                            DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileFlag " & sCheckFileFlag & " not found! ")
                            Return False
                        End If
                    Catch ex As Exception
                        DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability", 5, 5, "FileFlagErr: " & ex.Message)
                        Return False
                    End Try
                End If

                Return True
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "ThImgOps.FileCheckAvailability.E", 3, 3, "Error: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the owner account name of the file, or an empty string if the owner cannot be
        ''' read for any reason.
        ''' </summary>
        Public Shared Function FileGetOwner(ByVal filePath As String) As String
            Try
                Return New FileInfo(filePath).GetAccessControl().GetOwner(GetType(System.Security.Principal.NTAccount)).ToString()
            Catch ex As Exception
                Return ""
            End Try
        End Function



        ''' <summary>
        ''' Returns True when there is nothing to install (auto-upgrade off, same version, older
        ''' remote version, or mismatched formats), and False with bNewversion True when a newer
        ''' version is available. Plain False means the check failed, with errMsg explaining why.
        ''' </summary>
        Public Shared Function DralanexLatestVersionCheck(ByRef sElvenixIdu As String, ByRef sDownloadFtpLink As String, _
                                                         ByRef sLatestVersion As String, Optional ByRef bNewversion As Boolean = False, Optional ByRef errMsg As String = "") As Boolean

            Try
                ' When auto-upgrade is disabled none of the ByRef outputs are set.
                If Functions.ckConfig.oDralanexConfig.bGeneralAppAutoUpgrade = False Then Return True

                ' Connection settings are stored encoded and decoded through the address book
                ' before use.
                Dim _sElvenixProxy As String = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixProxy)
                Dim _sElvenixPreviousURL As String = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixPreviousURL)
                Dim _sElvenixEndPoint As String = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixEndPoint)
                Dim _sElvenixUserName As String = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixUserName)
                Dim _sElvenixUserPass As String = oUserCredential.oAddressBook.DecodeConfig(oUserCredential.oAddressBook.oElvenixLegacy.ElvenixUserPass)

                Dim sClass As String = "DRALANEX_VERSIONES"

                ' Only version items whose E_AUTO_UPDATE setting is ACTIVE are queried.
                Dim sWhere As String = ThDralanexConfig.eConfigurationSettingsName.E_AUTO_UPDATE.ToString & "=" & ThDralanexConfig.eConfigurationSettingsValue.ACTIVE.ToString

                ' Field names are joined with "|" into the list the query returns.
                Dim sField As String = ThDralanexConfig.eApplicationVersionFields.N_VERSION.ToString & "|" & _
                                       ThDralanexConfig.eApplicationVersionFields.D_DOWNLOAD_FTP.ToString & "|" & _
                                       ThDralanexConfig.eApplicationVersionFields.D_WHATS_NEW.ToString

                Dim ods As DataSet = Nothing
                If ElvenixHttpItemsQueryToDataSet(_sElvenixProxy, _sElvenixPreviousURL, _sElvenixEndPoint, _sElvenixUserName, _sElvenixUserPass, sClass, sField, sWhere, ods, True, 1000, 3, errMsg) = False Then
                    errMsg = MelnoRo.Localizations.ckLocalizations.CaptikaLastVersionCheckFail & " " & errMsg
                    Return False
                End If

                ' Anything other than exactly one active version row is rejected; Return Nothing
                ' in a Boolean function yields False.
                If ods.Tables.Count = 0 OrElse ods.Tables.Item(0).Rows.Count <> 1 Then
                    errMsg = MelnoRo.Localizations.ckLocalizations.LatestVersionCheck_MultipleCandidate
                    Return Nothing
                End If

                ' Config is created here so the later download has a folder to write into.
                If System.IO.Directory.Exists(Functions.ckConfig.RootPathGet & "Config") = False Then
                    System.IO.Directory.CreateDirectory(Functions.ckConfig.RootPathGet & "Config")
                End If



                sLatestVersion = ods.Tables.Item(0).Rows(0)("N_VERSION")
                sDownloadFtpLink = ods.Tables.Item(0).Rows(0)("D_DOWNLOAD_FTP")

                Dim sLocalVersion As String = Functions.ckConfig.DralanexGetVersion

                ' Identical strings need no component comparison.
                If sLatestVersion = sLocalVersion Then Return True
                Dim aLocalVersions As String() = Split(sLocalVersion, ".")
                Dim aLatestVersions As String() = Split(sLatestVersion, ".")

                ' Version strings with different numbers of parts cannot be compared, so the check
                ' ends as if no update were needed.
                If aLatestVersions.Length <> aLocalVersions.Length Then Return True 'ERROR ON VERSION FORMAT

                For x As Integer = 0 To aLatestVersions.Length - 1
                    ' lLocal takes the component from the latest version and lLatest the one from
                    ' the local version; adding the same offset to both leaves their order
                    ' unchanged.
                    Dim lLocal As Long = CInt(aLatestVersions(x)) + 1000000
                    Dim lLatest As Long = CInt(aLocalVersions(x)) + 1000000
                    ' The first differing component decides: local "2.1.9" against latest "2.1.10"
                    ' compares 9 with 10 in the third part and reports a new version.
                    If lLocal > lLatest Then
                        bNewversion = True
                        errMsg = MelnoRo.Localizations.ckLocalizations.LatestVersionCheck_NewVersionAvailable & " (" & sLatestVersion & ")"
                        Return False
                    ElseIf lLocal < lLatest Then
                        Exit For
                    End If
                Next
                Return True
            Catch ex As System.Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "ThGidp.Dralanex_CheckLatestVersion", BTS.BTSEventLogger.TypeOfEvent.TYPE_INFO, BTS.BTSEventLogger.TypeOfEvent.MD_STANDARD, errMsg)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Downloads the installer for the given version into Config as "DralanexUpdate" plus the
        ''' version plus ".exe", returning its path through sPathDownloadInstaller.
        ''' </summary>
        Public Shared Function DralanexLatestVersionDownloadUrl(sUrlDownloadLink As String, sLatestVersion As String, _
                                                              ByRef sPathDownloadInstaller As String, _
                                                              Optional ByRef errMsg As String = "", Optional iTimeoutMs As Integer = 40000) As Boolean
            Try
                sPathDownloadInstaller = Functions.ckConfig.RootPathGet + "Config\" + "DralanexUpdate" & sLatestVersion & ".exe"

                Dim sDirectoryDownload As String = Functions.ckConfig.RootPathGet & "Config"
                ' The version text is part of the file name, so the resolved path is confirmed to
                ' stay inside Config before anything is written.
                If PathIsInsideFolder(sPathDownloadInstaller, sDirectoryDownload) = False Then
                    sPathDownloadInstaller = ""
                    errMsg = MelnoRo.Localizations.ckLocalizations.LatestVersionDownload_Error
                    Return False
                End If
                If Not System.IO.Directory.Exists(sDirectoryDownload) Then System.IO.Directory.CreateDirectory(sDirectoryDownload)

                Using myClient = New System.Net.Http.HttpClient()
                    ' The timeout is given in milliseconds; the default 40000 allows 40 seconds.
                    myClient.Timeout = TimeSpan.FromMilliseconds(iTimeoutMs)

                    ' ResponseHeadersRead returns once headers arrive, so the body is streamed to
                    ' disk instead of being buffered in memory first.
                    Using response = myClient.GetAsync(sUrlDownloadLink, System.Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                        ' A non-success status is reported with its numeric code, and no file is
                        ' created.
                        If Not response.IsSuccessStatusCode Then
                            errMsg = MelnoRo.Localizations.ckLocalizations.LatestVersionDownload_Error & " (HTTP " & CInt(response.StatusCode) & ")"
                            Return False
                        End If

                        Using responseStream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                            ' FileMode.Create overwrites an earlier download of the same version.
                            Using outStream = New System.IO.FileStream(sPathDownloadInstaller, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
                                responseStream.CopyTo(outStream)
                            End Using
                        End Using
                    End Using
                End Using

                If Not System.IO.File.Exists(sPathDownloadInstaller) Then
                    errMsg = MelnoRo.Localizations.ckLocalizations.LatestVersionDownload_Error
                    Return False
                End If

                Return True
            Catch ex As System.Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "ThGdip.DralanexLatestVersionDownloadUrl", BTS.BTSEventLogger.TypeOfEvent.TYPE_INFO, BTS.BTSEventLogger.TypeOfEvent.MD_STANDARD, errMsg)
                Try
                    ' A download that failed midway leaves a partial file, which is removed so a
                    ' truncated installer is never run later.
                    If Not String.IsNullOrEmpty(sPathDownloadInstaller) AndAlso System.IO.File.Exists(sPathDownloadInstaller) Then
                        System.IO.File.Delete(sPathDownloadInstaller)
                    End If
                Catch
                End Try
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Starts the downloaded installer from the executable folder and returns True as soon as
        ''' it starts, without waiting for it to finish.
        ''' </summary>
        Public Shared Function DralanexLatestVersionApply(sPathDownloadInstaller As String, _
                                                              Optional ByRef errMsg As String = "") As Boolean
            Try
                Dim proc As New Process
                proc.StartInfo.FileName = sPathDownloadInstaller
                proc.StartInfo.UseShellExecute = True
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                proc.StartInfo.CreateNoWindow = True
                proc.StartInfo.WorkingDirectory = Functions.ckConfig.DralanexPathExeGet
                ' This later assignment overrides the earlier one, so the process starts directly
                ' rather than through the shell, which lets the hidden and no-window settings
                ' apply.
                proc.StartInfo.UseShellExecute = False
                proc.Start()
                Return True
            Catch ex As System.Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "ThGidp.Dralanex_CheckLatestVersion", BTS.BTSEventLogger.TypeOfEvent.TYPE_INFO, BTS.BTSEventLogger.TypeOfEvent.MD_STANDARD, errMsg)
                Return False
            End Try

        End Function

    End Class

End Namespace
