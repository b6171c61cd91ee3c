Option Compare Text

Imports System
Imports System.Drawing
Imports System.IO
Imports System.Math

Imports ckConfig = Functions.ckConfig

Partial Public Class ThDocumentPage
    Inherits talvaTia.ckPage

    ''' <summary>
    ''' Makes a page visible
    ''' </summary>
    ''' <returns>returns True if page can be made visible</returns>
    ''' <remarks></remarks>
    Public Function PageMakeVisible() As Boolean
        Try
            '----------------------------------------------------------------------------------------
            ' Make it visible if was hidden
            If PageHidden Then
                PageHidden = False
            End If
            ' If Page was not already seen, add to counter
            If Not PageisVisible() Then
                If DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions.
                ExportDeleteBlankPagesByBytePerPixel = 0 Then
                    If PageSize = 0 Then
                        ' With the setting at zero, PageSize is filled only when still unset,
                        ' at 3 bytes per pixel. A 1000 x 1500 page gives 4,500,000. A size
                        ' that is already set is kept.
                        PageSize = 3 * (PageWidth * PageHeight)
                    End If
                Else
                    ' PageSize is overwritten so that PageBytesPerPixel comes out at 2.1 times
                    ' this setting, always above it. For example, 0.05 on a 2000 x 3000 page
                    ' gives 0.05 * 6,000,000 * 2.1 = 630,000, a ratio of 0.105.
                    PageSize = Convert.ToDouble(DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions.
                    ExportDeleteBlankPagesByBytePerPixel * (PageWidth * PageHeight)) * 2.1
                End If
            End If
            ' Sends a message so the list is updated
            RaiseEvent PageChanged(PageOrder)
            ' The event is raised even when nothing changed.
            Return True
            '----------------------------------------------------------------------------------------
        Catch ex As Exception
            ckConfig.TrackEx(ex)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calculates the average bytes per pixel
    ''' </summary>
    ''' <returns>decimal: bytes per pixel</returns>
    ''' <remarks>The value can be used to push the limits</remarks>
    Public Function PageBytesPerPixel() As Decimal
        Try
            ' A zero width or height ends in the catch, so the result is 0.
            Return (PageSize / (PageWidth * PageHeight))
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Generates a new resolution image of the page
    ''' </summary>
    ''' <param name="iResolx">Resolution target in x</param>
    ''' <param name="iResoly">Resolution target in y</param>
    ''' <returns>boolean</returns>
    Public Function PageConvertImage(ByVal iResolx As Integer,
    ByVal iResoly As Integer) As Boolean

        Dim pageBmpOriginal As Bitmap = Nothing
        Dim newImage As Bitmap = Nothing

        Dim percent_x As Double = 1
        Dim percent_y As Double = 1

        Try

            ' Reads the original image
            pageBmpOriginal = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")

            ' Both zero keeps the source DPI and a scale of 1. If only one is zero, that axis
            ' scales to 0, the Bitmap constructor throws, and the method returns False.
            If iResolx = 0 AndAlso iResoly = 0 Then
                iResolx = pageBmpOriginal.HorizontalResolution
                iResoly = pageBmpOriginal.VerticalResolution
            Else
                ' The scale is the target DPI over the source DPI. For example, 300 to 150
                ' gives 0.5, so 2480 x 3508 becomes 1240 x 1754. CInt rounds a fractional
                ' source DPI first.
                percent_x = iResolx / CInt(pageBmpOriginal.HorizontalResolution)
                percent_y = iResoly / CInt(pageBmpOriginal.VerticalResolution)
            End If

            ' Assigning a Double to an Integer rounds to the nearest value, with halves going
            ' to even.
            Dim newWidth As Integer = pageBmpOriginal.Width * percent_x
            Dim newHeight As Integer = pageBmpOriginal.Height * percent_y

            ' This is to avoid the Win2007 limitation (near 5 Mega Pixels)
            If newWidth * newHeight > 4000000 Then
                newWidth = pageBmpOriginal.Width
                newHeight = pageBmpOriginal.Height
            End If
            newImage = New Bitmap(newWidth, newHeight)
            newImage.SetResolution(iResolx, iResoly)
            ' Creates the graphic
            Using oGraphics As Graphics = System.Drawing.Graphics.FromImage(newImage)

                ' The graphic interpolation mode is defined on HighQuality
                oGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                ' Copy the original image on a bitmap with the new size
                oGraphics.DrawImage(pageBmpOriginal, 0, 0, newWidth, newHeight)

            End Using
            ' The temporal file is saved
            newImage.Save(PagePath & ".temp")
            ' Image is disposed 
            newImage.Dispose()
            ' Releases the original image
            pageBmpOriginal.Dispose()

            ' If both images exists
            If File.Exists(PagePath & ".temp") AndAlso File.Exists(PagePath) Then
                ' If the old resolution image already exists, 
                ' erase the original and rename the temporary image as the original
                If File.Exists(PagePath & ".bckp") Then
                    File.Delete(PagePath)
                    FileIO.FileSystem.RenameFile(PagePath & ".temp", FileIO.FileSystem.GetFileInfo(PagePath).Name)
                Else
                    ' Backs up the original, and rename the temporary image as the original
                    FileIO.FileSystem.RenameFile(PagePath, FileIO.FileSystem.GetFileInfo(PagePath).Name & ".bckp")
                    ' The backup is made only on the first conversion, so .bckp always holds
                    ' the image from before any rescale. GetFileInfo only takes the name from
                    ' the path text, so it works although the file was just renamed away.
                    FileIO.FileSystem.RenameFile(PagePath & ".temp", FileIO.FileSystem.GetFileInfo(PagePath).Name)
                End If
            End If

            Return True

        Catch ex As Exception
            ' There is no Return here, so a failure yields the default False.
            ckConfig.TrackEx(ex)

        Finally
            ' On success the bitmap is disposed a second time here. Repeated Dispose calls on
            ' an Image are allowed.
            If Not pageBmpOriginal Is Nothing Then
                pageBmpOriginal.Dispose()
            End If
            If Not newImage Is Nothing Then
                newImage.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Generates a new resolution image of the page.  This method is different,
    ''' as it uses the Encoder Parameters available for the different formats of files
    ''' </summary>
    ''' <param name="iResolutionx">Resolution on X axes</param>
    ''' <param name="iResolutiony">Resolution on Y axes</param>
    ''' <param name="sCompressionType">Compression algorithm</param>
    Public Function PageConvertImageWithEncoders(ByVal iResolutionx As Integer,
    ByVal iResolutiony As Integer,
    ByVal sCompressionType As String,
    ByRef errMsg As String) As Boolean

        ' Only the resolution and compression come from the caller. The remaining arguments
        ' are passed empty or zero.
        Return PageImagePrepare2Publish("", 0, iResolutionx, iResolutiony, sCompressionType, 0, False, errMsg)

    End Function

    ''' <summary>
    ''' Gets the previous page, from the same document.
    ''' </summary>
    ''' <returns>Page object</returns>
    ''' <remarks>This method does not know anything about the original file</remarks>
    Public Function PageGetPrevious() As ThDocumentPage
        Try
            If PageOrder > 1 Then
                ' A failure here, including an empty result, returns Nothing. The first page
                ' also returns Nothing, because no value is set.
                Return (DocumentParentGet.PagesGetRewind(DocumentParentGet.BatchParentGet.
                oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel,
                PageOrder - 1, 1)(0))
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets the next page of the same document
    ''' </summary>
    ''' <returns>Page object</returns>
    ''' <remarks>This method does not know anything about the original file</remarks>
    Public Function PageGetNext() As ThDocumentPage
        Try
            If PageOrder + 1 <=
            DocumentParentGet.PagesCount(0) Then
                ' On the last page, or on any failure, the result is Nothing.
                Return (DocumentParentGet.PagesGetForward(DocumentParentGet.BatchParentGet.
                oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel,
                PageOrder + 1, 1)(0))
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Generates a pdf page that can be layered, no matter it's text already or not
    ''' </summary>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Function PdfPageGenerateWithLayer(Optional ByRef errMsg As String = "") As Boolean

        Try

            '------------------------------------------------------------
            ' validate if available calling with default parameters

            If Not DocumentParentGet() Is Nothing AndAlso Not DocumentParentGet.BatchParentGet Is Nothing Then

                Dim oConfig As ckWorksetConfig = DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions

                Dim sEngines As String = oConfig.ExportPDFEngines
                ' Only an exact single value is rewritten. A pipe-separated list containing
                ' these tokens passes unchanged and is expanded per engine in the overload.
                ' Option Compare Text makes these comparisons case-insensitive.
                If sEngines = "SANDWICH_ONLYIF_HOCR" Then
                    sEngines = "SANDWICH"
                End If
                If sEngines = "STAMP_ONLYIF_HOCR" Then
                    sEngines = "STAMP"
                End If

                Return PdfPageGenerateWithLayer(oConfig.ExportPDFLayerTimeout,
                    oConfig.ExportPDFLayerFirst,
                    oConfig.ExportPDFLayerLang,
                    0,
                    oConfig.ExportFormatResolutionX,
                    oConfig.ExportFormatResolutionY,
                    oConfig.ExportFormatCompressionType,
                    oConfig.ExportFormatCompressionTolerance,
                    oConfig.ExportPDFRenderize,
                    sEngines,
                    errMsg)

            End If

            ' We use spanish by default, because we have to use something
            Dim sLang As String = "esp"
            ThOCRLib.GetDefaultLanguage(sLang)

            ' These are the defaults used when there is no document or batch: 600 seconds,
            ' check for an existing layer first, and tolerance 5000. The empty engine list
            ' becomes SANDWICH in the overload.
            Return PdfPageGenerateWithLayer(600, True, sLang,
                     0, 0, 0, "",
                    5000, "", "",
                    errMsg)

        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try

    End Function ' CkPage.pdfPageGenerateWithLayer

    ''' <summary>
    ''' Checks if the original page already has a textualLayer
    ''' </summary>
    ''' <param name="errMsg">If there is an error, places the error message here</param>
    ''' <returns>true if the PDF already has a layer, false if no layer or other error</returns>
    Public Function PdfCheckIfOriginalHasLayer(ByRef errMsg As String) As Boolean

        Dim sPdfFileName As String

        Dim dirName As String = Path.GetDirectoryName(PagePath)
        ' The PDF's folder takes precedence over the image's folder. The overload resolves its
        ' directory the same way, so both look for the same _ORIGINAL files.
        If PagePDFPath <> "" Then
            dirName = Path.GetDirectoryName(PagePDFPath)
        End If


        sPdfFileName = Path.Combine(dirName, PagePhysicalID & "_ORIGINAL.pdf")

        '-----------------------------------------------------------------------

        If Not File.Exists(sPdfFileName) Then
            ' A missing original returns False and leaves errMsg untouched.
            Return False
        End If

        ' Looks if there is an original layered file; if found, uses that one
        ' The "Layered" could have gone through Ocrmypdf to make it searcheable
        If File.Exists(Path.Combine(dirName, PagePhysicalID & "_ORIGINAL_LAYERED.pdf")) Then
            ' An existing _ORIGINAL_LAYERED.pdf is taken as proof of a text layer, with no
            ' extraction. The copy made below is what makes later calls stop here.
            Return True
        End If


        '-----------------------------------------------------------------------
        ' Let's try to extract the round trip the textual layer to make sure
        ' it exists in the original file. We do not depend only on the number of fonts.
        Dim sResults As String = ""
        If Not ExtractDataPdfLayer(sPdfFileName,
                                      "PDFSmartLayerSorted",
                                      "",
                                      Nothing,
                                      "",
                                      "",
                                      sResults,
                                      "",
                                      Nothing,
                                      errMsg) Then

            Return False
        End If

        ' If there is no data extracted, we return false so a pdf layer can be created
        If ExtractDataCleanResults(sResults) = "" Then
            ' Extraction that succeeds but yields only text that cleans down to empty still
            ' counts as having no layer.
            Return False
        End If

        ' we make a copy of the original with the OriginalLayaered title so later we don't need to analize it again.
        If Not File.Exists(Path.Combine(dirName, PagePhysicalID & "_ORIGINAL_LAYERED.pdf")) Then
            ' The copy acts as a marker, so the next check returns early without extracting
            ' again.
            File.Copy(sPdfFileName, Path.Combine(dirName, PagePhysicalID & "_ORIGINAL_LAYERED.pdf"))
        End If


        Return True

    End Function


    ''' <summary>
    ''' ckRecoPage is replaced only on success. On False the caller's object is left as it was.
    ''' </summary>
    Public Function ExtractDataGetRecoPage(extractionType As String, extractionLanguage As String, ByRef ckRecoPage As CkRecoPage) As Boolean

        Dim extractedText As String = ""
        Dim textDataPath As String = ""
        Dim oImage As Bitmap = Nothing
        Dim errmsg As String = ""

        Dim pageLines As String = Nothing

        If Not ExtractData(textDataPath,
                      extractionLanguage,
                      extractionType,
                      "",
                      Nothing,
                      Nothing,
                      "",
                      extractedText,
                      pageLines,
                      "",
                      oImage,
                      "",
                      errmsg,
                       Nothing) Then

            Return False

        Else
            ' Text that is blank after cleaning and trimming counts as no result, so the PDF
            ' builders return False.
            If ExtractDataCleanResults(extractedText).Trim = "" Then
                Return False
            End If

            ckRecoPage = New CkRecoPage
            ' Any message from loading stays in the local errmsg, and the method still returns
            ' True.
            ckRecoPage.LoadFromTextPer(pageLines, PageWidth, PageHeight, errmsg)

        End If

        Return True


    End Function

    Public Function PdfPageGenerateWithLayer(iTimeOutSec As Integer,
                                             CheckIfPDFLayerExists As Boolean,
                                             PDFTextLanguage As String,
            Optional DoRotation As Integer = 0,
            Optional iResolutionX As Integer = 0,
            Optional iResolutionY As Integer = 0,
            Optional ByVal sCompressionType As String = "CompressionNone",
            Optional ByVal iCompressionTolerance As Integer = 100,
            Optional ByVal sRenderConfig As String = "PNG150",
            Optional ListPDFEngines As String = "SANDWICH",
            Optional ByRef errMsg As String = "") As Boolean

        Try
            Dim bPageHasLayer As Boolean = False
            Dim sLayerSourceFile As String = ""
            Dim sPdfLayerOriginalLayered As String = ""

            ' Checks Timeout
            If iTimeOutSec = 0 Then
                ' Only zero is replaced by the default. Negative values pass through to the
                ' OCR calls.
                iTimeOutSec = 600
            End If

            ' Checks language
            If PDFTextLanguage = "" Then
                ThOCRLib.GetDefaultLanguage(PDFTextLanguage)
            End If

            ' If PhysicalID is not found, aborts the process
            If PagePhysicalID = "" Then
                ' Every file name below is built from PagePhysicalID, so an empty ID would
                ' collide with other pages' files.
                errMsg = "Page without PhysicalID"
                Return False
            End If

            Dim sDirectory As String = Path.GetDirectoryName(PagePath)
            If PagePDFPath <> "" Then
                sDirectory = Path.GetDirectoryName(PagePDFPath)
            End If

            Dim sPdfTempFileName As String = Path.Combine(sDirectory, PagePhysicalID & "_ORIGINAL.pdf")
            Dim pageRotated As Boolean = False

            ' First, we want to check if the layer was created
            If File.Exists(sPdfTempFileName) Then

                ' This flag only means that an _ORIGINAL.pdf exists, not that it holds text.
                ' It routes the rest of the method to the sandwich and stamp engines and to
                ' the fallback that returns the original.
                bPageHasLayer = True

                ' Looks for an existing layer on the original one
                If PdfCheckIfOriginalHasLayer(errMsg) Then

                    ' we check if the process was made before.  At this point.
                    PagePDFPath = Path.Combine(sDirectory, PagePhysicalID & "_ORIGINAL_LAYERED.pdf")

                    ' PagePDFPath points at the layered copy made by the check, not at
                    ' _ORIGINAL.pdf.
                    Return True

                End If
                ' If the verification fails, we need to go through the rest of the function
            Else

                ' Proceed to prepare the page

                If Not PageImagePrepare2Publish(pageRotated, errMsg) Then
                    ' if not prepared, abort here
                    Return False
                End If

            End If

            ' Prepares the root name for the next files
            Dim sMainRoot As String = PathGetRoot(PagePath)

            '--------------------------------------------------------------------------
            ' Depending on the original PDF search for the best pdfLayer Alternative

            Dim lstPdfFiles As New List(Of String)

            ' First, try to recover an already made pdfLayer

            ' 20230925 - Put first the sorted PDF layer to save process time

            lstPdfFiles.Add(Path.Combine(
                    {sMainRoot & "_ORIGINAL_LAYERED.pdf"}))

            ' When an original PDF exists, the sandwich result is preferred over the stamped
            ' one, matching the engines below.
            If bPageHasLayer Then
                ' Already with text. We avoid the OcrMyPdf call.
                ' New stategy:
                ' OcrMyPdf (if 11-AZU)
                ' Tesseract (All 11-TESS)
                ' CkStampedPdf (11-OCR over image, adding reading texts)

                lstPdfFiles.Add(Path.Combine(
                    {sMainRoot & "_OCRSANDWICH.pdf"}))

                lstPdfFiles.Add(Path.Combine(
                    {sMainRoot & "_OCRSTAMPED.pdf"}))

            Else
                ' If not available, try with an ocrLayered
                lstPdfFiles.Add(Path.Combine(
                   {sMainRoot & "_OCRLAYERED.pdf"}))
            End If

            ' The first file found wins, and the method returns without running any engine.
            ' Outputs from an earlier run are reused whatever ListPDFEngines now says.
            For Each sPdfTargetLayerFile As String In lstPdfFiles
                If File.Exists(sPdfTargetLayerFile) Then

                    PagePDFPath = sPdfTargetLayerFile
                    Return True

                End If
            Next
            ' If we arrive here, we need to generate the Pdf layer

            ' ahora generamos el pdflayer con un nuevo proceso
            If Trim(ListPDFEngines) = "" Then
                ListPDFEngines = "SANDWICH"
            End If
            ' Engines are tried left to right until one returns True. A failing engine only
            ' logs, and the loop moves on.
            Dim ocrVector As String() = ListPDFEngines.Split("|")

            For Each oPageEngine As String In ocrVector

                ' It's recommended to keep a key for Sandwich and Stamp processes
                ' And note it will be parameterized for the Settings
                '
                ' SANDWICH_11-TESS_Spa
                ' STAMP_11-OCR_Spa
                '
                ' It's done this way to make possible the coherence with
                ' the behavior in the Export Level.
                Dim crrOcrVector As String() = oPageEngine.Replace("SANDWICH_ONLYIF_HOCR",
                    "SANDWICH_11-TESS_" & PDFTextLanguage).Replace("STAMP_ONLYIF_HOCR",
                    "STAMP_11-OCR_" & PDFTextLanguage).Split("_")

                ' Names other than SANDWICH and STAMP fall through both branches and are
                ' skipped when an original PDF exists.
                Dim sPdfEngine As String = crrOcrVector(0)
                Dim sExtractionType As String = "11-TESS"
                If crrOcrVector.Count > 1 Then
                    sExtractionType = crrOcrVector(1)
                End If

                Dim sLang As String = PDFTextLanguage
                If crrOcrVector.Count > 2 Then
                    sLang = crrOcrVector(2)
                End If

                If bPageHasLayer Then
                    ' No longer required the intervention of OcrMyPdf
                    ' at this point.  OcrMyPdf process was used to search
                    ' for the textualLayer
                    '---------------------------------------------------------------------------------
                    If sPdfEngine = "SANDWICH" Then

                        sPdfLayerOriginalLayered = Path.Combine(
                        {PathGetRoot(PagePath) & "_OCRSANDWICH.pdf"})

                        ' Tesseract is forced exactly when the extraction type is 11-TESS,
                        ' compared case-insensitively. The invisible path is passed without an
                        ' extension.
                        If PdfPageGenerateWithLayerSandwich(sPdfTempFileName,
                                                                PagePath,
                                                                Path.Combine(
                                                            {PathGetRoot(PagePath) & "_OCRINVISIBLE"}),
                                                                sPdfLayerOriginalLayered,
                                                                sExtractionType,
                                                                sLang, sExtractionType = "11-TESS",
                                                                iTimeOutSec,
                                                            errMsg) Then


                            PagePDFPath = sPdfLayerOriginalLayered

                            Return True

                        Else
                            TrackLog("PDFLAYER", "CkPage.PDFLayer.Sandwich", 1, 1, errMsg)
                        End If

                    ElseIf sPdfEngine = "STAMP" Then

                        Dim sPdfLayerStamped As String = Path.Combine(
                                {PathGetRoot(PagePath) & "_OCRSTAMPED.pdf"})

                        ' We convert the page into PDF
                        If PdfPageGenerateWithLayerPdfSharpAppend(
                                sPdfTempFileName,
                                sPdfLayerStamped,
                                sExtractionType,
                                sLang,
                                errMsg) Then

                            PagePDFPath = sPdfLayerStamped

                            Return True

                        Else
                            TrackLog("PDFLAYER", "CkPage.PDFLayer.Stamped", 1, 1, errMsg)
                        End If

                    End If
                Else
                    '---------------------------------------------------------------------------------
                    ' No pdfLayer available
                    ' If the page is rotated, it could also be taken from the original
                    If pageRotated AndAlso File.Exists(Path.Combine(sDirectory, PagePhysicalID & "_ORIGINAL.TIF")) Then
                        ' For a rotated page, the unrotated _ORIGINAL.tif is preferred as the
                        ' OCR source when present.
                        sLayerSourceFile = Path.Combine(sDirectory, PagePhysicalID & "_ORIGINAL.TIF")
                    Else
                        sLayerSourceFile = PagePath
                    End If

                    ' Non-Tesseract types build the PDF with the page image embedded, because
                    ' addImage is True.
                    If sExtractionType <> "11-TESS" Then

                        Dim sPdfLayerTempName = PathGetRoot(PagePath) & "_OCRLAYERED.pdf"

                        ' We convert the page into PDF
                        If PdfPageGenerateWithLayerPdfSharp(
                            sLayerSourceFile,
                            sPdfLayerTempName,
                            sExtractionType,
                            sLang,
                            True, errMsg) Then

                            PagePDFPath = sPdfLayerTempName

                            Return True

                        End If
                    Else

                        Dim sPdfLayerStamped As String = PathGetRoot(PagePath) & "_OCRLAYERED"
                        If ThOCRLib.ReadOcrToPdfTextLayer(sLayerSourceFile,
                                                    sPdfLayerStamped,
                                                    sLang,
                                                    "11-OCR", "", iTimeOutSec, False, Nothing, "", 0, errMsg) Then
                            ' We got the file, we save it 
                            PagePDFPath = sPdfLayerStamped
                            Return True

                        End If

                    End If

                End If

            Next


            '---------------------------------------------------------------------------
            ' Something broke in the procedure
            If bPageHasLayer Then

                ' This means parameters were exhausted
                ' And the original can be used as the pdf layer
                TrackLog("PDFLAYER", "CkPage.PDFLayer.Stamped", 5, 5, "PDFLayer could not be made, using original instead")

                ' When every engine has failed, the original PDF is used as is. The method
                ' still returns True even though no layer was added.
                PagePDFPath = sPdfTempFileName

                Return True

            End If

            ' Reached only when there was no original PDF and no engine produced a file.
            Return False

        Catch ex As Exception
            ckConfig.TrackEx(ex)
            ' The prefix identifies this method in the message the caller receives.
            errMsg = "CkPage.PDFTxtLayer: " & ex.Message
            Return False


        Finally
            If Not PdfPageGenerateWithLayer Then
                TrackLog("DRALANEX", "CkPage.PDFLayer.Err", If(errMsg <> "", 3, 1), 1, "PDFLayer not generated for page " & PageOrder & If(errMsg <> "", " Err: " & errMsg, ""))
            End If

        End Try


    End Function ' CkPage.pdfPageGenerateWithLayer

    Public Function PdfPageGenerateWithLayerSandwich(originalPdf As String,
                sImagFilePath As String,
                sPdfInvisiblePath As String,
                sPdfSandwichPath As String,
                extractionType As String,
                extractionLanguage As String,
                forceTesseract As Boolean,
                iTimeOutSec As Integer,
                ByRef errMsg As String) As Boolean


        Try

            ' An existing sandwich is returned at once. The extraction type, language and
            ' timeout are not considered.
            If File.Exists(sPdfSandwichPath) Then
                Return True
            End If

            '--------------------------------------------------------------------------------------
            ' The invisible file does not need to be recreated
            ' because we use it from the original OcrMyPdf processed file
            ' unless it was not made because the Original did not have an invisible layer
            If Not File.Exists(sPdfInvisiblePath & ".pdf") Then

                ' We need to make the _OCRINVISIBLE.pdf

                ' If Tesseract is selected (javaScript used scanning byblocks) then use it.
                ' If no, it depends on the original PDF
                If forceTesseract Then

                    extractionType = "11"

                    ' We create the invisible file as the SANDWICH layer with WordCoordinates using textyData 
                    If Not PdfPageGenerateWithLayerTesseract(sImagFilePath, sPdfInvisiblePath,
                                                             extractionType,
                                                           extractionLanguage,
                                                           iTimeOutSec, errMsg) Then
                        Return False

                    End If

                Else

                    ' Here we only create the invisible file if it's not available

                    ' we can rely on using the invisible OCR file because it is still invisible
                    ' so it's not visible text. For this we need to modify
                    sPdfInvisiblePath = sPdfInvisiblePath & ".pdf"
                    ' addImage is False, so this PDF carries only the invisible text that is
                    ' overlaid on the original below.
                    If Not PdfPageGenerateWithLayerPdfSharp(sImagFilePath,
                        sPdfInvisiblePath,
                        extractionType,
                        extractionLanguage, False, errMsg) Then

                        Return False

                    End If

                End If
            Else

                ' The _OCRINVISIBLE.pdf is already available
                sPdfInvisiblePath = sPdfInvisiblePath & ".pdf"

            End If

            ' The invisible text PDF is laid over the original PDF as foreground into the
            ' sandwich file.
            If Not DllLibPDFBox.PDFOverlay(originalPdf, sPdfInvisiblePath, sPdfSandwichPath, "foreground", 15, errMsg) Then
                Return False
            End If

            ' Success requires the output file on disk as well as a True result from the
            ' overlay.
            If Not File.Exists(sPdfSandwichPath) Then
                errMsg = "ckPage.PDFSandwichCreate: PDFFile not created!"
                Return False
            End If

            Return True

        Catch ex As Exception
            ckConfig.TrackEx(ex)
            errMsg = ex.Message
            Return False

        End Try

    End Function

    Public Function PdfPageGenerateWithLayerTesseract(originalImage As String,
                                                      ByRef sPdfInvisiblePath As String,
                                                      extractionType As String,
                                                      extractionLanguage As String,
                                                      iTimeOutSec As Integer,
                                                      ByRef errMsg As String) As Boolean


        Try

            ' We create the invisible file as the SANDWICH layer with WordCoordinates using textyData 
            If Not ThOCRLib.ReadOcrToPdfTextLayer(originalImage, sPdfInvisiblePath,
                                                         extractionLanguage,
                                                         "", "", iTimeOutSec,
                                                         True, Nothing, "", 0, errMsg) Then

                Return False

            End If

            Return True

        Catch ex As Exception
            ckConfig.TrackEx(ex)
            errMsg = ex.Message
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Creates a pdf page from the original image page
    ''' and adds a textLayer from OCR
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function PdfPageGenerateWithLayerPdfSharp(ByRef imageOriginalPath As String,
                                                     pdfOutputPath As String,
                                                     extractionType As String,
                                                     extractionLanguage As String,
                                                     addImage As Boolean,
                                                     ByRef errMsg As String) As Boolean

        ' Default extraction type if missing
        If extractionType = "" Then
            extractionType = "11-OCR"
        End If

        ' Not validated here, only reads the default config
        If extractionLanguage = "" Then
            ' An empty language is taken from the OCRLibrary setting.
            extractionLanguage = ckConfig.oDralanexConfig.OCRLibrary
        End If

        Dim oPageObj As New CkRecoPage
        If Not ExtractDataGetRecoPage(extractionType, extractionLanguage, oPageObj) Then

            Return False

        End If

        ' addImage decides whether the page image is embedded or only the text lines are
        ' written.
        Return A.CkLibPDFSharp.CreatePdfPage(imageOriginalPath,
                                pdfOutputPath,
                                  oPageObj.PageLines,
                                  addImage,
                                  "Times New Roman", 10, 1, errMsg)

    End Function

    Public Function PdfPageGenerateWithLayerPdfSharpAppend(ByRef sPdfOriginal As String,
                                                           sPdfFileOutput As String,
                                                           extractionType As String,
                                                           extractionLanguage As String,
                                                           ByRef errMsg As String) As Boolean

        Try

            ' Default extraction type if missing
            If extractionType = "" Then
                extractionType = "11-OCR"
            End If

            ' Not validated here, only reads the default config
            If extractionLanguage = "" Then
                extractionLanguage = ckConfig.oDralanexConfig.OCRLibrary
            End If

            Dim oPageObj As New CkRecoPage
            If Not ExtractDataGetRecoPage(extractionType, extractionLanguage, oPageObj) Then

                Return False

            End If

            If Not File.Exists(sPdfOriginal) Then
                errMsg = "ckPage.LayerStamp: no original PDF found: " & sPdfOriginal
                Return False
            End If

            ' The return value is not used. The result is judged by whether the output file
            ' exists.
            A.CkLibPDFSharp.StampInvisibleLines(sPdfOriginal,
                                    sPdfFileOutput,
                                      oPageObj.PageLines,
                             "Times New Roman", 10, 1, errMsg)

            If File.Exists(sPdfFileOutput) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ckConfig.TrackEx(ex)
            errMsg = ex.Message
            Return False

        End Try

    End Function

End Class
