' Runs PDF work through a series of engines in priority order: extracting pages and thumbnails,
' building a PDF from pages, and reading a text layer. Each failed engine is logged and the next
' one is tried, and the first success returns True. The extraction path shares
' pdfExtractionRenderList, which is filled lazily from the configured comma-separated engine list.
' Option Compare Text makes the string comparisons and Select Case here case-insensitive.
Option Compare Text
Option Explicit On
Imports DraviVo
Imports System.IO

Namespace Global.A
Module PDFGeneric
    ''' <summary>
    ''' Shared by every caller of this module and Nothing until the list is first rebuilt; the
    ''' extraction function appends these engines after the caller's own list.
    ''' </summary>
    Public pdfExtractionRenderList As List(Of String)

    ''' <summary>
    ''' Rebuilds the shared list in place and returns that same instance. It clears first, so
    ''' repeated calls do not pile up duplicates. Split keeps blanks and spaces, so "PDFBox, X"
    ''' yields "PDFBox" and " X". If an exception escapes, no Return runs and the caller gets
    ''' Nothing.
    ''' </summary>
    Public Function PDFExtractionRenderListUpdate() As List(Of String)
        Try
            If pdfExtractionRenderList Is Nothing Then pdfExtractionRenderList = New List(Of String)
            pdfExtractionRenderList.Clear()
            Try
                If Functions.ckConfig.oDralanexConfig.GeneralPDFEnginePriorizeList <> "" Then
                    For Each iEngine As String In Split(Functions.ckConfig.oDralanexConfig.GeneralPDFEnginePriorizeList, ",")
                        pdfExtractionRenderList.Add(iEngine)
                    Next
                End If
                Return pdfExtractionRenderList
            Catch ex As Exception
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "pdfExtractionRenderListUpdate.ConfigList", 1, 1, ex.Message)
            End Try
        Catch ex As Exception
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "pdfExtractionRenderListUpdate.Err", 1, 1, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds the try order from the caller's list followed by configured engines not already in
    ''' it. For example, caller "PDFBox,X" and config "X,Y" give PDFBox, X, Y. List.Contains ignores
    ''' Option Compare Text, so "x" and "X" both stay. If every engine fails, the loop ends without
    ''' a Return, the result is False, and oMessage holds the last engine's message.
    ''' </summary>
    Public Function PDFGeneric_ExtractAllPagesAndThumbsFromPDF(ByVal iPDFFileUtility As String, ByVal iPDFFile As String, ByVal iPDFEnginePriorizeList As String, ByRef oPDFResults As DraviVo.PDFExtractionResult, ByRef oMessage As String) As Boolean
        Try
            Dim iProcessed As Boolean = False
            ' A list that was rebuilt earlier is reused as is, so configuration changes need an
            ' explicit PDFExtractionRenderListUpdate call.
            If pdfExtractionRenderList Is Nothing Then PDFExtractionRenderListUpdate()
            Dim iPDFEnginePriorizeListFilled As List(Of String) = Split(iPDFEnginePriorizeList, ",").ToList()
            For Each iPDFEngine As String In pdfExtractionRenderList
                If Not iPDFEnginePriorizeListFilled.Contains(iPDFEngine) Then iPDFEnginePriorizeListFilled.Add(iPDFEngine)
            Next
            For Each iPDFEngine As String In iPDFEnginePriorizeListFilled
                iProcessed = True
                ' The engine fills oPDFResults through ByRef; AndAlso runs the integrity check
                ' only after the engine itself reports success.
                If DraviVo.DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(iPDFFileUtility, iPDFFile, iPDFEngine, oPDFResults, oMessage) AndAlso ExtractAllPagesAndThumbsFromPDFIntegrityCheck(oPDFResults.PDFPages, oMessage) Then
                    Return True
                End If
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractAllPagesAndThumbsFromPDF." & iPDFEngine, 1, 1, oMessage)

                ' Deletes the temporary page and image files from the failed attempt so the next
                ' engine starts with an empty PDFPages. File.Delete does nothing for a missing
                ' file but throws on a null path.
                Try
                    If Not oPDFResults Is Nothing AndAlso oPDFResults.PDFPages.Count > 0 Then
                        For Each iPage As DraviVo.PDFExtraction In oPDFResults.PDFPages
                            File.Delete(iPage.PagePath)
                            File.Delete(iPage.ImagePath)
                        Next
                        oPDFResults.PDFPages.Clear()
                    End If
                Catch ex As Exception
                    DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFGeneric_ExtractAllPagesAndThumbsFromPDF.CleanTmp", 1, 1, ex.Message)
                    ' If deletion stops partway, the list is still cleared so the next engine does
                    ' not inherit stale entries; files not yet deleted stay on disk.
                    If Not oPDFResults Is Nothing AndAlso Not oPDFResults.PDFPages Is Nothing Then oPDFResults.PDFPages.Clear()
                End Try
            Next
            If Not iProcessed Then
                oMessage = "PDFGeneric_ExtractAllPagesAndThumbsFromPDF: Invalid PDFEngine"
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFGeneric_ExtractAllPagesAndThumbsFromPDF.Not", 1, 1, oMessage)
                Return False
            End If
        Catch ex As Exception
            oMessage = "PDFGeneric_ExtractAllPagesAndThumbsFromPDF: " & ex.Message
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFGeneric_ExtractAllPagesAndThumbsFromPDF.Err", 1, 1, oMessage)
        End Try
    End Function
    Public Function ExtractAllPagesAndThumbsFromPDFIntegrityCheck(ByRef iPDFPages As List(Of DraviVo.PDFExtraction), ByRef oMessage As String) As Boolean
        Try

            Return True
        Catch ex As Exception
            oMessage = "ExtractAllPagesAndThumbsFromPDFIntegrityCheck: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Only "PDFSharp" is added to the local engine list, so Select Case reaches only that branch.
    ''' A failure is logged, and control then falls out of the loop to return the default False.
    ''' </summary>
    Public Function PDFGeneric_CreatePDFFromPages(ByVal iPDFPagesList As Dictionary(Of String, String), ByVal iPages As List(Of DraviVo.ThDocumentPage), ByVal iOutput As String, ByVal iPDFEnginePriorizeList As String, ByRef oMessage As String) As Boolean
        Try
            Dim iProcessed As Boolean = False
            Dim iCreatePDFEngineList As New List(Of String)
            iCreatePDFEngineList.Add("PDFSharp")
            For Each iPDFEngine As String In iCreatePDFEngineList
                Select Case iPDFEngine
                    Case "ADC"
                    Case "PDFSharp"
                        iProcessed = True
                        ' The empty fourth argument is passed through unchanged, and oMessage
                        ' carries the engine's error text back to the caller.
                        If CkLibPDFSharp.CreatePdfFromPages(iPDFPagesList, iPages, iOutput, "", oMessage) Then
                            Return True
                        Else
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CreatePDFFromPages." & iPDFEngine, 1, 1, oMessage)
                        End If
                    Case "iText"
                End Select
            Next
            If Not iProcessed Then
                oMessage = "Invalid PDFEngine"
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CreatePDFFromPages.Not", 1, 1, oMessage)
                Return False
            End If
        Catch ex As Exception
            oMessage = "PDFGeneric_CreatePDFFromPages: " & ex.Message
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CreatePDFFromPages.Err", 1, 1, oMessage)
        End Try
    End Function
    ''' <summary>
    ''' iText and oMessage are optional ByRef outputs. The engine list string is forwarded as is to
    ''' the PDFBox text call, while the loop itself only ever selects PDFBox. A failure logs and
    ''' then returns the default False.
    ''' </summary>
    Public Function PDFGeneric_PDFTextLayerGet(ByVal iFilePath As String, Optional ByVal iPDFTextLayerGetEngineList As String = "PDFSmartLayer", Optional ByVal iSubscriptionLocation As Rectangle = Nothing, Optional ByRef iText As String = "", Optional ByRef oMessage As String = "") As Boolean
        Try
            Dim iProcessed As Boolean = False
            Dim iTextLayerGetEngineList As New List(Of String)
            iTextLayerGetEngineList.Add("PDFBox")
            For Each iPDFTextLayerEngine As String In iTextLayerGetEngineList
                Select Case iPDFTextLayerEngine
                    Case "ADC"
                    Case "PDFBox"
                        iProcessed = True
                        If DraviVo.DllLibPDFBox.TextLayerGet(iFilePath, iPDFTextLayerGetEngineList, iSubscriptionLocation, iText, oMessage) Then
                            Return True
                        Else
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFTextLayerGet." & iPDFTextLayerEngine, 1, 1, oMessage)
                        End If
                End Select
            Next
            If Not iProcessed Then
                oMessage = "Invalid PDFEngine"
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFTextLayerGet.Not", 1, 1, oMessage)
                Return False
            End If
        Catch ex As Exception
            oMessage = "PDFGeneric_CreatePDFFromPages: " & ex.Message
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFTextLayerGet.Err", 1, 1, oMessage)
        End Try
    End Function
End Module
End Namespace
