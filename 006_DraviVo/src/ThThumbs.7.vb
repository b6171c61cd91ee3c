' Manages how a thumbnail strip of scanned pages changes as content is added to, imported into,
' displayed from or released from a batch of documents. Pages arrive as single bitmaps, as files
' from a directory tree, or as a ready list of page objects. Each path ends by placing pages into
' the frame array, filling and tagging frames and subscribing to page events. Thumbnails are
' cached next to each page image as a ".thumb" JPEG that is read back and rotated on later loads.
' Mid-batch insertion is bracketed by a preprocessing call that detaches trailing pages and
' documents and a postprocessing call that reattaches them, so the two must run in that order
' around the additions.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.IO
Imports MelnoRo
Imports MelnoRo.Localizations
Imports Functions
Imports DralanexOCR

#Disable Warning BC42105 ' Function 'ControlIsValid' no devuelve un valor en todas las vías del código. ¿Faltan instrucciones Return?
#Disable Warning BC42105 ' Function 'KeyExist' no devuelve un valor en todas las vías del código. ¿Faltan instrucciones Return?
Partial Public Class ThThumbs
    Inherits UserControl

    ' This property holds the number of pages to be automatically separated in a different document. If zero, it won't create different documents.

    Public Function BatchAddContentAllPagesPreprocessing(fromPage As ThDocumentPage, ByRef errMsg As String) As Boolean
        ' First half of an insertion: pages from fromPage onward and every later document are
        ' moved into the shared lists oBatchAddPostPagesIns and oBatchAddPostDocsIns, so new
        ' content is appended where fromPage was. BatchAddContentAllPagesPostprocessing puts them
        ' back afterwards.
        Try
            Dim bPagesRemoved As Boolean = False

            ' With no starting page there is nothing to detach, and the shared lists keep whatever
            ' they already held.
            If fromPage Is Nothing Then Return True

            If fromPage IsNot Nothing Then
                ' Both lists are class fields shared with the postprocessing call, so leftovers
                ' from an earlier insertion are dropped before stashing.
                oBatchAddPostPagesIns.Clear()
                oBatchAddPostDocsIns.Clear()

                ' Documents and pages are addressed by 1-based order, as the loops below run up to
                ' Count inclusive.
                Dim oThDoc = oThBatch.DocumentGet(fromPage.DocumentParentGet.DocumentOrder)

                ' Example: fromPage is page 3 of a 7-page document, so pages 3 to 7 (five pages)
                ' are stashed, including fromPage itself.
                For i = fromPage.PageOrder To oThDoc.Pages.Count
                    oBatchAddPostPagesIns.Add(oThDoc.PageGet(i))
                Next

                ' Every document after the one holding fromPage is stashed too; in a batch of 5
                ' documents with fromPage in document 2, documents 3, 4 and 5 are collected.
                For i = oThDoc.DocumentOrder + 1 To oThBatch.Documents.Count
                    oBatchAddPostDocsIns.Add(oThBatch.DocumentGet(i))
                Next

                ' Removal happens in a separate pass after collecting, because removing while
                ' indexing by order would shift later positions and skip items.
                For Each oThPage In oBatchAddPostPagesIns
                    oThDoc.Pages.Remove(oThPage)
                Next

                For Each oThDocument In oBatchAddPostDocsIns
                    oThBatch.Documents.Remove(oThDocument)
                Next

                ' The strip is redrawn so the detached pages no longer appear while new content is
                ' being added.
                ShowRefresh("")
            Else

                If CurrentDocument = oThBatch.Documents.Count Then
                    Return True
                End If

                For i As Integer = 0 To MyFrames.Count - 1
                    Try
                        If MyFrames(i).Tag Is Nothing Then Exit For

                        Dim oThPage As ThDocumentPage = MyFrames(i).Tag
                        If oThPage.DocumentParentGet.DocumentOrder > CurrentDocument Then
                            MyFramesLabels(i).BackColor = CType(UIFrameLabelColor, Color)
                            MyFrames(i).BackColor = CType(UIFrameColor, Color)

                            Try
                                If oThPage IsNot Nothing Then
                                    RemoveHandler oThPage.PageChanged, AddressOf FramePageImageChanged
                                    RemoveHandler oThPage.PageFieldChanged, AddressOf FramePageFieldChanged
                                    RemoveHandler oThPage.PageRecognized, AddressOf FramePageRecognized
                                End If
                            Catch ex As Exception

                            End Try

                            MyFrames(i).Tag = Nothing
                            MyFrames(i).Image = Nothing
                            MyFramesLabels(i).Text = ""

                            If bPagesRemoved = False Then
                                _LastFrame = i
                                bPagesRemoved = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            Return True
        Catch ex As Exception
            ' Errors come back through errMsg with a False result instead of a message box,
            ' leaving display to the caller.
            errMsg = "Thumbs.BatchAddContentAllPagesPreprocessing: " + ex.Message
            Return False
        End Try
    End Function

    Public Function BatchAddContentAllPagesPostprocessing(Optional sErr As String = "") As Boolean
        Try
            ' Nothing was stashed, so the call does nothing; running it without a preceding
            ' preprocessing call is harmless.
            If oBatchAddPostDocsIns.Count = 0 AndAlso
                    oBatchAddPostPagesIns.Count = 0 Then

                Return True
            End If

            Try
                Dim oThDoc As ThDocument
                ' The current last document receives the stashed pages, and the stashed documents
                ' are numbered after it.
                Dim iNextDoc As Integer = oThBatch.DocumentsCount()
                sErr = ""
                oThDoc = oThBatch.DocumentGet(iNextDoc)

                If oBatchAddPostPagesIns.Count > 0 Then
                    ' Stashed pages are appended after all existing pages of the last document. If
                    ' that fails, sErr is set so the method returns False after the documents are
                    ' still reattached and the view refreshed.
                    If oThDoc IsNot Nothing AndAlso Not oThDoc.PagesAdd(oBatchAddPostPagesIns, oThDoc.PagesAllCount() + 1, sErr) Then
                        sErr = "BatchAddContentAllPagesPostprocessing: Error adding page after the insertion"
                    End If
                End If

                ' Documents are renumbered consecutively. Example: if the batch now has 3
                ' documents and two were stashed, they become documents 4 and 5 in their original
                ' relative order.
                For Each oThDocument In oBatchAddPostDocsIns
                    oThDocument.DocumentOrder = iNextDoc + 1
                    oThBatch.Documents.Add(oThDocument)
                    iNextDoc += 1
                Next

                ShowRefresh("")

                ' sErr holds text only when the page append failed, which makes the result False.
                If sErr <> "" Then
                    Return False
                End If

            Catch ex As Exception
                sErr = "Thumbs.BatchAddContentAllPagesPostprocessing(PosIns): " + ex.Message
                ShowMsg(sErr, MessageBoxButtons.OK + MessageBoxIcon.Information, "Dralanex Software", 0)
                Return False
            Finally
                ' The lists are cleared even when an error occurs, so a later postprocessing call
                ' cannot reinsert the same pages twice.
                oBatchAddPostDocsIns.Clear()
                oBatchAddPostPagesIns.Clear()
            End Try

            Return True
        Catch ex As Exception
            sErr = "Thumbs.BatchAddContentAllPagesPostprocessing: " + ex.Message
            ShowMsg(sErr, MessageBoxButtons.OK + MessageBoxIcon.Information, "Dralanex Software", 1)
            Return False
        End Try
    End Function

    Public Function BatchAddContent(ImageOrigin As String, oImage As Bitmap,
                                preSavedImagePath As String,
                                PdfExtraction As PDFExtraction,
                                ReadBarcode As Boolean,
                                RecognizeImages As Boolean,
                                ByRef CreateNewDoc As Boolean,
                                Optional DontDisposeImage As Boolean = False,
                                Optional ByRef oThPage As ThDocumentPage = Nothing,
                                Optional ByRef errMsg As String = "") As Boolean
        ' Adds one bitmap as a page through the batch and shows it in the next free frame.
        ' CreateNewDoc may come back True when the batch placed the page into a different
        ' document, and oThPage returns the created page.
        Dim bPageDeleted As Boolean
        Dim iPageOrd As Integer
        Dim bEnabled As Boolean = Me.Enabled

        Try
            ' An active filter other than "AllPages" is cleared and the current document is shown
            ' again, so the new page lands in an unfiltered view.
            If ShowCriteria <> "" AndAlso
                ShowCriteria <> "AllPages" Then
                ShowCriteria = ""
                If CurrentDocument > 0 Then
                    ShowDoc(CurrentDocument, True, 1, 0)
                End If
            End If

            ' bReceivingPages marks that pages are arriving; the Finally block resets it on every
            ' exit path.
            bIsValidatingAllBatch = False

            bReceivingPages = True

            oVScrollBar.Visible = False
            ' The control is disabled only if it was enabled on entry, and Finally re-enables it
            ' under the same condition, so an already disabled control stays disabled.
            If bEnabled Then Me.Enabled = False

            ' Without a batch name no page is added, but the Finally block still runs, which
            ' includes disposing the image.
            If _BatchName = "" Then
                errMsg = "No batch name selected!"
                Return False
            End If

            Dim iDocNo = CurrentDocument
            ' iDocNo goes in as the current document and is compared afterwards, so the batch call
            ' can move the page into another document. iPageOrd and bPageDeleted report the page
            ' position and whether blank-page detection (by bytes per pixel) discarded it.
            If oThBatch.AddPageFromBitmapParams(ImageOrigin, oImage, preSavedImagePath, PdfExtraction, CreateNewDoc,
                                                True, iSeparateEachNPages, ReadBarcode,
                                                _WorkSet, oThBatch.oThBatchReleaseInstructions.FieldsList,
                                                iDocNo,
                                                iPageOrd, dDeleteBlankPagesBytesPerPixel, bPageDeleted, False, RecognizeImages, oThPage, errMsg) = False Then
                Return False
            End If

            ' A change of document number counts as a new document even when the caller passed
            ' CreateNewDoc as False, which affects frame preparation and statistics below.
            If CurrentDocument <> iDocNo Then
                CreateNewDoc = True
            End If

            CurrentDocument = iDocNo
            _LastCurrentPage = iPageOrd

            ' Frames are rebuilt when every frame is used or when a new document starts with no
            ' filter active, so each new document begins on a fresh strip.
            If (_LastFrame >= _TotalFrames) OrElse ((CreateNewDoc) AndAlso (ShowCriteria = "")) Then
                If Not FramePrepare(True) Then
                    ShowMsg(ckLocalizations.ThThumbsText6,
                               MessageBoxButtons.OK + MessageBoxIcon.Information, "Dralanex Software", 0)
                    Return False
                End If
            End If

            ' A deleted blank page or a hidden page still counts as a success but takes no frame.
            If bPageDeleted OrElse oThPage.PageHidden Then
                Return True
            End If

            _LastFrame += 1

            ' The thumbnail is saved to PagePath & ".thumb", the same path ThumbnailGetFromFile
            ' checks, so later reloads reuse it instead of rescaling the full image.
            MyFrames(_LastFrame - 1).Image = ThumbnailGetFromBitmap(oImage, oThPage.PagePath & ".thumb", oThPage.PostRotation)

            MyFrames(_LastFrame - 1).Tag = oThPage

            ' The frame follows later image, field and recognition changes of this page through
            ' these subscriptions. They are removed again when frames are cleared or reloaded.
            AddHandler oThPage.PageChanged, AddressOf FramePageImageChanged
            AddHandler oThPage.PageFieldChanged, AddressOf FramePageFieldChanged
            AddHandler oThPage.PageRecognized, AddressOf FramePageRecognized

            FrameRefreshUI(_LastFrame - 1, -1)

            If oThStats IsNot Nothing Then
                oThStats.oStatRecord.ImagesScanned += 1
                If CreateNewDoc Then oThStats.oStatRecord.DocsScanned += 1
                oThStats.ShowVariable()
            End If

            ' Listeners receive the document count, current document and its page count after each
            ' added page.
            RaiseEvent CurrentDocumentChanged(BatchDocumentsCount(), _CurrentDocument, _CurrentDocumentPageCount)


            Return True

        Catch ex As Exception
            errMsg = ckLocalizations.ThThumbsText7 & vbNewLine & "ErrDesc:" + ex.Message
            ShowMsg(errMsg, MessageBoxButtons.OK + MessageBoxIcon.Information, "Dralanex Software", 1)

            Return False
        Finally
            ' These steps run on every exit, including the early returns above.
            bReceivingPages = False
            If bEnabled Then Me.Enabled = True
            ' The bitmap is disposed unless the caller opts out, so the caller must not use oImage
            ' after this call without passing DontDisposeImage.
            If Not DontDisposeImage Then oImage.Dispose()
        End Try
    End Function

    ' After loading all the documents from a path, now we need to take each document and find its page.
    ' Then load each page into the Thumb control.
    Public Function AddImagesFromDirectory(sDirectory As String, iNoFiles As Integer, sPDFRenderizationFormat As String, bInputEnableNested As Boolean,
                                  SetFieldUsingFileName As String,
                                  SetFieldUsingPath As String,
                                  sInputFieldNameSeparatorList As String,
                                  sInputFieldNameSeparatorOrder As List(Of String),
                                  bInputFieldsFromIndexFile As Boolean,
                                  sSetFieldwithFileOwner As String,
                                  DeleteWhenImported As Boolean,
                                  CutEachDocument As Boolean,
                                  AcceptedFiles As List(Of String),
                                  ByRef cancellationToken As System.Threading.CancellationTokenSource,
                                  bInputFSCriteriaAccess As Boolean, iInputFSCriteriaSize As Integer, iInputFSCriteriaAging As Integer, sInputFSCriteriaFlag As String,
                                  ByRef errMsg As String) As Boolean


        ' i counts imported files in this directory only. Each recursive call starts its own
        ' count, so iNoFiles limits files per folder, not across the whole tree. b records whether
        ' the display was already refreshed for an import.
        Dim i As Integer = 0, b As Boolean

        Try

            bReceivingPages = True

            ' The %DralanexBatches% placeholder is replaced by the root path, ignoring case.
            sDirectory = Replace(sDirectory, "%DralanexBatches%", Functions.ckConfig.RootPathGet,, , CompareMethod.Text)

            ' The thumbnail container stays disabled during import. Finally re-enables it, saves
            ' the batch and clears bReceivingPages on every exit, including the error return.
            scThumbsContainer.Enabled = False
            If Not Directory.Exists(sDirectory) Then
                errMsg = "Directorio no disponible: " & sDirectory
                Return False
            End If

            b = False
            For Each sFile In Directory.GetFiles(sDirectory)
                ' An iNoFiles of zero or less means no limit.
                If iNoFiles > 0 Then
                    If i >= iNoFiles Then Exit For
                End If

                ' A file is skipped unless it passes the access, size, age and flag criteria given
                ' by the caller.
                If ThImgOps.ThGdip.FileCheckAvailability(sFile, bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag) Then

                    ' Files whose extension is not accepted are skipped silently and are not
                    ' counted toward iNoFiles.
                    If oThBatch.AddFileCheckExtension(sFile, AcceptedFiles, "", "") Then
                        b = False
                        ' The document count before the import is kept so the code below can tell
                        ' whether this file produced a new document.
                        Dim iImpDocNo As Integer = oThBatch.DocumentsCount()

                        If oThBatch.AddFile(sFile, 0, oThBatch.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, iSeparateEachNPages, sPDFRenderizationFormat, bInputEnableNested,
                         SetFieldUsingFileName,
                         SetFieldUsingPath,
                         sInputFieldNameSeparatorList,
                         sInputFieldNameSeparatorOrder,
                         bInputFieldsFromIndexFile,
                         sSetFieldwithFileOwner,
                         DeleteWhenImported,
                                                                                                     CutEachDocument, AcceptedFiles,
                                                                                                     bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, errMsg) = False Then
                            ' Only a Yes answer continues with the remaining files; No or Cancel
                            ' stops the import with a False result.
                            If ShowMsg(ckLocalizations.ThThumbs_ErrorImportingImage & vbCrLf & vbCrLf & "File: " & sFile & vbCrLf & errMsg, MessageBoxButtons.YesNoCancel, "Dralanex Software", 0) <>
                       MsgBoxResult.Yes Then
                                Return False
                            End If
                        End If
                        ' The counter grows for every attempted accepted file, including those
                        ' that failed and were skipped by a Yes answer.
                        i += 1

                        If Not oThBatch.DocumentsCount() = 0 Then
                            ' The view is updated only when the import created a new document. Its
                            ' last argument pair is the page count minus _TotalFrames, floored at
                            ' zero: 25 pages with 10 frames gives 15, and 4 pages gives 0.
                            If iImpDocNo <> oThBatch.DocumentsCount() Then ' Checks whether the image was imported or not. 
                                If ShowPages(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, True, oThBatch.DocumentsCount(),
                                  IIf(oThBatch.DocumentGet(oThBatch.DocumentsCount()).PagesCount(0) - _TotalFrames < 0, 0,
                                         oThBatch.DocumentGet(oThBatch.DocumentsCount()).PagesCount(0) - _TotalFrames),
                                         oThBatch.DocumentGet(oThBatch.DocumentsCount()).PagesCount(0), "") = False Then
                                    Return False
                                End If
                                b = True
                            End If
                        End If

                        Visible = True
                    End If
                End If
                ' Pumping messages between files keeps the UI responsive and lets a cancellation
                ' requested from the UI be seen on the next check.
                Application.DoEvents()
                If Not cancellationToken Is Nothing Then
                    If cancellationToken.IsCancellationRequested Then Exit For
                End If
            Next

            Try
                ' If no file in this folder created a document but the batch holds documents, the
                ' last document is still shown once with the same page window.
                If b = False AndAlso oThBatch.Documents.Count > 0 Then ShowPages(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, True, oThBatch.DocumentsCount(),
                                  IIf(oThBatch.DocumentGet(oThBatch.DocumentsCount()).PagesCount(0) - _TotalFrames < 0, 0,
                                         oThBatch.DocumentGet(oThBatch.DocumentsCount()).PagesCount(0) - _TotalFrames),
                                         oThBatch.DocumentGet(oThBatch.DocumentsCount()).PagesCount(0), "")
            Catch ex As Exception
                ' If showing the last document fails, the view falls back to a call with zero
                ' document and page values.
                ShowPages(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, True, 0, 0, 0, "")
            End Try

            ' Subfolders are handled only after the files of this folder, depth first, with the
            ' same settings. Cancellation is checked before each one, and a failure in any
            ' subfolder stops the whole import.
            If bInputEnableNested Then
                For Each sInnerFol In Directory.GetDirectories(sDirectory)
                    If cancellationToken IsNot Nothing AndAlso cancellationToken.IsCancellationRequested Then Exit For
                    If AddImagesFromDirectory(sInnerFol, iNoFiles, sPDFRenderizationFormat, bInputEnableNested,
                              SetFieldUsingFileName,
                              SetFieldUsingPath,
                              sInputFieldNameSeparatorList,
                              sInputFieldNameSeparatorOrder,
                              bInputFieldsFromIndexFile,
                              sSetFieldwithFileOwner,
                              DeleteWhenImported,
                              CutEachDocument, AcceptedFiles,
                              cancellationToken, bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, errMsg) = False Then
                        Return False
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' After an exception the function reaches its end without a Return, so it yields the
            ' default False.
            errMsg = "AddImagesFromDirectory : " + ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        Finally
            ' bPreventSaving is cleared before saving so this save goes ahead, whatever path the
            ' import took.
            oThBatch.bPreventSaving = False
            oThBatch.BatchSave(False)

            scThumbsContainer.Enabled = True
            bReceivingPages = False
        End Try

    End Function


    Public Function LoadImagesFromListOfImages(sListOfImages As List(Of ThDocumentPage)) As Boolean
        Try

            ' The frames are prepared before the list is checked, so a null or empty list still
            ' leaves an emptied strip and returns True.
            FramePrepare(True)

            If sListOfImages Is Nothing Then Return True
            If sListOfImages.Count = 0 Then Return True

            Dim iTmpLastCurrentPage As Integer = -1
            Dim iRelativePage As Integer
            Dim oThLastDoc As ThDocument = Nothing
            Dim MustRefreshPageNumber As Boolean

            ' Page numbers relative to their document are worked out only when no filter or
            ' "AllPages" is active; with a filter each page gets its count recalculated.
            MustRefreshPageNumber = ShowCriteria = "" OrElse ShowCriteria = "AllPages"

            For i As Integer = 0 To sListOfImages.Count - 1
                If System.IO.File.Exists(sListOfImages(i).PagePath) Then

                    Dim oThPage As ThDocumentPage = sListOfImages(i)
                    Dim oThCurrDoc = oThPage.DocumentParentGet

                    ' We need to gather the very first page relative what we are about to see.
                    If MustRefreshPageNumber AndAlso
                        oThCurrDoc Is oThLastDoc AndAlso iTmpLastCurrentPage >= 0 Then

                        ' Consecutive pages of the same document just continue the count: if the
                        ' previous frame showed page 4, this one shows 5 without querying the
                        ' document.
                        iRelativePage = iTmpLastCurrentPage + 1
                    Else
                        ' Otherwise the document works out the page number from this page's order,
                        ' taking blank-page deletion by bytes per pixel into account.
                        iRelativePage = oThCurrDoc.PagesGetRewindCount(dDeleteBlankPagesBytesPerPixel, oThPage.PageOrder)
                    End If

                    iTmpLastCurrentPage = iRelativePage
                    oThLastDoc = oThCurrDoc

                    ' Each frame's Tag holds its page object, which other code reads back to find
                    ' the page behind a frame.
                    MyFrames(_LastFrame).Tag = sListOfImages(i)

                    FrameRefreshImage(_LastFrame)

                    FrameRefreshUI(_LastFrame, iRelativePage)

                    Try
                        ' Existing subscriptions are removed before adding them again, so a page
                        ' shown more than once does not fire its handlers twice on one change.
                        RemoveHandler sListOfImages(i).PageChanged, AddressOf FramePageImageChanged
                        RemoveHandler sListOfImages(i).PageFieldChanged, AddressOf FramePageFieldChanged
                        RemoveHandler sListOfImages(i).PageRecognized, AddressOf FramePageRecognized
                    Catch ex As Exception

                    End Try

                    AddHandler sListOfImages(i).PageChanged, AddressOf FramePageImageChanged
                    AddHandler sListOfImages(i).PageFieldChanged, AddressOf FramePageFieldChanged
                    AddHandler sListOfImages(i).PageRecognized, AddressOf FramePageRecognized

                    _LastFrame += 1
                    _LastCurrentPage = sListOfImages(i).PageOrder
                Else

                    ' A missing image file breaks the run of consecutive pages, so the next shown
                    ' page gets its number recalculated. The missing page takes no frame.
                    oThLastDoc = Nothing
                    iTmpLastCurrentPage = -1

                    ShowMsg(ckLocalizations.ThThumbsText8 & sListOfImages(i).PagePath,
                                   MessageBoxButtons.OK + MessageBoxIcon.Information, "Dralanex Software", 0)
                End If

                ' Loading stops once every frame is filled; the rest of the list is not shown.
                If _LastFrame >= _TotalFrames Then
                    Exit For
                End If
            Next

            Return True

        Catch ex As Exception
            ' After the message the function yields the default False, since the Catch has no
            ' Return.
            ShowMsg("LoadImagesFromList: " + ex.Message, MessageBoxButtons.OK + MessageBoxIcon.Information, "Dralanex Software", 1)
        End Try
    End Function

    Private Function ThumbnailGetFromFile(sImagetPath As String, Optional iRotation As Integer = 0) As Image
        ' The cached thumbnail sits beside the image as the image path plus ".thumb", the same
        ' name ThumbnailGetFromBitmap writes to.
        Dim sThumbnailPath As String = sImagetPath & ".thumb"
        Try

            ' A readable cached thumbnail is used directly; any error while loading it is logged
            ' and the code falls through to rebuild it from the full image.
            If System.IO.File.Exists(sThumbnailPath) Then
                Dim oThumb As Image = ThumbnailLoadReadOnly(sThumbnailPath)

                If oThumb IsNot Nothing Then
                    ' Cached thumbnails are stored unrotated, so the requested rotation is applied
                    ' on each load. iRotation is passed as a RotateFlipType value.
                    If iRotation <> 0 Then
                        oThumb.RotateFlip(iRotation)
                    End If
                    Return oThumb
                End If
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex, 2, "")
        End Try

        ' Building from the full image also writes a new ".thumb" cache file, and the full bitmap
        ' is disposed in Finally once the thumbnail exists.
        Dim oI As Image = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(sImagetPath, "FromStream")
        If oI Is Nothing Then Return Nothing

        Try
            Return ThumbnailGetFromBitmap(oI, sThumbnailPath, iRotation)
        Finally
            oI.Dispose()
        End Try
    End Function

    ' Makes sense when you won't reuse the same original image. But it handles efficiently with disposal.
    Private Shared Function ThumbnailLoadReadOnly(path As String) As Image

        ' Read the entire file into memory
        Dim bytes As Byte() = File.ReadAllBytes(path)

        ' GDI+ needs the source stream to stay open as long as an image made with Image.FromStream
        ' is alive. Copying into a new Bitmap lets both streams be disposed and keeps no lock on
        ' the thumbnail file.
        Using ms As New MemoryStream(bytes)
            Using img As Image = Image.FromStream(ms)
                Return New Bitmap(img) ' New Bitmap from image.
            End Using
        End Using
    End Function

    Private Shared Sub ThumbnailSaveAtomically(img As Image, path As String)
        ' The JPEG is written first to a ".tmp" file beside the target and then moved over it, so
        ' a reader never finds a half-written thumbnail.
        Dim tempPath As String = path & ".tmp"

        Using ep As New EncoderParameters(1)
            ' JPEG quality is set to 80 on the 0 to 100 scale.
            ep.Param(0) = New EncoderParameter(Encoder.Quality, 80L)

            Dim jpegEncoder = ThumbnailGetJpegEncoder()
            ' Without a JPEG encoder nothing is written and no error is raised, so the cache file
            ' is simply not created.
            If jpegEncoder Is Nothing Then
                ' Fallback safety: do NOT save as JPEG with wrong assumptions
                Return
            End If

            img.Save(tempPath, jpegEncoder, ep)
        End Using

        ' Atomic replace
        My.Computer.FileSystem.MoveFile(tempPath, path, True) ' overwrite = true
    End Sub

    Private Shared Function ThumbnailGetJpegEncoder() As ImageCodecInfo
        ' The encoder lookup result is kept in the shared field _jpegCodecCached; if no JPEG
        ' encoder is found, Nothing is returned and the search repeats on the next call.
        If _jpegCodecCached IsNot Nothing Then Return _jpegCodecCached

        For Each codec In ImageCodecInfo.GetImageEncoders()
            If codec.FormatID = ImageFormat.Jpeg.Guid Then
                _jpegCodecCached = codec
                Exit For
            End If
        Next

        Return _jpegCodecCached
    End Function

    Private Function ThumbnailGetFromBitmap(ByVal oImage As Bitmap,
                      Optional ByVal sPath As String = "",
                      Optional iRotation As Integer = 0) As Image
        ' The image is scaled to fit 90% of the frame in both directions, keeping its aspect
        ' ratio.
        Try
            If oImage Is Nothing Then Return Nothing
            Dim percent As Decimal
            Dim imgW As Integer = oImage.Width
            Dim imgH As Integer = oImage.Height

            ' The smaller of the two scale factors wins. Example: a 200x300 frame and a 2000x1000
            ' image give 180/2000 = 0.09 and 270/1000 = 0.27, so 0.09 is used and the thumbnail is
            ' 180x90.
            If _FrameWidth * 0.9 / imgW > (_FrameHeight * 0.9) / imgH Then
                percent = CDec((_FrameHeight * 0.9) / imgH)
            Else
                percent = CDec(_FrameWidth * 0.9 / imgW)
            End If
            imgW = CType(imgW * percent, Integer)
            imgH = CType(imgH * percent, Integer)

            ' Rounding an extreme aspect ratio could give a zero dimension, so each side is kept
            ' at least one pixel.
            If imgW < 1 Then imgW = 1
            If imgH < 1 Then imgH = 1

            ' The returned thumbnail is a separate image from oImage; the source bitmap is still
            ' owned and disposed by the caller.
            Dim oIThumb As Image = ThImgOps.ThGdip.ImgOpsGetThumbnailFromBitmap(True, oImage, imgW, imgH)

            ' Saving happens before rotation, so the cached file is unrotated. A failed save is
            ' only logged and the thumbnail is still returned.
            If Not String.IsNullOrEmpty(sPath) Then
                Try
                    ThumbnailSaveAtomically(oIThumb, sPath)
                Catch ex As Exception
                    ckConfig.TrackEx(ex, 2, "")
                End Try
            End If

            If oIThumb Is Nothing Then Return Nothing

            ' Rotation is applied to the returned image only, matching how ThumbnailGetFromFile
            ' rotates cached thumbnails.
            If iRotation <> 0 Then
                oIThumb.RotateFlip(CType(iRotation, RotateFlipType))
            End If
            Return oIThumb

        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Always returns True and has no side effects.
    ''' </summary>
    Public Function ThumbnailCallback() As Boolean
        Return True
    End Function

    Public Function BatchGetLists(Optional filterAsync As Boolean = True) As List(Of String)
        ' Returns only folder names, not full paths, of subfolders of WorkingPath & WorkSet that
        ' contain BatchDefinition.xml; a missing folder gives an empty list.
        BatchGetLists = New List(Of String)
        If System.IO.Directory.Exists(WorkingPath & WorkSet) Then
            For Each foundFile As String In Microsoft.VisualBasic.FileIO.FileSystem.GetDirectories(WorkingPath & WorkSet)
                If System.IO.File.Exists(foundFile & "\BatchDefinition.xml") Then
                    ' With filterAsync, batches that also have AsyncProcessing.xml are left out;
                    ' with filterAsync False every defined batch is listed.
                    If (filterAsync = False) OrElse ((filterAsync) AndAlso (Not System.IO.File.Exists(foundFile & "\AsyncProcessing.xml"))) Then
                        BatchGetLists.Add(FileIO.FileSystem.GetDirectoryInfo(foundFile).Name)
                    End If
                End If
            Next
        End If
    End Function

    Public Function BatchReleasePendingBatchesAsync(interactWithDesktop As Boolean, ByRef errMsg As String) As Boolean

        ' Scans two folder levels under WorkingPath, work sets and then batches inside them, and
        ' queues every batch left mid-operation so the releaser can resume it.
        Dim batchList As New List(Of ThBatch)
        Dim oBat As ThBatch
        Dim bItems = False
        ' let's find the AsyncProcessing.xml file definition, if the batch is being published.
        If System.IO.Directory.Exists(WorkingPath) Then
            For Each sWorkSet As String In System.IO.Directory.GetDirectories(WorkingPath)
                For Each sBatch As String In System.IO.Directory.GetDirectories(sWorkSet)
                    If IO.File.Exists(sBatch & "\AsyncProcessing.xml") AndAlso IO.File.Exists(sBatch & "\BatchDefinition.xml") Then
                        oBat = New ThBatch(sBatch)
                        ' A batch needs both AsyncProcessing.xml and BatchDefinition.xml and one
                        ' of these unfinished states to be queued; batches in any other state are
                        ' ignored.
                        Select Case oBat.BatchState
                            Case "SENDING", "PUBLISHING", "RECOGNIZING_ONBACKGROUND", "RECOGNIZING_ONPUBLISH", "DELETING", "OCR_RECOGNIZING_ONBACKGROUND", "OCR_RECOGNIZING_ONPUBLISH"
                                oBat.BatchName = New IO.DirectoryInfo(sBatch).Name
                                oBat.WorkingPath = sBatch & "\"
                                ' The first batch the releaser refuses stops the scan with False,
                                ' and processing is not started.
                                If Not oThBatchReleaser.BatchAdd(oBat, errMsg) Then Return False
                                bItems = True
                        End Select
                    End If
                Next
            Next
        End If

        If bItems Then

            ' Processing starts only if at least one batch was queued; with none, the result is
            ' True without touching the releaser.
            Dim b = oThBatchReleaser.BatchProcessStart(errMsg)
            ' On success with desktop interaction the display is cleared and the batch name reset.
            ' In every other case the start result is returned unchanged.
            If interactWithDesktop Then
                If b Then
                    ShowNothing()
                    BatchName = ""
                    Return True
                Else
                End If
            End If
            Return b
        Else
            Return True
        End If

    End Function
End Class
