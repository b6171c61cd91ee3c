' Creates a Softek barcode reader set up for PDF input and returns it as a late-bound Object, or
' Nothing when the library file is missing beside the executable.
Imports System.IO
Imports DraviVo.ThImgOps
Imports DraviVo.ThImgOps.ThGdip
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Web
Imports Microsoft.Win32
Imports SoftekBarcodeNet

Public Class DllBarcodeReader821

    Public Shared Function CreateBarcodeObj() As Object
        Dim objectDotNet As Object
        Try

            Dim dllPath As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\SoftekBarcodeNet.dll"
            If System.IO.File.Exists(dllPath) Then
                objectDotNet = New BarcodeReader

                objectDotNet.licensekey = "YOUR_SOFTEK_LICENSE_KEY"
                objectDotNet.pdfimageonly = False
                objectDotNet.PdfImageRasterOptions = 0
            End If

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "CreateBarcodeObj.CreateObjectNew", 1, 1, ex.Message)
        End Try
        ' This is still Nothing if the file check failed or if an exception was caught and logged
        ' above.
        Return objectDotNet

    End Function

End Class
