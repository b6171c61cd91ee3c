' Creates and resumes capture batches and fills them from several sources. The first BatchStartup
' reads the workset XML under the root Batches folder, builds a ckWorksetConfig, picks the working
' folder and batch name, then hands off to the second BatchStartup. That overload loads
' recognition libraries, reloads or clears the batch definition, resolves field value lists,
' applies barcode settings and fires the Batch_BatchCreate script. The capture methods read
' oThBatchReleaseInstructions, which only startup assigns, so a batch must be started before it
' captures. Under Option Compare Text every string comparison below, such as "JobsTemp", "Delete"
' or "@LOCKED@", ignores case.
Option Compare Text
Option Explicit On

Imports talvaTia
Imports MelnoRo
Imports MelnoRo.Functions
Imports MelnoRo.Localizations
Imports Functions
Imports System.IO
Imports System.Threading


<Serializable()>
Partial Public Class ThBatch
    Inherits ckBatch


    Public Event DocumentCloned(docOrder As Integer)
    Public Event PageAdded(oImage As Bitmap, docOrder As Integer, pageOrder As Integer, newPage As ThDocumentPage)
    Public Event FieldChanged(fieldName As String, fieldValue As String)
    Public Event ScriptingError(docNumber As Integer, msg As String)

    ''' <summary>
    ''' The parameterless constructor only stamps the creation time and clears PageConvertFormat;
    ''' paths and the workset are set later by BatchStartup.
    ''' </summary>
    Public Sub New()
        BatchDateCreation = Now
        PageConvertFormat = Nothing
    End Sub

    ''' <summary>
    ''' batchPath must be non-empty because Last is read from it; a backslash is appended so
    ''' "C:\B\X" and "C:\B\X\" both look for "C:\B\X\BatchDefinition.xml", and with no such file the
    ''' batch stays empty.
    ''' </summary>
    Public Sub New(batchPath As String)
        BatchDateCreation = Now
        PageConvertFormat = Nothing

        If batchPath.Last <> "\" Then
            batchPath = batchPath & "\"
        End If

        If File.Exists(batchPath & "BatchDefinition.xml") Then
            BatchXmlImport(batchPath & "BatchDefinition.xml")
        End If
    End Sub

    ''' <summary>
    ''' Failures return False with the reason in errMsg; for workset "WS" the definition read is
    ''' RootPathGet &amp; "Batches" &amp; separator &amp; "WS.xml".
    ''' </summary>
    Public Function BatchStartup(sWorksetName As String, Optional sSpecificPath As String = "", Optional sBatchName As String = "", Optional ByRef errMsg As String = "") As Boolean

        Try

            '** Get workset configuration.
            Dim wsConfig As New ckWorksetConfig
            Dim cfgList As Dictionary(Of String, String) = Nothing
            Dim wsFieldList As Dictionary(Of String, String) = Nothing
            If sWorksetName = "" Then
                errMsg = "Workset XML Definition not found"
                Return False
            End If

            '** Identifies the Workset definition file, uses the name of the workset as file name +.xml
            Dim cfgFile As String = ckConfig.RootPathGet & "Batches" & Path.DirectorySeparatorChar & sWorksetName & ".xml"
            If Not File.Exists(cfgFile) Then
                errMsg = "Workset XML Definition not found: " & cfgFile
                Return False
            End If

            ' ConfigXMLGet fills both dictionaries by reference; cfgList feeds the batch config
            ' and GetInstructions, and wsFieldList is used only by GetInstructions.
            If Not ckConfig.ConfigXMLGet(cfgFile, cfgList, wsFieldList, errMsg) Then
                Return False
            End If

            ' Each configuration key/value pair from the workset XML is passed to the batch before
            ' the instructions are built from the same list.
            For Each kvp In cfgList
                BatchGetConfigAddItem(kvp.Key, kvp.Value)
            Next

            wsConfig.WorksetName = sWorksetName
            ' GetInstructions turns the two dictionaries into the field list, barcode and
            ' scripting settings that are passed to the second overload below.
            If Not wsConfig.GetInstructions(cfgList, wsFieldList, errMsg) Then
                Return False
            End If

            '** Set Release Phase instruction.
            oThBatchReleaseInstructions = wsConfig

            '** Set Working Path.
            If sSpecificPath = "JobsTemp" Then
                ' "JobsTemp" and "JobsApi" are keywords, matched without regard to case, that map
                ' to fixed folders under the root; each expansion ends with a separator because
                ' the batch folder is later formed as WorkingPath & sBatchName.
                sSpecificPath = ckConfig.RootPathGet & "JobsTemp" & Path.DirectorySeparatorChar
            End If

            If sSpecificPath = "JobsApi" Then
                sSpecificPath = ckConfig.RootPathGet & "JobsAPI\"
            End If

            ' With no path given, batches live in a folder named after the workset, and
            ' BatchGetNextDirName supplies a name when the caller gave none.
            If sSpecificPath = "" Then
                WorkingPath = ckConfig.RootPathGet & "Batches" & Path.DirectorySeparatorChar & sWorksetName & Path.DirectorySeparatorChar
                If sBatchName = "" Then
                    sBatchName = BatchGetNextDirName()
                End If
                Dim sFullName = ckConfig.RootPathGet & "Batches\" & sWorksetName & "\" & sBatchName
            Else
                ' A caller-supplied path is used as given, so it should end with a separator;
                ' CaptureBatchFromFileSystem guarantees this before it calls here.
                WorkingPath = sSpecificPath
                If sBatchName = "" Then
                    sBatchName = BatchGetNextDirName()
                End If
                Dim sFullName = sSpecificPath & "\" & sBatchName
            End If

            '** Set recognition libraries path.
            Dim sRecognitionLibraryPath As String = ckConfig.RootPathGet & "ImageTemplates\" & sWorksetName & "\"

            '** Adds the batch to the batch list
            If BatchStartup(sWorksetName, sBatchName, WorkingPath & sBatchName, wsConfig.FieldsList, oThBatchReleaseInstructions, wsConfig.BarcodeConfig, sRecognitionLibraryPath, wsConfig.ValidateVBScripting, errMsg) Then
                '** Set page compression format
                PageCompressionFormatGet(errMsg)
                ' Success depends only on the inner startup; PageCompressionFormatGet may write
                ' errMsg, but its outcome does not change the True result.
                Return True
            End If

            ' A generic message is filled in so callers never receive False with an empty errMsg
            ' from this branch.
            If errMsg = "" Then
                errMsg = "BatchStartup failed for workset " & sWorksetName
            End If
            Return False

        Catch ex As Exception
            errMsg = ex.Message
            ckConfig.TrackEx(ex)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Reaching the end returns True; an exception leaves the function's default False and puts the
    ''' message in errMsg.
    ''' </summary>
    Public Function BatchStartup(sWorkSetName As String, sBatchName As String, batchPath As String, oThFieldList As List(Of ThField), releaseInstruction As ckWorksetConfig, ByVal BarcodeConfig As Object, recognitionLibraryPath As String, VBScripting As String, ByRef errMsg As String) As Boolean

        Try

            '** Step 1: Loads recognition libraries
            If Not RecognitionLibraryLoadFromDirectory(recognitionLibraryPath, errMsg) Then
                ' Recognition libraries are loaded from RootPathGet & "ImageTemplates\<workset>\"
                ' when called through the first overload.
                Return False
            End If


            '** Step 2: Set release Instructions
            If releaseInstruction Is Nothing Then
                ' A missing release instruction is only logged here; startup carries on to the
                ' later steps.
                errMsg = "BatchStartup: Error not release instruction provided!"
                TrackLog("CAPTIKA", "ckBatch", 1, 1, errMsg)
            End If


            '** Step 3: Set batch path
            If batchPath.Last <> Path.DirectorySeparatorChar Then
                ' The separator is added first so the directory check and the BatchDefinition.xml
                ' lookup both use the same folder form.
                batchPath = batchPath & Path.DirectorySeparatorChar
            End If

            If Not Directory.Exists(batchPath) Then
                Directory.CreateDirectory(batchPath)
            End If

            ' An existing definition makes this a resume that reloads the saved documents; without
            ' one the document list is cleared so nothing carries over from an earlier batch.
            If File.Exists(batchPath & "BatchDefinition.xml") Then
                If Not Me.BatchXmlImport(batchPath & "BatchDefinition.xml") Then
                    errMsg = "Could not open file: " & batchPath & "BatchDefinition.xml"
                    Return False
                End If
            Else
                Me.Documents.Clear()
            End If

            '** Step 4: Set release Instructions

            oThBatchReleaseInstructions = releaseInstruction

            '** Step 6:  Add field definitions

            Dim fValue As String = ""

            ' Each field's FieldValueList is checked for a prefix: empty lists are skipped, "SQL:"
            ' lists are replaced by query results, and "FIELD:" lists are copied into
            ' FieldValueListDef.
            For Each oFld As ThField In oThFieldList

                ' fValue is reset for each field so one field's query results never reach the next
                ' field.
                fValue = ""

                If oFld.FieldValueList = "" Then
                    '** nothing to do
                ElseIf oFld.FieldValueList.Length > 4 AndAlso oFld.FieldValueList.Substring(0, 4).ToUpper = "SQL:" Then
                    Dim oRs As DataSet
                    ' Only queries without "[" run at startup; any query that contains "[" is left
                    ' unchanged.
                    If InStr(oFld.FieldValueList, "[") = 0 Then
                        ' The query text is everything after "SQL:", run through the
                        ' ValidateSQLSecFile connection; on failure the localized message, the
                        ' field name and the driver error are combined.
                        If Not ThImgOps.ThGdip.SqlGenericConnectAndGetRecordSet(oThBatchReleaseInstructions.ValidateSQLSecFile, "", oFld.FieldValueList.Substring(4), oRs, errMsg) Then
                            errMsg = ckLocalizations.ThBatchSQLFieldStartupFailed & oFld.FieldName & vbCrLf & vbCrLf & "ErrorDesc: " & errMsg
                            Return False
                        End If
                        '** Get last recordset
                        If oRs.Tables.Count > 0 Then
                            ' Only the last table of the result set is read, and only the first
                            ' column of each row.
                            For Each c In oRs.Tables(oRs.Tables.Count - 1).Rows
                                ' Values are joined with commas and no leading comma, so rows "A",
                                ' "B" and "C" give "A", then "A,B", then "A,B,C".
                                fValue = IIf(fValue = "", "", fValue & ",") & c.itemarray(0)
                            Next
                            oFld.FieldValueList = fValue
                        End If
                    End If
                ElseIf oFld.FieldValueList.Length > 6 AndAlso Trim(oFld.FieldValueList.Substring(0, 6).ToUpper) = "FIELD:" Then
                    oFld.FieldValueListDef = oFld.FieldValueList
                End If

            Next oFld

            '** Step 3.9 - Define Barcode Config
            If Not LoadElvenixFieldsDefinitions(oThFieldList, errMsg) Then
                Return False
            End If

            ' A supplied barcode config replaces the workset one and triggers
            ' BarcodeCheckIFNeeded; without one the barcode settings are cleared.
            If BarcodeConfig IsNot Nothing Then
                oThBatchReleaseInstructions.BarcodeConfig = BarcodeConfig
                BarcodeCheckIFNeeded()
            Else
                oThBatchReleaseInstructions.BarcodeConfig = Nothing
            End If

            '** Step 4:  Document Counter
            PageCounter = 0

            '** Step 5: Set working path
            WorkingPath = batchPath
            ' WorkingPath, WorksetName and BatchName are set just before the script fires, so the
            ' script sees the finished batch identity.
            WorksetName = sWorkSetName
            BatchName = sBatchName

            '** Step 5:  Fire scripting event
            Dim sFlow As String = "Batch_BatchCreate"
            Dim pgIdx As Integer
            Dim imgIdx As Integer

            ' A failing Batch_BatchCreate script stops startup with False even though the batch
            ' folder and settings are already in place.
            If Not ScriptingFire(sFlow, Nothing, Nothing, False, errMsg, pgIdx, imgIdx, errMsg) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            ' No Return is made here, so the function returns its default value, False.
            errMsg = "Batch_Startup: " & ex.Message
            ckConfig.TrackEx(ex)
        End Try

    End Function

    ''' <summary>
    ''' Claims at most one ready batch folder from inputDirectory, copies it to targetDirectory and
    ''' starts it; it returns True only after a successful startup.
    ''' </summary>
    Public Function CaptureBatchFromFileSystem(inputDirectory As String, targetDirectory As String, sLockStrategy As String, ByRef errMsg As String) As Boolean

        Try

            ' "Rename" leaves the renamed source folder in place, while "Delete" removes it after
            ' a successful startup.
            If sLockStrategy = "" Then
                sLockStrategy = "Rename"
            End If

            If targetDirectory = "" Then
                ' With no target given, copies go to the parent of the current WorkingPath.
                Dim target = New DirectoryInfo(WorkingPath)
                targetDirectory = target.Parent.ToString
            End If

            ' A trailing separator is required because targetDirectory becomes sSpecificPath in
            ' BatchStartup, where the batch folder is WorkingPath & batchName.
            If Right(targetDirectory, 1) <> Path.DirectorySeparatorChar Then
                targetDirectory = targetDirectory & Path.DirectorySeparatorChar
            End If

            Dim batchName As String
            For Each sourceDir As String In Directory.GetDirectories(inputDirectory)
                Dim batchInfo As New IO.DirectoryInfo(sourceDir)
                batchName = batchInfo.Name

                ' Only folders that contain Ready.ok qualify, and names whose first 8 or 9
                ' characters are "@LOCKED@" or "@DELETED@" are skipped, so already claimed folders
                ' are not taken again.
                If File.Exists(sourceDir & "\Ready.ok") AndAlso Mid(batchName & "        ", 1, 8) <> "@LOCKED@" AndAlso Mid(batchName & "         ", 1, 9) <> "@DELETED@" Then

                    ' The host name in the token records which machine claimed the folder, so
                    ' source "B17" on host "SCAN01" becomes "@LOCKED@SCAN01@B17".
                    Dim lockToken As String = "@LOCKED@" & System.Net.Dns.GetHostName & "@"
                    batchName = lockToken & batchName
                    Dim parentDir As String = Directory.GetParent(sourceDir).ToString()

                    Try

                        ' The rename comes before the copy so the folder is claimed before any
                        ' work is done; if the rename or the copy throws, the catch below returns
                        ' False.
                        Rename(sourceDir, Path.Combine(parentDir, batchName))

                        '** Copies the batch from file system to working path
                        If Not ckConfig.DirectoryCopy(Path.Combine(parentDir, batchName), Path.Combine(targetDirectory, batchName)) Then
                            errMsg = "ckBatch.CaptureBatch Err Coping directory"
                            Return False
                        End If

                    Catch ex As Exception
                        errMsg = "ckBatch.CaptureBatch Err " & ex.Message

                        Try
                            ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "ckBatch.ImportDir.Err1: ", 1, 1, errMsg)
                            ' A partial copy is removed from the target, but the source keeps its
                            ' locked name and will be skipped by later scans.
                            If Directory.Exists(Path.Combine(targetDirectory, batchName)) Then Directory.Delete(Path.Combine(targetDirectory, batchName), True)
                        Catch ex2 As Exception
                            ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "ckBatch.ImportDir.Err2: ", 1, 1, errMsg)
                        End Try

                        Return False
                    End Try

                    '** Adds the batch to the batch list

                    If BatchStartup(WorksetName, targetDirectory, batchName, errMsg) Then
                        ' The renamed source is deleted only after BatchStartup succeeds with the
                        ' copied folder, so a failed startup keeps the original.
                        If sLockStrategy = "Delete" Then
                            System.IO.Directory.Delete(Path.Combine(parentDir, batchName), True)
                        End If

                        Return True
                    Else
                        Return False
                    End If

                End If
            Next
            ' Reached when no qualifying folder exists; errMsg is left unchanged.
            Return False

        Catch ex As Exception
            errMsg = "ckBatch.CaptureBatchFromFileSystem: " & ex.Message
            ckConfig.TrackEx(ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Passes each file-system capture setting to AddImagesFromDir in its parameter order, with 0
    ''' for the third argument, and returns its result.
    ''' </summary>
    Public Function CaptureFromFileSystem(oCaptureInstructions As CaptureFileSystemSettings, noFiles As Integer, ByRef capturedFilePath As String, ByRef errMsg As String) As Boolean

        Return AddImagesFromDir(oCaptureInstructions.sDirectory,
                                noFiles,
                                0,
                                oCaptureInstructions.dCheckBlankPage,
                                oCaptureInstructions.iSeparateEachNPages,
                                oCaptureInstructions.sPDFRenderizationFormat,
                                oCaptureInstructions.bInputEnableNested,
                                oCaptureInstructions.sSetFieldFromFileName,
                                oCaptureInstructions.sSetFieldFromFilePath,
                                oCaptureInstructions.sInputFieldNameSeparatorList,
                                oCaptureInstructions.sInputFieldNameSeparatorOrder,
                                oCaptureInstructions.bInputFieldsFromIndexFile,
                                oCaptureInstructions.sSetFieldWithFileOwner,
                                oCaptureInstructions.bInputDeleteOnImport,
                                oCaptureInstructions.bInputCutEachDocument,
                                oCaptureInstructions.sInputAcceptedFiles,
                                oCaptureInstructions.bInputFSCriteriaAccess,
                                oCaptureInstructions.iInputFSCriteriaSize,
                                oCaptureInstructions.iInputFSCriteriaAging,
                                oCaptureInstructions.sInputFSCriteriaFlag,
                                capturedFilePath,
                                errMsg)

    End Function

    Public Function CaptureFromFileSystem(Optional ByRef errMsg As String = "",
                                          Optional ByVal interactiveMode As Boolean = True,
                                          Optional ByVal noFiles As Integer = 0,
                                          Optional ByRef capturedFilePath As String = "") As Boolean

        '** Get file path definition
        Try

            ' Uses the CaptureFileSystem settings held by the release instructions; an exception
            ' leaves the default False result.
            CaptureFromFileSystem = CaptureFromFileSystem(oThBatchReleaseInstructions.CaptureFileSystem,
                                                          noFiles,
                                                          capturedFilePath,
                                                          errMsg)

        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromDirectory : " & ex.Message
            ckConfig.TrackEx(ex)

        End Try

    End Function

    Public Function CaptureFromFtp(Optional ByRef errMsg As String = "",
                              Optional ByVal interactiveMode As Boolean = True,
                              Optional ByVal noFiles As Integer = 0,
                              Optional ByVal bValidateAndPublish As Boolean = False,
                              Optional ByRef capturedFilePath As String = "", Optional ByVal onlyDownload2FS As Boolean = False) As Boolean

        '** Captures files from an FTP server.
        Try

            Dim oFtpSession As IFtpSession = Nothing
            Dim captureSftpSettings As CaptureSftpSettings = oThBatchReleaseInstructions.CaptureSftp

            ' CheckFtpServer opens the session from the SecFile settings and returns it through
            ' oFtpSession, which later steps use.
            If Not ckSftp.CheckFtpServer(captureSftpSettings.SecFile,
                                         oFtpSession,
                                         errMsg) Then

                Return False

            Else

                ' A positive noFiles, or any validate-and-publish run, replaces the configured
                ' FileCountLimit; in the second case that includes a limit of 0.
                If bValidateAndPublish OrElse noFiles > 0 Then
                    captureSftpSettings.FileCountLimit = noFiles
                End If

                If Not ckSftp.DownloadFiles(oFtpSession,
                                            captureSftpSettings.Timeout,
                                            captureSftpSettings.SourcePath,
                                            oThBatchReleaseInstructions.CaptureFileSystem.sInputAcceptedFiles,
                                            captureSftpSettings.FileCountLimit,
                                            True,
                                            Me,
                                            bValidateAndPublish,
                                            capturedFilePath,
                                            errMsg) Then
                    '** protects para no deje abierta la conexión
                    Try
                        ' The session is closed on a failed download, and any error while closing
                        ' is ignored so the download error in errMsg is kept.
                        oFtpSession.Close()
                    Catch ex As Exception

                    End Try

                    Return False

                Else

                    captureSftpSettings = Nothing
                    ' On success the captured path is marked with origin "FTP".
                    SetOriginName(capturedFilePath, "FTP")

                End If

            End If

            Return True

        Catch ex As Exception
            errMsg = "ckBatch.CaptureFromFTP: " & ex.Message
            ckConfig.TrackEx(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' bCaptureHalt is cleared both before and after the capture, so a halt request never outlives
    ''' a single run.
    ''' </summary>
    Public Function CaptureFromMail(Optional ByRef errMsg As String = "",
                                    Optional ByVal bInteractiveMode As Boolean = True,
                                    Optional ByVal iNoMails As Integer = 0,
                                    Optional ByVal bValidateAndPublish As Boolean = False,
                                    Optional ByRef sLastMailId As String = "") As Boolean

        '**  Spec: Captures files from Mail 
        '** Params:
        '**       IN: errMsg = Error is reported if any
        '**       IN: iNoMails = Number of files requested. by default all files would be requested. 
        '**       IN: bValidateAndPublish = this parameter is used only when batch is captured by script.
        '** Returns: Boolean, True mail files captured, False messages not captured or error.

        Try

            '** Reset capture halt
            bCaptureHalt = False

            '** Copy instruction
            Dim captureMailSettings = oThBatchReleaseInstructions.CaptureMail.Clone

            '** Override configuration 
            '** Override number of files count
            captureMailSettings.NoItems = iNoMails

            '** Override Validate and publish
            captureMailSettings.validateNPublish = bValidateAndPublish

            Return ckAzure.MailProcess(captureMailSettings, Me, errMsg)

        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromMail: " & ex.Message
            ckConfig.TrackEx(ex)
            Return False
        Finally
            bCaptureHalt = False
        End Try

    End Function

    ''' <summary>
    ''' Capture is delegated to CaptureFromThuban using the CaptureThuban settings from the release
    ''' instructions, and bCaptureHalt is reset around the call.
    ''' </summary>
    Public Function CaptureFromElvenix(Optional ByRef errMsg As String = "",
                                      Optional ByVal bInteractiveMode As Boolean = True,
                                      Optional ByVal iNoItems As Integer = 0,
                                      Optional ByRef capturedID As String = "") As Boolean

        '**  Spec: Captures files from Elvenix
        '** Params:
        '**       IN: errMsg = Error is reported if any
        '**       IN: iNoItems = Number of files requested. by default all files would be requested. 
        '**       OUT: capturedID = Last file id captured if any.
        '** Returns: Boolean, True files captured, False files not captured or error.
        Try

            '** Reset capture halt
            bCaptureHalt = False

            Return CaptureFromThuban(oThBatchReleaseInstructions.CaptureThuban, errMsg, bInteractiveMode, iNoItems, capturedID)

        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromElvenix : " & ex.Message
            ckConfig.TrackEx(ex)
            Return False
        Finally
            bCaptureHalt = False
        End Try

    End Function

End Class
