' Carries out batch-level work for ThBatch on its documents, pages and fields. This covers moving,
' reordering, filtering and counting pages; cutting, merging, cloning, deleting and adding
' documents; picking a name for a new batch folder; and looking up field definitions and batch
' field values. Documents are reached through DocumentGet by their DocumentOrder. When a document
' is inserted or removed mid-list, the orders of the others are shifted so they stay consecutive,
' and DocumentCut, DocumentMerge and DocumentDelete then persist through BatchSave. The page
' filters build on BatchPagesGetAll, and blank pages are judged by the byte-per-pixel threshold in
' oThBatchReleaseInstructions. Option Compare Text makes the string = and Select Case comparisons
' here case-insensitive.
Option Compare Text

Imports System.IO
Imports Functions.ckConfig
Imports Newtonsoft.Json
Imports OpenPop.Mime.Decode
Imports SoftekBarcodeNet
Imports DraviVo.ThBatch
Imports OpenPop.Pop3
Imports System.Management
Imports System.Drawing.Imaging
Imports OpenPop.Mime
Imports OpenPop.Common.Logging
Imports System.Data.SqlClient
Imports DraviVo.ThImgOps.ThGdip

Partial Public Class ThBatch
    Inherits talvaTia.ckBatch

    ''' <summary>
    ''' Moves one page to the position of another. The protection check comes first, so a protected
    ''' source or target changes nothing. Within one document, PageMove reorders in place. Across
    ''' documents, the page is first added to the target at oPageTo's order and only then deleted
    ''' from the source, so a failed add leaves the source untouched.
    ''' </summary>
    Public Overloads Function BatchPagesMove(ByVal oPageFrom As ThDocumentPage, ByVal oPageTo As ThDocumentPage, Optional ByRef errMsg As String = "") As Boolean
        Try
            If oPageFrom.DocumentParentGet.DocumentProtected OrElse oPageTo.DocumentParentGet.DocumentProtected Then
                errMsg = "Document protected cannot be changed"
                BatchPagesMove = False
                Exit Function
            End If
            If oPageFrom.DocumentParentGet Is oPageTo.DocumentParentGet Then
                BatchPagesMove = oPageFrom.DocumentParentGet.PageMove(oPageFrom.PageOrder, oPageTo.PageOrder, "")
            Else
                Dim oDocTo As ThDocument = oPageTo.DocumentParentGet
                Dim oDocFrom As ThDocument = oPageFrom.DocumentParentGet
                Dim ListPagesImage As New List(Of ThDocumentPage)
                ListPagesImage.Add(oPageFrom)
                If Not oDocTo.PagesAdd(ListPagesImage, oPageTo.PageOrder, errMsg) Then
                    BatchPagesMove = False
                    Exit Function
                Else
                    BatchPagesMove = oDocFrom.PageDelete(oPageFrom.PageOrder, False, errMsg)
                End If

            End If

        Catch er As Exception
            TrackEx(er)
            errMsg = "ThBatch.BatchPagesMove: " & er.Message
            BatchPagesMove = False
        End Try
    End Function
    ''' <summary>
    ''' Applies PagesReorder to every unprotected document, then fires the Batch_PagesReordered
    ''' script. An empty criteria string returns True at once and fires no script.
    ''' </summary>
    Public Function BatchPagesReorder(Optional ByVal reorderCriteria As String = "", Optional ByRef errMsg As String = "") As Boolean
        Try
            If reorderCriteria = "" Then
                BatchPagesReorder = True
                Exit Function
            End If
            Dim oCurDoc As ThDocument
            For i As Integer = 1 To DocumentsCount()
                oCurDoc = DocumentGet(i)
                If Not oCurDoc.DocumentProtected Then
                    ' The first document that fails stops the loop; documents already reordered
                    ' stay reordered.
                    If Not oCurDoc.PagesReorder(reorderCriteria, errMsg) Then
                        BatchPagesReorder = False
                        Exit Function
                    End If

                End If
            Next
            If Not ScriptingFire("Batch_PagesReordered", , , , errMsg) Then
                errMsg = "Scripting.Batch_PagesReordered: " & errMsg
                BatchPagesReorder = False
                Exit Function
            End If
            BatchPagesReorder = True
        Catch er As Exception
            TrackEx(er)
            errMsg = "ThBatch.Batch_PagesReorderGroup: " & er.Message
            BatchPagesReorder = False
        End Try
    End Function
    ''' <summary>
    ''' Sums each document's PagesCount under the given threshold. After an exception is logged, the
    ''' function ends without a Return and so yields 0.
    ''' </summary>
    Public Overloads Function BatchPagesCount(Optional ByVal filterBlankPagesByBytePerPixel As Decimal = 0) As Integer
        Try
            Dim oCurDoc As ThDocument
            Dim iCount As Integer = 0
            For Each oCurDoc In Documents
                iCount += oCurDoc.PagesCount(filterBlankPagesByBytePerPixel)
            Next
            Return iCount
        Catch er As Exception
            TrackEx(er)
            TrackLog("DRALANEX", "ckBatch.PagesCount", 1, 1, er.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds oPages from the flattened page list according to criteria, with Option Compare Text
    ''' making the criteria match case-insensitive. It returns True only when at least one page
    ''' matched. An empty match leaves oPages as an empty list and returns False without setting
    ''' errMsg. An unknown criteria name puts that name in errMsg.
    ''' </summary>
    Public Function BatchPagesGetFilter(criteria As String, Optional criteriaFieldName As String = "", Optional criteriaFieldValue As String = "", Optional ByRef oPages As List(Of ThDocumentPage) = Nothing, Optional ByRef errMsg As String = "") As Boolean
        ' The threshold is read from oThBatchReleaseInstructions, so that object must be set;
        ' otherwise the exception is caught and the call reports False.
        Try
            ' BLANK PAGES
            Dim filterBlankPagesByBytePerPixel = oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel
            ' BLANK PAGES
            Dim oAllPages As List(Of ThDocumentPage)
            If Not BatchPagesGetAll(oAllPages, errMsg) Then
                BatchPagesGetFilter = False
                Exit Function
            End If
            oPages = New List(Of ThDocumentPage)
            For i As Integer = 0 To oAllPages.Count - 1
                Select Case criteria
                    Case "BlankPages"
                        ' BLANK PAGES
                        If Not oAllPages(i).PageisVisible(filterBlankPagesByBytePerPixel) Then
                            oPages.Add(oAllPages(i))
                        End If
                    ' Collects runs of adjacent non-visible pages that belong to the same
                    ' document. For blank pages 2, 3 and 4 of one document, i=3 adds pages 2 and
                    ' 3, and i=4 adds only page 4, because the Contains check keeps page 3 from
                    ' being listed twice.
                    Case "BlankPagesConsecutive"
                        ' BLANK PAGES
                        If i > 0 AndAlso
                            Not oAllPages(i - 1).PageisVisible(filterBlankPagesByBytePerPixel) AndAlso
                           Not oAllPages(i).PageisVisible(filterBlankPagesByBytePerPixel) AndAlso
                           oAllPages(i).DocumentParentGet Is oAllPages(i - 1).DocumentParentGet Then
                            If Not oPages.Contains(oAllPages(i - 1)) Then oPages.Add(oAllPages(i - 1))
                            oPages.Add(oAllPages(i))
                        End If
                    ' Keeps visible pages whose field value, read for that page's order, differs
                    ' from criteriaFieldValue.
                    Case "Field"
                        ' BLANK PAGES
                        If oAllPages(i).DocumentParentGet.FieldGetValue(criteriaFieldName, oAllPages(i).PageOrder) <> criteriaFieldValue AndAlso oAllPages(i).PageisVisible(filterBlankPagesByBytePerPixel) Then
                            ' BLANK PAGES
                            oPages.Add(oAllPages(i))
                        End If
                    Case "AllPages", ""
                        If oAllPages(i).PageisVisible(filterBlankPagesByBytePerPixel) Then
                            oPages.Add(oAllPages(i))
                        End If
                    ' Keeps visible pages that either have no PDF path or have one ending in
                    ' neither LAYERED.pdf nor LAYERED_EX.pdf; EndsWith is a method call and is not
                    ' affected by Option Compare Text.
                    Case "WithoutPDFLayer"
                        If oAllPages(i).PageisVisible(filterBlankPagesByBytePerPixel) AndAlso (oAllPages(i).PagePDFPath = "" OrElse (Not oAllPages(i).PagePDFPath.EndsWith("LAYERED.pdf") AndAlso Not oAllPages(i).PagePDFPath.EndsWith("LAYERED_EX.pdf"))) Then
                            oPages.Add(oAllPages(i))
                        End If
                    Case Else
                        errMsg = "BatchPagesGetFilter: " & criteria
                        BatchPagesGetFilter = False
                        Exit Function
                End Select
            Next
            If oPages.Count > 0 Then
                BatchPagesGetFilter = True
            End If
        Catch er As Exception
            errMsg = "BatchPagesGetFilter:" & er.Message
            TrackLog("DRALANEX", "ckBatch.PagesFilter", 1, 1, errMsg)
            BatchPagesGetFilter = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the number of pages matched by BatchPagesGetFilter. When the filter reports False,
    ''' whether for no matches, a bad criteria or an error, nothing is assigned and the result is 0.
    ''' </summary>
    Public Function BatchPagesCountFilter(criteria As String, Optional criteriaFieldName As String = "", Optional criteriaFieldValue As String = "") As Integer
        Try
            Dim errMsg As String
            Dim oPages As List(Of ThDocumentPage)
            If BatchPagesGetFilter(criteria, criteriaFieldName, criteriaFieldValue, oPages, errMsg) Then
                BatchPagesCountFilter = oPages.Count
            End If
        Catch er As Exception
            TrackLog("DRALANEX", "ckBatch.PagesCountFilter", 1, 1, er.Message)
        End Try
    End Function
    ''' <summary>
    ''' Flattens the batch into one list in document order, then page order, using PagesAllCount so
    ''' that every page is included regardless of visibility. A batch with no documents yields an
    ''' empty list and True.
    ''' </summary>
    Public Function BatchPagesGetAll(ByRef sListOfImages As List(Of ThDocumentPage), Optional ByRef errMsg As String = "") As Boolean
        Try
            sListOfImages = New List(Of ThDocumentPage)
            Dim oCurDoc As ThDocument
            For i As Integer = 1 To DocumentsCount()
                oCurDoc = DocumentGet(i)
                For j As Integer = 1 To oCurDoc.PagesAllCount
                    sListOfImages.Add(oCurDoc.PageGet(j))
                Next
            Next
            BatchPagesGetAll = True
        Catch er As Exception
            TrackEx(er)
            errMsg = "BatchPagesGetAll: " & er.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a new batch name. This is a fresh GUID string when the configured GeneralBatchName
    ''' is GUID (matched case-insensitively); otherwise it is the first BATCHnnnn folder missing
    ''' under WorkingPath.
    ''' </summary>
    Public Function BatchGetNextDirName() As String
        Dim sBatchName As String = ""
        Dim oCConfig As ThDralanexConfig
        ' find in the settings of the application if automatically generated batch names are GUID or just a word
        Try
            Dim errMsg As String = ""
            Dim sExtra As String = ""
            If ThImgOps.ThGdip.DralanexConfigGet(oCConfig, errMsg, sExtra, False) Then
                sBatchName = oCConfig.GeneralBatchName
            End If
        Catch er As Exception

        End Try
        ' find if the batch exists

        Try
            If sBatchName = "GUID" Then
                Dim oGuid As Guid = Guid.NewGuid()
                Return oGuid.ToString()
            Else
                ' The number is zero-padded to four digits: 7 gives StrDup(3, "0") and BATCH0007,
                ' while 1000 gives StrDup(0, "0") and BATCH1000. If all thousand folders exist,
                ' the loop ends without a Return and the result is Nothing.
                For iCounter As Integer = 1 To 1000
                    If Not Directory.Exists(WorkingPath & "\BATCH" & StrDup(4 - Len(iCounter.ToString), "0") & iCounter) Then
                        Return "BATCH" & StrDup(4 - Len(iCounter.ToString), "0") & iCounter
                    End If
                Next
            End If
        Catch er As Exception
            TrackEx(er)
        End Try
    End Function
    Public Function DocumentsCount() As Integer
        DocumentsCount = Documents.Count
    End Function
    ''' <summary>
    ''' Splits a document in two. Pages from cutFromPageOrder to the end move into a new document
    ''' that is placed right after the source. A cut at page 1 is a no-op that returns True, because
    ''' it would leave the source with no pages. A protected source is refused.
    ''' </summary>
    Public Function DocumentCut(ByVal documentOrder As Integer, ByVal cutFromPageOrder As Integer, Optional ByVal cloneFields As Boolean = False, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim oDocFinish As ThDocument
            Dim oDocStart As ThDocument
            Dim oField As ThField = Nothing
            If cutFromPageOrder = 1 Then
                Return True
            End If
            oDocStart = DocumentGet(documentOrder)
            If oDocStart.DocumentProtected Then
                errMsg = "Document protected cannot be changed"
                DocumentCut = False
                Exit Function
            End If
            ' BLANK PAGES
            If Not oThBatchReleaseInstructions Is Nothing AndAlso oDocStart.PagesGetRewindCount(oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, cutFromPageOrder) = 1 Then
                Return True
            End If
            ' BLANK PAGES
            oDocFinish = New ThDocument
            oDocFinish.BatchParentSet(Me)
            Dim oDsPage As ThDocumentPage
            Dim oFieldValue As ThFieldValue
            ' Only fields whose definition has Document scope or an empty scope are copied. They
            ' are written for page 1 of the new document, and fields without a definition are
            ' skipped.
            If cloneFields Then
                For Each oFieldValue In oDocStart.Fields
                    ' Resetting oField before each lookup is needed because FieldGetDefinition
                    ' leaves its ByRef argument untouched when no definition matches.
                    oField = Nothing
                    FieldGetDefinition(oFieldValue.FieldName, oField)
                    If Not oField Is Nothing Then
                        If oField.FieldScope = "Document" OrElse oField.FieldScope = "" Then
                            oDocFinish.FieldSetValue(oFieldValue.FieldName, oFieldValue.FieldValue, 1)
                        End If

                    End If
                Next
            End If
            For i As Integer = cutFromPageOrder To oDocStart.Pages.Count
                oDsPage = oDocStart.PageGet(i)
                oDocStart.Pages.Remove(oDsPage)
                ' Moved pages are renumbered 1, 2, 3 in the new document in the order they are
                ' taken, and each page's parent is pointed at the new document.
                oDsPage.PageOrder = oDocFinish.Pages.Count + 1
                oDocFinish.Pages.Add(oDsPage)
                oDsPage.DocumentParentSet(oDocFinish)
            Next
            ' Later documents shift up one to make room (from the last down, so that each order is
            ' found once), and the new document takes the order right after the source. It is
            ' appended to the end of Documents, so its position there differs from its DocumentOrder.
            For i As Integer = Documents.Count To oDocStart.DocumentOrder + 1 Step -1
                DocumentGet(i).DocumentOrder = i + 1
            Next
            oDocFinish.DocumentOrder = oDocStart.DocumentOrder + 1
            Documents.Add(oDocFinish)
            oDocStart.DocumentChanged = True
            oDocFinish.DocumentChanged = True
            ' Both documents are flagged as changed before the batch is saved.
            BatchSave(False)
            Return True
        Catch er As Exception
            TrackEx(er)
            errMsg = "DocumentCut: " & er.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends every page of the source document after the last page of the target, then deletes
    ''' the source. DocumentDelete shifts the later documents down and saves. Either document being
    ''' protected stops the merge before anything moves.
    ''' </summary>
    Public Function DocumentMerge(ByVal documentOrderSource As Integer, ByVal documentOrderTarget As Integer, ByRef errMsg As String) As Boolean
        Try
            Dim oDocIn As ThDocument = DocumentGet(documentOrderSource)
            Dim oDocOut As ThDocument = DocumentGet(documentOrderTarget)
            If oDocIn.DocumentProtected OrElse oDocOut.DocumentProtected Then
                errMsg = "ckBatch.DocumentMerge: Document protected cannot be merged"
                Return False
            End If
            Dim oDsPage As ThDocumentPage
            For i As Integer = 1 To oDocIn.Pages.Count
                oDsPage = Nothing
                oDsPage = oDocIn.PageGet(i)
                oDsPage.PageOrder = oDocOut.Pages.Count + 1
                oDocOut.Pages.Add(oDsPage)
                oDsPage.DocumentParentSet(oDocOut)
                oDocIn.Pages.Remove(oDsPage)
            Next
            DocumentDelete(oDocIn.DocumentOrder, errMsg)
            oDocOut.DocumentChanged = True
            BatchSave(False)
            Return True
        Catch er As Exception
            TrackEx(er)
            errMsg = "DocumentMerge: " & er.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Repeatedly merges documents whose mergeCriteria resolves to the same text on page 1, keeping
    ''' the earlier document as the target.
    ''' </summary>
    Public Function DocumentMergeRepeated(ByVal mergeCriteria As String, ByVal errMsg As String) As Boolean
        Try
            For i As Integer = 1 To DocumentsCount()
                Dim fCase As String = DocumentGet(i).FieldDecipherString(mergeCriteria, 1)
                For j As Integer = i + 1 To DocumentsCount()
                    If fCase = DocumentGet(j).FieldDecipherString(mergeCriteria, 1) Then
                        ' After any merge, the documents are renumbered, so the scan restarts
                        ' through recursion rather than continuing with stale indices. For
                        ' documents valued A, B and A, document 3 is merged into document 1, and
                        ' the rerun over A and B finds no pair and returns True. Recursion depth
                        ' equals the number of merges.
                        If Not DocumentMerge(j, i, errMsg) Then
                            Return False
                        End If
                        Return DocumentMergeRepeated(mergeCriteria, errMsg)
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = ""
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the document with the given order and lowers the order of every later document by
    ''' one. Deleting order 2 of four turns orders 3 and 4 into 2 and 3. The change is then saved.
    ''' </summary>
    Public Function DocumentDelete(ByVal documentOrder As Integer, ByRef errMsg As String) As Boolean
        Try
            Dim oDoc As ThDocument = DocumentGet(documentOrder)
            For i As Integer = oDoc.DocumentOrder + 1 To Documents.Count
                DocumentGet(i).DocumentOrder = i - 1
            Next
            Documents.Remove(oDoc)
            BatchSave(False)
            Return True
        Catch er As Exception
            TrackEx(er)
            errMsg = "DocumentDelete: " & er.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds a Clone of the document to Documents, raising the clone's order by one and first
    ''' shifting the orders of later documents upward. DocumentCloned is raised with the clone's new
    ''' order.
    ''' </summary>
    Public Function DocumentClone(ByVal documentToClone As Integer, ByRef errMsg As String) As Boolean
        Try
            Dim oDocSource As ThDocument = DocumentGet(documentToClone)
            Dim oDocTarget As ThDocument = oDocSource.Clone
            For i As Integer = oDocSource.DocumentOrder + 1 To Documents.Count
                DocumentGet(i).DocumentOrder = i + 1
            Next
            oDocTarget.DocumentOrder += 1
            Documents.Add(oDocTarget)
            RaiseEvent DocumentCloned(oDocTarget.DocumentOrder)
            Return True
        Catch er As Exception
            TrackEx(er)
            errMsg = "ThBatch.DocumentClone: " & er.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates an empty document of class WorksetName at the end of the batch. Documents.Count + 1
    ''' is read before the Add, so with three documents the new one gets order 4, initial order 4
    ''' and the name Doc 4, because + binds tighter than &amp;.
    ''' </summary>
    Public Overloads Function DocumentAdd(ByRef oThDocument As ThDocument, ByRef errMsg As String) As Boolean
        Try
            oThDocument = New ThDocument With {
                .DocumentClass = WorksetName,
                .DocumentOrder = Documents.Count + 1,
                .DocumentInitialOrder = Documents.Count + 1,
                .DocumentName = "Doc " & Documents.Count + 1
            }
            Documents.Add(oThDocument)
            oThDocument.BatchParentSet(Me)
            Return True
        Catch er As Exception
            TrackEx(er)
            errMsg = "ThBatch.DocumentClone: " & er.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a field definition by name, case-insensitively, taking the first match. An empty
    ''' definition list is logged and returns False. A name that is not found also returns False,
    ''' without a log entry, and leaves oFieldDef unchanged.
    ''' </summary>
    Public Overloads Function FieldGetDefinition(ByVal fieldName As String, ByRef oFieldDef As ThField) As Boolean
        Try
            If FieldsDefinition.Count = 0 Then
                TrackLog("DRALANEX", "ckBatch", 1, 1, "Field definition not found: " & fieldName)
                Return False
            End If
            For Each [oF] As ThField In FieldsDefinition
                If [oF].FieldName = fieldName Then
                    oFieldDef = [oF]
                    Return True
                End If
            Next
        Catch er As Exception
            TrackEx(er)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as FieldGetDefinition, but it returns the definition directly and gives Nothing
    ''' on a miss.
    ''' </summary>
    Public Overloads Function FieldGetDefinitionObj(ByVal fieldName As String) As ThField
        If FieldsDefinition.Count = 0 Then
            TrackLog("DRALANEX", "ckBatch", 3, 3, "Field definition not found: " & fieldName)
            Return Nothing
        End If
        For Each [oF] As ThField In FieldsDefinition
            If [oF].FieldName = fieldName Then
                Return [oF]
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the batch-level value of the first field with that name. An absent field yields
    ''' Nothing, which equals "" under Option Compare Text.
    ''' </summary>
    Public Overloads Function FieldGetValue(ByVal fieldname As String) As String
        For Each field As ThFieldValue In Fields
            If field.FieldName = fieldname Then
                Return field.FieldValue
            End If
        Next
    End Function
    ''' <summary>
    ''' Updates the first batch field with that name, or appends a new one when none matches, then
    ''' raises FieldChanged, even when the value is unchanged. Non-empty values are first passed to
    ''' EscapeXmlCharacters.
    ''' </summary>
    Public Overloads Function FieldSetValue(ByVal fieldName As String, ByVal fieldValue As String) As Boolean
        Try
            Dim field As ThFieldValue
            Dim bFound As Boolean
            If fieldValue <> "" Then EscapeXmlCharacters(fieldValue)
            For Each field In Fields
                ' After Exit For, field still refers to the matching entry, and that entry is the
                ' one updated below.
                If field.FieldName = fieldName Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then
                field = New ThFieldValue
                field.FieldName = fieldName
                Fields.Add(field)
            End If
            field.FieldValue = fieldValue
            RaiseEvent FieldChanged(fieldName, fieldValue)
            FieldSetValue = True
        Catch er As Exception
            TrackEx(er)
        End Try
    End Function
    ''' <summary>
    ''' Removes the first batch field with that name and returns True. It returns at once after
    ''' Remove, because continuing a For Each over a List that was just modified would throw. A name
    ''' that is not found returns False.
    ''' </summary>
    Public Overloads Function FieldRemove(ByVal fieldname As String) As Boolean
        For Each field As ThFieldValue In Fields
            If field.FieldName = fieldname Then
                Fields.Remove(field)
                Return True
            End If
        Next
    End Function
    ''' <summary>
    ''' Rejects an empty query. Otherwise it hands the query to SqlGenericConnectAndGetRecordSet
    ''' with the ValidateSQLSecFile from the release instructions, and the rows come back through
    ''' oResultData.
    ''' </summary>
    Public Overloads Function SqlExecuteQuery(ByVal queryCommand As String, ByRef oResultData As Object, ByRef errMsg As String) As Boolean
        Try
            If queryCommand = "" Then
                errMsg = "No SQLCommand to execute"
                Return False
            End If
            Return ThImgOps.ThGdip.SqlGenericConnectAndGetRecordSet(oThBatchReleaseInstructions.ValidateSQLSecFile, "", queryCommand, oResultData, errMsg)
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "SQL_ExecuteQuery: " & ex.Message
            Return False
        End Try
    End Function
End Class
