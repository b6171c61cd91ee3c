' Shared GDI+ helpers for the partial ThGdip class. They locate pixel data behind a packed bitmap
' header, re-encode images, and merge document pages into one multi-frame TIFF, switching to
' LibTiff when SaveAdd throws NotImplementedException. They also write base64 payloads to disk,
' sniff PDF and TIF files by their first line, load and order recognition configurations from XML
' files, build thumbnails, and compute grayscale fingerprints. The fingerprint routine scales
' through the manual thumbnail path and stores its arrays as strings on a template or a page.
' Option Compare Text makes every = and Select Case string comparison here case-insensitive,
' including compression names and the TIFF MIME type.
Option Compare Text

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports Functions
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows

Namespace ThImgOps
    Partial Public Class ThGdip

        ''' <summary>
        ''' Returns a pointer to the pixel bits of a packed DIB: the start address plus the header
        ''' size plus 4 bytes for each color-table entry. For example, an 8-bit image with biClrUsed
        ''' 0 and biSize 40 gets 256 entries, so the offset is 256*4+40 = 1064. A 24-bit image with
        ''' biClrUsed 0 has no table, so the offset is just biSize, 40.
        ''' </summary>
        Public Shared Function ImgOpsGetPixelInfo(ByVal pbmp As IntPtr) As IntPtr
            Dim pPixel As Integer
            Dim biImage As New BitmapInfoHeader
            Runtime.InteropServices.Marshal.PtrToStructure(pbmp, biImage)
            Dim rect As New Rectangle With {.X = (0 = 0), .Width = biImage.biWidth, .Height = biImage.biHeight}

            If biImage.biSizeImage = 0 Then
                On Error Resume Next
                biImage.biSizeImage = Int((((biImage.biWidth * biImage.biBitCount) + 31) & Hex(-32)) / 8) * biImage.biHeight
            End If
            ' A nonzero biClrUsed is taken as the exact palette size whatever the bit depth; only
            ' a zero value at 8 bits or fewer falls back to the full 2^bitcount table.
            pPixel = biImage.biClrUsed
            If (pPixel = 0 And biImage.biBitCount <= 8) Then
                pPixel = Int(1 * (2 ^ biImage.biBitCount))
            End If
            ' Each palette entry is an RGBQUAD of 4 bytes, which is why the entry count is
            ' multiplied by 4 before the header size is added.
            pPixel = (pPixel * 4 + biImage.biSize)
            Return IntPtr.Add(pbmp, pPixel)
        End Function
        ''' <summary>
        ''' Builds a sibling TIF name that encodes the settings and returns True with that name in
        ''' sNewFileName. For example, C:\s\page.jpg with CompressionLZW, 300x300 and rotation 90
        ''' becomes C:\s\page_CompressionLZW_300x300_R90.tif. Encoding itself is done by
        ''' ckImageProcess.SaveEncodersFromBitmap.
        ''' </summary>
        Public Shared Function ImgOpsSaveEncodersFromFilePath(filePath As String, iResolutionx As Integer, iResolutiony As Integer, sCompressionType As String, rotateImage As Integer, ByRef sNewFileName As String, ByRef errMsg As String) As Boolean
            Try

                sNewFileName = IO.Path.Combine(IO.Path.GetDirectoryName(filePath), IO.Path.GetFileNameWithoutExtension(filePath)) & "_" & sCompressionType & "_" & iResolutionx & "x" & iResolutiony & "_R" & rotateImage & ".tif"
                ' An output already on disk under the computed name is reused as is, without
                ' re-encoding, so settings encoded in the name must fully describe the result.
                If IO.File.Exists(sNewFileName) Then Return True
                ' When both resolutions are zero or no compression is asked for, the caller is
                ' handed the source path itself and nothing is written.
                If (((iResolutionx = 0) And (iResolutiony = 0)) OrElse (sCompressionType = "CompressionNone" Or sCompressionType = "")) Then sNewFileName = filePath : Return True


                Dim bReturn As Boolean = False
                If sCompressionType = "" Then sCompressionType = "CompressionNone"
                If IO.File.Exists(filePath) Then

                    ' The source is loaded from its path and released when the Using block ends;
                    ' any error from loading or encoding reaches the Catch below.
                    Using img As Bitmap = Bitmap.FromFile(filePath)
                        If img Is Nothing Then errMsg = "No image loaded" : Return False

                        ' The return value and errMsg come straight from the shared encoder, which
                        ' receives the loaded bitmap, the target name and all settings.
                        bReturn = Functions.ckImageProcess.SaveEncodersFromBitmap(img, sNewFileName, iResolutionx, iResolutiony, sCompressionType, rotateImage, errMsg)
                        img.Dispose()
                    End Using
                Else
                    errMsg = "No image found" & vbCrLf & "File: " & filePath
                    bReturn = False
                End If
                Return bReturn
            Catch ex As Exception
                ' Failures are both logged through DralanexTrackLog and returned in errMsg, with
                ' the source path added to the log entry.
                errMsg = "ImgOps_TIFAddEncodeParametersFromFilePath: " & ex.Message
                DralanexTrackLog("DRALANEX", "ImgOps_TIFAddEncodeParametersFromFilePath.Err", 1, 1, errMsg & " File: " & filePath)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Prepares each page, loads the prepared or original image, and writes all pages as frames
        ''' of releasePath &amp; fileName. The first frame goes through Save with MultiFrame, later
        ''' ones through SaveAdd with FrameDimensionPage, and a Flush closes the file. Images are
        ''' always disposed in Finally, including on the early returns inside the Try.
        ''' </summary>
        Public Shared Function ImgOpsTifSavePagesInMultiFrame(imgPathList As List(Of ThDocumentPage), releasePath As String, fileName As String, iResolutionX As Integer, iResolutionY As Integer, sCompressionType As String, iCompressionTolerance As Integer, sRenderConfig As String, ByRef errMsg As String) As Boolean

            Dim imgSaveProcess As Integer
            Dim CodecInfo As ImageCodecInfo = Nothing
            Dim iEncoder As System.Drawing.Imaging.Encoder
            Dim iEncoderParam As EncoderParameter
            Dim iEncoderCompression As EncoderParameter
            Dim iEncoderColorDepth As EncoderParameter
            Dim iEncoderParams As EncoderParameters
            Dim imgList As New List(Of Image)
            Try

                ' An empty page list returns False without setting errMsg.
                If imgPathList.Count = 0 Then Return False
                For Each selPage As ThDocumentPage In imgPathList
                    Dim bOriginalRelease As Boolean = True
                    ' PageImagePrepare2Publish may change bOriginalRelease through ByRef, and its
                    ' value afterwards decides whether an original file is looked for.
                    If selPage.PageImagePrepare2Publish(sRenderConfig, 0, iResolutionX, iResolutionY, sCompressionType, iCompressionTolerance, bOriginalRelease, errMsg) = False Then Return False
                    If Not IO.File.Exists(selPage.PagePath) Then errMsg = "ImgOps_TIFSavePagesInMultiFrame: No prepared image found: " & selPage.PagePath : Return False
                    Dim oPagePath As String = selPage.PagePath
                    If bOriginalRelease Then
                        ' For an original release the image is expected next to the prepared page
                        ' as <PagePhysicalID>_ORIGINAL.TIF.
                        oPagePath = IO.Path.Combine(IO.Path.GetDirectoryName(selPage.PagePath), selPage.PagePhysicalID & "_ORIGINAL.TIF")

                        If Not IO.File.Exists(oPagePath) Then
                            ' With no original on disk, the page is prepared again with zero
                            ' resolution and no compression, and the newly prepared PagePath is
                            ' used instead.
                            If selPage.PageImagePrepare2Publish(sRenderConfig, 0, 0, 0, "", 0, bOriginalRelease, errMsg) = False Then Return False
                            oPagePath = selPage.PagePath
                            If Not IO.File.Exists(oPagePath) Then errMsg = "ImgOps_TIFSavePagesInMultiFrame: No image" : Return False
                        End If
                    End If

                    ' New Bitmap(path) keeps the file open until the image is disposed in Finally,
                    ' so these page files stay locked for the whole save.
                    imgList.Add(New Bitmap(oPagePath))
                    ' PostRotation is passed as a RotateFlipType value; for example 1 is
                    ' Rotate90FlipNone and 3 is Rotate270FlipNone, while 0 leaves the page
                    ' untouched.
                    If selPage.PostRotation > 0 Then
                        imgList(imgList.Count - 1).RotateFlip(selPage.PostRotation)
                    End If
                Next

                ' Takes the first installed encoder whose MIME type is image/tiff; with Option
                ' Compare Text the match ignores case.
                Dim codecs As ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
                For Each oCodec As ImageCodecInfo In codecs
                    If oCodec.MimeType = "image/tiff" Then
                        CodecInfo = oCodec
                        Exit For
                    End If
                Next
                iEncoder = System.Drawing.Imaging.Encoder.SaveFlag

                ' Three parameter slots are used: slot 0 is the save flag, rewritten for each
                ' phase, slot 1 is compression, and slot 2 is the Encoder.Quality value.
                iEncoderParams = New EncoderParameters(3)

                ' MultiFrame on the first Save opens the file as a multi-frame TIFF so that later
                ' SaveAdd calls append pages to it.
                iEncoderParam = New EncoderParameter(iEncoder, Fix(EncoderValue.MultiFrame))
                iEncoderParams.Param(0) = iEncoderParam
                iEncoderCompression = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Fix(EncoderValue.CompressionNone))
                iEncoderParams.Param(1) = iEncoderCompression
                ' Names are matched case-insensitively; any name not listed, including an empty
                ' one, leaves the frames uncompressed.
                Select Case sCompressionType
                    Case "CompressionCCITT3"
                        iEncoderCompression = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Fix(EncoderValue.CompressionCCITT3))
                        iEncoderParams.Param(1) = iEncoderCompression
                    Case "CompressionCCITT4"
                        iEncoderCompression = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Fix(EncoderValue.CompressionCCITT4))
                        iEncoderParams.Param(1) = iEncoderCompression
                    Case "CompressionLZW"
                        iEncoderCompression = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Fix(EncoderValue.CompressionLZW))
                        iEncoderParams.Param(1) = iEncoderCompression
                    Case "CompressionRle"
                        iEncoderCompression = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Fix(EncoderValue.CompressionRle))
                        iEncoderParams.Param(1) = iEncoderCompression
                    Case Else
                        iEncoderCompression = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Fix(EncoderValue.CompressionNone))
                        iEncoderParams.Param(1) = iEncoderCompression
                End Select
                iEncoderColorDepth = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, Fix(22))
                iEncoderParams.Param(2) = iEncoderColorDepth


                ' The output path is plain concatenation, so releasePath must end with a directory
                ' separator; an existing file there is deleted before the first frame is written.
                If IO.File.Exists(releasePath & fileName) Then IO.File.Delete(releasePath & fileName)
                imgList(0).Save(releasePath & fileName, CodecInfo, iEncoderParams)
                If imgList.Count > 1 Then
                    For imgSaveProcess = 1 To imgList.Count - 1
                        ' From the second page on, the save flag becomes FrameDimensionPage, which
                        ' tells SaveAdd to append a new page frame.
                        iEncoderParam = New EncoderParameter(iEncoder, Fix(EncoderValue.FrameDimensionPage))
                        iEncoderParams.Param(0) = iEncoderParam

                        Try
                            ' Each later image is appended through the first image, which owns the
                            ' open multi-frame encoder.
                            imgList(0).SaveAdd(imgList(imgSaveProcess), iEncoderParams)
                        Catch ex As NotImplementedException
                            ' The platform has no SaveAdd (libgdiplus): LibTiff writes every page as a frame of the file.
                            ImgOpsTifSaveFramesLibTiff(imgList, releasePath & fileName, sCompressionType)
                            ' The LibTiff path rewrites the whole file from every image in
                            ' imgList, so the loop stops here; Finally still disposes the images.
                            Return True
                        Catch ex As Exception
                            ' On any other error the page is converted again and reloaded from its
                            ' bytes through a MemoryStream, which leaves the file unlocked, and
                            ' then the append is retried once. A second failure goes to the outer
                            ' Catch.
                            imgPathList(imgSaveProcess).PageConvertImage(iResolutionX, iResolutionY)
                            imgList(imgSaveProcess).Dispose()
                            If IO.File.Exists(imgPathList(imgSaveProcess).PagePath) Then
                                imgList(imgSaveProcess) = Image.FromStream(New MemoryStream(IO.File.ReadAllBytes(imgPathList(imgSaveProcess).PagePath)))
                            End If
                            imgList(0).SaveAdd(imgList(imgSaveProcess), iEncoderParams)
                        End Try

                    Next
                End If
                ' The Flush flag finishes the multi-frame encoder started by the first Save.
                iEncoderParam = New EncoderParameter(iEncoder, Fix(EncoderValue.Flush))
                iEncoderParams.Param(0) = iEncoderParam
                ' Flush closes the multi-frame file; until it runs, the file is incomplete. A one-page
                ' file has no frame added (libgdiplus has no SaveAdd); disposing the page below closes it.
                If imgList.Count > 1 Then imgList(0).SaveAdd(iEncoderParams)
                Return True
            Catch ex As Exception
                ' When the failure came from the append loop, errMsg names the imgList index of
                ' the page, which follows the order of imgPathList.
                errMsg = IIf(imgSaveProcess > 0, "Page: " & imgSaveProcess & vbCrLf & ex.ToString, ex.ToString)
                Return False
            Finally
                ' Disposing every loaded image releases both the page file locks and the open
                ' encoder held by the first image.
                For imgDisposeProcess As Integer = 0 To imgList.Count - 1
                    imgList(imgDisposeProcess).Dispose()
                Next
            End Try
        End Function
        ''' <summary>
        ''' The pages as the frames of one TIF file, in order, through LibTiff, as RGB: LZW when named (CCITT and Rle code
        ''' only 1-bit images, so with these the frames stay uncompressed).
        ''' </summary>
        Private Shared Sub ImgOpsTifSaveFramesLibTiff(imgList As List(Of Image), filePath As String, sCompressionType As String)
            Using tif = LibTiff.Tiff.Open(filePath, "w")
                For Each img As Bitmap In imgList
                    ' LockBits converts whatever the source format is to 24bpp, so every frame is
                    ' written as 8-bit RGB no matter how the page was loaded.
                    Dim data = img.LockBits(New Rectangle(0, 0, img.Width, img.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                    tif.SetField(LibTiff.TiffTag.IMAGEWIDTH, img.Width)
                    tif.SetField(LibTiff.TiffTag.IMAGELENGTH, img.Height)
                    tif.SetField(LibTiff.TiffTag.BITSPERSAMPLE, 8)
                    tif.SetField(LibTiff.TiffTag.SAMPLESPERPIXEL, 3)
                    tif.SetField(LibTiff.TiffTag.PHOTOMETRIC, LibTiff.Photometric.RGB)
                    tif.SetField(LibTiff.TiffTag.PLANARCONFIG, LibTiff.PlanarConfig.CONTIG)
                    ' ROWSPERSTRIP equal to the height puts the whole frame into one strip.
                    tif.SetField(LibTiff.TiffTag.ROWSPERSTRIP, img.Height)
                    tif.SetField(LibTiff.TiffTag.XRESOLUTION, img.HorizontalResolution)
                    tif.SetField(LibTiff.TiffTag.YRESOLUTION, img.VerticalResolution)
                    tif.SetField(LibTiff.TiffTag.RESOLUTIONUNIT, LibTiff.ResUnit.INCH)
                    If sCompressionType = "CompressionLZW" Then tif.SetField(LibTiff.TiffTag.COMPRESSION, LibTiff.Compression.LZW)
                    ' The row buffer is sized to the stride, which GDI+ pads to a multiple of 4
                    ' bytes. For example, width 101 gives 303 pixel bytes and a stride of 304;
                    ' only the first Width*3 bytes are swapped.
                    Dim row(data.Stride - 1) As Byte
                    For y = 0 To img.Height - 1
                        Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, data.Stride)
                        ' GDI+ keeps 24-bit pixels as BGR; TIFF's RGB wants them as RGB.
                        For x = 0 To img.Width * 3 - 1 Step 3
                            Dim b = row(x) : row(x) = row(x + 2) : row(x + 2) = b
                        Next
                        tif.WriteScanline(row, y)
                    Next
                    ' The bits are unlocked before WriteDirectory so that each bitmap is released
                    ' before the next frame begins.
                    img.UnlockBits(data)
                    ' WriteDirectory closes the current frame's directory; the next loop pass then
                    ' starts a new page in the same file.
                    tif.WriteDirectory()
                Next
            End Using
        End Sub
        ''' <summary>
        ''' Decodes a base64 string and writes its bytes to filePath, replacing any existing file.
        ''' Empty arguments and undecodable input return False with errMsg set.
        ''' </summary>
        Public Shared Function ImgOpsBase64ToFileSystem(base64file As String, filePath As String, ByRef errMsg As String) As Boolean

            Dim ms As MemoryStream = Nothing

            Try
                If String.IsNullOrEmpty(base64file) Then errMsg = "base64file Parameter is empty" : Return False
                If String.IsNullOrEmpty(filePath) Then errMsg = "FilePath Parameter workset name is empty" : Return False

                ' Spaces are turned back into '+' because URL and form decoding turns '+' into a
                ' space. A string that is still not valid base64 throws FormatException, which is
                ' caught below.
                Dim base64FileBinary As Byte() = Convert.FromBase64String(base64file.Replace(" ", "+"))
                ms = New MemoryStream(base64FileBinary) With {.Position = 0}
                IO.File.WriteAllBytes(filePath, ms.ToArray)
                Return True

            Catch ex As Exception
                errMsg = "WriteFileToFileSystem General Exception: " & ex.Message
                Return False
            Finally
                If ms IsNot Nothing Then ms.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Delegates to ckImageProcess and drops its error message, so a failed load reaches the
        ''' caller only as whatever that method returns.
        ''' </summary>
        Public Shared Function ImgOpsGetReadOnlyBitmapFromFile(sImagePath As String, Optional readFrom As String = "FromStream") As Bitmap

            Dim errMsg As String = ""
            Return Functions.ckImageProcess.ImgOpsGetReadOnlyBitmapFromFile(sImagePath, errMsg)
        End Function
        ''' <summary>
        ''' Classifies a file by the text of its first line: "PDF" for a PDF header and "TIF" for
        ''' the little-endian TIFF signature II*. Anything else, including big-endian MM files,
        ''' yields Nothing.
        ''' </summary>
        Public Shared Function ImgOpsFileIsPdforTif(filePath As String) As String

            Dim reader As StreamReader = Nothing
            Try
                reader = New StreamReader(filePath)
                Dim docFirstLine As String = reader.ReadLine
                ' String.Contains is an ordinal, case-sensitive match, so Option Compare Text does
                ' not apply here. An empty file gives a Nothing line, throws, is logged and ends
                ' as Nothing.
                If docFirstLine.Contains("PDF") Then
                    Return "PDF"
                ElseIf docFirstLine.Contains("II*") Then
                    Return "TIF"
                End If
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "CkImgOps.FileIsPDForTif", 1, 1, ex.Message)
            Finally
                If reader IsNot Nothing Then
                    reader.BaseStream.Close()
                    reader.Close()
                    reader.Dispose()
                End If
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Loads every .XML file in definitionPath as a recognition configuration, links each
        ''' template back to its configuration, and returns them sorted by ConfigOrder in
        ''' recognitionLibrary. An empty path, or a missing folder with errMsg set, still returns
        ''' True and leaves the list unchanged.
        ''' </summary>
        Public Shared Function RecoLoadLibraryFromPath(definitionPath As String, ByRef recognitionLibrary As List(Of ThImgRecognitionConfig), ByRef errMsg As String) As Boolean

            Dim RecoLibraryListTemp = New List(Of ThImgRecognitionConfig)
            Dim recognitionLibraryOrdered As New List(Of ThImgRecognitionConfig)
            Dim recoDefinitionTemp As New ThImgRecognitionConfig

            Try
                If definitionPath <> "" Then
                    If IO.Directory.Exists(definitionPath) Then
                        Dim filePath As String
                        For Each filePath In IO.Directory.GetFiles(definitionPath)
                            ' UCase makes the extension check accept .xml in any letter case.
                            If UCase(IO.Path.GetExtension(filePath)) = ".XML" Then
                                ' A single file that fails to parse aborts the whole load with
                                ' False, and recognitionLibrary is not assigned.
                                If ImgOpsCreateObjectFromXml(filePath, recoDefinitionTemp, errMsg) = True Then
                                    For Each selTemplate As ThImgRecognitionTemplate In recoDefinitionTemp.TemplateList
                                        selTemplate.ImgRecogConfigParentSet(recoDefinitionTemp)
                                    Next
                                    ' ConfigXMLPath receives the folder, not the path of the
                                    ' individual XML file.
                                    recoDefinitionTemp.ConfigXMLPath = definitionPath
                                    RecoLibraryListTemp.Add(recoDefinitionTemp)
                                Else
                                    Return False
                                End If
                            End If
                        Next
                        ' Selection sort: each pass takes the first remaining entry with the
                        ' lowest ConfigOrder and moves it to the ordered list. For example, orders
                        ' 3, 1, 2 come out as 1, 2, 3, and equal orders keep their file-listing
                        ' order because the comparison is strict.
                        Dim iOrder As Integer = 0
                        For iOrderList As Integer = 1 To RecoLibraryListTemp.Count
                            Dim recoDefinition As ThImgRecognitionConfig = Nothing
                            iOrder = 0
                            For Each sedConfig As ThImgRecognitionConfig In RecoLibraryListTemp
                                If recoDefinition Is Nothing OrElse sedConfig.ConfigOrder < iOrder Then
                                    recoDefinition = sedConfig
                                    iOrder = sedConfig.ConfigOrder
                                End If
                            Next
                            recognitionLibraryOrdered.Add(recoDefinition)
                            RecoLibraryListTemp.Remove(recoDefinition)
                        Next
                        recognitionLibrary = recognitionLibraryOrdered
                    Else
                        errMsg = "LoadRecognitionLibraryFromDirectory: Invalid Folder: " & definitionPath
                    End If
                End If
                Return True
            Catch ex As Exception
                errMsg = "LoadRecognitionLibraryFromDirectory: Err: " & ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Scales image to exactly iImgWidth x iImgHeight without keeping the aspect ratio. It uses
        ''' either a manual bilinear draw into a 24bpp bitmap or GetThumbnailImage, and any failure
        ''' in the latter mode falls back to the manual mode. Null input or non-positive sizes
        ''' return Nothing.
        ''' </summary>
        Public Shared Function ImgOpsGetThumbnailFromBitmap(useDotNetThumbMode As Boolean, image As Bitmap, iImgWidth As Integer, iImgHeight As Integer) As Image
            If image Is Nothing Then Return Nothing
            If iImgWidth <= 0 OrElse iImgHeight <= 0 Then Return Nothing
            Try
                If Not useDotNetThumbMode Then
                    Dim thumbImg As New Bitmap(iImgWidth, iImgHeight, PixelFormat.Format24bppRgb)
                    Try
                        Using g = Graphics.FromImage(thumbImg)
                            g.InterpolationMode = InterpolationMode.Bilinear
                            g.CompositingMode = CompositingMode.SourceCopy
                            g.CompositingQuality = CompositingQuality.HighSpeed
                            g.SmoothingMode = SmoothingMode.None
                            g.PixelOffsetMode = PixelOffsetMode.HighSpeed
                            Using ia As New ImageAttributes()
                                ' TileFlipXY mirrors the source at its edges, so bilinear sampling
                                ' at the border does not blend in pixels from outside the image.
                                ia.SetWrapMode(WrapMode.TileFlipXY)
                                g.DrawImage(image,
                                            New Rectangle(0, 0, iImgWidth, iImgHeight),
                                            0, 0, image.Width, image.Height,
                                            GraphicsUnit.Pixel, ia)
                            End Using
                        End Using
                        Return thumbImg
                    Catch
                        ' On failure the half-built thumbnail is disposed before rethrowing; the
                        ' outer Catch then logs the error and returns Nothing.
                        thumbImg.Dispose()
                        Throw
                    End Try
                Else
                    Using imgOut As Image = image.GetThumbnailImage(iImgWidth, iImgHeight, Nothing, IntPtr.Zero)
                        ' The thumbnail is copied through CloneBitmapSafe because imgOut is
                        ' disposed when the Using block ends.
                        Return ckImageProcess.CloneBitmapSafe(imgOut)
                    End Using
                End If
            Catch ex As Exception
                ' A failure in .NET mode retries once in manual mode; a manual-mode failure is
                ' logged and returns Nothing.
                If useDotNetThumbMode Then Return ImgOpsGetThumbnailFromBitmap(False, image, iImgWidth, iImgHeight)
                DralanexTrackLog("DRALANEX", "ThGdip.GetThumbnailFromBitmap", 1, 1, ex.Message)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Scales oBitmap to a grid one pixel larger than resizex x resizey and records a darkness
        ''' value (255 minus luma) for each interior pixel. It sums darkness into a
        ''' colorDistributionDimension-square grid, converted to percentages, and collects
        ''' mean-style statistics. Results go to oTemplateConfig when oPage is Nothing, or to oPage
        ''' when oTemplateConfig is Nothing; any other combination returns False.
        ''' </summary>
        Public Shared Function ImgOpsFingerPrintSet(oBitmap As Bitmap, resizex As Integer, resizey As Integer, colorDistributionDimension As Integer, ByRef oTemplateConfig As ThImgRecognitionTemplate, ByRef oPage As ThDocumentPage) As Boolean
            Try
                '/// Inicializa los arreglos que contienen las huellas de la imagen y su distribucion de color
                Dim iFingerPrint(resizex - 1, resizey - 1) As Integer
                ' The zone mask has the fingerprint's shape; cells equal to 1 take part in
                ' scoring, and other cells are counted as ignored.
                Dim iTemplateFingerprintsZones(resizex - 1, resizey - 1) As Integer
                Dim iFingerPrintColorDist(colorDistributionDimension - 1, colorDistributionDimension - 1) As Integer
                Dim iSliceX, iSliceY As Integer
                Dim iTotalDarkness As Integer
                Dim iTotalScore As Integer = 0
                Dim iIgnoredScore As Integer = 0
                Dim iDarkestNumbers As New List(Of Integer)
                Dim iLightestNumbers As New List(Of Integer)
                Dim iValidScore As Integer
                Dim iEmptyScore As Integer
                If oTemplateConfig IsNot Nothing Then
                    ' A template without zones gets an all-ones mask, stored back as a string; an
                    ' existing mask is parsed and written back in ImgOpsArrayToString form.
                    If oTemplateConfig.TemplateFingerprintsZones = "" Then
                        For i As Integer = 0 To iTemplateFingerprintsZones.GetUpperBound(0)
                            For j As Integer = 0 To iTemplateFingerprintsZones.GetUpperBound(1)
                                iTemplateFingerprintsZones(i, j) = 1
                            Next
                        Next
                        oTemplateConfig.TemplateFingerprintsZones = ImgOpsArrayToString(iTemplateFingerprintsZones)
                    Else
                        iTemplateFingerprintsZones = ImgOpsStringToArray(oTemplateConfig.TemplateFingerprintsZones)
                        oTemplateConfig.TemplateFingerprintsZones = ImgOpsArrayToString(iTemplateFingerprintsZones)
                    End If
                End If

                ' The thumbnail is (resizex+1) x (resizey+1), and its border pixels are skipped
                ' below. With resizex 10 the thumbnail is 11 wide, columns 1-9 fill array indexes
                ' 1-9, and index 0 stays 0.
                Using oFingerprintBitmap As Bitmap = ImgOpsGetThumbnailFromBitmap(False, oBitmap, resizex + 1, resizey + 1)
                If oFingerprintBitmap Is Nothing Then
                    Return False
                End If
                For iy As Integer = 0 To oFingerprintBitmap.Height - 1
                    For ix As Integer = 0 To oFingerprintBitmap.Width - 1
                        Dim oColor As Color = oFingerprintBitmap.GetPixel(ix, iy)
                        ' Luma uses the 0.30/0.59/0.11 weights. White gives 0 and black 255; for
                        ' example, gray (200,200,200) gives 255-200 = 55.
                        Dim iDarkenedValue As Integer = Math.Abs(255 - CInt((oColor.R * 0.30) + (oColor.G * 0.59) + (oColor.B * 0.11)))
                        If (ix > 0 AndAlso ix < oFingerprintBitmap.Width - 1 AndAlso iy > 0 AndAlso iy < oFingerprintBitmap.Height - 1) Then
                            iFingerPrint(ix, iy) = iDarkenedValue
                            If ((oTemplateConfig IsNot Nothing AndAlso iTemplateFingerprintsZones(ix, iy) = 1) OrElse oTemplateConfig Is Nothing) Then
                                iValidScore += 1
                                ' iEmptyScore counts valid pixels whose luma rounds to pure white,
                                ' and those pixels are left out of the median divisor below.
                                If iDarkenedValue = 0 Then iEmptyScore += 1
                                ' ix never exceeds resizex-1, so ix*(colorDistributionDimension-1)/resizex
                                ' rounds to at most colorDistributionDimension-1. With resizex 10 and
                                ' dimension 5, column 1 falls in cell 0, columns 2-3 in cell 1 and
                                ' column 9 in cell 4. With dimension 2 the cells stay as stored
                                ' templates have them. iy and resizey work the same way.
                                iSliceX = (ix * (colorDistributionDimension - 1) / resizex)
                                iSliceY = (iy * (colorDistributionDimension - 1) / resizey)
                                iFingerPrintColorDist(iSliceX, iSliceY) += iDarkenedValue
                                iTotalScore += iDarkenedValue
                                iTotalDarkness += iDarkenedValue
                                ' Both lists are capped at resizex*0.25 entries; for example, 2.5
                                ' for resizex 10, so each list holds up to 3 values.
                                ' iDarkestNumbers keeps the largest values seen. A value it
                                ' displaces, or one it rejects, is offered to iLightestNumbers,
                                ' which once full adds the candidate and drops its own minimum.
                                If iDarkestNumbers.Count < (resizex * 0.25) Then
                                    iDarkestNumbers.Add(iDarkenedValue)
                                Else
                                    If iDarkestNumbers.Min < iDarkenedValue AndAlso iDarkestNumbers.Count >= (resizex * 0.25) Then
                                        iDarkestNumbers.Add(iDarkenedValue)
                                        ' iDarkenedValue now holds the value evicted from
                                        ' iDarkestNumbers, and that value is what gets passed on
                                        ' to iLightestNumbers.
                                        iDarkenedValue = iDarkestNumbers.Min
                                        iDarkestNumbers.Remove(iDarkestNumbers.Min)
                                        If iLightestNumbers.Count >= (resizex * 0.25) Then GoTo AddLightestNmbr
                                    Else
                                        If iLightestNumbers.Count >= (resizex * 0.25) Then GoTo LightestCheck
                                    End If
                                    iLightestNumbers.Add(iDarkenedValue)
                                    Continue For
LightestCheck:
                                    ' With a full iLightestNumbers, a candidate not above its
                                    ' minimum is dropped.
                                    If iLightestNumbers.Min >= iDarkenedValue OrElse iLightestNumbers.Count < (resizex * 0.25) Then
                                        Continue For
                                    End If
AddLightestNmbr:
                                    iLightestNumbers.Add(iDarkenedValue)
                                    iLightestNumbers.Remove(iLightestNumbers.Min)
                                End If
                            Else
                                iIgnoredScore += 1
                            End If
                        End If
                    Next
                Next
                ' Each cell becomes its percentage of total darkness; for example, 120 out of 600
                ' gives 20. With no darkness at all, iTotalScore is 0, the division yields NaN,
                ' the decimal conversion rejects it, and the method returns False from its Catch.
                For i As Integer = 0 To colorDistributionDimension - 1
                    For j As Integer = 0 To colorDistributionDimension - 1
                        iFingerPrintColorDist(i, j) = Convert.ToInt32(CDec((iFingerPrintColorDist(i, j) / iTotalScore) * 100))
                    Next
                Next
                ' Template mode needs oPage to be Nothing; otherwise the page branch, or the
                ' logged failure, is taken instead.
                If oTemplateConfig IsNot Nothing AndAlso oPage Is Nothing Then
                    oTemplateConfig.TemplateFingerprints = ImgOpsArrayToString(iFingerPrint)
                    oTemplateConfig.TemplateFingerprintsColorDistribution = ImgOpsArrayToString(iFingerPrintColorDist)
                    oTemplateConfig.TemplateFingerprintValidZones = iValidScore
                    oTemplateConfig.TemplateFingerprintIgnoredZones = iIgnoredScore
                    ' Total darkness divided by the number of valid, non-white pixels, rounded;
                    ' for example, 900 over 10 pixels gives 90.
                    oTemplateConfig.TemplateMedianValue = Math.Round(iTotalDarkness / (iValidScore - iEmptyScore))
                    ' The 1Q and 2Q values are the plain averages of the darkest and lightest
                    ' lists built during the scan.
                    oTemplateConfig.TemplateMedianValue1Q = (iDarkestNumbers.Sum / iDarkestNumbers.Count)
                    oTemplateConfig.TemplateMedianValue2Q = (iLightestNumbers.Sum / iLightestNumbers.Count)
                ElseIf oTemplateConfig Is Nothing AndAlso oPage IsNot Nothing Then
                    oPage.PageFingerPrint = ImgOpsArrayToString(iFingerPrint)
                    oPage.PageFingerPrintColorDist = ImgOpsArrayToString(iFingerPrintColorDist)
                    ' Besides the string forms, the page receives the arrays themselves, so later
                    ' comparisons can skip parsing the strings.
                    oPage.oPageFingerPrint = iFingerPrint
                    oPage.oPageFingerPrintColorDist = iFingerPrintColorDist
                    oPage.iMedianValue = Math.Round(iTotalDarkness / (iValidScore - iEmptyScore))
                    oPage.iMedianValue1Q = (iDarkestNumbers.Sum / iDarkestNumbers.Count)
                    oPage.iMedianValue2Q = (iLightestNumbers.Sum / iLightestNumbers.Count)
                Else
                    DralanexTrackLog("DRALANEX", "ThGdip.Fingerprint", 1, 1, "Falta objeto destino (template o page)")
                    Return False
                End If
                oFingerprintBitmap.Dispose()
                Return True
                End Using
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "ThGdip.FingerprintErr", 1, 1, ex.Message)
                Return False
            End Try
        End Function


    End Class

End Namespace
