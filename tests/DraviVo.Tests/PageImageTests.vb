Imports System.Drawing

' The page image jobs: rotating a page, cropping it (the crop becomes the page image and the original stays as its
' alternative image) and the resolution change that the TIFF export falls back to.
Public Class PageImageTests

    ''' <summary>A 200x100 page image (PNG) in a fresh root folder.</summary>
    Private Function NewPage() As ThDocumentPage
        Dim f = NewRoot() & "P1.png"
        Using bmp As New Bitmap(200, 100)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 10, 10, 50, 20)
            End Using
            bmp.Save(f, Imaging.ImageFormat.Png)
        End Using
        Return New ThDocumentPage With {.PagePath = f}
    End Function

    Private Shared Function SizeOf(file As String) As Size
        Using bmp As New Bitmap(New MemoryStream(IO.File.ReadAllBytes(file)))
            Return bmp.Size
        End Using
    End Function

    <Fact>
    Public Sub Turning_a_page_upside_down_twice_brings_it_back_upright()
        Dim p As New ThDocumentPage
        Assert.True(p.PageRotate(180))
        Assert.True(p.PageRotate(180))
        Assert.Equal(0, p.PostRotation)
    End Sub

    <Fact>
    Public Sub A_second_crop_keeps_the_original_image_as_the_pages_alternative()
        Dim p = NewPage()
        Dim err = ""
        Assert.True(p.PageCrop("Fix,0,0,150,80", False, err), err)
        Assert.True(p.PageCrop("Fix,0,0,100,50", False, err), err)
        Assert.Equal(New Size(100, 50), SizeOf(p.PagePath))
        Assert.Equal(New Size(200, 100), SizeOf(p.PagePathDualPage))
    End Sub

    <Fact>
    Public Sub A_page_can_be_converted_to_another_resolution_a_second_time()
        Dim p = NewPage()
        Assert.True(p.PageConvertImage(192, 192))
        Assert.True(p.PageConvertImage(96, 96))
        Assert.False(IO.File.Exists(p.PagePath & ".temp"))
    End Sub
End Class
