Imports System.Text

' PDF work through PDFBox, started as `java -jar <jar beside the program> <tool> ...` (DllLibPDFBox).
' Here the jar is build.sh's pdfbox-app-Latest.jar in out/bin, a manifest-only jar that starts Debian's PDFBox tools;
' java is the one the setting GeneralJavaPath names (as Dralanex.cfg sets it).
Public Class PdfBoxTests

    ''' <summary>A PDF of one page per text (Helvetica, uncompressed), written as bytes with its cross-reference table.</summary>
    Private Shared Function TextPdf(file As String, ParamArray texts As String()) As String
        Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [" & String.Join(" ", texts.Select(Function(t, i) (4 + 2 * i) & " 0 R")) & "] /Count " & texts.Length & " >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        For i = 0 To texts.Length - 1
            Dim content = "BT /F1 24 Tf 72 700 Td (" & texts(i) & ") Tj ET"
            objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
            objs.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream")
        Next
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf), offsets As New List(Of Integer)
        For i = 0 To objs.Count - 1
            offsets.Add(pdf.Length)
            pdf.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdf.Length
        pdf.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets : pdf.Append(o.ToString("D10") & " 00000 n " & vbLf) : Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        IO.File.WriteAllText(file, pdf.ToString(), Encoding.ASCII)
        Return file
    End Function

    ''' <summary>A fresh root, and java as the setting GeneralJavaPath names it.</summary>
    Private Shared Function NewRootWithJava() As String
        Dim root = NewRoot()
        ckConfig.oDralanexConfig.GeneralJavaPath = "/usr/bin/java"
        Return root
    End Function

    ''' <summary>The text layer of a PDF (strategy PDFSmartLayerSorted: PDFBox ExtractText -sort), as field extraction reads it.</summary>
    <Fact>
    Public Sub Text_layer_is_extracted_through_PDFBox()
        If RanInProgramFolder("DraviVo.Tests.PdfBoxTests.Text_layer_is_extracted_through_PDFBox", "pdfbox-app-Latest.jar") Then Return
        Dim root = NewRootWithJava()
        Dim text = "", err = ""
        Assert.True(DllLibPDFBox.TextLayerGet(TextPdf(root & "in.pdf", "INVOICE 4711", "TOTAL 99.50"), "PDFSmartLayerSorted", Nothing, text, err), err)
        Assert.Equal({"INVOICE 4711", "TOTAL 99.50"}, text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Empty(Directory.GetFiles(root & "Temp"))   ' the text file of the run is removed
    End Sub

    ''' <summary>
    ''' The batch's PDF import (ThBatch.AddImagesFromPDF, setting cmbInputPDFRenderizationFormat PNG150): PDFSplit gives
    ''' one PDF per page and PDFToImage one image per page, in the import's temp folder.
    ''' </summary>
    <Fact>
    Public Sub PDF_is_split_into_its_pages_with_an_image_each()
        If RanInProgramFolder("DraviVo.Tests.PdfBoxTests.PDF_is_split_into_its_pages_with_an_image_each", "pdfbox-app-Latest.jar") Then Return
        Dim root = NewRootWithJava()
        Dim dir = root & "Temp" & Path.DirectorySeparatorChar & "ImportPFD1" & Path.DirectorySeparatorChar
        Dim result As PDFExtractionResult = Nothing, err = ""
        Assert.True(DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(TextPdf(root & "in.pdf", "PAGE ONE", "PAGE TWO"), dir, "PNG150", result, err), err)
        Assert.Equal(2, result.PDFPages.Count)
        For i = 1 To 2
            Dim page = result.PDFPages(i - 1), text = ""
            Assert.Equal(dir & "Extract-" & i & ".pdf", page.PagePath)
            Assert.True(DllLibPDFBox.TextLayerGet(page.PagePath, "PDFSmartLayer", Nothing, text, err), err)
            Assert.Equal(If(i = 1, "PAGE ONE", "PAGE TWO"), text.Trim())
            Assert.Equal("RENDER_PNG150", page.ImageOrigin)
            Using img As New Drawing.Bitmap(page.ImagePath)
                Assert.Equal(1275, img.Width)   ' 8.5 in at 150 dpi
            End Using
        Next
        ' The import itself gets as far: its first page then meets the licence check, which refuses here.
        IO.File.WriteAllText(root & "Batches/WSP.xml", "<WorkSet><WorkSetFields /></WorkSet>")
        Dim b As New ThBatch()
        Assert.True(b.BatchStartup("WSP", "", "B1", err), err)
        Assert.False(b.AddImagesFromPDF(root & "in.pdf", 1, "PNG150", True, Nothing, 0, False, 0, False, False, err))
        Assert.Contains("availabilityCheck", err)
    End Sub

    ''' <summary>The PDF import with the setting IMAGESSOFT, one the setting check accepts: the pages still get their images.</summary>
    <Fact>
    Public Sub PDF_import_with_the_IMAGESSOFT_setting_gives_each_page_an_image()
        If RanInProgramFolder("DraviVo.Tests.PdfBoxTests.PDF_import_with_the_IMAGESSOFT_setting_gives_each_page_an_image", "pdfbox-app-Latest.jar") Then Return
        Dim root = NewRootWithJava()
        Dim dir = root & "Temp" & Path.DirectorySeparatorChar & "ImportPFD1" & Path.DirectorySeparatorChar
        Dim result As PDFExtractionResult = Nothing, err = ""
        Assert.True(DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(TextPdf(root & "in.pdf", "PAGE ONE", "PAGE TWO"), dir, "IMAGESSOFT", result, err), err)
        Assert.Equal(2, result.PDFPages.Count)
        Assert.All(result.PDFPages, Sub(page) Assert.True(IO.File.Exists(page.ImagePath), page.ImagePath))
    End Sub

    ''' <summary>
    ''' A zone read from a fresh rendering of the page's PDF (ThDocumentPage.ExtractDataFromRenderized, zonal OCR through
    ''' tesseract): the text comes from the rendering, not from the page's current image (here a blank one of the same size,
    ''' the page file a batch keeps, <PhysicalID>_ORIGINAL.TIF).
    ''' </summary>
    <Fact>
    Public Sub A_zone_is_read_from_the_rendering_of_the_pages_PDF()
        If RanInProgramFolder("DraviVo.Tests.PdfBoxTests.A_zone_is_read_from_the_rendering_of_the_pages_PDF", "pdfbox-app-Latest.jar", "tesseract-ocr-5.50") Then Return
        Dim root = NewRootWithJava()
        Using blank As New Drawing.Bitmap(1275, 1650)   ' 8.5 x 11 in at 150 dpi
            Using g = Drawing.Graphics.FromImage(blank) : g.Clear(Drawing.Color.White) : End Using
            blank.Save(root & "P1_ORIGINAL.TIF", Drawing.Imaging.ImageFormat.Tiff)
        End Using
        Dim page As New ThDocumentPage With {.PagePhysicalID = "P1", .PagePath = root & "P1_ORIGINAL.TIF", .PagePDFPath = TextPdf(root & "p1.pdf", "INVOICE 4711")}
        Dim text = "", raw = "", err = ""
        Assert.True(page.ExtractDataFromRenderized("PNG150", "Per,0,0,10000,2000", "eng", "7", sFieldOcrCleanedValue:=text, sFieldOcrRawValue:=raw, errMsg:=err), err)
        Assert.Equal("INVOICE 4711", text)
    End Sub

    ''' <summary>
    ''' Deleting a page PDF's images (strategy PDFDeleteImages, a command of the vendor's jar; here java stands in as a
    ''' program that ends with success): the command writes no text, and the call succeeds.
    ''' </summary>
    <Fact>
    Public Sub Deleting_the_images_of_a_PDF_succeeds_when_its_command_does()
        If RanInProgramFolder("DraviVo.Tests.PdfBoxTests.Deleting_the_images_of_a_PDF_succeeds_when_its_command_does", "pdfbox-app-Latest.jar") Then Return
        Dim root = NewRoot()
        ckConfig.oDralanexConfig.GeneralJavaPath = "/bin/true"
        Dim text = "", err = ""
        Assert.True(DllLibPDFBox.TextLayerGet(TextPdf(root & "in.pdf", "X"), "PDFDeleteImages", Nothing, text, err), err)
    End Sub

    ''' <summary>The PDF text layer from OCR with no OCR engine beside the program (the test runner's folder holds none): it fails and writes no layer.</summary>
    <Fact>
    Public Sub A_PDF_layer_from_OCR_fails_when_the_OCR_fails()
        Dim root = NewRoot()
        Using blank As New Drawing.Bitmap(200, 100)
            blank.Save(root & "P1.png", Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim page As New ThDocumentPage With {.PagePath = root & "P1.png", .PagePDFPath = TextPdf(root & "p1.pdf", "X")}
        Dim err = ""
        Assert.False(page.PDFSmartLayerSetFromOcr("eng", "3", err))
        Assert.NotEqual("", err)
        Assert.False(IO.File.Exists(root & "p1_PDFSmartLayerSorted_.txt"))
    End Sub

    ''' <summary>No PDFBox jar beside the program (the test runner's folder holds none): the code's own failure.</summary>
    <Fact>
    Public Sub Without_a_jar_beside_the_program_text_extraction_fails()
        Dim root = NewRootWithJava()
        Dim text = "", err = ""
        Assert.False(DllLibPDFBox.TextLayerGet(TextPdf(root & "in.pdf", "X"), "PDFSmartLayerSorted", Nothing, text, err))
        Assert.Equal("PDFb.TextLayerGet: Not valid .jar path", err)
    End Sub
End Class
