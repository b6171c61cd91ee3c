Option Compare Text
Imports prireVia.Common
Imports System.Threading
Imports DraviVo.ThImgOps
Imports MelnoRo.Localizations

Partial Public Class ThBatch
    Inherits talvaTia.ckBatch

    ''' <summary>
    ''' Validates every document that is not already released and stops at the first failure. On
    ''' failure it returns False and reports the document, page and field through the ByRef
    ''' arguments. Option Compare Text makes every string comparison here case-insensitive,
    ''' including the "RELEASED" state, the "Mandatory" access value and the SQL command comparison.
    ''' This holds for every method below as well.
    ''' </summary>
    Public Function BatchValidate(ByVal startValidatingFrom As Integer, ByRef errorMsg As String, ByRef errorDocumentOrder As Integer, ByRef errorDocumentPageOrder As Integer, ByRef errorFieldName As String) As Boolean
        ' This is late-bound and receives the connection opened by the SQL connection test. The
        ' Finally block closes it on every exit path, including the early Returns.
        Dim oSql As Object = Nothing
        Dim oThField As ThField
        Dim oThDocument As ThDocument
        Dim SqlCommand As String = ""
        Dim SqlCommandRead As String = ""
        Dim ScriptCancel As Boolean = False
        Dim ScriptMsg As String = ""

        Try
            errorMsg = ""

            ' An empty batch passes immediately, before any SQL connection is tested.
            If Documents.Count = 0 Then
                Return True
            End If

            With oThBatchReleaseInstructions
                If .ValidateSQLCommand <> "" Then
                    ' The connection is tested only when a validation command is configured, so a
                    ' bad connection fails the whole batch before any document is checked.
                    If Not Thgdip.SqlGenericTestConnection(.ValidateSQLSecFile, "", False, oSql, errorMsg) Then
                        errorMsg = ckLocalizations.SQL_TestConnectionErr & ": " & errorMsg
                        Return False
                    End If
                End If

                ' Create correct index of Documents
                Dim oThDocuments2Validate As New List(Of ThDocument)

                ' Document positions are 1-based for DocumentGet, so 0 means "start from the first
                ' document".
                If startValidatingFrom = 0 Then startValidatingFrom = 1

                ' from document to validate to down until end
                For dx As Integer = startValidatingFrom To Documents.Count
                    ' The validation order wraps around from the requested document. For example,
                    ' with 5 documents and startValidatingFrom = 3, the list becomes 3, 4, 5, then
                    ' 1, 2.
                    oThDocument = DocumentGet(dx)
                    oThDocuments2Validate.Add(oThDocument)
                Next

                ' From document 1 to documento to validate
                For dx As Integer = 1 To startValidatingFrom - 1
                    oThDocument = DocumentGet(dx)
                    ' The Contains check keeps any document instance out of the list a second
                    ' time.
                    If Not oThDocuments2Validate.Contains(oThDocument) Then oThDocuments2Validate.Add(oThDocument)
                Next

                Dim dx2Validate As Integer = oThDocuments2Validate.Count
                Dim dxTotal As Integer = Documents.Count

                ' Loop to validate each document
                For dx As Integer = 0 To oThDocuments2Validate.Count - 1

                    oThDocument = oThDocuments2Validate(dx)

                    ' Released documents are skipped entirely: no scripts run, nothing is checked
                    ' and their state is not changed.
                    If oThDocument.DocumentState <> "RELEASED" Then
                        'scripting
                        If Not ScriptingFire("Batch_DocumentValidate", oThDocument, Nothing, ScriptCancel, ScriptMsg, errorDocumentOrder, errorDocumentPageOrder, errorFieldName) Then
                            ' The script receives the error positions ByRef and may already have
                            ' set them. The code fills in defaults only where they are still 0.
                            errorMsg = "Scripting: " & ScriptMsg
                            If errorDocumentOrder = 0 Then errorDocumentOrder = oThDocument.DocumentOrder
                            If errorDocumentPageOrder = 0 Then errorDocumentPageOrder = 1
                            Return False
                        End If

                        ' A protected document fails as soon as it carries changes, before its
                        ' pages or fields are looked at.
                        If oThDocument.DocumentProtected AndAlso oThDocument.DocumentChanged Then
                            errorDocumentOrder = oThDocument.DocumentOrder
                            errorMsg = "Document protected cannot be changed"
                            Return False
                        End If

                        ' Pages are counted using the configured blank-page setting. The document
                        ' fails only when the count is 0 and documents without pages are not
                        ' allowed.
                        If oThDocument.PagesCount(.ExportDeleteBlankPagesByBytePerPixel) = 0 Then
                            If Not .ExportAllowDocumentWithoutPages Then
                                errorMsg = ckLocalizations.ThThumbsText13 & oThDocument.DocumentOrder & " " & ckLocalizations.ThDocumentViewer_NoImages
                                errorDocumentOrder = oThDocument.DocumentOrder
                                errorDocumentPageOrder = 1
                                Return False
                            End If
                        End If

                        ' This is reset for each document, so the first page of every document
                        ' always runs the SQL lookup.
                        SqlCommandRead = ""
                        For Each oThDocumentPage As ThDocumentPage In oThDocument.PagesGetForward(.ExportDeleteBlankPagesByBytePerPixel, 1, 0)

                            'scripting
                            If Not ScriptingFire("Batch_PageValidate", oThDocument, oThDocumentPage, ScriptCancel, ScriptMsg, errorDocumentOrder, errorDocumentPageOrder, errorFieldName) Then
                                errorMsg = "Scripting: " & ScriptMsg
                                If errorDocumentOrder = 0 Then errorDocumentOrder = oThDocument.DocumentOrder
                                If errorDocumentPageOrder = 0 Then errorDocumentPageOrder = oThDocumentPage.PageOrder
                                Return False
                            End If

                            ' Check mandatory values
                            For Each oThField In FieldsDefinition
                                ' A mandatory field fails only when it has no default and its
                                ' value on this page is empty. A field with a default is never
                                ' reported as missing here.
                                If oThField.FieldAccess = "Mandatory" AndAlso oThField.FieldDefault = "" AndAlso oThDocument.FieldGetValue(oThField.FieldName, oThDocumentPage.PageOrder) = "" Then
                                    errorMsg = ckLocalizations.ThThumbsText13 & oThDocument.DocumentOrder & ckLocalizations.ThThumbsText14 & If(oThField.FieldDesc = "", oThField.FieldName, oThField.FieldDesc) & ckLocalizations.ThThumbsText15
                                    errorDocumentOrder = oThDocument.DocumentOrder
                                    errorDocumentPageOrder = oThDocumentPage.PageOrder
                                    errorFieldName = oThField.FieldName
                                    Return False
                                End If

                                ' Check validate value
                                If oThDocument.FieldGetValue(oThField.FieldName, oThDocumentPage.PageOrder) <> "" Then
                                    If Not oThField.IsValidValue(oThDocument.FieldGetValue(oThField.FieldName, oThDocumentPage.PageOrder), oThDocument, oThDocumentPage.PageOrder, errorMsg) Then
                                        errorDocumentOrder = oThDocument.DocumentOrder
                                        errorDocumentPageOrder = oThDocumentPage.PageOrder
                                        errorFieldName = oThField.FieldName
                                        errorMsg = "Doc " & errorDocumentOrder & " " & If(oThField.FieldDesc = "", oThField.FieldName, oThField.FieldDesc) & ": " & errorMsg
                                        Return False
                                    End If
                                End If
                            Next

                            ' Check SQL value
                            If .ValidateSQLCommand <> "" Then
                                ' The page-specific command text is derived from the configured
                                ' template for this page's order. Pages that produce the same text
                                ' share one query.
                                SqlCommand = oThDocument.FieldDecipherString(.ValidateSQLCommand, oThDocumentPage.PageOrder)

                                ' Read sql values in different fields only once for every new command
                                If SqlCommand <> SqlCommandRead Then
                                    ' The lookup is skipped when this page's command equals the
                                    ' previous page's. For example, if pages 1 to 3 all resolve to
                                    ' the same text, the query runs only on page 1. A page that
                                    ' resolves to new text runs it again.
                                    SqlCommandRead = SqlCommand
                                    ' This is cleared so that a failure message comes only from
                                    ' this SQL call and not from an earlier step.
                                    errorMsg = ""

                                    If Not oThDocument.FieldSetValuesFromSQL(oThDocumentPage.PageOrder, .ValidateSQLSecFile, "", SqlCommand, errorMsg) Then
                                        errorDocumentOrder = oThDocument.DocumentOrder
                                        errorDocumentPageOrder = oThDocumentPage.PageOrder
                                        ' A configured user message replaces the technical SQL
                                        ' error text shown to the user.
                                        If oThBatchReleaseInstructions.ValidateSQLUserMsg <> "" Then
                                            errorMsg = "Doc No: " & errorDocumentOrder & " - " & oThBatchReleaseInstructions.ValidateSQLUserMsg
                                        Else
                                            errorMsg = "Doc No: " & errorDocumentOrder & " - " & errorMsg
                                        End If

                                        Return False
                                    End If
                                End If
                            End If

                            'scripting
                            If Not ScriptingFire("Batch_PageValidated", oThDocument, oThDocumentPage, ScriptCancel, ScriptMsg, errorDocumentOrder, errorDocumentPageOrder, errorFieldName) Then
                                errorMsg = "Scripting: " & ScriptMsg
                                If errorDocumentOrder = 0 Then errorDocumentOrder = oThDocument.DocumentOrder
                                If errorDocumentPageOrder = 0 Then errorDocumentPageOrder = oThDocumentPage.PageOrder
                                Return False
                            End If

                        Next

                        'scripting
                        If Not ScriptingFire("Batch_DocumentValidated", oThDocument, Nothing, ScriptCancel, ScriptMsg, errorDocumentOrder, errorDocumentPageOrder, errorFieldName) Then
                            errorMsg = "Scripting: " & ScriptMsg
                            If errorDocumentOrder = 0 Then errorDocumentOrder = oThDocument.DocumentOrder
                            If errorDocumentPageOrder = 0 Then errorDocumentPageOrder = 1
                            Return False
                        End If

                        ' The state changes only after every page check and both validation
                        ' scripts have passed for this document.
                        oThDocument.DocumentState = "VALIDATED"

                    End If
                Next
            End With

            Return True

        Catch ex As Exception
            ' A message already built by a step is kept and only tagged with the module name.
            ' Otherwise the exception text is used.
            Functions.ckConfig.TrackEx(ex)
            If errorMsg = "" Then
                errorMsg = "Error: " & ex.Message & vbNewLine & "Module: Fields_ValidateBatch"
            Else
                errorMsg &= vbNewLine & "Module: Fields_ValidateBatch"
            End If
            Return False
        Finally
            ' Close is resolved at run time because oSql is typed Object. It runs only when the
            ' connection test actually returned a connection.
            If oSql IsNot Nothing Then oSql.Close()
        End Try

    End Function

    ''' <summary>
    ''' Validates the whole batch from the first document, then publishes it with an empty export
    ''' temp path. Any validation failure stops the call before publishing starts. The Integer error
    ''' positions are passed to BatchPublish's Long ByRef parameters and copied back after the call.
    ''' </summary>
    Public Function BatchValidateAndPublish(ByRef errMsg As String) As Boolean
        Try
            Dim errDocOrder As Integer = 0
            Dim errDocPageOrder As Integer = 0
            Dim errFieldName As String = ""

            If Not Me.BatchValidate(0, errMsg, errDocOrder, errDocPageOrder, errFieldName) Then
                Return False
            End If

            If Not Me.BatchPublish("", errDocOrder, errDocPageOrder, errFieldName, errMsg) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            ' There is no Return in this handler, so the function ends with its default result,
            ' False.
            errMsg = "ckBatch.BatchValidateAndPublish: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Copies the saved working folder of the batch into a new, uniquely named subfolder of
    ''' sDirectoryPath, optionally renaming the batch first. It then drops an empty "Ready.ok" file
    ''' into the copy.
    ''' </summary>
    Public Function BatchCopyToFileSystem(ByVal sDirectoryPath As String, ByVal sRenameBatch As String, ByRef errMsg As String) As Boolean
        Try

            If Not IO.Directory.Exists(sDirectoryPath) Then
                errMsg = "BatchCopyToFileSystem: Directory no exists: " & sDirectoryPath
                Return False
            End If

            ' "[BatchName]" is replaced case-insensitively. The remaining template is then checked
            ' and resolved against page 1 of the first entry in Documents, so a rename needs at
            ' least one document.
            If sRenameBatch <> "" Then
                sRenameBatch = Replace(sRenameBatch, "[BatchName]", BatchName, , , vbTextCompare)
                If Documents.Count = 0 OrElse Not Documents(0).FieldCheckDecipherString(sRenameBatch, 1) Then
                    errMsg = "BatchCopyToFileSystem.Failed DecipheringString: " & sRenameBatch
                    Return False
                End If
                sRenameBatch = Documents(0).FieldDecipherString(sRenameBatch, 1)
                ' The batch is renamed before the target path is built, so the copy uses the new
                ' BatchName.
                If Not BatchRename(sRenameBatch, errMsg) Then
                    Return False
                End If
            End If

            ' A trailing separator is guaranteed because the fallback names below are built by
            ' plain string concatenation, not by Path.Combine.
            If Right(sDirectoryPath, 1) <> IO.Path.DirectorySeparatorChar Then
                sDirectoryPath &= IO.Path.DirectorySeparatorChar
            End If

            Dim newPath As String = IO.Path.Combine(sDirectoryPath, BatchName)
            Dim counter As Integer = 0

            ' Collisions get a four-digit suffix. For example, if "B" and "B_0001" exist, counter
            ' reaches 2 and the target is "B_0002". After 9999 attempts each pass instead tries
            ' "B_9999_" followed by the current timestamp, recomputed on every loop.
            While IO.Directory.Exists(newPath)
                counter += 1

                If counter > 9999 Then

                    newPath = $"{sDirectoryPath}{BatchName}_9999_{Now.ToString("yyyy-MM-dd HH.mm.ss")}"

                Else

                    newPath = $"{sDirectoryPath}{BatchName}{If(counter = 0, "", $"_{StrDup(4 - Len(counter.ToString), "0")}{counter}")}"

                End If

            End While

            If IO.Directory.Exists(newPath) Then
                errMsg = "ckBatch.BatchCopyToFileSystem: Target Folder already exists: " & newPath
                Return False
            End If

            ' Both branches save with the same argument. The flag is cleared before the save and
            ' stays cleared afterwards.
            If bPreventSaving Then
                bPreventSaving = False
                BatchSave(False)
            Else
                BatchSave(False)
            End If

            ' A failed copy returns False without setting errMsg.
            If Not Functions.ckConfig.DirectoryCopy(WorkingPath, newPath) Then
                Return False
            End If

            ' The empty marker file is written last, only after the whole folder copy has
            ' succeeded.
            IO.File.WriteAllText(IO.Path.Combine(newPath, "Ready.ok"), "")

            Return True

        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            errMsg = "ckBatch.BatchCopyToFileSystem: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the workset option is enabled, deletes this batch's folder under the configured input
    ''' folder, recursively. When the option is off it does nothing and returns True.
    ''' </summary>
    Public Function BatchRemoveLockedFolders(ByRef errMsg As String) As Boolean
        Dim ChkRemoveLocked As Boolean
        Dim inputPath As String

        Try

            If Not BatchGetConfig(WorksetName, "chkInputDralanexBatches", ChkRemoveLocked, errMsg) Then
                Return False
            End If

            If Not ChkRemoveLocked Then
                Return True
            End If

            inputPath = ""
            ' The workset configuration supplies the input folder. The batch name is appended with
            ' a literal backslash.
            If Not BatchGetConfig(WorksetName, "txtInputFolder", inputPath, errMsg) Then
                Return False
            End If

            inputPath &= "\" & BatchName
            ' A missing folder returns False but leaves errMsg unchanged.
            If Not IO.Directory.Exists(inputPath) Then
                Return False
            End If

            System.IO.Directory.Delete(inputPath, True)

            Return True

        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            errMsg = "ckBatch.BatchRemoveLockedFolders: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Publishes with a new token source that nothing else holds, so this overload cannot be
    ''' cancelled.
    ''' </summary>
    Public Function BatchPublish(ByVal exportTempPath As String, ByRef docOrderError As Long, ByRef pageOrderError As Long, ByRef fieldNameError As String, ByRef errMsg As String) As Boolean
        Dim cancelToken As New CancellationTokenSource()
        Return BatchPublish(exportTempPath, docOrderError, pageOrderError, fieldNameError, cancelToken, errMsg)
    End Function

    ''' <summary>
    ''' Runs the publish steps strictly in sequence and stops at the first one that fails.
    ''' currentBlock records the step in progress, so an exception message names where it happened.
    ''' Reordering, splitting and removing documents all happen before the per-document loop, so the
    ''' positions used there refer to the reshaped batch.
    ''' </summary>
    Public Function BatchPublish(ByVal exportTempPath As String, ByRef docOrderError As Long, ByRef pageOrderError As Long, ByRef fieldNameError As String, ByRef cancelToken As CancellationTokenSource, ByRef errMsg As String) As Boolean
        Dim currentBlock As String = ""
        Try

            If Not BatchPublishPreValidation(errMsg) Then Return False

            currentBlock = "CheckDestinations"
            ' The destination check is skipped when running as a service.
            If Not Functions.ckConfig.runningAsService AndAlso Not CheckPublishDestinations("Unknow", errMsg) Then
                Return False
            End If

            currentBlock = "ControlSize"
            ' Only the size control reports a failing document, through docOrderError.
            If Not BatchDocumentsControlSize(oThBatchReleaseInstructions.ExportKbLimitPerFile, docOrderError, errMsg) Then
                Return False
            End If

            'scripting
            currentBlock = "ScriptBatchRelease"
            If Not ScriptingFire("Batch_Release", Nothing, Nothing, False, errMsg, docOrderError, pageOrderError, fieldNameError) Then
                Return False
            End If

            ' The page count for the cloud event uses the same blank-page setting as the exports.
            If Not ThGdip.oUserCredential.AddEventOnCloud("Publish", BatchPagesCount(oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel), "", WorksetName, errMsg) Then
                Return False
            End If

            currentBlock = "RecognizeOnPublish"
            ' Each recognition pass runs only when a recognition library is set for that timing.
            ' It shares the caller's cancel token.
            If RecognitionLibraryCheckByRecognitionTime("OnPublish") AndAlso Not BatchDocumentsRecognizeAndExtractData("OnPublish", cancelToken, errMsg) Then
                Return False
            End If

            currentBlock = "RecognizeOnPublishPost"
            If RecognitionLibraryCheckByRecognitionTime("OnPublishPost") AndAlso Not BatchDocumentsRecognizeAndExtractData("OnPublishPost", cancelToken, errMsg) Then
                Return False
            End If

            currentBlock = "DocumentReorder"
            If Not BatchDocumentsReorder(oThBatchReleaseInstructions.ExportReorderDocumentCriteria, errMsg) Then
                Return False
            End If

            currentBlock = "PageReorder"
            If Not BatchPagesReorder(oThBatchReleaseInstructions.ExportReorderPagesCriteria, errMsg) Then
                Return False
            End If

            currentBlock = "DocumentSplit"
            If Not BatchDocumentsSeparate(docOrderError, pageOrderError, errMsg) Then
                Return False
            End If

            currentBlock = "SeparateEachNPages"
            ' Cutting into fixed-size pieces is off when the setting is 0 or negative.
            If oThBatchReleaseInstructions.ExportCutEachNPages > 0 Then
                If Not BatchDocumentsSeparateEachNPages(oThBatchReleaseInstructions.ExportCutEachNPages, oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, errMsg) Then
                    Return False
                End If
            End If

            currentBlock = "RemoveDocumentsWithoutPages"
            If Not oThBatchReleaseInstructions.ExportAllowDocumentWithoutPages Then
                If Not BatchDocumentsRemoveWithNoVisiblePages(errMsg) Then
                    Return False
                End If
            End If

            With oThBatchReleaseInstructions
                ' The per-document loop runs only when at least one export destination is enabled.
                ' The full-batch copy further below is controlled separately.
                If .ExportToFileSystem OrElse .ExportToFTP OrElse .ExportToSQL OrElse .ExportToSharepoint OrElse .ExportToThuban OrElse .ExportToAmazon OrElse .ExportToEmail Then
                    For dx As Integer = 1 To Documents.Count
                        ' Cancellation is checked before each document. Documents published
                        ' earlier in the loop stay published when it stops.
                        If (cancelToken.IsCancellationRequested) Then
                            TrackLog("DRALANEX", "BatchPublish", 1, 1, "Recognition cancelled by user!")
                            Return False
                        End If

                        currentBlock = "PublishDoc(" & dx & ")"

                        Dim oThDocument As ThDocument = DocumentGet(dx)

                        If oThDocument.DocumentState <> "RELEASED" Then

                            ' Each document gets its own copy of the release settings. Changes the
                            ' Batch_DocumentPublish script makes to thConfig apply only to that
                            ' document's publish.
                            Dim thConfig As ckWorksetConfig = Me.oThBatchReleaseInstructions.Clone()
                            Dim scriptCancel As Boolean = False
                            Dim scriptMsg As String = ""
                            Dim errorDocumentOrder As Integer = 0
                            Dim errorDocumentPageOrder As Integer = 0
                            Dim errorFieldName As String = ""

                            Dim scriptSuccess As Boolean = ScriptingFire("Batch_DocumentPublish", oThDocument, Nothing, thConfig, scriptCancel, scriptMsg, errorDocumentOrder, errorDocumentPageOrder, errorFieldName)

                            If Not scriptSuccess Then
                                ' The script message is prepended to whatever errMsg already
                                ' holds.
                                errMsg = "Scripting.Batch_DocumentPublish: " & scriptMsg & errMsg
                                Return False
                            End If

                            ' A script that succeeds but sets scriptCancel stops the publish with
                            ' False and no message.
                            If scriptCancel Then
                                Return False
                            End If

                            If Not oThDocument.DocumentPublish(thConfig, errMsg) Then
                                docOrderError = oThDocument.DocumentOrder
                                errMsg = "Doc " & docOrderError & vbCrLf & errMsg
                                Return False
                            End If

                        End If
                    Next
                End If
            End With

            currentBlock = "PublishBatch"

            ' The whole-batch copy runs after all documents are exported, using its own path and
            ' rename template.
            If oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchComplete Then
                If Not BatchCopyToFileSystem(oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchCompletePath, oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchCompleteRename, errMsg) Then
                    Return False
                End If
            End If

            'scripting
            currentBlock = "ScriptBatchReleased"
            If Not ScriptingFire("Batch_Released", Nothing, Nothing, False, errMsg, docOrderError, pageOrderError, fieldNameError) Then
                Return False
            End If

            ' The return value is ignored, so a failed folder removal does not fail the publish,
            ' though it may leave a message in errMsg.
            BatchRemoveLockedFolders(errMsg)

            BatchSave(False)

            BatchPublishRegisterLog()

            Return True

        Catch ex As Exception

            Functions.ckConfig.TrackEx(ex)
            errMsg = "Batch_ExportDocuments." & currentBlock & ": " & ex.Message
            ' The batch is still saved after an exception, so steps already applied to documents
            ' are persisted.
            BatchSave(False)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Sends the "Published" cloud event and writes a success log line with document and page
    ''' counts and the average seconds per page since the batch was created. Failures are logged and
    ''' reported only through the return value.
    ''' </summary>
    Public Function BatchPublishRegisterLog() As Boolean
        Try
            Dim pagesCount As Integer = BatchPagesCount(oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel)
            ' The elapsed time is measured in whole seconds from BatchDateCreation to the current
            ' time.
            Dim secondsSinceCreate As Long = DateDiff(DateInterval.Second, BatchDateCreation, Now)
            ' For example, 600 seconds over 120 pages gives 5, formatted as "5.00". With zero
            ' pages the value is 0 and no division happens.
            Dim secondsPerPage As Double = If(pagesCount > 0, secondsSinceCreate / pagesCount, 0.0)
            ' Invariant culture keeps "." as the decimal separator whatever the machine's locale.
            Dim secondsPerPageStr As String = secondsPerPage.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
            Dim errMsg As String = String.Empty

            If Not ThGdip.oUserCredential.AddEventOnCloud("Published", pagesCount, "", WorksetName, errMsg) Then
                ThGdip.DralanexTrackLog("DRALANEX", "BatchPublish", 3, 0, $"Workset: {WorksetName} Batch: {BatchName} AddEventOnCloud falló. errMsg: {errMsg}")
                Return False
            End If

            ThGdip.DralanexTrackLog("DRALANEX", "BatchPublish", 3, 1, $"Workset: {WorksetName} Batch: {BatchName} Origin: {batchOriginName} Ok " &
                       $"Docs: {DocumentsCount()} Pages: {pagesCount} Sec/Pages: {secondsPerPageStr}")

            Return True

        Catch ex As Exception
            ' A failure while logging the exception is swallowed, so this method only ever reports
            ' an error through its return value.
            Try
                ThGdip.DralanexTrackLog("DRALANEX", "BatchPublish", 3, 0, $"Workset: {WorksetName} Batch: {BatchName} Excepción: {ex.Message}")
            Catch

            End Try

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Converts each document into a base64 file plus name/value fields. ckDocuments is replaced at
    ''' the start, so after a failure it holds only the documents converted so far.
    ''' </summary>
    Public Function BatchPublish2CkObjects(ByRef ckDocuments As List(Of CkDocumentBase64), ByRef errMsg As String) As Boolean
        Try
            ckDocuments = New List(Of CkDocumentBase64)

            For dx As Integer = 1 To Documents.Count
                Dim oThDocument As ThDocument = DocumentGet(dx)

                Dim ckDoc As New CkDocumentBase64

                ' When the document's file path is missing or the file does not exist, the
                ' document is assembled first with its parent batch's release settings. It is then
                ' read again from DocumentFilePath.
                If oThDocument.DocumentFilePath Is Nothing OrElse Not IO.File.Exists(oThDocument.DocumentFilePath) Then

                    Dim exportFullTempPath As String = ""

                    If Not oThDocument.DocumentAssemble(oThDocument.BatchParentGet().oThBatchReleaseInstructions, exportFullTempPath, errMsg) Then
                        Return False
                    End If
                End If

                ckDoc.Base64 = ThGdip.ConversionsFileToBase64(oThDocument.DocumentFilePath)
                ' GetExtension includes the leading dot, so a PDF yields ".PDF".
                ckDoc.Extension = UCase(IO.Path.GetExtension(oThDocument.DocumentFilePath))

                ckDoc.Fields = New List(Of CkDocumentFields)

                For Each oThField In oThDocument.Fields
                    Dim ckFlds As New CkDocumentFields
                    ckFlds.FieldName = oThField.FieldName
                    ckFlds.FieldValue = oThField.FieldValue

                    ckDoc.Fields.Add(ckFlds)
                Next

                ' Only the first page returned here contributes page-level fields.
                Dim oThDocumentPages As List(Of ThDocumentPage) = oThDocument.PagesGetForward(oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, 1, 1)
                If oThDocumentPages.Count > 0 Then

                    For Each oThFld In oThDocumentPages(0).Fields

                        Dim fieldFound As Boolean = False

                        For Each ckFlds In ckDoc.Fields
                            ' Page fields are added only when no document field has the same name,
                            ' compared case-insensitively. For example, if the document has "Name"
                            ' and page one has "Name" and "Date", the document's Name is kept and
                            ' Date is taken from the page.
                            If oThFld.FieldName = ckFlds.FieldName Then fieldFound = True
                        Next

                        If Not fieldFound Then
                            Dim ckFlds As New CkDocumentFields
                            ckFlds.FieldName = oThFld.FieldName
                            ckFlds.FieldValue = oThFld.FieldValue

                            ckDoc.Fields.Add(ckFlds)
                        End If

                    Next
                End If

                ckDocuments.Add(ckDoc)

            Next

            Return True

        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            errMsg = "Batch_PublishDocuments2CkObj." & ex.Message
            Return False
        End Try
    End Function

End Class
