' Operations on a whole batch. It deletes the batch's working folder, runs page recognition either
' one page at a time or in parallel, and restructures documents. Restructuring covers removing
' blank or hidden pages, merging or deleting documents that have no visible pages, cutting
' documents where field values change, enforcing a size limit per part, splitting every N pages,
' and grouping documents that share a criteria value. Merges, cuts and deletions change the
' document and page indexes, so the restructuring methods restart their scan from the first
' document after each change, either through a Do loop or by calling themselves again. Several
' methods hold bPreventSaving at True while they work and restore the caller's value in Finally.
' Option Compare Text makes every string `<>` and `=` below ignore case, including the field scope
' checks and the field value comparisons.
Option Compare Text

Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO
Imports Functions
Imports Functions.ckConfig
Imports Functions.ckMime
Imports System.Xml.Serialization
Imports talvaTia
Imports MelnoRo
Imports System.Drawing.Text
Imports DralanexOCR
Imports MelnoRo.Localizations

Partial Public Class ThBatch
    Inherits ckBatch

#Region "Batch"

    ''' <summary>
    ''' Returns False without changing anything when the working folder does not exist. Otherwise it
    ''' records the DELETING state and saves it before any file is removed. With deleteParentFolder
    ''' False, only that state change happens. WorkingPath is joined to the file name directly, so
    ''' it must end with a path separator.
    ''' </summary>
    Public Function BatchDelete(Optional ByVal deleteParentFolder As Boolean = True, Optional ByRef errMsg As String = "") As Boolean
        Try
            If Not Directory.Exists(WorkingPath) Then
                Return False
            Else
                Me.BatchState = "DELETING"
                BatchSave(False)


                If deleteParentFolder Then
                    If File.Exists(WorkingPath & "BatchDefinition.xml") Then
                        File.Delete(WorkingPath & "BatchDefinition.xml")
                    End If
                    ckConfig.DirectoryDeleteAsync(WorkingPath)
                End If

            End If
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "BatchDelete: " & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Recognition"


    ''' <summary>
    ''' Clears the batch-level halt flag and message and asks every document to clear its own. It
    ''' always returns True. Recognition calls it before it starts and again in Finally, so halt
    ''' flags from one run never carry into the next.
    ''' </summary>
    Function RecoStateClean() As Boolean
        Me.RecoHalt = False
        Me.RecoHaltMsg = ""

        For Each oDocument In Me.Documents
            oDocument.RecoCleanState()
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reports whether recognition was halted anywhere. It checks the batch first, then each
    ''' document, then that document's pages, and errMsg takes the message of the first halt found.
    ''' With no halts it returns False and leaves errMsg empty.
    ''' </summary>
    Function RecoStateGet(ByRef errMsg As String) As Boolean
        errMsg = ""

        If Me.RecoHalt Then
            errMsg = Me.RecoHaltMsg
            Return True
        End If

        For Each oDoc In Me.Documents
            If oDoc.RecoHalt Then
                errMsg = oDoc.RecoHaltMsg
                Return True
            End If

            For Each oPage In oDoc.Pages
                If oPage.RecoHalt Then
                    errMsg = oPage.RecoHaltMsg
                    Return True
                End If
            Next
        Next

        Return False
    End Function
    ''' <summary>
    ''' Recognizes every page returned by the unfiltered page list. Afterwards, any halt flag raised
    ''' by the batch, a document or a page turns the whole run into a failure before the
    ''' Batch_DocumentsRecognized script fires.
    ''' </summary>
    Function BatchDocumentsRecognizeAndExtractData(ByVal recognitionStage As String, ByRef cancelToken As CancellationTokenSource, ByRef errMsg As String) As Boolean
        Dim prevState = Me.bPreventSaving
        Me.bPreventSaving = True
        Try
            Me.RecoHaltProtection = True
            RecoStateClean()
            Dim thePagesList As List(Of ThDocumentPage) = Nothing
            Dim sFilterErr As String = ""
            If Not Me.BatchPagesGetFilter("", "", "", thePagesList, sFilterErr) Then
                ' No visible page leaves nothing to recognize; only a failed filter is an error.
                If sFilterErr = "" Then Return True
                errMsg = "List of pages could not be created: " & sFilterErr
                Return False
            End If
            ' The thread count comes from the release instructions; zero or negative values become
            ' 1, which selects the sequential path.
            Dim RecognitionThreads As Integer = Me.oThBatchReleaseInstructions.RecognitionThreads
            If RecognitionThreads < 1 Then RecognitionThreads = 1

            Dim currentLibrary As ThImgRecognitionConfig = Nothing
            Dim currentTemplate As ThImgRecognitionTemplate = Nothing
            ' The parallel path is used only when more than one thread is allowed and there is
            ' more than one page to share between them.
            If RecognitionThreads > 1 AndAlso thePagesList.Count > 1 Then

                ckCPUmonitor.threadRequest(Me.WorksetName, "BatchRecognition", IIf(Me.oJobRequest Is Nothing, 2, 3)) 'Defaults to 2 on worksets, 3 on jobs

                ' One scheduler is shared by all the factories created below, so at most
                ' RecognitionThreads pages are recognized at the same time.
                Dim limitedScheduler As New LimitedConcurrencyLevelTaskScheduler(RecognitionThreads)

                Dim tasks As New List(Of Task)()
                For Each oPage In thePagesList


                    Dim newTask As Task
                    Dim factory As New TaskFactory(limitedScheduler)
                    ' Each task gets an empty error string, so a page failure reaches the caller
                    ' only through the halt flags read by RecoStateGet. currentLibrary and
                    ' currentTemplate are closure variables shared by all tasks. The token only
                    ' stops tasks that have not started yet; if any task is cancelled or faults,
                    ' WaitAll throws an AggregateException, which the Catch below turns into
                    ' False.
                    newTask = factory.StartNew(Sub()
                                                   oPage.RecognizePageWithLibrary(Me.oImageRecognitionLibrary, recognitionStage, currentLibrary, currentTemplate, "", True, , "")
                                               End Sub, cancelToken.Token)
                    tasks.Add(newTask)
                Next
                Task.WaitAll(tasks.ToArray())
            Else
                ' Cancellation is checked before each page, so the page being recognized always
                ' finishes. errMsg is passed to every page and may be overwritten by each one in
                ' turn.
                For Each oPage In thePagesList
                    If cancelToken.IsCancellationRequested Then
                        TrackLog("DRALANEX", "BatchDocumentsRecognizeAndExtractData", 1, 1, "Recognition cancelled by user!")
                        Return False
                    End If
                    oPage.RecognizePageWithLibrary(Me.oImageRecognitionLibrary, recognitionStage, currentLibrary, currentTemplate, "", True, , errMsg)
                Next
            End If

            ' Runs before the Finally clears the flags, which is why the halt message can still be
            ' read here.
            If RecoStateGet(errMsg) Then
                Return False
            End If

            If Not ScriptingFire("Batch_DocumentsRecognized", , , False, errMsg, , , 0) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "BatchDocumentsRecognizeAndExtractData: " & ex.Message
            Return False
        Finally
            RecoStateClean()
            Me.RecoHaltProtection = False
            Me.bPreventSaving = prevState
        End Try
    End Function
#End Region

#Region "Documents"

    ''' <summary>
    ''' Adds a PDF layer to the pages that lack one. When the filter fails or yields nothing, it
    ''' returns True as if there were nothing to do, though errMsg may still hold the filter's
    ''' message. On an exception it returns the Function's default, False.
    ''' </summary>
    Function BatchDocumentsPDFLayerCreate(ByRef errMsg As String) As Boolean
        Try
            Dim thePagesList As List(Of ThDocumentPage)
            If Not Me.BatchPagesGetFilter("WithoutPDFLayer", , , thePagesList, errMsg) Then
                Return True
            End If

            Return ThImgOps.ThGdip.PdfLayerCreate(thePagesList, Me.oThBatchReleaseInstructions, 2, errMsg)
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "BatchDocumentsPDFLayerCreate: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Deletes every page that is not visible or is hidden. Indexes are 1-based and shift after
    ''' each deletion, so the scan restarts from the first document. For example, a document with
    ''' pages 1 to 3 where page 2 is hidden loses page 2, and the rescan sees two visible pages and
    ''' exits.
    ''' </summary>
    Function BatchDocumentsDeleteBlankAndHiddenPages(ByRef errMsg As String) As Boolean
        Dim oDoc As ThDocument
        Dim oPage As ThDocumentPage
        Try
            Do
                For DocIndex As Integer = 1 To Me.Documents.Count
                    oDoc = Me.DocumentGet(DocIndex)
                    For PagIndex As Integer = 1 To oDoc.PagesAllCount
                        oPage = oDoc.PageGet(PagIndex)
                        If Not oPage.PageisVisible OrElse oPage.PageHidden Then
                            If oDoc.PageDeleteRefObj(oPage, errMsg) Then
                                Continue Do
                            Else
                                Return False
                            End If
                        End If
                    Next
                Next

                Exit Do
            Loop


            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "BatchDocumentsDeleteBlankAndHiddenPages: " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Merges each document whose filtered page count is zero into the previous document, or into
    ''' the next one when it is the first. A lone empty document matches neither branch and is kept.
    ''' After each merge the scan restarts; for documents 1, 2 and 3 with document 1 empty, it
    ''' merges 1 into 2 and rescans.
    ''' </summary>
    Function DocumentsWithNoVisiblePagesFusion(ByRef errMsg As String) As Boolean
        Do
            Try

                For DocIndex As Integer = 1 To Me.Documents.Count
                    Dim doc = Me.DocumentGet(DocIndex)
                    If doc.PagesCount(Me.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel) = 0 Then

                        'Merge with the prev document or the next one
                        If doc.DocumentOrder > 1 Then
                            If Not Me.DocumentMerge(doc.DocumentOrder, doc.DocumentOrder - 1, errMsg) Then
                                Return False
                            Else
                                Continue Do
                            End If
                        ElseIf doc.DocumentOrder < Me.Documents.Count Then
                            If Not Me.DocumentMerge(doc.DocumentOrder, doc.DocumentOrder + 1, errMsg) Then
                                Return False
                            Else
                                Continue Do
                            End If
                        End If
                    End If
                Next

                Exit Do
            Catch ex As Exception
                TrackEx(ex)
                errMsg = "ThBatch.Batch_DocumentsRemoveWithNoVisiblePages : " & ex.Message
                Return False
            End Try
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Deletes documents with no page that is both visible and not hidden. It uses the page flags
    ''' directly rather than the blank-page byte-per-pixel filter used by the fusion method above.
    ''' </summary>
    Function BatchDocumentsRemoveWithNoVisiblePages(ByRef errMsg As String) As Boolean
        Do
            Try
                For DocIndex As Integer = 1 To Me.Documents.Count
                    Dim visibles As Integer = 0
                    Dim doc = Me.DocumentGet(DocIndex)
                    For pagIndex As Integer = 1 To doc.PagesAllCount
                        Dim pag = doc.PageGet(pagIndex)
                        If pag.PageisVisible AndAlso Not pag.PageHidden Then
                            visibles += 1
                        End If
                    Next

                    If visibles = 0 Then
                        If Not Me.DocumentDelete(doc.DocumentOrder, errMsg) Then
                            Return False
                        Else
                            Continue Do
                        End If
                    End If
                Next

                Exit Do
            Catch ex As Exception
                TrackEx(ex)
                errMsg = "ThBatch.Batch_DocumentsRemoveWithNoVisiblePages : " & ex.Message
                Return False
            End Try
        Loop

        Return True
    End Function

