''' <summary>
''' Output of one PDF extraction: page count, signature-check state and count, and a non-null
''' per-page list of file paths.
''' </summary>
Public Class PDFExtractionResult
    Public iNoPages As Integer = 0
    Public bSignaturesChecked As Boolean = False
    Public iSignatures As Integer = 0
    Public PDFPages As New List(Of PDFExtraction)
End Class
Public Class PDFExtraction
    Public PagePath As String
    Public ImagePath As String
    Public ImageOrigin As String
    Public TextLayerPath As String
End Class
