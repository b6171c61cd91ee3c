Option Strict Off
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace ThImgFilters
    ''' <summary>
    ''' Image enhancement before zonal OCR. Works in place on the bitmap it is given (any non-indexed format).
    ''' Each filter is written "Name" or "Name (a,b)": GrayScale, Invert, Threshold/Binarize (level 0-255, default 128),
    ''' BinarizeOtsu, Brightness (-255..255), Contrast (percent, 100 = unchanged), Sharpen, Blur, Median/Despeckle,
    ''' Dilate (thickens dark strokes), Erode (thins them).
    ''' </summary>
    Public Class ImageFilter
        Private ReadOnly _image As Bitmap

        Public Sub New(image As Bitmap)
            _image = image
        End Sub

        ''' <summary>Applies the filters in order; errMsg names the first filter that failed or is unknown.</summary>
        Public Function ApplyFiltersList(filters As List(Of String), ByRef errMsg As String) As Boolean
            If _image Is Nothing OrElse filters Is Nothing Then Return True
            Dim rect As New Rectangle(0, 0, _image.Width, _image.Height)
            ' Locked as 32bpp ARGB whatever the bitmap's format, so every filter works on one
            ' Integer per pixel with alpha in the top byte.
            Dim data As BitmapData = _image.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
            Try
                ' Stride is in bytes, so stride\4 is the row length in Integers that Apply uses to
                ' index neighbours.
                Dim px(data.Stride * data.Height \ 4 - 1) As Integer
                Marshal.Copy(data.Scan0, px, 0, px.Length)
                For Each filter As String In filters
                    ' A failing or unknown filter returns before the copy back. The bitmap then
                    ' keeps its old pixels, and the earlier filters of the list are dropped as
                    ' well.
                    If Not Apply(filter, px, data.Stride \ 4, data.Width, data.Height, errMsg) Then Return False
                Next
                Marshal.Copy(px, 0, data.Scan0, px.Length)
                Return True
            Catch ex As Exception
                errMsg = "ImageFilter: " & ex.Message
                Return False
            Finally
                _image.UnlockBits(data)
            End Try
        End Function

        Private Shared Function Apply(filter As String, px() As Integer, stride As Integer, w As Integer, h As Integer, ByRef errMsg As String) As Boolean
            Dim name As String = filter.Trim()
            Dim args As New List(Of Double)
            Dim iPar As Integer = name.IndexOf("("c)
            If iPar >= 0 Then
                ' Arguments are comma-separated numbers in invariant culture: "Threshold (140)"
                ' gives the name Threshold and args {140}. A part that does not parse is skipped,
                ' so the next part moves down to its index.
                For Each part In name.Substring(iPar + 1).TrimEnd(")"c, " "c).Split(","c)
                    Dim d As Double
                    If Double.TryParse(part.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then args.Add(d)
                Next
                name = name.Substring(0, iPar).Trim()
            End If
            Dim arg = Function(i As Integer, def As Double) If(args.Count > i, args(i), def)
            Select Case name.ToLowerInvariant()
                Case "grayscale", "greyscale", "gray"
                    Map(px, Function(l, c) Gray(l))
                Case "invert"
                    ' Keeps alpha and flips the 24 colour bits, so 255 becomes 0 in each channel.
                    Map(px, Function(l, c) (c And &HFF000000) Or (Not c And &HFFFFFF))
                Case "threshold", "binarize"
                    Dim level As Integer = CInt(arg(0, 128))
                    ' Pixels with luminance at or above the level become white, the rest black.
                    Map(px, Function(l, c) If(l >= level, Gray(255), Gray(0)))
                Case "binarizeotsu", "otsu"
                    Dim level As Integer = OtsuLevel(px)
                    Map(px, Function(l, c) If(l >= level, Gray(255), Gray(0)))
                Case "brightness"
                    Dim delta As Integer = CInt(arg(0, 30))
                    ' Channels clamps each result: with the default 30, a channel of 240 ends at
                    ' 255.
                    Map(px, Function(l, c) Channels(c, Function(v) v + delta))
                Case "contrast"
                    Dim f As Double = arg(0, 150) / 100.0
                    ' Stretches around 128: with the default 150, 200 becomes 236 and 50 becomes
                    ' 11.
                    Map(px, Function(l, c) Channels(c, Function(v) CInt((v - 128) * f + 128)))
                Case "sharpen"
                    ' The kernel sums to 1, so a flat area keeps its value: 5*100 - 4*100 = 100.
                    Convolve(px, stride, w, h, {0, -1, 0, -1, 5, -1, 0, -1, 0}, 1)
                Case "blur"
                    Convolve(px, stride, w, h, {1, 1, 1, 1, 1, 1, 1, 1, 1}, 9)
                Case "median", "despeckle"
                    ' After sorting, the fifth of the nine window values is the median.
                    Neighbourhood(px, stride, w, h, Function(v) v.OrderBy(Function(x) x).ElementAt(4))
                Case "dilate"
                    ' Taking the minimum luminance spreads dark pixels into their neighbours;
                    ' taking the maximum spreads light ones.
                    Neighbourhood(px, stride, w, h, Function(v) v.Min())
                Case "erode"
                    Neighbourhood(px, stride, w, h, Function(v) v.Max())
                Case Else
                    errMsg = "ImageFilter: unknown filter " & filter
                    Return False
            End Select
            Return True
        End Function

        Private Shared Function Luma(c As Integer) As Integer
            ' The weights sum to 1, so luminance stays within 0-255; alpha is ignored.
            Return CInt(((c >> 16) And &HFF) * 0.3 + ((c >> 8) And &HFF) * 0.59 + (c And &HFF) * 0.11)
        End Function

        Private Shared Function Gray(l As Integer) As Integer
            l = Math.Max(0, Math.Min(255, l))
            ' Clamps, then writes the level into all three channels with full alpha.
            Return &HFF000000 Or (l << 16) Or (l << 8) Or l
        End Function

        Private Shared Function Channels(c As Integer, f As Func(Of Integer, Integer)) As Integer
            Dim r As Integer = Math.Max(0, Math.Min(255, f((c >> 16) And &HFF)))
            Dim g As Integer = Math.Max(0, Math.Min(255, f((c >> 8) And &HFF)))
            Dim b As Integer = Math.Max(0, Math.Min(255, f(c And &HFF)))
            Return (c And &HFF000000) Or (r << 16) Or (g << 8) Or b
        End Function

        Private Shared Sub Map(px() As Integer, f As Func(Of Integer, Integer, Integer))
            For i As Integer = 0 To px.Length - 1
                ' Each filter gets the pixel's luminance and its full ARGB value and returns the
                ' new pixel.
                px(i) = f(Luma(px(i)), px(i))
            Next
        End Sub

        ''' <summary>
        ''' For each candidate t, computes the between-class variance wB*wF*(meanB-meanF)^2; the
        ''' largest wins and ties keep the first. Half the pixels at 50 and half at 200 give the
        ''' same maximum for t from 50 to 199, so t = 50 and the level is 51, leaving 50 black and
        ''' 200 white.
        ''' </summary>
        Private Shared Function OtsuLevel(px() As Integer) As Integer
            Dim hist(255) As Long
            For Each c In px
                hist(Luma(c)) += 1
            Next
            Dim total As Long = px.Length, sumAll As Double = 0
            For t As Integer = 0 To 255
                sumAll += t * hist(t)
            Next
            Dim sumB As Double = 0, wB As Long = 0, best As Double = -1, level As Integer = 128
            For t As Integer = 0 To 255
                wB += hist(t)
                ' No pixel at or below t yet, so the dark class would be empty.
                If wB = 0 Then Continue For
                Dim wF As Long = total - wB
                ' Every pixel is in the dark class, and no later t can split them.
                If wF = 0 Then Exit For
                sumB += t * hist(t)
                Dim between As Double = wB * wF * (sumB / wB - (sumAll - sumB) / wF) ^ 2
                ' The level is t+1 because pixels at or above the level turn white, so t itself
                ' stays dark.
                If between > best Then best = between : level = t + 1
            Next
            ' Stays 128 when no split exists, as for an image of a single luminance.
            Return level
        End Function

        ''' <summary>3x3 operation on the luminance; the border pixels keep their value.</summary>
        Private Shared Sub Neighbourhood(px() As Integer, stride As Integer, w As Integer, h As Integer, f As Func(Of Integer(), Integer))
            ' Luminance is read from a separate array so that values already written do not feed
            ' later windows; the written pixels are gray.
            Dim src = px.Select(Function(c) Luma(c)).ToArray()
            Dim win(8) As Integer
            For y As Integer = 1 To h - 2
                For x As Integer = 1 To w - 2
                    Dim k As Integer = 0
                    For dy As Integer = -1 To 1
                        For dx As Integer = -1 To 1
                            win(k) = src((y + dy) * stride + x + dx) : k += 1
                        Next
                    Next
                    px(y * stride + x) = Gray(f(win))
                Next
            Next
        End Sub

        Private Shared Sub Convolve(px() As Integer, stride As Integer, w As Integer, h As Integer, kernel() As Integer, divisor As Integer)
            ' Neighbours are read from the clone while px is overwritten.
            Dim src = CType(px.Clone(), Integer())
            For y As Integer = 1 To h - 2
                For x As Integer = 1 To w - 2
                    Dim r, g, b, k As Integer
                    r = 0 : g = 0 : b = 0 : k = 0
                    For dy As Integer = -1 To 1
                        For dx As Integer = -1 To 1
                            Dim c As Integer = src((y + dy) * stride + x + dx)
                            r += ((c >> 16) And &HFF) * kernel(k) : g += ((c >> 8) And &HFF) * kernel(k) : b += (c And &HFF) * kernel(k)
                            k += 1
                        Next
                    Next
                    Dim i As Integer = y * stride + x
                    ' Each channel is divided, then clamped to 0-255; alpha comes from the source
                    ' pixel.
                    px(i) = (src(i) And &HFF000000) Or (Math.Max(0, Math.Min(255, r \ divisor)) << 16) Or (Math.Max(0, Math.Min(255, g \ divisor)) << 8) Or Math.Max(0, Math.Min(255, b \ divisor))
                Next
            Next
        End Sub
    End Class
End Namespace
