' Adds scanned or imported images to the batch as document pages. The multi-frame loaders and the
' envelope loader turn their input into bitmaps and pass each one to AddPageFromBitmapParams. When
' the |LegacyAddPage| setting is absent, that method delegates to AddPageFromBitmap. When the
' setting exists, it saves the page file under a name from PageGetNextFileName, picks or creates
' the target document, attaches the page and fires the scripting hooks and PageAdded. The
' insert-document and page-order arguments are ByRef, so each call reports where its page landed
' and a loop can feed the next frame to the same document. PagesDeleteFromPage removes pages from
' a given page onward and the documents after it.
Option Compare Text
Option Strict Off
Imports System
Imports System.IO
Imports System.Data.Odbc
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports Functions

Partial Public Class ThBatch
    Inherits talvaTia.ckBatch

    ''' <summary>
    ''' Adds every frame of a multi-page image in order and returns False with errMsg set on the
    ''' first page that fails. When createNewDoc is True, only the first frame forces a new
    ''' document. Later frames follow the document number that AddPageFromBitmapParams writes back,
    ''' although iSeparateEachNPages and bSeparateByBarcode can still split them. The shared image
    ''' is disposed in Finally, so dontDisposeImage is passed as True to keep it alive across the
    ''' loop.
    ''' </summary>
    Public Overloads Function AddImagesFromMultiTif(imagePath As String, iInsertInDoc As Integer, createNewDoc As Boolean, ByRef oThDocumentPage As ThDocumentPage, iSeparateEachNPages As Integer, bSeparateByBarcode As Boolean, dCheckBlankPages As Decimal, bCalculateImagefingerprints As Boolean, bRecognizeImages As Boolean, ByRef errMsg As String) As Boolean
        Dim frameNum As Integer
        Dim imgMultiTiff As Image
        Try
            ' Backslashes become forward slashes before loading, and the file stays open through
            ' the Image until Finally disposes it.
            imgMultiTiff = Image.FromFile(imagePath.Replace("\", "/"))

            'get the globally unique identifier (GUID)
            Dim objDimension As Guid = imgMultiTiff.FrameDimensionsList(0)
            'create the frame dimension
            Dim frameDimension As New System.Drawing.Imaging.FrameDimension(objDimension)
            'Gets the total number of frames in the .tiff file
            Dim noOfPages As Integer = imgMultiTiff.GetFrameCount(frameDimension)
            'if using only one file with several pages
            Dim docThereFile As Integer = 0
            ' docThereFile holds the number the new document is expected to get: with 3 documents
            ' it is 4. It stays 0 when appending to an existing document, which skips the
            ' original-file copy after the loop.
            If createNewDoc Then
                iInsertInDoc = 0
                docThereFile = Me.DocumentsCount + 1 'Check if the dper or the batch will rerorder
            ElseIf iInsertInDoc = 0 Then
                ' Zero means no target, so the last existing document is chosen. On an empty batch
                ' this stays 0 and the first page creates a document.
                iInsertInDoc = Me.DocumentsCount()
            End If
            For frameNum = 0 To noOfPages - 1
                'make the next frame active
                imgMultiTiff.SelectActiveFrame(frameDimension, frameNum)
                'Save the frame as a bitmap
                If iInsertInDoc = 0 Then
                    ' This only matters before the first page is added, because
                    ' AddPageFromBitmapParams writes the document it used back into iInsertInDoc.
                    iInsertInDoc = Me.DocumentsCount()
                End If
                ' The batch workset and release field list are passed so barcode separation can
                ' fill fields. The literal 0 and False sit in ByRef slots whose returned values
                ' are discarded.
                If AddPageFromBitmapParams("ORIGINAL", imgMultiTiff, "", Nothing, createNewDoc, True, iSeparateEachNPages, bSeparateByBarcode, Me.WorksetName, Me.oThBatchReleaseInstructions.FieldsList, iInsertInDoc, 0, dCheckBlankPages, False, bCalculateImagefingerprints, bRecognizeImages, oThDocumentPage, errMsg) = False Then
                    Return False
                End If
                ' After the first frame, further frames join the current document unless the
                ' separation rules start a new one.
                createNewDoc = False
            Next frameNum
            ' The source is copied only when exactly one new document came out of the whole file,
            ' shown by the count after the loop equalling docThereFile. If the frames were split
            ' into several documents, no copy is kept.
            If docThereFile > 0 AndAlso docThereFile = Me.DocumentsCount Then
                Dim docName As String
                ' The name joins the document count and a new GUID, such as Original-4-<guid>.tif,
                ' so repeated imports of the same file do not collide.
                docName = WorkingPath + "Original-" + CType(Me.DocumentsCount(), String) + "-" + Guid.NewGuid().ToString() + Path.GetExtension(imagePath)
                File.Copy(imagePath, docName)
                ' oThDocumentPage is the last page added, so its parent is the single new
                ' document.
                oThDocumentPage.DocumentParentGet.DocumentOriginalFilePath = docName
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including an unreadable image, turns into a False return with a
            ' prefixed message.
            errMsg = "PageAddFromMultiTif: " + ex.Message
            ckConfig.TrackEx(ex, 1, "", "AddImagesFromMultiTif", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")

            Return False
        Finally
            ' Disposing here closes the image even when a page failed to add.
            If imgMultiTiff IsNot Nothing Then
                imgMultiTiff.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds only the zero-based frame numbers in pagesToAdd, in list order. A duplicate adds the
    ''' same frame again, and a number at or beyond the frame count matches nothing and is skipped.
    ''' No separation, barcode, blank-page, fingerprint or recognition options are used.
    ''' </summary>
    Public Function AddImagesFromMultiTifSpecificPages(imagePath As String, pagesToAdd As List(Of Integer), createNewDoc As Boolean, ByRef oThDocumentPage As ThDocumentPage, ByRef errMsg As String) As Boolean
        Dim frameNum As Integer
        Dim imgMultiTiff As Image
        Try
            ' With 0, the legacy path creates a new document for the first page. The document used
            ' is then written back, so the later chosen frames follow it.
            Dim iInsertInDoc As Integer = 0
            Dim frameNumUsed As Integer
            ' Unlike AddImagesFromMultiTif, the path is used exactly as given.
            imgMultiTiff = Image.FromFile(imagePath)

            'get the globally unique identifier (GUID)
            Dim objDimension As Guid = imgMultiTiff.FrameDimensionsList(0)
            'create the frame dimension
            Dim frameDimension As New System.Drawing.Imaging.FrameDimension(objDimension)
            'Gets the total number of frames in the .tiff file
            Dim noOfPages As Integer = imgMultiTiff.GetFrameCount(frameDimension)
            'if using only one file with several pages
            Dim iPagePos As Integer = 0

            For Each frameNumb As Integer In pagesToAdd
                frameNumUsed = 0
                ' The inner loop counts frames until it reaches the requested number. For example,
                ' pagesToAdd {2, 0} selects frame 2 and then frame 0.
                For frameNum = 0 To noOfPages - 1
                    If frameNumb = frameNumUsed Then

                        'make the next frame active
                        imgMultiTiff.SelectActiveFrame(frameDimension, frameNumUsed)
                        'Save the frame as a bitmap
                        If AddPageFromBitmapParams("ORIGINAL", imgMultiTiff, "", Nothing, createNewDoc, False, 0, False, "", Nothing, iInsertInDoc, iPagePos, 0, False, False, False, oThDocumentPage, errMsg) = False Then
                            Return False
                        End If
                        createNewDoc = False
                        ' Leaves the frame search once the requested frame has been added.
                        Exit For
                    End If
                    frameNumUsed = frameNumUsed + 1
                Next frameNum
            Next frameNumb
            Return True
        Catch ex As Exception
            errMsg = "AddImagesFromMultiTif: " + ex.Message
            ckConfig.TrackEx(ex, 1, "", "AddImagesFromMultiTifSpecificPages", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")

            Return False
        Finally
            If imgMultiTiff IsNot Nothing Then
                imgMultiTiff.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds a file as a protected one-page document whose page image is the file's associated shell
    ''' icon, and keeps a copy of the file as that document's original. For .TXT, .CSV and .XML
    ''' files, each field whose default is [FileText] receives the whole file text.
    ''' </summary>
    Public Function AddImagesFromFileAsEnvelope(filePath As String, ByRef errMsg As String) As Boolean
        Try
            ' The count before adding is remembered so the new document can be fetched as
            ' numOfDocs + 1.
            Dim numOfDocs As Integer = Me.DocumentsCount
            Dim newDocPath As String
            Dim extDoc As String

            Using oIcon As Icon = Icon.ExtractAssociatedIcon(filePath)
                Using oImage As Bitmap = oIcon.ToBitmap
                    Dim oThDocumentPage As ThDocumentPage = Nothing
                    ' bCreateNewDoc True with document 0 makes the icon page start a fresh
                    ' document.
                    If AddPageFromBitmapParams("ICON", oImage, "", Nothing, True, False, 0, False, WorksetName, FieldsDefinition, 0, 0, 0, False, False, False, oThDocumentPage, errMsg) = False Then
                        Return False
                    End If
                End Using
            End Using

            ' The count now includes the new document, so the copy's name carries its number.
            newDocPath = WorkingPath + "Original-" + CType(Me.DocumentsCount(), String) + "-" + Guid.NewGuid().ToString() + Path.GetExtension(filePath)
            File.Copy(filePath, newDocPath)
            ' Relies on the new document having been appended at numOfDocs + 1.
            Dim newDoc As ThDocument = DocumentGet(numOfDocs + 1)
            newDoc.DocumentOriginalFilePath = newDocPath
            ' In the legacy path, AddPageFromBitmapParams refuses to add pages to a protected
            ' document.
            newDoc.DocumentProtected = True
            extDoc = Path.GetExtension(filePath).ToUpper
            If extDoc = ".TXT" OrElse extDoc = ".CSV" OrElse extDoc = ".XML" Then
                Dim sContent As String
                sContent = ""
                For Each oField As ThField In FieldsDefinition
                    If oField.FieldDefault = "[FileText]" Then
                        ' The file is read once, at the first matching field, and every later
                        ' matching field gets the same text.
                        If sContent = "" Then
                            sContent = System.IO.File.ReadAllText(filePath)
                        End If
                        DocumentGet(numOfDocs + 1).FieldSetValue(oField.FieldName, sContent, 1, True)
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            ckConfig.TrackEx(ex, 1, "", "AddImagesFromFileAsEnvelope", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Raises PageAdded for a page that is already built, with its document order and page order.
    ''' </summary>
    Function AddPageFromBitmapRaiseEvent(oBitmap As Bitmap, iDocOrder As Integer, iPagerOrder As Integer, oPage As ThDocumentPage) As Boolean
        RaiseEvent PageAdded(oBitmap, iDocOrder, iPagerOrder, oPage)
    End Function

    ''' <summary>
    ''' Adds one bitmap as a page and reports back through ByRef arguments the page object, the
    ''' document order it went to, its page order and whether it was judged blank. Unless the
    ''' |LegacyAddPage| general setting exists, the work is packed into an AddPageRequest for
    ''' AddPageFromBitmap. Otherwise it is done inline below. errMsg carries the reason for a False
    ''' return.
    ''' </summary>
    Public Function AddPageFromBitmapParams(ByRef imageQuality As String, ByRef oImage As Bitmap, preSavedImagePath As String, pdfExtraction As PDFExtraction, bCreateNewDoc As Boolean, dontDisposeImage As Boolean, iSeparateEachNPages As Integer, bSeparateByBarcode As Boolean, workSet As String, fieldsWorkSet As List(Of ThField), ByRef insertPageInDocument As Integer, ByRef lastPageOrderInDocument As Integer, checkBlankPagesByBytePerPixel As Decimal, ByRef isBlankPage As Boolean, bCalculateImageFingerprints As Boolean, bRecognizeImages As Boolean, ByRef oDocumentPage As ThDocumentPage, ByRef errMsg As String) As Boolean
        Dim pageFilePath As String
        Dim pageOriginalPath As String = ""

        Try
            Dim oDocument As ThDocument
            Dim docCount As Integer
            Dim oAddPageRequest As talvaTia.AddPageRequest
            Dim oAddPageResult As talvaTia.AddPageResult
            ' lastPageOrderInDocument and isBlankPage are not put in the request, because they are
            ' only read back from the result.
            If ckConfig.ConfigGeneralSettingsExists("|LegacyAddPage|") = False Then
                oAddPageRequest = New talvaTia.AddPageRequest With {.ImageQuality = imageQuality, .Image = oImage, .PreSavedImagePath = preSavedImagePath, .PdfExtraction = pdfExtraction, .CreateNewDoc = bCreateNewDoc, .DontDisposeImage = dontDisposeImage, .SeparateEachNPages = iSeparateEachNPages, .SeparateByBarcode = bSeparateByBarcode, .WorkSet = workSet, .FieldsWorkSet = fieldsWorkSet, .InsertPageInDocument = insertPageInDocument, .CheckBlankPagesByBytePerPixel = checkBlankPagesByBytePerPixel, .CalculateImageFingerprints = bCalculateImageFingerprints, .RecognizeImages = bRecognizeImages}
                oAddPageResult = AddPageFromBitmap(oAddPageRequest)
                If oAddPageResult.Success Then
                    oDocumentPage = oAddPageResult.DocumentPage
                    ' Outputs are copied back only on success. On failure, the caller's insert and
                    ' order values keep what they held.
                    insertPageInDocument = oAddPageResult.InsertPageInDocument
                    lastPageOrderInDocument = oAddPageResult.LastPageOrderInDocument
                    isBlankPage = oAddPageResult.IsBlankPage
                Else
                    errMsg = oAddPageResult.ErrorMessage
                End If
                Return oAddPageResult.Success
            End If
            ' The legacy path creates the shared credential object on ThImgOps.ThGdip on first
            ' use, before any image work.
            If ThImgOps.ThGdip.oUserCredential Is Nothing Then
                ThImgOps.ThGdip.oUserCredential = New ThUserCredentials
                ThImgOps.ThGdip.oUserCredential.IsAvailable("")
            End If
            ' docCount is compared at the end to tell whether this call created a document, which
            ' decides whether Batch_DocumentAdded fires.
            docCount = Me.Documents.Count
            oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel = checkBlankPagesByBytePerPixel

            If AddPageCheckAvailability(errMsg, False) = False Then
                Return False
            End If
            ' PageCounter is advanced first, and PageGetNextFileName then moves it past any
            ' numbers already used by files.
            Me.PageCounter = Me.PageCounter + 1
            Dim nextFile As String
            nextFile = ""
            If PageGetNextFileName(nextFile) = False Then
                errMsg = "Limit of pages reached on Batch " + Me.BatchName + " (" + workSet + ")"
                Return False
            End If
            ' Plain image pages get an _ORIGINAL.TIF file. PDF-extracted pages are named from the
            ' image: a 32 by 32 image counts as an icon, otherwise the imageQuality text or
            ' RENDER_150 is used, as in IMG00007_RENDER_150.TIF.
            If pdfExtraction Is Nothing OrElse pdfExtraction.PagePath = "" Then
                pageFilePath = Me.WorkingPath & nextFile & "_ORIGINAL.TIF"
            Else
                If oImage.Width = 32 AndAlso oImage.Height = 32 Then
                    pageFilePath = Me.WorkingPath & nextFile & "_ICON.TIF"
                ElseIf imageQuality <> "" Then
                    pageFilePath = Me.WorkingPath & nextFile & "_" & imageQuality & ".TIF"
                Else
                    pageFilePath = Me.WorkingPath & nextFile & "_RENDER_150.TIF"
                End If

                ' For PDF pages, the source page file is copied in as _ORIGINAL.pdf, overwriting
                ' any leftover. A .txt file with the same base name beside it, if present, is
                ' copied in as the sorted text layer.
                pageOriginalPath = Path.Combine(Me.WorkingPath, nextFile & "_ORIGINAL.pdf")
                File.Copy(pdfExtraction.PagePath, pageOriginalPath, True)
                If File.Exists(Path.Combine(Path.GetDirectoryName(pdfExtraction.PagePath), Path.GetFileNameWithoutExtension(pdfExtraction.PagePath) & ".txt")) Then
                    Dim sortedText As String
                    sortedText = Path.Combine(Me.WorkingPath, nextFile & "_ORIGINAL_PDFSmartLayerSorted_.txt")
                    File.Copy(Path.Combine(Path.GetDirectoryName(pdfExtraction.PagePath), Path.GetFileNameWithoutExtension(pdfExtraction.PagePath) & ".txt"), sortedText, True)
                End If

            End If
            Try
                If WorksetName IsNot Nothing AndAlso WorksetName <> "" Then
                    If Path.Combine(Me.WorkingPath) = Path.Combine(ckConfig.RootPathGet, "Batches", WorksetName) OrElse BatchName = "" OrElse Path.Combine(Me.WorkingPath) <> Path.Combine(ckConfig.RootPathGet, "Batches", WorksetName, BatchName + "\") Then
                        Path.Combine(ckConfig.RootPathGet, "Batches", WorksetName, BatchName)
                        Path.Combine(Me.WorkingPath)
                    End If
                End If
            Catch ex As Exception
            End Try
            'Create new bitmap with different resolution and raw format
            If SaveEncodersFromBitmap(oImage, pageFilePath, errMsg) = False Then
                Return False
            End If

            ' The page records its file id, paths, pixel format, raw format, resolution and
            ' physical size from the source bitmap, and its size on disk from the saved file.
            oDocumentPage = New ThDocumentPage With {.PagePhysicalID = nextFile, .PagePath = pageFilePath, .PagePDFPath = pageOriginalPath, .PageType = CType(oImage.PixelFormat, String), .PageRawFormat = oImage.RawFormat.ToString, .PageCompression = oImage.PixelFormat.ToString, .PageResolutionX = oImage.HorizontalResolution, .PageResolutionY = oImage.VerticalResolution, .PageHeight = oImage.PhysicalDimension.Height, .PageWidth = oImage.PhysicalDimension.Width}
            oDocumentPage.PageSize = New IO.FileInfo(oDocumentPage.PagePath).Length
            ' A positive threshold turns on the blank check, and a blank page does not itself
            ' start a new document. Otherwise, with N-page separation on, a new document starts
            ' when the target is past the last document or already holds N pages as counted by
            ' PagesCount. For example, N = 2 with 2 pages in document 3 sends the next page to a
            ' new document.
            If Convert.ToDouble(checkBlankPagesByBytePerPixel) > 0 AndAlso oDocumentPage.PageisVisible(checkBlankPagesByBytePerPixel) = False Then
                isBlankPage = True
                bCreateNewDoc = False
            Else
                If iSeparateEachNPages > 0 AndAlso Me.Documents.Count > 0 Then
                    If insertPageInDocument > Me.DocumentsCount OrElse insertPageInDocument <> 0 AndAlso Me.DocumentGet(insertPageInDocument).PagesCount(checkBlankPagesByBytePerPixel) >= iSeparateEachNPages Then
                        bCreateNewDoc = True
                    End If
                End If
            End If

            'Create New Document if neeed 
            If insertPageInDocument = 0 OrElse Me.Documents.Count = 0 OrElse bCreateNewDoc = True Then
                If DocumentAdd(oDocument, errMsg) = False Then
                    Return False
                End If
                insertPageInDocument = oDocument.DocumentInitialOrder
            Else
                oDocument = Me.DocumentGet(insertPageInDocument)
                ' Existing protected targets, such as documents made by
                ' AddImagesFromFileAsEnvelope, reject the page.
                If oDocument.DocumentProtected Then
                    errMsg = "Document " & oDocument.DocumentOrder & " is protected. And cannot receive new pages!"
                    Return False
                End If
                ' Adding a page to a document that came from an original file marks that document
                ' as changed.
                If oDocument.DocumentChanged = False AndAlso oDocument.DocumentOriginalFilePath <> "" Then
                    oDocument.DocumentChanged = True
                End If
                If bCreateNewDoc Then
                    oDocument.FieldClearValues() 'Cleasr fields from the old document
                End If
            End If
            'Add page
            If oDocument IsNot Nothing Then
                ' The order is taken from the document before Batch_PageAdd runs, and a False from
                ' that script cancels the page before it is attached.
                oDocumentPage.PageOrder = oDocument.PageGetNextOrder
                oDocumentPage.PageInitialOrder = oDocumentPage.PageOrder
                If ScriptingFire("Batch_PageAdd", Nothing, oDocumentPage, False, errMsg, 0, 0, "") = False Then
                    Return False
                End If
                oDocument.Pages.Add(oDocumentPage)
                oDocumentPage.DocumentParentSet(oDocument)
                lastPageOrderInDocument = oDocumentPage.PageOrder
            Else
                errMsg = "No document where insert the page!"
                Return False
            End If
            Dim deteced As Boolean
            ' Blank pages skip barcode reading and recognition. Barcode reading needs barcode
            ' separation and a config that requires barcodes. An icon-sized PDF page is read from
            ' the PDF page file, anything else from the bitmap, and found barcodes fill the
            ' document's fields.
            If isBlankPage = False Then
                If bSeparateByBarcode AndAlso isBlankPage = False AndAlso oThBatchReleaseInstructions.BarcodeConfig.bBarcodeNeeded Then
                    deteced = False
                    If pdfExtraction IsNot Nothing AndAlso pdfExtraction.PagePath <> "" AndAlso oImage.Width = 32 AndAlso oImage.Height = 32 Then
                        deteced = oThBarcodereader.BarcodeSoftekReadFromFile(pdfExtraction.PagePath, oThBatchReleaseInstructions.BarcodeConfig)
                    Else
                        deteced = oThBarcodereader.BarcodeSoftekReadFromImage(oImage, oThBatchReleaseInstructions.BarcodeConfig)
                    End If
                    If deteced Then
                        BarcodeExtractFields(oDocument, oDocumentPage, fieldsWorkSet)
                    End If
                End If
                If bRecognizeImages Then
                    Dim oRecognizeConfig As ThImgRecognitionConfig = Nothing
                    Dim oRecognizeConfigField As ThImgRecognitionTemplate = Nothing

                    oDocumentPage.RecognizePageWithLibrary(Me.oImageRecognitionLibrary, "OnCapture", oRecognizeConfig, oRecognizeConfigField, "", True, oImage, "")

                End If
            End If

            ' The document and page order are read again after Batch_PageAdded, so any change the
            ' script makes to them reaches the caller.
            insertPageInDocument = oDocumentPage.DocumentParentGet.DocumentOrder
            'ScriptingFire triggered even before save the page not show in UI or the batch with the page
            If ScriptingFire("Batch_PageAdded", Nothing, oDocumentPage, False, errMsg, 0, 0, "") = False Then
                Return False
            End If
            insertPageInDocument = oDocumentPage.DocumentParentGet.DocumentOrder
            lastPageOrderInDocument = oDocumentPage.PageOrder
            ' Batch_DocumentAdded fires only when the document count changed during this call.
            If docCount <> Me.Documents.Count Then
                If ScriptingFire("Batch_DocumentAdded", oDocumentPage.DocumentParentGet, Nothing, False, errMsg, 0, 0, "") = False Then
                    Return False
                End If
            End If
            ' PageAdded listeners receive the image before it may be disposed.
            RaiseEvent PageAdded(oImage, insertPageInDocument, lastPageOrderInDocument, oDocumentPage)

            ' When dontDisposeImage is True, the caller keeps ownership of the image, which the
            ' multi-frame loops need.
            If dontDisposeImage = False Then
                oImage.Dispose()
            End If
            Return True
        Catch ex As Exception
            ' Err.Source is appended so the report shows where the exception was raised.
            errMsg = "Batch_PageAdd: " & ex.Message & "Source: " & Err.Source()
            ckConfig.TrackEx(ex, 1, "", "AddPageFromBitmapParams", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")

        End Try
    End Function

    ''' <summary>
    ''' Finds the first free page base name at or after PageCounter, written as IMG plus the number
    ''' padded to five digits, so 42 gives IMG00042. A number is free when none of .TIF,
    ''' _ORIGINAL.TIF or _ORIGINAL.PDF exists for it. On success, PageCounter is set to that number.
    ''' After 10001 candidates without a free one, it returns False.
    ''' </summary>
    Function PageGetNextFileName(ByRef nextPageFileName As String) As Boolean
        Try
            Dim lngLen As Integer
            Dim strPageLabel As String
            Dim strNextFile As String
            Dim strFileToSearch As String

            ' The working folder is created on demand, so the existence checks and the later page
            ' saves have a place to work.
            If System.IO.Directory.Exists(WorkingPath) = False Then
                System.IO.Directory.CreateDirectory(WorkingPath)
            End If

            For i = Me.PageCounter To Me.PageCounter + 10000
                lngLen = 5
                strPageLabel = i
                strNextFile = "IMG" & StrDup(lngLen - Len(strPageLabel), "0") & i
                strFileToSearch = strNextFile & ".TIF"

                ' WorkingPath is joined by plain concatenation, so it is expected to end with a
                ' separator.
                If System.IO.File.Exists(WorkingPath & strFileToSearch) = False Then
                    strFileToSearch = strNextFile & "_ORIGINAL.TIF"
                    If System.IO.File.Exists(WorkingPath & strFileToSearch) = False Then
                        strFileToSearch = strNextFile & "_ORIGINAL.PDF"
                        If System.IO.File.Exists(WorkingPath & strFileToSearch) = False Then
                            Me.PageCounter = i
                            nextPageFileName = strNextFile
                            Return True
                        End If
                    End If
                End If
            Next

            Return False

        Catch ex As Exception
            ' Failures are logged and reported the same way as finding no free name.
            Me.TrackLog("DRALANEX", "ckBatch.NextName", 1, 1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls PageDelete for each order from the given page's order up to the document's page count.
    ''' It then calls DocumentDelete for each order after the page's document up to the batch's
    ''' document count, returning False with errMsg set on an exception.
    ''' </summary>
    Public Function PagesDeleteFromPage(oPage As ThDocumentPage, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim oDoc As ThDocument
            oDoc = oPage.DocumentParentGet
            For i = oPage.PageOrder To oDoc.Pages.Count
                oDoc.PageDelete(i, False, "")
            Next

            For i = oPage.DocumentParentGet.DocumentOrder + 1 To Documents.Count
                DocumentDelete(i, errMsg)
            Next
            Return True
        Catch ex As Exception
            errMsg = "CkBatch.PagesDeleteFromPage: " & ex.Message
            ckConfig.TrackEx(ex, 1, "", "PagesDeleteFromPage", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")

            Return False
        End Try
    End Function


End Class
