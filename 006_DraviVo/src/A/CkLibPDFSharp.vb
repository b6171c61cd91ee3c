' Builds and edits PDF files with PDFsharp from scanned page images and recognized text.
' CreatePdfFromPages assembles a whole document by importing the first page of each per-page PDF
' in order, applying each page's post-rotation and saving the result with the metadata pairs
' stored as keywords. The CreatePdfPage overloads turn one image into a one-page PDF sized to that
' image, and one of them can overlay recognized words through AddInvisibleLines;
' StampInvisibleLines uses the same routine on an existing PDF, and StampText writes visible red
' text boxes. Box and word coordinates arrive in ten-thousandths of the page width and height and
' are scaled to points here. Every public routine reports failure through a False result and
' ErrString instead of throwing.
Option Compare Text

Imports DraviVo
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports DraviVo.ThImgOps
Imports PdfSharp.Drawing      'Free open source PDF library https://docs.pdfsharp.net/
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf           'PDFSharp object model, in root
Imports PdfSharp.Pdf.IO

Namespace Global.A
Module CkLibPDFSharp

    ''' <summary>
    ''' Creates a PDF from the Doc Pages
    ''' </summary>
    ''' <param name="DocInfo"></param>
    ''' <param name="DocPages"></param>
    ''' <param name="pdfPath"></param>
    ''' <param name="pdfName"></param>
    ''' <param name="ErrString"></param>
    ''' <returns></returns>
    Public Function CreatePdfFromPages(DocInfo As Dictionary(Of String, String), DocPages As List(Of ThDocumentPage), pdfPath As String, pdfName As String, ByRef ErrString As String) As Boolean
        ' ThisPDFPage and Pdfile are declared outside the Try so the Finally block can close
        ' whatever the last iteration left open, even after an early Return.
        Dim ThisPDFPage As PdfSharp.Pdf.PdfPage = Nothing
        Dim Pdfile As PdfSharp.Pdf.PdfDocument = Nothing
        Dim PageCounter As Integer
        ' PdfStep records the stage reached, so an exception message names the step and file that
        ' failed.
        Dim PdfStep As String = ""
        Try
            Using PdfDocument As New PdfSharp.Pdf.PdfDocument()
                For Each ThisDocPage As ThDocumentPage In DocPages
                    ' Each page must already have its per-page PDF on disk. A missing one stops
                    ' the whole build before anything is saved.
                    If ThisDocPage.PagePDFPath = "" OrElse System.IO.File.Exists(ThisDocPage.PagePDFPath) = False Then
                        ErrString = "CreatePdfFromPages: Layered Page not found " & ThisDocPage.PagePDFPath
                        Return False
                    End If
                    Dim NewImagePath As String = ThisDocPage.PagePDFPath
                    If NewImagePath = "" Then
                        NewImagePath = ThisDocPage.PagePath
                        'if rotating first creat a rotated image file
                        If ThisDocPage.PostRotation > 0 Then
                            NewImagePath = ThisDocPage.PathGetRoot(ThisDocPage.PagePath) & "_Rotated.tif"
                            PdfStep = "Creating page from " & NewImagePath

                            Using ImageFile As Bitmap = New Bitmap(ThisDocPage.PagePath)
                                ImageFile.RotateFlip(CType(ThisDocPage.PostRotation, RotateFlipType))
                                ImageFile.Save(NewImagePath)
                            End Using
                        End If


                        Using _firstImage As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromFile(NewImagePath)
                            ThisPDFPage = New PdfSharp.Pdf.PdfPage
                            ThisPDFPage.Height = _firstImage.PointHeight
                            ThisPDFPage.Width = _firstImage.PointWidth


                            PdfDocument.Pages.Add(ThisPDFPage)
                            Dim xgr2 As XGraphics = XGraphics.FromPdfPage(PdfDocument.Pages(PageCounter))
                            xgr2.DrawImage(_firstImage, 0, 0)
                        End Using
                        ThisPDFPage.Close()
                    Else
                        'import the layered PDF page
                        PdfStep = "Importing existing page " & NewImagePath
                        Try
                            ' Import mode is the open mode PDFsharp needs for pages that will be
                            ' added to another document. Only the first page of each per-page file
                            ' is taken.
                            Pdfile = PdfReader.Open(NewImagePath, PdfDocumentOpenMode.Import)
                            ThisPDFPage = Pdfile.Pages(0)
                        Catch ex As Exception
                            ErrString = "CreatePdfFromPages: " & ex.Message & " " & PdfStep
                            ' If PDFsharp cannot open a per-page file whose name ends in
                            ' _OCRLAYERED.PDF (any case), the file is moved to the first free name
                            ' with suffix _1 to _3. For example, scan_OcrLayered.pdf becomes
                            ' scan_OcrLayered_1.PDF, or _2 if that name exists. The log entry and
                            ' the False result follow in every case.
                            If NewImagePath.ToUpper().EndsWith("_OCRLAYERED.PDF") Then
                                For i As Integer = 1 To 3
                                    Dim newPath As String = Path.Combine(System.IO.Path.GetDirectoryName(NewImagePath), $"{Path.GetFileNameWithoutExtension(NewImagePath)}_{i}.PDF")
                                    If Not File.Exists(newPath) Then
                                        File.Move(NewImagePath, newPath)
                                        ErrString = ErrString & $" - Corrupted PdfLayer file renamed to {Path.GetFileNameWithoutExtension(NewImagePath)}_{i}.PDF"
                                        ThGdip.DralanexTrackLog("DRALANEX", "PDFSharp", 1, 1, ErrString)
                                        Return False
                                    End If
                                Next
                                ' When all three suffixes are taken, the file stays where it is
                                ' and only the message is extended.
                                ErrString = ErrString & " - Corrupted PdfLayer file dont retried after 3 tries"
                            End If
                            ThGdip.DralanexTrackLog("DRALANEX", "PDFSharp", 1, 1, ErrString)
                            Return False
                        End Try
                        PdfStep = "Rotating existing page " & NewImagePath
                        'rotated?
                        Select Case ThisDocPage.PostRotation
                            ' PostRotation 1, 2 and 3 are quarter turns, matching RotateFlipType's
                            ' Rotate90, Rotate180 and Rotate270 without flip. Any other value
                            ' leaves the imported page's own rotation untouched.
                            Case 1
                                ThisPDFPage.Rotate = 90
                            Case 2
                                ThisPDFPage.Rotate = 180
                            Case 3
                                ThisPDFPage.Rotate = 270
                        End Select
                        PdfStep = "Adding existing page " & NewImagePath
                        ' Adding a page taken from an Import-mode document makes PdfPages.Add
                        ' import it into PdfDocument. Pdfile is then replaced on the next
                        ' iteration.
                        PdfDocument.Pages.Add(ThisPDFPage)
                        ThisPDFPage.Close()


                    End If
                    PageCounter = PageCounter + 1

                Next
                'add fields as properties in PDF
                System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                ' Metadata pairs are joined into the single Keywords entry as "Key =Value"
                ' separated by commas, e.g. {Client: A, Id: 7} gives "Client =A, Id =7". Pairs
                ' with blank keys are skipped. Keywords is rewritten on each pass, so it ends up
                ' holding the full list.
                If Not DocInfo Is Nothing AndAlso DocInfo.Count > 0 Then
                    Dim TotalInfoString As String = ""
                    For Each kvp As KeyValuePair(Of String, String) In DocInfo
                        If Trim(kvp.Key) <> "" Then
                            TotalInfoString = IIf(TotalInfoString = "", "", TotalInfoString & ", ") & kvp.Key & " =" & kvp.Value
                            PdfDocument.Info.Keywords = TotalInfoString
                        End If
                    Next
                End If
                ' pdfPath and pdfName are joined with no separator, so pdfPath must end with one
                ' or be empty.
                PdfDocument.Save(pdfPath & pdfName)
                PdfDocument.Close()
            End Using
            Return True
        Catch ex As Exception
            ' Errors from any step land here with PdfStep appended, while the log gets only the
            ' bare exception message.
            ErrString = "CreatePdfFromPages: " & ex.Message & " " & PdfStep
            ThGdip.DralanexTrackLog("DRALANEX", "PDFSharp", 1, 1, ex.Message)
            Return False
        Finally
            ' Each cleanup step has its own catch-all Try, because an exception thrown in Finally
            ' would replace the result already returned.
            Try
                If Not Pdfile Is Nothing Then Pdfile.Close()
            Catch ex As Exception

            End Try
            Try
                If Not ThisPDFPage Is Nothing Then
                    ThisPDFPage.Close()
                End If
            Catch ex As Exception

            End Try
            Try
                Pdfile = Nothing
                ThisPDFPage = Nothing
            Catch ex As Exception

            End Try

        End Try
    End Function


    ''' <summary>
    ''' Simple image converted to pdf one page
    ''' </summary>
    ''' <param name="ImgPath"></param>
    ''' <param name="PdfPath"></param>
    ''' <param name="ErrString"></param>
    ''' <returns></returns>
    Public Function CreatePdfPage(ImgPath As String, PdfPath As String, ByRef ErrString As String) As Boolean
        Try
            'withclause for disposing used heavy resources (file in this case)
            System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            ' A missing image is an error, but an existing PdfPath counts as success and is left
            ' untouched, so repeated calls do not rebuild the page.
            If ImgPath = "" OrElse File.Exists(ImgPath) = False Then
                ErrString = "Image " & ImgPath & " doesn't exists"
                Return False
            End If
            If PdfPath <> "" AndAlso File.Exists(PdfPath) Then Return True
            Using document As New PdfSharp.Pdf.PdfDocument()

                ' Load an image
                Using _firstImage As PdfSharp.Drawing.XImage = XImageLoad(ImgPath)
                    'Insert the image in a PDF page
                    Dim ThisPDFPage As New PdfSharp.Pdf.PdfPage()

                    ' The page takes the image's size in points (pixels scaled by the image
                    ' resolution), so the image drawn at 0,0 covers the page exactly.
                    ThisPDFPage.Height = _firstImage.PointHeight
                    ThisPDFPage.Width = _firstImage.PointWidth

                    document.Pages.Add(ThisPDFPage)

                    ' Dibujar la imagen en la página PDF
                    Dim xgr As XGraphics = XGraphics.FromPdfPage(ThisPDFPage)
                    xgr.DrawImage(_firstImage, 0, 0)
                    document.Save(PdfPath)
                    document.Close()
                End Using
            End Using
            Return True
        Catch ex As Exception
            ErrString = "CreatePdfPage:  " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "PDFSharp", 1, 1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a pdf page with the image and the invisible text of the reco lines
    ''' </summary>
    ''' <param name="ImagePath"></param>
    ''' <param name="PdfPath"></param>
    ''' <param name="RecoLines"></param>
    ''' <param name="ErrString"></param>
    ''' <returns></returns>
    Public Function CreatePdfPage(ImagePath As String, ByVal PdfPath As String, ByVal RecoLines As List(Of CkRecoLine), ByVal PutImage As Boolean, Optional ByVal FontName As String = "Times New Roman", Optional ByVal FontSize As Integer = 10, Optional ByVal FontStyle As Integer = XFontStyleEx.Bold, Optional ByRef ErrString As String = "") As Boolean
        Try
            'withclauses for disposing used heavy resources (file in this case)
            System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            If ImagePath = "" OrElse File.Exists(ImagePath) = False Then
                ErrString = "Image " & ImagePath & " doesn't exists"
                Return False
            End If
            ' Same early outcomes as the image-only overload: a missing image fails, and an
            ' existing output returns True.
            If PdfPath <> "" AndAlso File.Exists(PdfPath) Then Return True
            Using document As New PdfSharp.Pdf.PdfDocument()

                ' Load an image
                Using ImageFile As PdfSharp.Drawing.XImage = XImageLoad(ImagePath)
                    'Insert the image in a PDF page
                    Dim ThisPDFPage As New PdfSharp.Pdf.PdfPage()

                    ' The page matches the image size even when PutImage is False, so the word
                    ' boxes scale against the image's dimensions. The sizes reach
                    ' AddInvisibleLines as whole points because it takes Integer parameters.
                    ThisPDFPage.Height = ImageFile.PointHeight
                    ThisPDFPage.Width = ImageFile.PointWidth

                    document.Pages.Add(ThisPDFPage)

                    ' Dibujar la imagen en la página PDF
                    Using xgr As XGraphics = XGraphics.FromPdfPage(ThisPDFPage)
                        If PutImage Then xgr.DrawImage(ImageFile, 0, 0)
                        'draw invisible text
                        AddInvisibleLines(ThisPDFPage, xgr, ThisPDFPage.Width, ThisPDFPage.Height, RecoLines, FontName, FontSize, FontStyle, ErrString)
                    End Using


                    ' The page is saved even if AddInvisibleLines failed. That routine catches its
                    ' own errors and only leaves its message in ErrString, so this function still
                    ' returns True.
                    document.Save(PdfPath)
                    document.Close()
                End Using
            End Using
            Return True
        Catch ex As Exception
            ErrString = "CreatePdfPageLayered:  " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "PDFSharp", 1, 1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps Text in a PDF File
    ''' </summary>
    ''' <param name="PdfFileName"></param>
    ''' <param name="FieldValues"></param>
    ''' <param name="FontName"></param>
    ''' <param name="FontSize"></param>
    ''' <param name="FontStyle"></param>
    ''' <param name="ErrString"></param>
    ''' <returns></returns>
    Public Function StampText(ByVal PdfFileName As String, FieldValues As Dictionary(Of String, String), Optional ByVal FontName As String = "Times New Roman", Optional ByVal FontSize As Integer = 10, Optional ByVal FontStyle As Integer = XFontStyleEx.Bold, Optional ByRef ErrString As String = "") As Boolean
        Try
            ' Only the first page is stamped. Modify mode allows drawing on the opened file's
            ' pages.
            Dim ThisDocument As PdfDocument = PdfReader.Open(PdfFileName, PdfDocumentOpenMode.Modify)
            System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

            Dim MainPdfPage As PdfPage = ThisDocument.Pages(0)
            Dim PdfGraphics As XGraphics = XGraphics.FromPdfPage(MainPdfPage)

            'define the font
            FontFallbackSet()
            ' One font and one formatter serve every field. FontFallbackSet must run before the
            ' XFont is built so the family can be resolved.
            Dim font As New XFont(FontName, FontSize, FontStyle)
            Dim formatter As New XTextFormatter(PdfGraphics)
            ' Each key is a box in ten-thousandths of the page, parsed by
            ' ThGdip.DralanexStringToRectangle, and each value is the text written into that box.
            For Each FieldValue As KeyValuePair(Of String, String) In FieldValues

                'text box width page scale
                Dim SelBox As Rectangle = ThGdip.DralanexStringToRectangle(FieldValue.Key)

                ' Scaling example: on a 612 x 792 page, X 5000 becomes 306 and Height 500 becomes
                ' 39.6, stored as 40 because Rectangle holds integers.
                SelBox.X = (SelBox.X * MainPdfPage.Width.Point / 10000)
                SelBox.Y = (SelBox.Y * MainPdfPage.Height.Point / 10000)
                SelBox.Width = (SelBox.Width * MainPdfPage.Width.Point / 10000)
                SelBox.Height = (SelBox.Height * MainPdfPage.Height.Point / 10000)
                Dim PdfRect As New XRect(SelBox.X, SelBox.Y, SelBox.Width, SelBox.Height)
                ' The transparent brush means this rectangle leaves no visible mark.
                PdfGraphics.DrawRectangle(XBrushes.Transparent, PdfRect)
                formatter.Alignment = XParagraphAlignment.Center
                ' XTextFormatter accepts only XStringFormats.TopLeft, so horizontal centering
                ' comes from Alignment, and the text wraps inside PdfRect.
                formatter.DrawString(FieldValue.Value, font, XBrushes.Red, PdfRect, XStringFormats.TopLeft)
            Next
            ' The stamped result is saved as the full input name plus -STAMPED.PDF, e.g. a.pdf
            ' gives a.pdf-STAMPED.PDF, so the input path is not overwritten.
            ThisDocument.Save(PdfFileName & "-STAMPED.PDF")
            ThisDocument.Close()
            Return True
        Catch ex As Exception
            ErrString = "StampText:" & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "CkLibPDFSharp.StampFields", 1, 1, ErrString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the near-invisible recognized text to the first page of an existing PDF and saves the
    ''' result under LayeredPdfPAth. Other pages are carried over as they are.
    ''' </summary>
    Public Function StampInvisibleLines(ByVal PdfFileName As String, ByVal LayeredPdfPAth As String, ByVal RecoLines As List(Of CkRecoLine), Optional ByVal FontName As String = "Times New Roman", Optional ByVal FontSize As Integer = 10, Optional ByVal FontStyle As Integer = XFontStyleEx.Bold, Optional ByRef ErrString As String = "") As Boolean
        Try
            Using ThisDocument As PdfDocument = PdfReader.Open(PdfFileName, PdfDocumentOpenMode.Modify)
                ' Version 14 is PDF 1.4, the level that introduced transparency, which the alpha-1
                ' brush in AddInvisibleLines relies on. Files that are already newer keep their
                ' version.
                If ThisDocument.Version < 14 Then ThisDocument.Version = 14
                Dim MainPdfPage As PdfPage = ThisDocument.Pages(0)
                Using PdfGraphics As XGraphics = XGraphics.FromPdfPage(MainPdfPage)
                    'draw text
                    AddInvisibleLines(MainPdfPage, PdfGraphics, MainPdfPage.Width.Point, MainPdfPage.Height.Point, RecoLines, FontName, FontSize, FontStyle, ErrString)

                End Using
                ThisDocument.Save(LayeredPdfPAth)
                ThisDocument.Close()
            End Using

            Return True
        Catch ex As Exception
            ErrString = "StampInvisibleLines:" & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "CkLibPDFSharp", 1, 1, ErrString)
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Draws every word of every recognized line onto an XGraphics bound to a page. The brush uses
    ''' alpha 1 of 255, so the text is practically invisible over the image yet stays in the page
    ''' content. Word boxes arrive in ten-thousandths of the given page width and height.
    ''' </summary>
    Public Function AddInvisibleLines(ByVal ThisPDFPage As PdfPage, ByVal xGraph As XGraphics, ByVal ThisPDFPageWidth As Integer, ByVal ThisPDFPageHeight As Integer, ByVal RecoLines As List(Of CkRecoLine), Optional ByVal FontName As String = "Times New Roman", Optional ByVal FontSize As Integer = 10, Optional ByVal FontStyle As Integer = XFontStyleEx.Bold, Optional ByRef ErrString As String = "") As Boolean
        Try
            For Each ThisLine As CkRecoLine In RecoLines
                Dim oldState As XGraphicsState
                'save the Xgraphics state to make the rotations local
                oldState = xGraph.Save()
                Dim angle As Decimal = ThisLine.BaseLine
                ' Only baselines above 5 degrees are rotated, and smaller skews are drawn
                ' straight. The turn is about the page origin, e.g. a baseline of 90 rotates the
                ' drawing by 89 degrees.
                If angle > 5 Then
                    'PDF angles are clockwise, Dynamsoft angles go ccw and are 1 degree greater
                    xGraph.RotateTransform(CDbl(angle - 1))
                End If
                'define the font
                FontFallbackSet()
                ' The font is rebuilt for each line from the same parameters, after the fallback
                ' resolver is ensured.
                Dim ThisFont As New XFont(FontName, FontSize, FontStyle)

                Dim formatter As New XTextFormatter(xGraph)
                For Each RecoWord As CkRecoWord In ThisLine.Words
                    'scale word width
                    Dim WordBox As Rectangle
                    WordBox = New Rectangle()
                    ' Scaling example: Left 2500 on a 612-point page gives X 153. Every word in
                    ' the line takes the line's MaxWordHeight, so all boxes in a line share one
                    ' height.
                    WordBox.X = CInt(RecoWord.Left * ThisPDFPageWidth / 10000)
                    WordBox.Y = CInt(RecoWord.Top * ThisPDFPageHeight / 10000)
                    WordBox.Width = CInt(RecoWord.Width * ThisPDFPageWidth / 10000)
                    WordBox.Height = CInt(ThisLine.MaxWordHeight * ThisPDFPageHeight / 10000)
                    Dim PdfRect As New XRect(WordBox.X, WordBox.Y, WordBox.Width, WordBox.Height)
                    ' The trailing space keeps words apart in the page's text. XColor.FromArgb(1,
                    ' 0, 0, 0) is black at alpha 1.
                    formatter.DrawString(RecoWord.ReadString & " ", ThisFont, New XSolidBrush(XColor.FromArgb(1, 0, 0, 0)), PdfRect, XStringFormats.TopLeft)

                Next
                xGraph.Restore(oldState)
            Next
            Return True
        Catch ex As Exception
            ' A failure stops at the current line. Lines already drawn stay on the page, and the
            ' caller gets False with the message.
            ErrString = "AddInvisibleLines:" & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "CkLibPDFSharp", 1, 1, ErrString)
            Return False

        End Try
    End Function

    ' PDFsharp 6 (core build) reads JPEG, PNG, BMP and GIF only: other images (TIFF pages) go in as PNG made by System.Drawing.
    Private Function XImageLoad(path As String) As XImage
        Try
            Return XImage.FromFile(path)
        Catch ex As Exception
            Dim ms As New MemoryStream()
            ' Reading through a FileStream that the Using closes releases the source file once the
            ' PNG copy is in memory.
            Using fs As FileStream = File.OpenRead(path), bmp As New Bitmap(fs)
                bmp.Save(ms, Imaging.ImageFormat.Png)
            End Using
            ' Rewinding is needed because Save leaves the stream at its end, and FromStream must
            ' read the PNG from its start.
            ms.Position = 0
            Return XImage.FromStream(ms)
        End Try
    End Function

    ' PDFsharp 6 (core build) finds no system fonts on Linux: families it cannot resolve fall back to the package's fail-safe font.
    Private Sub FontFallbackSet()
        ' The resolver is installed only when none is set, so it is created once and any resolver
        ' set elsewhere is kept. Callers invoke this right before building each XFont.
        If PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
    End Sub

    ''' <summary>
    ''' Writes a string onto one new page in black Arial 12, starting 10 points in from the top
    ''' left, and saves it as PDFName.
    ''' </summary>
    Public Function CreateDocFromTxt(DocString As String, PDFName As String, Optional ByRef ErrString As String = "") As Boolean

        Try
            'withclauses for disposing used heavy resources
            Using ThisPdfDocument As New PdfSharp.Pdf.PdfDocument
                'Allow writes of here unicode standards
                System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                ' Crear una página PDF
                Dim xgr = XGraphics.FromPdfPage(ThisPdfDocument.AddPage())

                ' Crear una fuente
                FontFallbackSet()
                ' The 595 x 842 drawing box is the A4 size in points, offset by 10,10 from the
                ' corner.
                Dim font As XFont = New XFont("Arial", 12)

                ' Dibujar el texto
                xgr.DrawString(DocString, font, XBrushes.Black, New XRect(10, 10, 595, 842), XStringFormats.TopLeft)
                ThisPdfDocument.Save(PDFName)
                ThisPdfDocument.Close()

            End Using
            Return True
        Catch ex As Exception
            ' Unlike the other routines here, this failure is reported only through ErrString and
            ' is not written to the log.
            ErrString = "PDFSharp.CreateDocFromTxt: " & ex.Message
            Return False
        End Try

    End Function


End Module
End Namespace
