' Batch-level actions of the thumbnail control: releasing a batch either directly or through the
' background releaser, background recognition, deleting and validating a batch, and editing
' documents and pages (cut, merge, delete, rotate, copy, paste, move, hide and review flags). Most
' methods pass the data change to oThBatch or one of its documents or pages, then redraw through
' ShowDoc, ShowRefresh, FrameRefresUIAll or ShowNothing, depending on whether ShowCriteria is set.
' The methods share CurrentDocument, Selection, SelectionClipboard, MyFrames (each frame's Tag
' holds the page it shows), BatchName and bIsValidatingAllBatch. Errors come back through a ByRef
' errMsg or a ShowMsg box. Option Compare Text makes string tests such as the ExportFormat Select
' Case ignore case.
Option Compare Text

Imports MelnoRo
Imports DralanexOCR
Imports DraviVo.ThDocumentViewer
Imports DraviVo.ThThumbs
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports MelnoRo.Localizations
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports PDFsharp
Imports OpenPop
Imports System.Drawing.Imaging
Imports SoftekBarcodeNet

Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

#Region "Objects"

#End Region

#Region "Properties"

    '################# Declarations

#End Region

#Region "Properties Access"

#End Region

#Region "Methods"


    ''' <summary>
    ''' Only TIF, PDF and PDFTextLayer formats are released. The async path checks file sizes, fires
    ''' the Batch_Release script, saves the batch with state RECOGNIZING_ONPUBLISH and queues it in
    ''' oThBatchReleaser. The normal path publishes to TempPath and then deletes the local batch.
    ''' Any exit that does not reach a Return True leaves the default result, False.
    ''' </summary>
    Public Overloads Function BatchPublish(ByVal removeDocs As Boolean, Optional ByRef errMsg As String = "") As Boolean
        Dim FromImgIdx As Long = 0
        Dim ToImgIdx As Long = 0
        Dim FromDoc As String = ""

        Try
            '################ Set Vars
            bIsValidatingAllBatch = False
            ' The control stays disabled while the release runs. The Finally block turns it back
            ' on for every exit, including the early Returns inside the Try.
            Enabled = False

            '###################################### GET DEPENDING ON MODALITY
            Select Case oThBatch.oThBatchReleaseInstructions.ExportFormat
                Case "TIF", "PDF", "PDFTextLayer"
                    If oThBatch.oThBatchReleaseInstructions.ExportAsyncRelease Then


                        '############ GARANTIZAR EXISTENCIA DE ARCHIVOS
                        If Not oThBatch.BatchDocumentsControlSize(oThBatch.oThBatchReleaseInstructions.ExportKbLimitPerFile, FromImgIdx, errMsg) Then
                            ' A failed size check opens the viewer on the offending image and
                            ' stops the release before the script.
                            If FromImgIdx > 0 Then DocumentViewerShow(FromImgIdx, ToImgIdx, errMsg, FromDoc, True, "")
                            Return False
                        End If


                        '################ SCRIPT FIRE
                        If Not oThBatch.ScriptingFire("Batch_Release", Nothing, Nothing, Nothing, errMsg, FromImgIdx, ToImgIdx, FromDoc) Then
                            ' The script can report a failing image range and document through
                            ' FromImgIdx, ToImgIdx and FromDoc. When it does, the viewer opens on
                            ' that range with the message so the user can correct it.
                            If FromImgIdx > 0 Then DocumentViewerShow(FromImgIdx, ToImgIdx, errMsg, FromDoc, True, "")
                            Return False
                        End If
                        ShowNothing()

                        '################## ASYNC
                        oThBatch.BatchState = "RECOGNIZING_ONPUBLISH"
                        ' The batch is saved after the state is set, so the saved copy already
                        ' carries RECOGNIZING_ONPUBLISH before the releaser receives it.
                        oThBatch.BatchSave(False)
                        ' If queuing or starting fails, errMsg holds whatever the releaser set,
                        ' and BatchName is left as it was.
                        If Not oThBatchReleaser.BatchAdd(oThBatch, errMsg) Then Return False
                        If Not oThBatchReleaser.BatchProcessStart(errMsg) Then
                            Return False
                        End If
                        ShowNothing()
                        ' Clearing BatchName detaches the control from the queued batch. A later
                        ' BatchDelete call then does nothing, because it acts only when BatchName
                        ' is not empty.
                        BatchName = ""
                        Return True ' Solo si fue exitoso...

                    Else

                        '################ NORMAL
                        If oThBatch.BatchPublish(TempPath, FromImgIdx, ToImgIdx, FromDoc, errMsg) Then
                            ' After a successful publish, the local batch is removed. If removal
                            ' fails, errMsg gets the localized delete error and the function still
                            ' returns False, even though the output was written.
                            If BatchDelete() Then
                                ShowNothing()
                                Return True ' Solo si fue exitoso...
                            Else
                                errMsg = ckLocalizations.ThThumbsBatchReleaseErrorDeletingBatch
                            End If
                        Else
                            ' The generic "no output produced" text is used only when BatchPublish
                            ' gave no reason of its own.
                            If errMsg = "" Then
                                errMsg = ckLocalizations.ThThumbsText10 + vbCrLf + errMsg  'No se realizo ninguna salida, la carpeta destino podria no existir."
                            End If
                            If FromImgIdx > 0 Then DocumentViewerShow(FromImgIdx, ToImgIdx, errMsg, FromDoc, True, "")
                        End If

                    End If

                ' Any other export format leaves the batch untouched and returns False with the
                ' localized "format not supported" message.
                Case Else
                    errMsg = ckLocalizations.ThThumbsText9 'NO SE REALIZO LA SALIDA: Formato de Salida no soportado para publicacion
            End Select

        Catch ex As Exception
            ' An exception is turned into errMsg with a prefix, and the result stays False.
            errMsg = "Thumbs-BatchRelease:  " & ex.Message
        Finally
            Enabled = True
        End Try


    End Function

    ''' <summary>
    ''' Works like the async branch of BatchPublish, but without the size check or the script, and
    ''' it marks the batch RECOGNIZING_ONBACKGROUND. If BatchProcessStart fails, the function
    ''' returns False with the releaser's errMsg and keeps BatchName set.
    ''' </summary>
    Public Function BatchRecognizeAsync(Optional ByRef errMsg As String = "") As Boolean

        '############# Set Vars
        bIsValidatingAllBatch = False

        Try
            '############ ASYNC
            oThBatch.BatchState = "RECOGNIZING_ONBACKGROUND"
            oThBatch.BatchSave(False)
            If Not oThBatchReleaser.BatchAdd(oThBatch, errMsg) Then
                Return False
            End If

            '################ ASYNC
            If oThBatchReleaser.BatchProcessStart(errMsg) Then
                ShowNothing()
                BatchName = ""
                Return True
            End If

        Catch ex As Exception
            errMsg = "Thumbs-BatchRecognizeAsync: " & ex.Message
            ' Besides filling errMsg, the exception is also passed to the shared tracker.
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    ''' <summary>
    ''' Acts only when a batch is loaded (BatchName not empty); otherwise it returns False. A
    ''' failure reported by oThBatch.BatchDelete is shown to the user but still counts as success,
    ''' because the control state is cleared and True is returned.
    ''' </summary>
    Public Function BatchDelete() As Boolean
        Dim msg As String = ""

        Try

            If Not BatchName = "" Then

                Try
                    ' The embedded PDF browser is navigated away and rebuilt before the batch
                    ' files are deleted. Errors here are swallowed so that deletion still goes
                    ' ahead.
                    If oThDocumentViewer.oWebBrowser.Url IsNot Nothing Then
                        oThDocumentViewer.oWebBrowser.Navigate("blank")
                        oThDocumentViewer.PDFWebBrowserCreate()
                    End If
                Catch ex As Exception
                End Try

                ShowNothing()
                If Not oThBatch.BatchDelete(True, msg) Then
                    ShowMsg("Thumbs.BatchDelete: " & msg, MsgBoxStyle.Information, "Dralanex Software", 0)
                End If
                bIsValidatingAllBatch = False
                ShowNothing()
                BatchName = ""
                Return True

            End If

        Catch ex As Exception
            ' Only an exception reaches this point, and msg is still empty then, so the box shows
            ' only the prefix and the function returns False.
            ShowMsg("Thumbs.BatchDelete.Err: " & msg, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Writes the backing field _BatchName directly, so anything the BatchName property setter does
    ''' is skipped.
    ''' </summary>
    Public Function BatchNameForce(BatchName As String)
        _BatchName = BatchName
    End Function

    ''' <summary>
    ''' Runs oThBatch.BatchValidate starting from StartValidatingFrom. On success it returns True,
    ''' unless ForceReviewAfterValidation asks for a review pass. On failure, or when a review is
    ''' forced, the viewer opens on the reported range with errMsg and the function returns False,
    ''' so callers do not go on to publish.
    ''' </summary>
    Public Overloads Function BatchValidateFields(ByVal StartValidatingFrom As Integer, ByRef errMsg As String, ByVal ForceReviewAfterValidation As Boolean) As Boolean
        Dim fromImageIdx As Integer, toImageIdx As Integer, ImgDoc As String
        Dim PaintRedSelection As Boolean = True
        Dim ScriptImgDocBarcode As String = ""

        Try

            '############ SCRIPTING FIRE
            bIsValidatingAllBatch = True
            If Not oThBatch.BatchValidate(StartValidatingFrom, errMsg, fromImageIdx, toImageIdx, ImgDoc) Then
            Else
                If Not ForceReviewAfterValidation Then Return True
            End If

            '############ NATIVELY
            If PaintRedSelection Then
                ' Any filter other than AllPages is cleared before the viewer is opened.
                If ShowCriteria <> "" Then
                    If ShowCriteria <> "AllPages" Then
                        ShowCriteria = ""
                    End If
                End If

                If errMsg = "" Then
                    If ForceReviewAfterValidation Then
                        ' When a forced review follows a validation that passed, there is no error
                        ' text, so a prompt asking the user to review and confirm is used instead.
                        errMsg = "Revise y confirme lote antes de publicarlo"
                    End If
                End If
                ' If no image index came back but the batch has documents, the viewer starts at
                ' image 1. For example, fromImageIdx 0 with three documents becomes 1.
                If fromImageIdx = 0 AndAlso oThBatch.Documents.Count > 0 Then
                    fromImageIdx = 1
                End If
                DocumentViewerShow(fromImageIdx, toImageIdx, errMsg, ImgDoc, True, ScriptImgDocBarcode)
                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            errMsg = "BatchValidateFields: " & ex.Message
        Finally
            ' The validating flag set above is reset on every exit, including exceptions.
            bIsValidatingAllBatch = False
        End Try

    End Function

    Public Function BatchDocumentsCount() As Integer
        Return oThBatch.Documents.Count
    End Function

    Public Function BatchDocumentPagesCount() As Integer
        Return oThBatch.BatchPagesCount(0)
    End Function

    ''' <summary>
    ''' If a document is shown maximized, only that flag is cleared. Otherwise the viewer's special
    ''' button is reset with empty text. In both cases the batch is no longer marked as validating.
    ''' </summary>
    Public Function BatchCancelRelease()
        If bShowDocumentMaximized Then
            bShowDocumentMaximized = False
        Else
            oThDocumentViewer.ShowEspecialButton("", Color.Red)
        End If

        bIsValidatingAllBatch = False
    End Function

    ''' <summary>
    ''' Splits the parent document of oCutFromPage at that page. It returns True without cutting
    ''' when the page has no parent, or when PagesGetRewindCount reports 1 (the first-page case
    ''' noted below).
    ''' </summary>
    Public Function DocumentCut(ByVal oCutFromPage As ThDocumentPage, ByVal KeepFields As Boolean, Optional ByRef errMsg As String = "") As Boolean
        Dim BOnViewer As Boolean

        Try
            If Not oCutFromPage.DocumentParentGet Is Nothing Then
                If oCutFromPage.DocumentParentGet.PagesGetRewindCount(dDeleteBlankPagesBytesPerPixel, oCutFromPage.PageOrder) = 1 Then
                    Return True ' Para impedir que se corte el primere pagina
                End If
            Else
                Return True
            End If

            ' If the viewer has a document open, it is closed before the cut, and BOnViewer
            ' records that it must be reloaded afterwards.
            BOnViewer = False
            If Not oThDocumentViewer.oThCurrentDocument Is Nothing Then
                oThDocumentViewer.DocumentClose(errMsg)
                BOnViewer = True
            End If

            If oCutFromPage.DocumentParentGet.BatchParentGet.DocumentCut(oCutFromPage.DocumentParentGet().DocumentOrder, oCutFromPage.PageOrder, KeepFields, errMsg) Then
                ' After a successful cut, CurrentDocument moves forward by one. For example, 2
                ' becomes 3.
                CurrentDocument += 1
                If ShowCriteria <> "" Then
                    FrameRefresUIAll(True)
                End If
                If BOnViewer Then oThDocumentViewer.DocumentLoad(oThCurrentDocument, oThBatch.oThBatchReleaseInstructions.FieldsList, 1, "")
                Return True
            Else
                ' A failed cut shows the batch's message and returns False.
                ShowMsg(errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
            End If

        Catch ex As Exception
            errMsg = "Thumbs-DocumentCut: " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    ''' <summary>
    ''' Merges the current document with the one before it and then selects the merged result. For
    ''' example, CurrentDocument 3 merges with 2 and becomes 2. Document 1 has no predecessor, so
    ''' the function returns False without a message.
    ''' </summary>
    Public Function DocumentMerge(Optional ByRef errMsg As String = "") As Boolean
        Try

            If CurrentDocument > 1 Then
                If oThBatch.DocumentMerge(CurrentDocument, CurrentDocument - 1, errMsg) Then
                    CurrentDocument -= 1
                    If Not ShowCriteria = "" Then
                        FrameRefresUIAll(True)
                    End If
                    Return True
                Else
                    ShowMsg(errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
                End If
            End If

        Catch ex As Exception
            errMsg = "Thumbs-DocumentMerge: " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    Public Function DocumentDelete(Optional ByRef errMsg As String = "") As Boolean
        Dim bWasEnabled As Boolean = False


        Try
            ' The control is disabled only if it was enabled on entry, and bWasEnabled makes
            ' Finally re-enable it only in that case. This leaves a caller that already disabled
            ' the control undisturbed.
            If Enabled Then
                Enabled = False
                bWasEnabled = True
            End If

            '################# Instantiate Doc
            Dim selectDocumentAfterCut As Integer = CurrentDocument
            If oThBatch.DocumentDelete(CurrentDocument, errMsg) Then
                If BatchDocumentsCount() = 0 Then
                    ShowNothing()
                Else
                    ' If the deleted document was the last one, the index steps back. For example,
                    ' deleting document 5 of 5 leaves 4 documents and CurrentDocument 4. Otherwise
                    ' the same index now points to the document that followed.
                    If CurrentDocument > BatchDocumentsCount() Then
                        CurrentDocument = CurrentDocument - 1

                        If ShowCriteria <> "" Then ShowRefresh("")

                    Else
                        selectDocumentAfterCut = CurrentDocument
                        If ShowCriteria <> "" Then
                            oThDocumentViewer.DocumentClose(errMsg)
                            ShowRefresh("")
                        Else
                            ShowNothing()
                            ' The saved index is put back after ShowNothing, so the same position
                            ' stays current.
                            CurrentDocument = selectDocumentAfterCut
                        End If
                    End If
                End If

                ' The event is raised after every successful delete, with the remaining count
                ' passed in both count positions.
                RaiseEvent CurrentDocumentChanged(BatchDocumentsCount(), CurrentDocument, BatchDocumentsCount())
                Return True
            End If

        Catch ex As Exception
            errMsg = "Thumbs-DocumentDelete: " & ex.Message
        Finally
            If bWasEnabled Then
                Enabled = True
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when no document is current or when an exception is swallowed.
    ''' </summary>
    Public Function DocumentPageCount() As Integer

        Try

            If CurrentDocument > 0 Then
                Return oThBatch.DocumentGet(CurrentDocument).PagesCount(dDeleteBlankPagesBytesPerPixel)
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Requires a current document and exactly one selected page. It then calls Scanning_Start on
    ''' the parent form through late binding. A parent form without that member raises an exception
    ''' at run time, which is shown in a message box.
    ''' </summary>
    Public Function PageRescan()
        Try

            If oThCurrentDocument Is Nothing Then Exit Function
            If GetSelectedPagesCount() <> 1 Then Exit Function
            CObj(ParentForm).Scanning_Start("Rescan")

        Catch ex As Exception
            ShowMsg("ThThumbs.PageRescan: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try
    End Function

    Public Function PageScanInsert()
        Try

            If oThCurrentDocument Is Nothing Then Exit Function
            If GetSelectedPagesCount() <> 1 Then Exit Function
            CObj(ParentForm).Scanning_Start("Append")

        Catch ex As Exception
            ShowMsg("ThThumbs.PageRescan: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Rotates the page in the current document and saves the batch. Any error, whether reported in
    ''' msg or thrown, is ignored.
    ''' </summary>
    Public Function PageRotate(ByVal pageNo As Integer, ByVal rotateDegrees As Integer)
        Dim msg As String = ""

        Try
            oThBatch.DocumentGet(CurrentDocument).PageGet(pageNo).PageRotate(rotateDegrees, msg)
            oThBatch.BatchSave(False)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds ShowCriteriaPagesList from the current filter, and uses an empty list if filtering
    ''' fails. It returns the PageOrder of the first filtered page in document docNo, or 0 if there
    ''' is none. docNo is never changed.
    ''' </summary>
    Public Function PageGetFirstWCriteria(ByRef docNo As Integer) As Integer
        Dim errMsg As String = ""

        Try
            If Not oThBatch.BatchPagesGetFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, ShowCriteriaPagesList, errMsg) Then
                ShowCriteriaPagesList = New List(Of ThDocumentPage)
            End If
            For Each oPg As ThDocumentPage In ShowCriteriaPagesList
                If oPg.DocumentParentGet().DocumentOrder = docNo Then
                    Return oPg.PageOrder
                End If
            Next

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Matches by object identity against each frame's Tag. It returns False, without an error,
    ''' when the page is not among the frames currently shown.
    ''' </summary>
    Public Function PageSelect(ByVal selectPage As ThDocumentPage, Optional ByVal keepSelection As Boolean = False) As Boolean
        Dim MyPage As ThDocumentPage

        Try

            For Each oPicBox As PictureBox In MyFrames
                MyPage = oPicBox.Tag
                If Not MyPage Is Nothing Then
                    If MyPage Is selectPage Then
                        FrameSelectByObj(oPicBox, keepSelection)
                        Return True
                    End If
                End If

            Next
        Catch ex As Exception
            ShowMsg("ThThumbs.PageSelect: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try

    End Function

    ''' <summary>
    ''' The clipboard holds references to the current document's page objects. PagesPaste inserts
    ''' clones made by SelectionClipboardClone, not these objects.
    ''' </summary>
    Public Function PagesCopyAll()
        SelectionClipboard.Clear()
        For Each oPg As ThDocumentPage In oThCurrentDocument.Pages
            SelectionClipboard.Add(oPg)
        Next

    End Function

    Public Function PagesCopy()
        SelectionClipboard.Clear()
        For Each oPg As ThDocumentPage In Selection
            SelectionClipboard.Add(oPg)
        Next

    End Function

    ''' <summary>
    ''' Exactly one page must be selected. The cloned clipboard pages are inserted at that page's
    ''' order, and the view is then redrawn and selects the page now at that order.
    ''' </summary>
    Public Function PagesPaste(ByRef errMsg As String) As Boolean

        Try
            If Selection.Count = 1 Then

                '################ Tomar Paginas Free
                Dim FreePages As List(Of ThDocumentPage) = SelectionClipboardClone()
                Dim oThPagePaste As ThDocumentPage = Selection(0)
                ' The order is captured before the insert, so PageGet(pageOrder) afterwards
                ' returns whatever page occupies that position once the insert is done.
                Dim pageOrder As Integer = oThPagePaste.PageOrder
                If Not oThPagePaste.DocumentParentGet.PagesAdd(FreePages, oThPagePaste.PageOrder, errMsg) Then
                    Return False
                End If

                If ShowCriteria <> "" Then
                    ShowRefresh("")
                    Dim selectPage As ThDocumentPage = oThPagePaste.DocumentParentGet.PageGet(pageOrder)
                    PageSelect(selectPage, False)
                Else
                    Dim selectPage As ThDocumentPage = oThPagePaste.DocumentParentGet.PageGet(pageOrder)
                    ' The view scrolls only if the page lies above the first visible frame. For
                    ' example, if the first frame shows page 10, a paste at page 4 redraws from 4,
                    ' while a paste at page 12 keeps 10 at the top.
                    If selectPage.PageOrder < MyFrames(0).Tag.pageorder Then
                        ShowDoc(CurrentDocument, True, selectPage.PageOrder, 0)
                    Else
                        ShowDoc(CurrentDocument, True, MyFrames(0).Tag.pageorder, 0)
                    End If
                    PageSelect(selectPage, False)
                End If
                Return True
            Else
                ' With zero or several pages selected, nothing is inserted and the function
                ' returns False.
                errMsg = "ThThumbs.PagesPaste: Seleccione la pagina donde desea insertar las imagenes!"
            End If

        Catch ex As Exception
            errMsg = "ThThumbs.PagesPaste: " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try

    End Function

    ''' <summary>
    ''' Deletes page pageNO of the current document and saves the batch. With no current document or
    ''' a page number of 0 or less, it returns False without a message.
    ''' </summary>
    Public Function PageDelete(ByVal pageNO As Integer) As Boolean
        Dim errorMsg As String = ""

        If CurrentDocument > 0 AndAlso pageNO > 0 Then
            '###################### Move Page

            If oThBatch.DocumentGet(CurrentDocument).PageDelete(pageNO, False, errorMsg) Then
                oThBatch.BatchSave(False)
                Return True
            Else
                ShowMsg(ckLocalizations.ThDocumentPageDeleteFailed & vbLf & errorMsg, MsgBoxStyle.Information, "Dralanex Software", 1)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True without doing anything when the source and target are the same page or either
    ''' is Nothing. On success it redraws from the first visible page and selects the page now at
    ''' the target position.
    ''' </summary>
    Public Function PageMove(ByVal movePageFrom As ThDocumentPage, ByVal movePageTo As ThDocumentPage) As Boolean
        Dim errMsg As String
        Try

            If movePageFrom Is movePageTo Then Return True
            If movePageFrom Is Nothing OrElse movePageTo Is Nothing Then Return True
            '###################### Move Page
            Dim currDoc, currPage As Integer
            ' The first frame's document and page are remembered so the redraw keeps the same
            ' scroll position. If that frame is empty, the redraw falls back to document 1, page
            ' 1.
            Dim prmPage As ThDocumentPage = MyFrames(0).Tag
            If Not prmPage Is Nothing Then
                currDoc = prmPage.DocumentParentGet.DocumentOrder
                currPage = prmPage.PageOrder
            Else
                currDoc = 1
                currPage = 1
            End If


            errMsg = ""
            ' The target's document and page orders are read before the move, because the move can
            ' renumber pages. The page found at those orders afterwards is the one that gets
            ' selected.
            Dim toDoc As Integer = movePageTo.DocumentParentGet.DocumentOrder
            Dim toPage As Integer = movePageTo.PageOrder
            If oThBatch.BatchPagesMove(movePageFrom, movePageTo, errMsg) Then
                oThBatch.BatchSave(False)


                ShowDoc(currDoc, True, currPage, 0)
                Dim selectPage As ThDocumentPage = oThBatch.DocumentGet(toDoc).PageGet(toPage)
                PageSelect(selectPage, False)


                Return True
            Else
                ShowMsg("ThThumbs.PageMoveMsg: " & errMsg, MsgBoxStyle.Information, "Dralanex Software", 1)
                Return False
            End If
        Catch ex As Exception
            ShowMsg("ThThumbs.PageMove: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        End Try

    End Function

    Public Sub PagesUnselectAll()
        For i As Integer = 0 To MyFrames.Count - 1
            ' A frame counts as selected by its BackColor. MyFramesLabels is indexed in parallel
            ' with MyFrames, so each label is reset together with its frame before the frame is
            ' repainted.
            If MyFrames(i).BackColor = UIFrameSelected Then
                MyFramesLabels(i).BackColor = UIFrameLabelColor
                MyFrames(i).BackColor = UIFrameColor
                FrameRefreshUI(i, -1)
            End If
        Next
        Selection.Clear()
    End Sub

    ''' <summary>
    ''' Walks every document and page of the batch using 1-based indices, not just the visible
    ''' frames.
    ''' </summary>
    Public Sub PagesReviewClearAll()
        For i = 1 To oThBatch.DocumentsCount
            Dim oThDocument As ThDocument = oThBatch.DocumentGet(i)
            For j = 1 To oThDocument.Pages.Count
                If oThDocument.PageGet(j).NeedReview Then
                    oThDocument.PageGet(j).NeedReview = False
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Replaces the current selection with every page in the batch that needs review, including
    ''' pages not shown in any frame.
    ''' </summary>
    Public Sub PagesReviewToSelection()
        Selection.Clear()
        For i = 1 To oThBatch.DocumentsCount
            Dim oThDocument As ThDocument = oThBatch.DocumentGet(i)
            For j = 1 To oThDocument.Pages.Count
                If oThDocument.PageGet(j).NeedReview Then
                    Selection.Add(oThDocument.PageGet(j))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the number of pages flagged NeedReview, or 0 if an exception occurs.
    ''' </summary>
    Public Function PagesReviewCount() As Integer
        Try
            Dim count As Integer = 0
            For i = 1 To oThBatch.DocumentsCount
                Dim oThDocument As ThDocument = oThBatch.DocumentGet(i)
                For j = 1 To oThDocument.Pages.Count
                    If oThDocument.PageGet(j).NeedReview Then count += 1
                Next
            Next
            Return count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' After the user confirms with Yes, the selected pages are marked hidden rather than removed.
    ''' Documents left without visible pages are handed to DocumentsWithNoVisiblePagesFusion. No or
    ''' Cancel returns False. Finally clears bDeletingMultiplePages and re-enables the control on
    ''' every path.
    ''' </summary>
    Public Function PagesHideSelected(Optional ByRef errMsg As String = "") As Boolean

        Try
            If Selection.Count = 0 Then Return True
            '################## Prepare for et counting...
            If ShowMsg(ckLocalizations.ThThumbsPagesHideConfirmation + vbCrLf & Selection.Count & " " & ckLocalizations.ThThumbsText2, MsgBoxStyle.YesNoCancel, "Dralanex Software", 0) = MsgBoxResult.Yes Then
                Enabled = False
                Dim oDeletingHiddenFlag As List(Of ThDocumentPage) = SelectionClone()
                bDeletingMultiplePages = True


                Dim oThPageSelectedFirst As ThDocumentPage = Nothing
                Dim oThPageSelected As ThDocumentPage = Nothing
                Dim oThPageNext As ThDocumentPage = Nothing


                '################ GET SELECTED FIRST and NEXT
                For i = 0 To MyFrames.Count - 1
                    If Not MyFrames(i).Tag Is Nothing Then

                        If oThPageSelected Is Nothing Then
                            If SelectionClone.Contains(MyFrames(i).Tag) Then
                                oThPageSelected = MyFrames(i).Tag
                            End If
                        End If

                        If oThPageSelectedFirst Is Nothing Then
                            If Not SelectionClone.Contains(MyFrames(i).Tag) Then
                                oThPageSelectedFirst = MyFrames(i).Tag
                            End If
                        End If
                    End If
                Next

                If Not oThPageSelectedFirst Is Nothing AndAlso Not oThPageSelected Is Nothing Then
                    ' The view goes back to whichever of the two pages has the lower PageOrder.
                    ' For example, if frames show pages 3, 4 and 5 and only 4 is selected, the
                    ' first unselected page is 3 and the view moves to 3. Only PageOrder is
                    ' compared, not the document.
                    If oThPageSelected.PageOrder < oThPageSelectedFirst.PageOrder Then
                        oThPageNext = oThPageSelected
                    Else
                        oThPageNext = oThPageSelectedFirst
                    End If
                ElseIf Not oThPageSelectedFirst Is Nothing Then
                    oThPageNext = oThPageSelectedFirst
                ElseIf Not oThPageSelected Is Nothing Then
                    oThPageNext = oThPageSelected
                End If

                '################ SET EACH PAGE
                For Each oPg In oDeletingHiddenFlag
                    ' Pages are flagged from a clone taken before the loop, so the page list stays
                    ' the same while the pages are changed.
                    oPg.PageHidden = True
                Next

                '################# CHECK EMPTY DOCUMENTS
                If Not oThBatch.DocumentsWithNoVisiblePagesFusion(errMsg) Then
                    ShowMsg(errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
                End If

                '#################### FINALLY
                If Not oThPageNext Is Nothing Then
                    ShowDoc(oThPageNext.DocumentParentGet.DocumentOrder, True, oThPageNext.PageOrder, 0)
                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ShowMsg("ThThumbs-PageDeleteSelected: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        Finally
            bDeletingMultiplePages = False
            Enabled = True
        End Try

    End Function


    Public Function Show_RecognizeResults(ByVal p_FromImage As Integer, ByVal p_ToImage As Integer, ByVal ObjReadingResults As List(Of XpsElemParams)) As Boolean

        Try

        Catch ex As Exception
        End Try

    End Function


    '##################################################################################################################################################################################
#End Region

End Class
