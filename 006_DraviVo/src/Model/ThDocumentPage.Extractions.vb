Option Strict Off
Imports System.IO

''' <summary>One cached extraction of a page zone: its ID, the raw text read and the text after the clean-up rules.</summary>
Public Class ckPageExtractions
    Public extractionID As String = ""
    Public extractionNative As String = ""
    Public extractionCleaned As String = ""
End Class

Partial Public Class ThDocumentPage
    ''' <summary>
    ''' Cache ID of an extraction: mode, language and a hash of the zone ("3_eng_5F2A...txt"). The raw result of
    ''' ExtractData is kept beside the page file as &lt;page root&gt;_&lt;ID&gt;.
    ''' </summary>
    Public Function ExtractionsGenerateID(sOcrZone As String, sOcrLanguage As String, sOcrPageMode As String,
                                          ByRef sId As String, ByRef errMsg As String) As Boolean
        Try
            Dim hash As Byte()
            Using md5 = System.Security.Cryptography.MD5.Create()
                hash = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sOcrZone & "|" & sOcrLanguage & "|" & sOcrPageMode))
            End Using
            Dim safeMode As String = String.Concat(sOcrPageMode.Where(Function(c) Char.IsLetterOrDigit(c)))
            Dim safeLang As String = String.Concat(sOcrLanguage.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "+"c))
            sId = safeMode & "_" & safeLang & "_" & BitConverter.ToString(hash, 0, 6).Replace("-", "") & ".txt"
            Return True
        Catch ex As Exception
            errMsg = "ExtractionsGenerateID: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for a cached extraction of this zone/language/mode. When found, oPageExtractions holds the raw text and
    ''' sCleanedValue the text after the clean-up rules (ThOCRLib.StringCleanUp). False when nothing is cached.
    ''' </summary>
    Public Function ExtractionsGet(oPage As ThDocumentPage, sOcrZone As String, sOcrLanguage As String, sOcrPageMode As String,
                                   cleanUpRules As List(Of String), cleanUpScripting As String, ByRef sCandidateList As String,
                                   ByRef sCleanedValue As String, ByRef oPageExtractions As ckPageExtractions,
                                   ByRef cleanUpRuleExecResults As List(Of alreTra.ckRuleExecResult), ByRef errMsg As String) As Boolean
        Dim sId As String = ""
        If Not ExtractionsGenerateID(sOcrZone, sOcrLanguage, sOcrPageMode, sId, errMsg) Then Return False
        Dim sFile As String = oPage.PathGetRoot(oPage.PagePath) & "_" & sId
        If Not File.Exists(sFile) Then Return False
        oPageExtractions = New ckPageExtractions With {.extractionID = sId, .extractionNative = File.ReadAllText(sFile, System.Text.Encoding.UTF8)}
        Dim sText As String = oPageExtractions.extractionNative
        If cleanUpRules IsNot Nothing AndAlso cleanUpRules.Count > 0 Then
            If Not ThOCRLib.StringCleanUp(sText, "", sOcrZone, cleanUpRules, cleanUpScripting, oPage, errMsg, sCandidateList, cleanUpRuleExecResults) Then Return False
        End If
        oPageExtractions.extractionCleaned = sText
        sCleanedValue = sText
        Return True
    End Function
    ''' <summary>Google Vision text of the page (its PDF when usePdf and present) into sDataExtractionFile (ckGoogle.readText).</summary>
    Public Function ExtractDataFromGoogleVision(apiSecFile As String, featureList As String, sDataExtractionFile As String,
                                                usePdf As Boolean, ByRef errMsg As String) As Boolean
        Dim sInput As String = If(usePdf AndAlso PagePDFPath <> "" AndAlso File.Exists(PagePDFPath), PagePDFPath, PagePath)
        Dim oResponse As ckAWSResponse = ckGoogle.readText(sInput, featureList, True, sDataExtractionFile, apiSecFile)
        If oResponse Is Nothing OrElse Not oResponse.Success Then
            errMsg = If(oResponse Is Nothing, "GoogleVision: no response", oResponse.Error)
            Return False
        End If
        If File.Exists(sDataExtractionFile) Then Return True
        errMsg = "Error reading GoogleVision file!"
        Return False
    End Function

    ''' <summary>Text of the document's original Word file (ckOpenXML.WordTextGet) into sDataExtractionFile.</summary>
    Public Function ExtractDataFromWordDocument(sDataExtractionFile As String, ByRef errMsg As String) As Boolean
        Dim sText As String = ""
        If Not Functions.ckOpenXML.WordTextGet(OriginalFileGet(), sText, errMsg) Then Return False
        File.WriteAllText(sDataExtractionFile, sText, System.Text.Encoding.UTF8)
        Return True
    End Function

    ''' <summary>Text of the document's original Excel file (ckOpenXML.ExcelTextGet) into sDataExtractionFile.</summary>
    Public Function ExtractDataFromExcelDocument(sDataExtractionFile As String, ByRef errMsg As String) As Boolean
        Dim sText As String = ""
        If Not Functions.ckOpenXML.ExcelTextGet(OriginalFileGet(), sText, errMsg) Then Return False
        File.WriteAllText(sDataExtractionFile, sText, System.Text.Encoding.UTF8)
        Return True
    End Function

    Private Function OriginalFileGet() As String
        If DocumentParentGet() IsNot Nothing AndAlso Not String.IsNullOrEmpty(DocumentParentGet().DocumentOriginalFilePath) Then Return DocumentParentGet().DocumentOriginalFilePath
        Return PagePath
    End Function
End Class