#Region "Separate"
    ''' <summary>
    ''' Cuts unprotected documents at each page whose field values differ from the document's own
    ''' values. Batch_DocumentsSeparate fires again at the start of every pass, including each
    ''' rescan after a cut. Batch_DocumentsSeparated fires once, after the last pass.
    ''' </summary>
    Function BatchDocumentsSeparate(ByRef docOrderError As Long, ByRef pageOrderError As Long, ByRef errMsg As String) As Boolean
        Dim prevState = Me.bPreventSaving
        Me.bPreventSaving = True
        Try
            Do
                If Not ScriptingFire("Batch_DocumentsSeparate", , , False, errMsg, docOrderError, pageOrderError) Then
                    Return False
                End If

                For i As Integer = 1 To Me.Documents.Count
                    Dim doc = Me.DocumentGet(i)
                    If Not doc.DocumentProtected Then
                        For j As Integer = 1 To doc.PagesAllCount
                            Dim page = doc.PageGet(j)
                            If page.PageisVisible AndAlso Not page.PageHidden Then
                                ' A page is a candidate only if it has fields, is not the first
                                ' page, and the rewind count from its position is above 1.
                                If page.Fields.Count > 0 AndAlso page.PageOrder > 1 AndAlso doc.PagesGetRewindCount(Me.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, page.PageOrder) > 1 Then
                                    Dim discrepancy = False
                                    For Each oField In page.Fields
                                        Dim oFieldDef As ThField = Nothing
                                        ' Fields without a definition are skipped. Fields of scope
                                        ' Page Temp and Batch are ignored. Every other field's
                                        ' page value is compared, ignoring case, with the document
                                        ' value at index 0.
                                        If Me.FieldGetDefinition(oField.FieldName, oFieldDef) AndAlso oFieldDef.FieldScope <> "Page Temp" AndAlso oFieldDef.FieldScope <> "Batch" AndAlso oField.FieldValue <> doc.FieldGetValue(oField.FieldName, 0) Then
                                            discrepancy = True
                                        End If
                                    Next

                                    If discrepancy Then
                                        ' The result of the cut is not checked; the scan restarts
                                        ' because the document list has changed.
                                        Me.DocumentCut(doc.DocumentOrder, page.PageOrder)
                                        Continue Do
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next

                Exit Do
            Loop
            If Not ScriptingFire("Batch_DocumentsSeparated", , , False, errMsg, docOrderError, pageOrderError) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThBatch.Batch_DocumentsSeparate: " & ex.Message
            Return False
        Finally
            Me.bPreventSaving = prevState
        End Try
    End Function
    ''' <summary>
    ''' This overload has no script events and skips neither protected documents nor invisible
    ''' pages. Page position comes from its own counter over Pages. It excludes only Page Temp
    ''' fields, so Batch scope fields count as discrepancies, and a field without a definition makes
    ''' it fail.
    ''' </summary>
    Function BatchDocumentsSeparate(ByRef errMsg As String) As Boolean
        Try
            Do
                For Each theDoc In Me.Documents
                    Dim index As Integer = 0
                    For Each oPage In theDoc.Pages
                        index += 1
                        If oPage.Fields.Count > 0 AndAlso index <> 1 Then
                            'Only cut if fields have changed
                            Dim discrepancy = False
                            For Each oField In oPage.Fields
                                Dim oFieldDef As ThField = Nothing
                                If Me.FieldGetDefinition(oField.FieldName, oFieldDef) Then
                                    If oFieldDef.FieldScope <> "Page Temp" AndAlso oField.FieldValue <> theDoc.FieldGetValue(oField.FieldName, 0) Then
                                        discrepancy = True
                                    End If
                                Else
                                    errMsg = "Batch_SeparateDocuments : Field " & oField.FieldName & "Definition not found"
                                    Return False
                                End If
                            Next

                            If discrepancy Then
                                Me.DocumentCut(theDoc.DocumentOrder, oPage.PageOrder)
                                Dim nuevodoc = Me.DocumentGet(theDoc.DocumentOrder + 1)

                                ' Restarts the scan, because the For Each loops are walking
                                ' collections the cut has just changed.
                                Continue Do
                            End If
                        End If
                    Next
                Next

                Exit Do
            Loop
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "Batch_SeparateDocuments : " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits each document into parts wherever a field value differs from the previous page, and
    ''' fails when any part reaches kbSizeLimit. A limit of 0 turns the check off. Each visible page
    ''' counts as PageSize times 1.1, rounded when stored into the Long.
    ''' </summary>
    Function BatchDocumentsControlSize(ByVal kbSizeLimit As Long, ByRef lErrorDocOrder As Long, ByRef errMsg As String) As Boolean
        Try
            If kbSizeLimit = 0 Then
                Return True
            Else
                For Each oDoc In Me.Documents
                    Dim partesDoc As Long = 1
                    Dim accumSize As Long = 0
                    For page = 1 To oDoc.PagesAllCount
                        Dim oPage As ThDocumentPage = oDoc.PageGet(page)
                        If oPage.PageisVisible AndAlso Not oPage.PageHidden Then
                            Dim discrepancy As Boolean = False
                            For Each oField In oPage.Fields
                                Dim oFieldDef As ThField = Nothing
                                If Me.FieldGetDefinition(oField.FieldName, oFieldDef) Then
                                    ' Compares the page's value with the value at page - 1 by raw
                                    ' index, even when that previous page is hidden.
                                    If oFieldDef.FieldScope <> "Page Temp" AndAlso page > 1 AndAlso oDoc.FieldGetValue(oField.FieldName, page) <> oDoc.FieldGetValue(oField.FieldName, page - 1) Then
                                        Me.TrackLog("DRALANEX", "ckBatch.SizeCtrl", 1, 1, "DocAnterior[Pag" & page - 1 & "]: " & oDoc.FieldGetValue(oField.FieldName, page - 1) & "   DocNuevo[Pag" & page & "]: " & oDoc.FieldGetValue(oField.FieldName, page) & " FieldName: " & oField.FieldName)
                                        discrepancy = True
                                    End If
                                Else
                                    errMsg = "Batch_SeparateDocuments : Field " & oField.FieldName & "Definition not found"
                                    Return False
                                End If
                            Next


                            If discrepancy Then
                                ' A changed field closes the current part: it is tested with >=,
                                ' so reaching the limit exactly fails, and then the new part
                                ' starts with this page's size. For example, with a limit of 100,
                                ' three pages of 40000 bytes in one part give 132000 / 1024 =
                                ' 128.9, which is reported as 129/100.
                                If ((accumSize / 1024)) >= kbSizeLimit Then
                                    lErrorDocOrder = oDoc.DocumentOrder
                                    errMsg = "Doc: " & oDoc.DocumentOrder & " Parte " & partesDoc & vbNewLine & ckLocalizations.ThDocumentReleaseSizeLimitExceded & " " & CInt(accumSize / 1024) & "/" & kbSizeLimit
                                    Return False
                                End If
                                accumSize = oPage.PageSize * 1.1 'We add 1.1 to leave a 10% margin for file format overhead
                                partesDoc += 1
                            Else
                                accumSize = accumSize + (oPage.PageSize * 1.1) 'We add 1.1 to leave a 10% margin for file format overhead
                            End If


                        End If
                    Next


                    ' Checks the last part of each document, which no discrepancy has closed. On
                    ' an exception the Function returns its default, False.
                    If ((accumSize / 1024)) >= kbSizeLimit Then
                        lErrorDocOrder = oDoc.DocumentOrder
                        errMsg = "Doc: " & oDoc.DocumentOrder & vbNewLine & ckLocalizations.ThDocumentReleaseSizeLimitExceded & " " & CInt(accumSize / 1024) & "/" & kbSizeLimit
                        Return False
                    End If

                Next
                Return True
            End If
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThBatch.Batch_DocumentsControlSize : " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Splits any document with more than cutEachNPages filtered pages. A value of 0 or less does
    ''' nothing, and only then is bPreventSaving left untouched; its previous value is restored in
    ''' every case.
    ''' </summary>
    Function BatchDocumentsSeparateEachNPages(ByVal cutEachNPages As Integer, ByVal filterBlankPages As Decimal, ByRef errMsg As String) As Boolean
        Dim prevState = Me.bPreventSaving
        Try
            If cutEachNPages > 0 Then
                Me.bPreventSaving = True
                For Each oDoc In Me.Documents
                    If oDoc.PagesCount(filterBlankPages) > cutEachNPages Then
                        ' Takes the first N+1 filtered pages and cuts at the last of them, since
                        ' Item is 0-based. For example, with N = 5 a 12-page document becomes 5
                        ' pages plus 7, and the recursive call then splits the 7 into 5 plus 2.
                        Dim cutPoint = oDoc.PagesGetForward(filterBlankPages, 1, cutEachNPages + 1).Item(cutEachNPages).PageOrder
                        If Not Me.DocumentCut(oDoc.DocumentOrder, cutPoint, True, errMsg) Then
                            Return False
                        Else
                            ' Each cut restarts from the first document through recursion. Nested
                            ' calls restore True, and only the outermost Finally restores the
                            ' caller's value.
                            Return BatchDocumentsSeparateEachNPages(cutEachNPages, filterBlankPages, errMsg)
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThBatch.Batch_DocumentsSeparateEachNPages : " & ex.Message

            Return False
        Finally
            Me.bPreventSaving = prevState
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Groups documents rather than sorting them. For each unprotected document i, the first later
    ''' unprotected document with the same deciphered criteria value is merged into i, and the
    ''' method restarts. An empty criteria does nothing. For example, values A, B, A become a
    ''' combined A followed by B.
    ''' </summary>
    Public Function BatchDocumentsReorder(Optional ByVal reorderCriteria As String = "", Optional ByRef errMsg As String = "") As Boolean
        Try
            If reorderCriteria = "" Then
                Return True
            Else
                For i = 1 To Me.DocumentsCount
                    Dim doc = Me.DocumentGet(i)
                    If Not doc.DocumentProtected Then
                        Dim OrderValue = doc.FieldDecipherString(reorderCriteria, 0)


                        For j = i + 1 To Me.DocumentsCount
                            'Check order value renewing every time as each fusion changes the order
                            If Not Me.DocumentGet(j).DocumentProtected AndAlso OrderValue = Me.DocumentGet(j).FieldDecipherString(reorderCriteria, 0) Then 'Fusion documents prior to first others
                                If Not Me.DocumentMerge(j, i, errMsg) Then
                                    Return False
                                Else
                                    Return BatchDocumentsReorder(reorderCriteria, errMsg)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThBatch.Batch_PagesReorderGroup: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the page's 1-based number across the whole batch. For example, page 2 of document 2,
    ''' after a 3-page document 1, is page 5. Earlier documents are counted with PagesCount() at its
    ''' default filter. On an exception it logs the error and returns 0.
    ''' </summary>
    Public Function BatchPageGetOrder(ByVal oPage As ThDocumentPage) As Integer
        Try
            Dim Pagina As Integer = 0
            Dim PadreOrder As Integer = oPage.DocumentParentGet.DocumentOrder
            'Vemos el numero de página de todos los documentos previos
            For theDoc = 1 To PadreOrder - 1
                Pagina += Me.DocumentGet(theDoc).PagesCount()
            Next
            Pagina += oPage.PageOrder

            Return Pagina
        Catch ex As Exception
            TrackEx(ex)
            TrackLog("DRALANEX", "ckBatch.GetOrder", 1, 1, ex.Message)
        End Try
    End Function

#End Region

End Class
