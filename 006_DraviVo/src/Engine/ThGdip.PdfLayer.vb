Option Strict Off
Imports System.Threading.Tasks

Namespace ThImgOps
    Partial Public Class ThGdip
        ''' <summary>
        ''' Gives each page a PDF with a text layer (ThDocumentPage.PdfPageGenerateWithLayer, with the engines of the
        ''' page's workset). Up to maxParallel pages are worked on at once. False when any page failed; errMsg names them.
        ''' </summary>
        Public Shared Function PdfLayerCreate(pages As List(Of ThDocumentPage), oInstructions As ckWorksetConfig,
                                              maxParallel As Integer, ByRef errMsg As String) As Boolean
            If pages Is Nothing OrElse pages.Count = 0 Then Return True
            Dim failed As New Concurrent.ConcurrentBag(Of String)
            Parallel.ForEach(pages, New ParallelOptions With {.MaxDegreeOfParallelism = Math.Max(1, maxParallel)},
                             Sub(oPage)
                                 Dim pageErr As String = ""
                                 If Not oPage.PdfPageGenerateWithLayer(pageErr) Then failed.Add("Page " & oPage.PageOrder & ": " & pageErr)
                             End Sub)
            If failed.IsEmpty Then Return True
            errMsg = "PdfLayerCreate: " & String.Join(vbCrLf, failed)
            Return False
        End Function
    End Class
End Namespace
