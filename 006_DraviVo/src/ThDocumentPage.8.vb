' Reads text from one zone of a page and returns it through the ByRef cleaned and raw values.
' ExtractData first tries stored extractions, then chooses a path from the page-mode string: a
' rules-only mode, "+"-joined modes that call ExtractData recursively and keep one result, PDF
' text-layer modes, cloud-service and Office modes whose output is read back through
' ExtractionsGet, and numeric OCR modes that read the page file or a rotated crop of its bitmap.
' Every exit passes through one Finally block. That block escapes non-ASCII characters, may write
' the value into a document field, and disposes any bitmap this call loaded.
' ExtractDataCleanResults removes trailing line breaks, form feeds and spaces. Option Compare Text
' makes the "=", "<>" and Select Case string tests in this file case-insensitive. .NET methods
' such as StartsWith, EndsWith, Contains and Replace keep their own case-sensitive matching.
Option Compare Text

Imports talvaTia
Imports alreTra
Imports Functions.ckConfig

Partial Public Class ThDocumentPage
    Inherits talvaTia.ckPage

#Region "extract"
    Public Function ExtractData(ByVal sOcrZone As String _
                         , Optional ByVal sOcrLanguage As String = "" _
                         , Optional ByVal sOcrPageMode As String = "3-" _
                         , Optional ByVal sOcrConfigFiles As String = "" _
                         , Optional ByVal OcrZoneEnhaceFilter As List(Of String) = Nothing _
                         , Optional ByVal OcrFieldCleanUp As List(Of String) = Nothing _
                         , Optional ByVal OcrFieldCleanUpScripting As String = "" _
                         , Optional ByRef sFieldOcrCleanedValue As String = "" _
                         , Optional ByRef sFieldOcrRawValue As String = "" _
                         , Optional ByVal SetToThisFieldName As String = "" _
                         , Optional ByRef oUseThisImage As Bitmap = Nothing _
                         , Optional ByRef errMsg As String = "" _
                         , Optional ByRef sCandidateList As String = "" _
                         , Optional ByRef CleanUpRuleExecResults As List(Of ckRuleExecResult) = Nothing _
                         ) As Boolean
        ' This flag becomes True only when this call loads the page bitmap itself. The Finally
        ' block then disposes only a bitmap this call owns and leaves a caller's image alone.
        Dim LocalExtractionResultDispose As Boolean = False
        Try
            ' Both outputs are cleared first, so an early exit never hands back the caller's old
            ' values.
            sFieldOcrCleanedValue = ""
            sFieldOcrRawValue = ""
            Dim rctZone As Rectangle
            ' An empty language is passed to ThOCRLib.GetDefaultLanguage, which receives the
            ' variable by reference.
            If sOcrLanguage = "" Then ThOCRLib.GetDefaultLanguage(sOcrLanguage)
            ' Zones are kept in "Per" form, in units of 1/10000 of the page. An empty zone means
            ' the whole page.
            If sOcrZone = "" Then
                sOcrZone = "Per,0,0,10000,10000"
            ElseIf sOcrZone.StartsWith("Fix") Then
                ' A "Fix" zone is turned into "Per" form, so the cache lookup below sees one key
                ' shape. Example: on a page 2000 px wide, X=500 becomes 2500 and a width of 1000
                ' becomes 5000.
                rctZone = ImageZoneDecipherCoordinates(sOcrZone)
                sOcrZone = "Per," &
                    CInt(rctZone.X * 10000 / PageWidth) & "," &
                    CInt(rctZone.Y * 10000 / PageHeight) & "," &
                    CInt(rctZone.Width * 10000 / PageWidth) & "," &
                    CInt(rctZone.Height * 10000 / PageHeight)
            End If

            ' ExtractionsGet fills this. Its extractionNative member supplies the raw value
            ' whenever a stored extraction is used.
            Dim LocalPageExtractions As ckPageExtractions
            ' The cache is skipped only when the general settings contain "|NoCacheExtractions|".
            If Not ConfigGeneralSettingsExists("|NoCacheExtractions|") Then
                'find it cached
                If ExtractionsGet(Me, sOcrZone, sOcrLanguage, sOcrPageMode, OcrFieldCleanUp, OcrFieldCleanUpScripting, sCandidateList, sFieldOcrCleanedValue, LocalPageExtractions, CleanUpRuleExecResults, errMsg) Then
                    ' On a cache hit, ExtractionsGet has already filled the cleaned value. GoTo
                    ' fin skips all reading, but the Finally block still runs.
                    sFieldOcrRawValue = LocalPageExtractions.extractionNative
                    ExtractData = True
                    GoTo fin
                End If
            End If

            'forzar mejor resultado de varias metodologias
            If sOcrPageMode.Replace("+Force", "Force").Contains("+") Then
                ' The test is reached for any mode containing "+". "+Force" is first rewritten to
                ' "Force", so "PDFSmartLayerSorted+Force" skips this loop and reaches its own
                ' Case. A trailing "(Larger)" asks for the longest result instead of the first one
                ' that is not blank.
                Dim bPlusLarger As Boolean = sOcrPageMode.EndsWith("(Larger)")
                ' Example: "PDFSmartLayerSorted+OCR (Larger)" loses "(Larger)", is trimmed, and
                ' splits into "PDFSmartLayerSorted" and "OCR".
                Dim lOcrPageMode As List(Of String) =
                    sOcrPageMode.Replace("(Larger)", "").Trim.Split("+"c).ToList

                ' bFirstLarger records whether the current best came from PDFSmartLayerSorted, so
                ' its length gets the same weight in later comparisons.
                Dim bFirstLarger As Boolean = False
                Dim sExtractionRawResultBest As String = ""
                Dim sExtractionCleanResultBest As String = ""
                For Each miModoOcr As String In lOcrPageMode
                    Dim sLocalFieldOcrRawValue As String = ""
                    Dim sLocalFieldOcrCleanedValue As String = ""
                    ' The shorthand "OCR" means full-page OCR in mode "11-FullOCR".
                    If miModoOcr.Trim = "OCR" Then
                        miModoOcr = "11-FullOCR"
                    End If
                    ' Each sub-mode runs without an enhance filter, cleanup rules or a field name.
                    ' Cleanup is then applied once, to the chosen text only, at the end of the
                    ' loop. Each sub-call may still be answered from the cache.
                    If ExtractData(sOcrZone, sOcrLanguage, miModoOcr.Trim, sOcrConfigFiles,
                                   Nothing, Nothing, "", sLocalFieldOcrCleanedValue, sLocalFieldOcrRawValue, "", oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        ' A sub-mode counts as a success only when its raw text is not blank. The
                        ' length comparison below uses the cleaned text.
                        If Not String.IsNullOrWhiteSpace(sLocalFieldOcrRawValue) Then
                            'si solo se debe tomar el primer resultado positivo es que ya está listo
                            If bPlusLarger = False Then
                                sExtractionCleanResultBest = sLocalFieldOcrCleanedValue.Trim
                                sExtractionRawResultBest = sLocalFieldOcrRawValue.Trim
                                Exit For
                            End If
                            'seleccionar el mas grande como mayor numero de caracteres
                            Dim bLocalFirstLarger As Boolean = miModoOcr = "PDFSmartLayerSorted"
                            ' Text-layer results are weighted by 1.3. Example: 80 layer characters
                            ' score 104. An OCR result of 100 characters loses to it, while one of
                            ' 110 characters replaces it.
                            Dim dLenLocalBest As Double = sLocalFieldOcrCleanedValue.Trim.Length * If(bLocalFirstLarger, 1.3, 1)
                            If sExtractionCleanResultBest.Trim.Length * If(bFirstLarger, 1.3, 1) < dLenLocalBest Then
                                bFirstLarger = bLocalFirstLarger
                                'hay uno mas grande
                                sExtractionCleanResultBest = sLocalFieldOcrCleanedValue.Trim
                                sExtractionRawResultBest = sLocalFieldOcrRawValue.Trim
                            End If
                        End If
                    End If

                Next

                ' If no sub-mode produced text, the call fails.
                If sExtractionRawResultBest = "" Then
                    ExtractData = False
                    GoTo fin
                Else
                    sFieldOcrCleanedValue = sExtractionCleanResultBest
                    sFieldOcrRawValue = sExtractionRawResultBest
                    ' The result becomes whatever StringCleanUp returns. It runs the caller's
                    ' cleanup rules on the chosen text, given the raw text and the zone.
                    ExtractData = StringCleanUp(sFieldOcrCleanedValue, sFieldOcrRawValue, sOcrZone, OcrFieldCleanUp, OcrFieldCleanUpScripting, Me, errMsg, sCandidateList, CleanUpRuleExecResults)
                    GoTo fin
                End If
            End If

            Select Case sOcrPageMode
                ' The rules-only modes read nothing. StringCleanUp runs the rules on the cleaned
                ' value, which was cleared at the start.
                Case "None", "Extract with rules", "Extraer por reglas"
                    If Not StringCleanUp(sFieldOcrCleanedValue, "", Nothing, OcrFieldCleanUp, OcrFieldCleanUpScripting, Me, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        Return False
                    Else
                        Return True
                    End If
                ' This mode reads the text layer of the requested zone, then runs full-page OCR,
                ' because the zone is reset before the second call.
                Case "PDFSmartLayerSorted+OCR (Larger)" 'evaluar cual lleva mas caraterees
                    Dim sExtractionRawResult1 As String = ""
                    Dim sExtractionCleanResult1 As String = ""
                    If Not ExtractData(sOcrZone, sOcrLanguage, "PDFSmartLayerSorted", sOcrConfigFiles,
                                   Nothing, Nothing, "", sExtractionCleanResult1, sExtractionRawResult1, "", oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        Return False
                    End If
                    Dim sExtractionCleanResult2 As String = ""
                    Dim sExtractionRawResult2 As String = ""
                    sOcrZone = "Per,1,1,10000,10000"
                    If Not ExtractData(sOcrZone, sOcrLanguage, "11-FullOCR", sOcrConfigFiles,
                                   Nothing, Nothing, "", sExtractionCleanResult2, sExtractionRawResult2, "", oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        Return False
                    End If

                    ' The text layer is kept when its length is over 75% of the OCR length.
                    ' Example: 60 against 100 gives 0.6, so OCR wins, while 80 against 100 keeps
                    ' the layer. Empty OCR with a non-empty layer divides by zero and gives
                    ' infinity, which keeps the layer. When both are empty the result is NaN,
                    ' which fails the test and takes the OCR values.
                    If Len(sExtractionCleanResult1.Trim) / Len(sExtractionCleanResult2.Trim) > 0.75 Then
                        sFieldOcrCleanedValue = sExtractionCleanResult1
                        sFieldOcrRawValue = sExtractionRawResult1
                    Else
                        sFieldOcrCleanedValue = sExtractionCleanResult2
                        sFieldOcrRawValue = sExtractionRawResult2
                    End If
                    If Not StringCleanUp(sFieldOcrCleanedValue, "", sOcrZone, OcrFieldCleanUp, OcrFieldCleanUpScripting, Me, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        Return False
                    Else
                        Return True
                    End If

                Case "PDFSmartLayerSorted+OCR"
                    ' The text layer is tried first. Full-page OCR is used only when the layer
                    ' read fails or leaves nothing after trailing whitespace is removed.
                    If Not ExtractData(sOcrZone, sOcrLanguage, "PDFSmartLayerSorted", sOcrConfigFiles,
                                       OcrZoneEnhaceFilter, OcrFieldCleanUp, OcrFieldCleanUpScripting,
                                       sFieldOcrCleanedValue, sFieldOcrRawValue, SetToThisFieldName, oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults) OrElse
                       ExtractDataCleanResults(sFieldOcrRawValue) = "" Then
                        sOcrZone = "Per,1,1,10000,10000"
                        sOcrPageMode = "11-FullOCR"
                        Return ExtractData(sOcrZone, sOcrLanguage, "11-FullOCR", sOcrConfigFiles,
                                       OcrZoneEnhaceFilter, OcrFieldCleanUp, OcrFieldCleanUpScripting,
                                       sFieldOcrCleanedValue, sFieldOcrRawValue, SetToThisFieldName, oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults)
                    Else
                        Return True
                    End If
                Case "PDFSmartLayerSorted+Force" 'forzar mejor resultado de varias metodologias
                    ' The text layer is tried as it stands first. Only an empty or failed read
                    ' pays for regenerating the layer in "PDFSmartLayerSortedForce".
                    If Not ExtractData(sOcrZone, sOcrLanguage, "PDFSmartLayerSorted", sOcrConfigFiles,
                                       OcrZoneEnhaceFilter, OcrFieldCleanUp, OcrFieldCleanUpScripting,
                                       sFieldOcrCleanedValue, sFieldOcrRawValue, SetToThisFieldName, oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults) OrElse
                       ExtractDataCleanResults(sFieldOcrRawValue) = "" Then
                        Return ExtractData(sOcrZone, sOcrLanguage, "PDFSmartLayerSortedForce", sOcrConfigFiles,
                        OcrZoneEnhaceFilter, OcrFieldCleanUp, OcrFieldCleanUpScripting,
                       sFieldOcrCleanedValue, sFieldOcrRawValue, SetToThisFieldName, oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults)
                    Else
                        Return True
                    End If
                Case "PDFSmartLayerSortedForce" 'forzar layer
                    ' This mode builds the PDF text layer with PdfPageGenerateWithLayer and then
                    ' reads it as "PDFSmartLayerSorted". That mode goes straight to
                    ' ExtractDataPdfLayer, so the recursion stops there.
                    If Not PdfPageGenerateWithLayer(errMsg) Then
                        Return False
                    End If
                    Return ExtractData(sOcrZone, sOcrLanguage, "PDFSmartLayerSorted", sOcrConfigFiles, OcrZoneEnhaceFilter, OcrFieldCleanUp, OcrFieldCleanUpScripting,
                          sFieldOcrCleanedValue, sFieldOcrRawValue, SetToThisFieldName, oUseThisImage, errMsg, sCandidateList, CleanUpRuleExecResults)

                Case "PDFLayer", "PDFLayerRaw", "PDFSmartLayer", "PDFSmartLayerSorted", "PDFSmartLayerZonal",
                     "iPDFLayerRaw", "iPDFLayer", "iPDFLayer2"
                    ' All PDF text-layer modes read the page's PDF path through
                    ' ExtractDataPdfLayer, which also applies the cleanup rules.
                    Return ExtractDataPdfLayer(PagePDFPath, sOcrPageMode, sOcrZone, OcrFieldCleanUp, OcrFieldCleanUpScripting,
                                               sFieldOcrCleanedValue, sFieldOcrRawValue, sCandidateList,
                                               CleanUpRuleExecResults, errMsg)

                Case Else
                    If IsNothing(sOcrZone) OrElse Trim(sOcrZone) = "" Then sOcrZone = "Per,1,1,10000,10000"

                    ' Everything from the first dash onward is dropped: "3-" becomes "3" and
                    ' "11-FullOCR" becomes "11". Numeric strings such as "-1" are left as they
                    ' are.
                    If Not IsNumeric(sOcrPageMode) AndAlso InStr(sOcrPageMode, "-") > 0 Then
                        sOcrPageMode = sOcrPageMode.Substring(0, InStr(sOcrPageMode, "-") - 1)
                    End If

                    Dim sCache As String
                    ' The ID is built from the zone, language and mode. It names the result file
                    ' and is part of the key used to read the result back.
                    If Not ExtractionsGenerateID(sOcrZone, sOcrLanguage, sOcrPageMode, sCache, errMsg) Then
                        Return False
                    End If
                    If Not PageImagePrepare2Publish("", 0, 0, 0, "", 100, False, errMsg) Then
                        Return False
                    End If
                    ' The result file sits beside the page as its root path plus "_" plus the ID.
                    ' The services below write into it, and numeric OCR writes its raw text there.
                    Dim sFileNameResult As String = PathGetRoot(PagePath) & "_" & sCache
                    'decidir el mod de lectura
                    Select Case sOcrPageMode
                        ' The Textract modes differ only in the feature string passed on. These
                        ' modes and the Rekognition, Azure, Google and Office modes all leave the
                        ' Select and load their output through ExtractionsGet at the end.
                        Case "AmazonTextract"
                            If Not ExtractDataFromTextract(sFileNameResult, "", True, "", errMsg) Then
                                Return False
                            End If
                        Case "AmazonTextractTables"
                            If Not ExtractDataFromTextract(sFileNameResult, "TABLES", True, "", errMsg) Then
                                Return False
                            End If
                        Case "AmazonTextractTablesForms"
                            If Not ExtractDataFromTextract(sFileNameResult, "TABLES|FORMS", True, "", errMsg) Then
                                Return False
                            End If
                        Case "AmazonTextractForms"
                            If Not ExtractDataFromTextract(sFileNameResult, "FORMS", True, "", errMsg) Then
                                Return False
                            End If
                        Case "AmazonTextractSignatures"
                            If Not ExtractDataFromTextract(sFileNameResult, "SIGNATURES", True, "", errMsg) Then
                                Return False
                            End If
                        Case "AmazonRekognitionLabels"
                            If Not ExtractLabelsFromRekognition("Labels", sFileNameResult, "", errMsg) Then Return False
                        Case "AmazonRekognitionFaces"
                            If Not ExtractLabelsFromRekognition("Faces", sFileNameResult, "", errMsg) Then Return False
                        Case "AzureComputerVision"
                            If Not ExtractDataFromAzureDocumentVision("ocrVision", "", sFileNameResult, False, errMsg) Then Return False
                        Case "GoogleVision"
                            If Not ExtractDataFromGoogleVision("googleVision", "", sFileNameResult, False, errMsg) Then Return False
                        ' "WordDocForce" is reduced to "WordDoc", so the final lookup uses the
                        ' same mode key as a normal Word read.
                        Case "WordDoc", "WordDocForce"
                            If Not ExtractDataFromWordDocument(sFileNameResult, errMsg) Then Return False
                            sOcrPageMode = "WordDoc"
                        Case "ExcelDoc"
                            If Not ExtractDataFromExcelDocument(sFileNameResult, errMsg) Then Return False
                            sOcrPageMode = "ExcelDoc"
                        Case Else
                            ' Any other mode must be numeric. A name that matches no Case makes
                            ' CDbl throw, and the Catch then records the message and returns
                            ' False.
                            Dim oResults As ThOCRResults = Nothing
                            'ocr puro - leyendo el texto rotado si se requiere
                            If CDbl(sOcrPageMode) = 0 OrElse CDbl(sOcrPageMode) = 11 OrElse
                            sOcrZone = "Per,0,0,10000,10000" OrElse sOcrZone = "Per,1,1,10000,10000" Then
                                ' Modes 0 and 11, and either full-page zone string, read OCR
                                ' straight from the page file. Any other zone is cut from the
                                ' bitmap.
                                If Not ReadZoneOcrFromFile(Me, PagePath, sOcrZone, OcrZoneEnhaceFilter, oResults, sOcrLanguage, sOcrPageMode, sOcrConfigFiles,
                                                           OcrFieldCleanUp, OcrFieldCleanUpScripting, "TXT", 0, errMsg) Then
                                    Return False
                                End If
                            Else
                                'leer bit del ccache
                                If oUseThisImage Is Nothing Then
                                    ' The loaded bitmap is marked for disposal in Finally. That
                                    ' also sets the ByRef argument back to Nothing for the caller.
                                    oUseThisImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                                    LocalExtractionResultDispose = True
                                End If
                                If oUseThisImage.Height = 32 AndAlso oUseThisImage.Height = oUseThisImage.Width Then
                                    'image default width in templates
                                    If Not RenderizePageFromPdf("PNG150", True, errMsg, "") Then
                                        Return False
                                    End If
                                    oUseThisImage.Dispose()
                                    oUseThisImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                                End If
                                rctZone = ImageZoneDecipherCoordinates(sOcrZone)
                                ' The zone becomes a pixel rectangle here. An all-default
                                ' rectangle equals Nothing and is treated as a zone that could not
                                ' be placed.
                                If rctZone = Nothing Then
                                    errMsg = "OCR area could not be drawn"
                                    Return False
                                End If
                                'leyendo en ocr el XImage ya rotado (aplicado PostRotation)
                                Dim oRotatedImage As Bitmap = CType(oUseThisImage.Clone(), Bitmap)
                                ' The OCR runs on a rotated clone, so the bitmap shared with the
                                ' caller keeps its orientation. The clone is disposed even when
                                ' the read fails.
                                Try
                                    oRotatedImage.RotateFlip(PostRotation)
                                    If Not ReadZoneOcrFromImage(Me, oRotatedImage, rctZone, OcrZoneEnhaceFilter, sOcrLanguage, sOcrPageMode, sOcrConfigFiles,
                                        OcrFieldCleanUp, OcrFieldCleanUpScripting, "TXT", oResults, 0, errMsg) Then
                                        Return False
                                    End If
                                Finally
                                    oRotatedImage.Dispose()
                                End Try
                            End If

                            If Not IsNothing(oResults) Then
                                ' The zone is recorded and trailing whitespace is cut from the
                                ' cleaned text. The raw text is saved as UTF-8 in the result file.
                                oResults.OCRExpectedCoordinates = sOcrZone
                                oResults.OCRResultCleanedData = ExtractDataCleanResults(oResults.OCRResultCleanedData)
                                IO.File.WriteAllText(sFileNameResult, oResults.OCRResultRawData, System.Text.Encoding.UTF8)

                                'manejar rotacion si aplica
                                If Not oResults.OCRLayoutScript = "" AndAlso Not DocumentParentGet Is Nothing AndAlso
                            Not DocumentParentGet.BatchParentGet Is Nothing AndAlso DocumentParentGet.BatchParentGet.OcrAutoRotate Then
                                    ' Auto-rotation runs only when OCR returned a layout script
                                    ' and the parent batch has OcrAutoRotate set. If the rotation
                                    ' changes, the text just read belongs to the old orientation,
                                    ' so the value is taken from ExtractionsGet instead.
                                    Dim iRotation As Integer = PostRotation
                                    PageRotateAutoWithOCROSDScript(oResults.OCRLayoutScript, 0, "")
                                    If iRotation <> PostRotation Then
                                        'recargar
                                        If ExtractionsGet(Me, sOcrZone, sOcrLanguage, sOcrPageMode, OcrFieldCleanUp, OcrFieldCleanUpScripting, sCandidateList, sFieldOcrCleanedValue, LocalPageExtractions, CleanUpRuleExecResults, errMsg) Then
                                            sFieldOcrRawValue = LocalPageExtractions.extractionNative
                                            ExtractData = True
                                            GoTo fin
                                        Else
                                            Return False
                                        End If
                                    End If
                                End If

                                ' With no OCR results, the outputs stay empty and the call still
                                ' returns True.
                                sFieldOcrCleanedValue = oResults.OCRResultCleanedData
                                sFieldOcrRawValue = oResults.OCRResultRawData

                            End If


                            Return True
                    End Select

            End Select


            'resultados extraccion segun modalidad ya existentes
            If ExtractionsGet(Me, sOcrZone, sOcrLanguage, sOcrPageMode, OcrFieldCleanUp, OcrFieldCleanUpScripting, sCandidateList, sFieldOcrCleanedValue, LocalPageExtractions, CleanUpRuleExecResults, errMsg) Then
                ' Only the service and Office branches reach this point. They wrote files rather
                ' than values, so ExtractionsGet loads the text using the dash-stripped mode.
                sFieldOcrRawValue = LocalPageExtractions.extractionNative
                ExtractData = True
            Else
                ExtractData = False
            End If

' Cache hits and combined-mode results jump here. Explicit Returns skip this label, but they still
' pass through the Finally block.
fin:
        Catch ex As Exception
            ' After an exception the result keeps whatever was assigned before the throw, or False
            ' if nothing was.
            errMsg = "CkPage.ExtractData: " & ex.Message
            TrackEx(ex)
        Finally
            Try
                If Not sFieldOcrCleanedValue Is Nothing Then
                    ' Non-ASCII characters are escaped on every exit path, including the cached
                    ' and combined results.
                    sFieldOcrCleanedValue = EscapeNoAsciiCharcters(sFieldOcrCleanedValue.Trim)
                End If
                ' The document field is written only when ExtractData holds True, the cleaned text
                ' is not blank and a field name was given. The page order is passed along with the
                ' value.
                If ExtractData AndAlso
                        Not sFieldOcrCleanedValue Is Nothing AndAlso Trim(sFieldOcrCleanedValue) <> "" AndAlso
                        SetToThisFieldName <> "" Then DocumentParentGet.FieldSetValue(SetToThisFieldName, sFieldOcrCleanedValue, PageOrder, True)
                If LocalExtractionResultDispose Then
                    ' The bitmap is disposed only when this call loaded it. The ByRef argument is
                    ' then cleared, so the caller never receives a disposed image.
                    oUseThisImage.Dispose()
                    oUseThisImage = Nothing
                End If
            Catch ex As Exception
                ' Failures during this cleanup are only tracked. They do not change the result or
                ' errMsg.
                TrackEx(ex)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Strips trailing line feeds, carriage returns, form feeds (ChrW(12)) and spaces one character
    ''' at a time, then trims the spaces. Trim alone removes only spaces, so a value like "abc "
    ''' followed by CR, LF and a form feed would keep its breaks without the loop. Leading line
    ''' breaks are kept.
    ''' </summary>
    Public Function ExtractDataCleanResults(ByVal extractionResult As String) As String
        Try
            If extractionResult <> "" Then
                While Right(extractionResult, 1) = vbLf OrElse
                Right(extractionResult, 1) = ChrW(12) OrElse
                Right(extractionResult, 1) = vbCr OrElse
                Right(extractionResult, 1) = " " OrElse
                Right(extractionResult, 1) = vbCrLf
                    extractionResult = Mid(extractionResult, 1, Len(extractionResult) - 1)
                End While
            End If
            extractionResult = Trim(extractionResult)
            Return extractionResult
        Catch ex As Exception
            TrackEx(ex)
            ' On an error, the text is returned as far as it was stripped.
            Return extractionResult
        End Try
    End Function

#End Region

End Class
