''' <summary>
''' Groups six public strings, for raw and cleaned text, expected and adjusted coordinates,
''' configuration and layout script, with no logic.
''' </summary>
Public Class ThOCRResults
    Public OCRResultRawData As String
    Public OCRResultCleanedData As String
    Public OCRExpectedCoordinates As String
    Public OCRAdjustedCoordinates As String
    Public OCRConfigurationUsed As String
    Public OCRLayoutScript As String

End Class
