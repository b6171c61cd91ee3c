Option Strict Off
Imports System.Runtime.InteropServices

Namespace ThImgOps
    ''' <summary>BITMAPINFOHEADER of a packed DIB (wingdi.h).</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class BitmapInfoHeader
        ''' <summary>
        ''' Header length as stored in the DIB. Added to the palette size, it gives where the pixels
        ''' start.
        ''' </summary>
        Public biSize As Integer
        Public biWidth As Integer
        ''' <summary>
        ''' Negative for a top-down image, so the size estimate below takes its absolute value.
        ''' </summary>
        Public biHeight As Integer
        Public biPlanes As Short
        Public biBitCount As Short
        Public biCompression As Integer
        Public biSizeImage As Integer
        Public biXPelsPerMeter As Integer
        Public biYPelsPerMeter As Integer
        Public biClrUsed As Integer
        Public biClrImportant As Integer
    End Class

    Partial Public Class ThGdip
        ''' <summary>
        ''' Turns a packed DIB in global memory (a TWAIN native transfer) into a Bitmap and frees the memory.
        ''' resolutionX/Y above 0 set the bitmap's resolution. compression names the compression the page is
        ''' saved with later; the bitmap itself is not compressed.
        ''' </summary>
        Public Shared Function ImgOpsDibToBitmap2(hDib As IntPtr, resolutionX As Integer, resolutionY As Integer, compression As String) As Bitmap
            Dim pDib As IntPtr = TwainLib.ThTwain.GlobalLock(hDib)
            Try
                Dim bih As New BitmapInfoHeader
                Marshal.PtrToStructure(pDib, bih)
                ' biClrUsed 0 with 8 bits or fewer means a full palette: 8 bits gives 256 entries
                ' of 4 bytes, 1024 bytes. A 24-bit image with 0 gets no palette.
                Dim paletteBytes As Integer = If(bih.biClrUsed = 0 AndAlso bih.biBitCount <= 8, 1 << bih.biBitCount, bih.biClrUsed) * 4
                Dim imageBytes As Integer = bih.biSizeImage
                ' Rows are padded to 4 bytes: 1000 pixels at 1 bit give (1000+31)\32*4 = 128 bytes
                ' a row.
                If imageBytes = 0 Then imageBytes = ((bih.biWidth * bih.biBitCount + 31) \ 32) * 4 * Math.Abs(bih.biHeight)
                Dim dibBytes As Integer = bih.biSize + paletteBytes + imageBytes
                ' A 14-byte file header is put in front so the packed DIB can be read as a BMP
                ' stream.
                Dim file(14 + dibBytes - 1) As Byte
                file(0) = AscW("B"c) : file(1) = AscW("M"c)
                BitConverter.GetBytes(file.Length).CopyTo(file, 2)
                ' Pixel offset within the file: file header, then info header, then palette.
                BitConverter.GetBytes(14 + bih.biSize + paletteBytes).CopyTo(file, 10)
                Marshal.Copy(pDib, file, 14, dibBytes)
                Dim oBitmap As Bitmap
                Using ms As New IO.MemoryStream(file)
                    Using oRead As New Bitmap(ms)
                        ' Cloned so the returned bitmap no longer needs the stream, which is
                        ' disposed right after.
                        oBitmap = oRead.Clone(New Rectangle(0, 0, oRead.Width, oRead.Height), oRead.PixelFormat)
                    End Using
                End Using
                If resolutionX > 0 AndAlso resolutionY > 0 Then oBitmap.SetResolution(resolutionX, resolutionY)
                Return oBitmap
            Finally
                ' Runs on success and failure alike, so the caller's handle is freed in every
                ' case.
                TwainLib.ThTwain.GlobalUnlock(hDib)
                TwainLib.ThTwain.GlobalFree(hDib)
            End Try
        End Function
    End Class
End Namespace
