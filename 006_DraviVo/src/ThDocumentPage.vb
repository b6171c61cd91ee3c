' Manages one page whose image lives in a file at PagePath, letting callers crop it, rotate it,
' replace it and test whether it should be shown. Rotation has two forms. PageRotate and
' PageRotateSet only record quarter turns (0 to 3) in PostRotation, while PageRotateApplyFull
' rewrites the pixels through PageImageSet. The auto-rotate methods get OCR text from ExtractData,
' turn it into degrees and pass them to PageRotateSet. Most changing methods first refuse when the
' parent document is protected. Option Compare Text makes string = and <> checks in this file
' case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports DraviVo.ThImgOps
Imports talvaTia
Imports Functions

''' <summary>
''' ThDocumentPage
''' User can change the sequence of the pages and rotate them in the viewer.
''' PageOrder which is similar to PageOrder show the order the page should appear in the final
''' document and the sequence of its tiff pages.
''' It reflects the arder assgined to the page by the Physical Document/Batch creator, any pages order
''' modification with DralanexPro is meant to be refire back to the Physical Document/Batch originator resulting in a
''' change in PhysicalPageOrder rather than PageOrder.
''' </summary>
<Serializable()>
Partial Public Class ThDocumentPage
    Inherits ckPage

    Public Event PageFieldChanged(pageOrder As Integer, fieldName As String, fieldValue As String)

    ''' <summary>
    ''' Raised with the page's PageOrder, not a page number, by the rotation setters and
    ''' PageImageSet.
    ''' </summary>
    Public Event PageChanged(PageNumber As Integer)

    Public Event PageRecognized(pageOrder As Integer, templateName As String)

    ''' <summary>
    ''' Starts the lists empty rather than Nothing, so OCR results and image zones can be added
    ''' without null checks.
    ''' </summary>
    Public Sub New()
        PageRecognizedConfig = ""
        PageRecognizedTemplate = ""
        DualStreamPageAutoSwitch = False
        ListOfORCResults = New List(Of ThOCRResults)
        oImageZones = New List(Of ImageZone)
        RecoHalt = False
        RecoHaltMsg = ""
    End Sub

    ''' <summary>
    ''' Turns the coordinate text into a rectangle and copies that region into a new bitmap. The
    ''' crop is then either appended to the parent document as a new page or set as this page's
    ''' dual-stream content and switched to. It returns False with errMsg set when the document is
    ''' protected, when the add fails, or when an exception occurs.
    ''' </summary>
    Public Function PageCrop(coordinateInstruction As String, Optional ByVal addAsNewPage As Boolean = False, Optional ByRef errMsg As String = "") As Boolean
        Dim cropImage As Image = Nothing
        Dim sourceImage As Image = Nothing
        Try

            If DocumentParentGet() IsNot Nothing Then
                If DocumentParentGet.DocumentProtected Then
                    errMsg = "Document protected cannot be changed"
                    Return False
                End If
            End If


            Dim oRec As Rectangle = ImageZoneDecipherCoordinates(coordinateInstruction)

            ' A rectangle with zero width or height makes the Bitmap constructor throw, and the
            ' Catch below turns that into a False result.
            cropImage = New Bitmap(oRec.Width, oRec.Height)
            sourceImage = ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
            Using grD As Graphics = Graphics.FromImage(cropImage)
                ' Copies 1:1 in pixels. For example, oRec (100,50,200,80) gives a 200×80 bitmap
                ' whose pixel (0,0) is source pixel (100,50).
                grD.DrawImage(sourceImage,
               New Rectangle(0, 0, oRec.Width, oRec.Height), oRec, GraphicsUnit.Pixel)
            End Using

            If addAsNewPage Then
                If DocumentParentGet.PageAddFromImage(cropImage, errMsg) Then

                Else
                    Return False
                End If
            Else
                sourceImage.Dispose()
                DualStreamPageSet(cropImage, "")
                DualStreamPageSwitch()
            End If

            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThDocumentPage.PageCrop" & ex.Message
            Return False
        Finally
            ' Both images are disposed here on every path, so PageAddFromImage and
            ' DualStreamPageSet must not keep a reference to cropImage after they return.
            Try
                If sourceImage Is Nothing = False Then sourceImage.Dispose()
                If cropImage Is Nothing = False Then cropImage.Dispose()
            Catch exb As Exception
                TrackEx(exb)
            End Try

        End Try
    End Function

    ''' <summary>
    ''' Rotate a page Degrees= 0,1,2,-1, 1=90 degrees, 2=180 degrees
    ''' Updates PostRotation and Rotation
    ''' </summary>
    ''' <returns></returns>
    Public Function PageRotate(rotateDegrees As Integer, Optional ByRef errMsg As String = "") As Boolean
        Try
            If DocumentParentGet() IsNot Nothing Then
                If DocumentParentGet.DocumentProtected Then
                    errMsg = "Document protected cannot be changed"
                    Return False
                End If
            End If

            ' PostRotation counts quarter turns from 0 to 3, and this step is relative. A value of
            ' 90 adds one turn (3 wraps to 0), -90 or 270 takes one away (0 wraps to 3), and 180
            ' adds two (3+2=5 becomes 1). Any other value, including 0, leaves OT unchanged but
            ' still raises PageChanged and marks the document changed.
            Dim OT As Integer = PostRotation
            Select Case rotateDegrees
                Case 90
                    OT += 1
                    If OT > 3 Then OT = 0
                Case -90, 270
                    OT -= 1
                    If OT < 0 Then
                        OT = 3
                    End If
                Case 180
                    ' Wraps back into 0..3 like the other branches.
                    OT += 2
                    If OT > 3 Then OT -= 4
            End Select

            PostRotation = OT
            RaiseEvent PageChanged(PageOrder)
            If DocumentParentGet() IsNot Nothing Then DocumentParentGet.DocumentChanged = True
            Return True
        Catch ex As Exception
            ' The function has no Return after this point, so an exception yields False.
            TrackEx(ex)
            errMsg = "ThDocumentPage-PageRotate:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Unlike PageRotate, this changes the stored pixels and leaves PostRotation alone. A value not
    ''' in the list saves the image unrotated. On failure errMsg is not filled.
    ''' </summary>
    Public Function PageRotateApplyFull(rotateDegrees As Integer, Optional ByRef errMsg As String = "") As Boolean
        Try
            If DocumentParentGet() IsNot Nothing Then
                If DocumentParentGet.DocumentProtected Then
                    errMsg = "Document protected cannot be changed"
                    Return False
                End If
            End If


            Using bmL As Bitmap = ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                Select Case rotateDegrees
                    Case 90
                        bmL.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Case -90, 270
                        bmL.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    Case 180
                        bmL.RotateFlip(RotateFlipType.Rotate180FlipNone)

                End Select
                ' Called inside the Using, because PageImageSet saves the bitmap and reads its
                ' metadata before bmL is disposed. It also raises PageChanged but does not set
                ' DocumentChanged.
                PageImageSet(bmL)
            End Using
            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rotate a page Degrees= 0,1,2,-1, 1=90 degrees, 2=180 degrees
    ''' Updates PostRotation and Rotation
    ''' </summary>
    ''' <returns></returns>
    Public Function PageRotateSet(rotateDegrees As Integer, Optional ByRef errMsg As String = "") As Boolean
        Try

            If DocumentParentGet() IsNot Nothing Then
                If DocumentParentGet.DocumentProtected Then
                    errMsg = "Document protected cannot be changed"
                    Return False
                End If
            End If

            ' Sets an absolute rotation: 90 gives 1, -90 or 270 gives 3, 180 gives 2 and 0 gives
            ' 0. Any other value keeps the current PostRotation, which then takes the no-change
            ' exit below.
            Dim OT As Integer = PostRotation
            Select Case rotateDegrees
                Case 90
                    OT = 1
                Case -90, 270
                    OT = 3
                Case 180
                    OT = 2
                Case 0
                    OT = 0
            End Select
            ' Setting the value the page already has, such as 90 on a page at 1, returns True
            ' without raising PageChanged or marking the document changed.
            If OT = PostRotation Then
                Return True
            End If
            PostRotation = OT
            RaiseEvent PageChanged(PageOrder)
            If DocumentParentGet() IsNot Nothing Then DocumentParentGet.DocumentChanged = True
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThDocumentPage-PageRotate:" & ex.Message
        End Try
    End Function

    Public Function PageRotateAutoWithOcr(Optional ByVal bRotatePage As Boolean = True, Optional ByVal sOcrLanguage As String = "spa", Optional ByVal bForceOCR As Boolean = True, Optional ByRef iRotate As Integer = 0, Optional ByRef errMsg As String = "") As Boolean
        Try

            If DocumentParentGet() IsNot Nothing Then
                If DocumentParentGet.DocumentProtected Then
                    errMsg = "Document protected cannot be changed"
                    Return False
                End If
            End If

            Dim guidStr As String = ""
            Dim output As String = ""
            ' These are the expected cached hOCR file names for the image and the PDF. When
            ' PagePDFPath is empty the PDF name stays "", and File.Exists returns False for that.
            Dim outputFileExpected As String = PathGetRoot(PagePath) & "_hOCR_" & sOcrLanguage & "_11.hocr"
            Dim outputFileExpectedPDF As String = ""
            If PagePDFPath <> "" Then
                outputFileExpectedPDF = PathGetRoot(PagePDFPath) & "_hOCR_" & sOcrLanguage & "_11.hocr"
            End If

            ' When OCR is not forced, the method stops unless at least one cached file exists. It
            ' still calls ExtractData afterward.
            If bForceOCR = False Then
                If File.Exists(outputFileExpected) = False Then
                    If File.Exists(outputFileExpectedPDF) = False Then
                        errMsg = "No text to found on page " & PageOrder
                        Return False
                    End If
                End If
            End If

            ' The "11-AllBody" mode returns the page text in output, which is checked below. On
            ' failure, errMsg from ExtractData is passed back to the caller.
            Dim success = ExtractData("", sOcrLanguage, "11-AllBody", "", Nothing, Nothing, "", guidStr, output, "", Nothing, errMsg, "", Nothing)
            If success = False Then
                Return False
            End If

            If output = "" Then
                errMsg = "No text to found on page " & Me.PageOrder
                Return False
            End If

            ' Cargar los resultados reconocidos en un objeto CkRecoPage

            Dim oRecoPageHOCR As New CkRecoPage()
            ' Splits the text into lines scaled to the page's stored width and height.
            oRecoPageHOCR.LoadFromTextPer(output, PageWidth, PageHeight, "")

            ' Inicializar acumuladores de ángulos y contadores
            Dim angularSums(3) As Integer ' Para 0°, 90°, 180°, 270°
            Dim totalLines As Integer = 0

            ' Only lines with more than three non-space characters and a "textangle" baseline
            ' count. totalLines includes such lines even when their angle falls outside every
            ' band.
            For Each line As CkRecoLine In oRecoPageHOCR.PageLines
                ' Filtrar líneas válidas

                If line.ReadString.Trim.Length > 3 Then
                    If line.BaseLineOrigin = "textangle" Then

                        ' Clasificar el ángulo dominante
                        If line.BaseLine > -15 AndAlso line.BaseLine < 15 Then
                            angularSums(0) += 1
                        ElseIf line.BaseLine > 75 AndAlso line.BaseLine < 105 Then
                            ' In the 90° band a line only counts when its box is taller than it is
                            ' wide.
                            If line.Height > line.Width Then
                                angularSums(1) += 1
                            End If
                        ElseIf line.BaseLine > 165 AndAlso line.BaseLine < 195 Then
                            angularSums(2) += 1
                        ElseIf line.BaseLine > 265 AndAlso line.BaseLine < 295 Then
                            angularSums(3) += 1
                        End If

                        totalLines += 1 ' Contar la línea procesada
                    End If
                End If
            Next

            ' Verificar si hay suficientes líneas válidas para calcular el ángulo
            If totalLines < (oRecoPageHOCR.PageLines.Count * 0.5) Then
                ' Too few qualifying lines means no decision, and the page is left untouched. For
                ' example, with 10 lines and 4 qualifying, 4 < 5 returns here. With no lines at
                ' all, 0 < 0 is false, so the checks below divide 0 by 0, get NaN, compare false
                ' and end with 0.
                Return True
            End If

            ' Determinar el ángulo dominante
            iRotate = 0
            ' A band wins only with more than 55% of the qualifying lines. For example, 12 of 20
            ' lines at 90 gives 0.6, so the result is 90. The bands are tried in the order 90,
            ' 180, 270.
            If angularSums(1) / totalLines > 0.55 Then
                iRotate = 90
            ElseIf angularSums(2) / totalLines > 0.55 Then
                iRotate = 180
            ElseIf angularSums(3) / totalLines > 0.55 Then
                iRotate = 270
            End If

            ' A detected 0 returns without resetting any earlier PostRotation.
            If iRotate = 0 Then Return True

            ' Aplicar la rotación
            If bRotatePage Then
                ' PageRotateSet is absolute, so the detected angle replaces the current rotation
                ' instead of adding to it.
                Return PageRotateSet(iRotate, errMsg)
            End If
            Return True


        Catch ex As Exception
            ' With no Return here, an exception yields False after errMsg is set.
            errMsg = ex.Message
            TrackEx(ex)
        End Try
    End Function

    Public Function PageRotateAutoWithOCROSD(Optional ByVal bRotatePage As Boolean = True, Optional ByVal sOCRLanguage As String = "spa", Optional ByVal bForceOCR As Boolean = True, Optional ByRef iRotate As Integer = 0, Optional ByRef errMsg As String = "") As Boolean
        Try

            If DocumentParentGet() IsNot Nothing Then
                If DocumentParentGet.DocumentProtected Then
                    errMsg = "Document protected cannot be changed"
                    Return False
                End If
            End If


            Dim guidStr As String = ""
            Dim output As String = ""

            ' This is the expected cached text file name, and it is only checked when bForceOCR is
            ' False.
            Dim outputFileExpected As String = PathGetRoot(PagePath) & "_OCR_" & sOCRLanguage & "_0_Per,1,1,10000,10000.txt"
            Dim outputFileExpectedPDF As String = ""
            If PagePDFPath <> "" Then
                outputFileExpectedPDF = PathGetRoot(PagePDFPath) & "_OCR_" & sOCRLanguage & "_0_Per,1,1,10000,10000.txt"
            End If

            If bForceOCR = False Then
                If File.Exists(outputFileExpected) = False AndAlso File.Exists(outputFileExpectedPDF) = False Then
                    errMsg = "No text to found on page " & PageOrder
                    Return False
                End If
            End If


            ' In "0-OSD" mode the rotation text is read from guidStr, not from output.
            Dim success = ExtractData("", sOCRLanguage, "0-OSD", "", Nothing, Nothing, "", guidStr, output, "", Nothing, errMsg, "", Nothing)
            If success = False Then
                Return False
            End If

            ' The checks are case-insensitive substring matches tried in order. "Rotate: 0" does
            ' not match inside "Rotate: 90". A 0 result returns before PageRotateSet, so any
            ' existing rotation stays.
            If InStr(guidStr, "Rotate: 0", CompareMethod.Text) > 0 Then
                iRotate = 0
                Return True
            ElseIf InStr(guidStr, "Rotate: 90", CompareMethod.Text) > 0 Then
                iRotate = 90
            ElseIf InStr(guidStr, "Rotate: 180", CompareMethod.Text) > 0 Then
                iRotate = 180
            ElseIf InStr(guidStr, "Rotate: 270", CompareMethod.Text) > 0 Then
                iRotate = 270
            Else
                errMsg = "Not valid rotation found"
                Return False
            End If

            If bRotatePage Then
                Return PageRotateSet(iRotate, errMsg)
            End If
            Return True


        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Parses rotation text supplied by the caller the same way, but always applies it. The
    ''' protection check happens inside PageRotateSet, which returns False for a protected document.
    ''' </summary>
    Public Function PageRotateAutoWithOCROSDScript(osdScript As String, Optional ByRef iRotate As Integer = 0, Optional ByRef errMsg As String = "") As Boolean
        Try

            If InStr(osdScript, "Rotate: 0", CompareMethod.Text) > 0 Then
                iRotate = 0
                Return True
            ElseIf InStr(osdScript, "Rotate: 90", CompareMethod.Text) > 0 Then
                iRotate = 90
            ElseIf InStr(osdScript, "Rotate: 180", CompareMethod.Text) > 0 Then
                iRotate = 180
            ElseIf InStr(osdScript, "Rotate: 270", CompareMethod.Text) > 0 Then
                iRotate = 270
            Else
                errMsg = "Not valid rotation found"
                Return False
            End If
            Return PageRotateSet(iRotate, errMsg)
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
        End Try
    End Function


    ''' <summary>
    '''     ThDocumentPage.ThPageImageGet
    '''     Page is stored as a file a PagePath.
    '''     File size is in PageSize
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>001-02</remarks>
    Public Function PageImageGet() As Bitmap
        ' Callers in this class put this loader's result in Using, so each call gives a new bitmap
        ' that the caller disposes.
        Return ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
    End Function

    ''' <summary>
    '''     ThDocumentPage.ThPageImageSet
    ''' </summary>
    ''' <param name="oImage">To Save as the Page Image Content</param>
    ''' <param name="errMsg">Error Message if any</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PageImageSet(oImage As Bitmap, Optional ByRef errMsg As String = "", Optional ByVal preventPageChangedEventRaise As Boolean = False) As Boolean
        ' Writes the bitmap as the page file and refreshes the stored metadata from it. Returns
        ' False with errMsg on failure.
        Try
            If PagePath = "" Then
                ' A page without a path gets a new GUID as its PagePhysicalID and a file in the
                ' batch working folder. This requires both a parent document and a batch.
                Dim oParentDoc As ThDocument = DocumentParentGet()
                Dim sPageID As String = Guid.NewGuid.ToString
                PagePhysicalID = sPageID
                PagePath = DocumentParentGet.BatchParentGet.WorkingPath & sPageID & "_ORIGINAL.TIF"
            End If

            ' Any existing file is deleted before the new image is saved.
            If File.Exists(PagePath) Then File.Delete(PagePath)
            oImage.Save(PagePath.Replace("\", "/"))
            ' Size is read back from the saved file. The other properties come from the bitmap,
            ' whose PhysicalDimension is in pixels.
            PageSize = New IO.FileInfo(PagePath).Length
            PageType = oImage.PixelFormat.ToString
            PageRawFormat = oImage.RawFormat.ToString
            PageCompression = oImage.PixelFormat.ToString
            PageResolutionX = oImage.HorizontalResolution.ToString
            PageResolutionY = oImage.VerticalResolution.ToString
            PageHeight = oImage.PhysicalDimension.Height
            PageWidth = oImage.PhysicalDimension.Width
            ' Callers that make several changes in a row can suppress this event and raise it once
            ' themselves.
            If preventPageChangedEventRaise = False Then RaiseEvent PageChanged(PageOrder)
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = ex.Message
        End Try
    End Function


    Public Function PageisVisible() As Boolean
        ' Uses the blank-page threshold from the batch's release instructions. This requires both
        ' a parent document and a batch.
        Return PageisVisible(DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel)
    End Function
    ''' <summary>
    '''     Page Is visible on Viewer and Exported
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PageisVisible(dExportDeleteBlankPagesByBytePerPixel As Decimal) As Boolean
        Try

            ' A page counts as visible only when its bytes per pixel are above the threshold and
            ' it is not hidden. For example, a threshold of 0.05 with a page at 0.03 returns
            ' False.
            If PageBytesPerPixel() > dExportDeleteBlankPagesByBytePerPixel AndAlso PageHidden = False Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            TrackEx(ex)
            ' If the check fails, the page is treated as visible, so errors never hide a page.
            Return True
        End Try
    End Function

    ''' <summary>
    '''     Page Is visible on Viewer and Exported
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PageisVisibleTruContent(oImage As Bitmap, contentCriteria As Decimal) As Boolean
        Try

            ' With no image given, the page file is loaded and disposed here. An image passed in
            ' is left for the caller to dispose. Either way the IsPageBlankFast result is returned
            ' as is.
            If oImage Is Nothing Then
                Using oImage3 = ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                    Return ckImageProcess.IsPageBlankFast(oImage3, contentCriteria)
                End Using
            Else
                Return ckImageProcess.IsPageBlankFast(oImage, contentCriteria)
            End If

        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    Public Function PageMakeVisibleTruContent(oImage As Bitmap, contentCriteria As Decimal) As Boolean
        ' Stores the result in PageHidden. The function has no Return, so callers always get
        ' False.
        PageHidden = PageisVisibleTruContent(oImage, contentCriteria)
    End Function

End Class
