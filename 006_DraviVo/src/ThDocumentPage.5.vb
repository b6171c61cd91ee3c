Option Compare Text

Imports alreTra
Imports Functions

Partial Public Class ThDocumentPage
    Inherits talvaTia.ckPage

    ''' <summary>
    ''' Scores the page against the template's up to three word bags and adds the points into
    ''' matchingLvl, appending a readable trace to detailResult. The page text is extracted up to
    ''' twice, then each bag is scored in order through the overload below. Each call is given the
    ''' points still reachable from that bag onward, so scoring can stop once the template's level
    ''' is reached or can no longer be reached. The overload's return values are ignored, so only a
    ''' failed extraction or an exception yields False.
    ''' </summary>
    Public Function RecognizePageWithBagsOfWords(oRecoTemplate As ThImgRecognitionTemplate, ByRef matchingLvl As Decimal, ByRef detailResult As String, Optional doAllWords As Boolean = False, Optional ByRef oUseThisImage As Bitmap = Nothing, Optional ByRef errMsg As String = "") As Boolean
        Try
            With oRecoTemplate
                Dim languageToExtractInTemplate As String = .BagsOfWordsMatchingExtractLanguage
                If languageToExtractInTemplate = "" Then
                    Call ThOCRLib.GetDefaultLanguage(languageToExtractInTemplate)
                End If
                ' The default extraction mode is written back into the template object, so later
                ' calls with the same template see it already set.
                If .BagsOfWordsMatchingExtractMode = "" Then .BagsOfWordsMatchingExtractMode = "PDFSmartLayerSorted+OCR"
                Dim text2AnalyzeByLayer As String = ""
                Dim text2Analyze As String = ""
                Dim ocrResultRaw2 As String = ""

                Dim cleanUPs As New List(Of String)
                ' When all three bags are empty, the method returns True with nothing added to
                ' matchingLvl and the same message put in errMsg and detailResult.
                If String.IsNullOrEmpty(.BagsOfWordsMatchingBag1) AndAlso String.IsNullOrEmpty(.BagsOfWordsMatchingBag2) AndAlso String.IsNullOrEmpty(.BagsOfWordsMatchingBag3) Then
                    errMsg = "The bag of words is not defined"
                    detailResult = "The bag of words is not defined"
                    Return True
                End If

                ' Runs when any bag uses a criterion other than "First n Lines", including "Last n
                ' Lines" and empty ones. The text is flattened: empty lines and line breaks are
                ' removed, so word and character limits and plain searches see one continuous
                ' string.
                If .BagsOfWordsMatchingBag1Criteria <> "First n Lines" OrElse .BagsOfWordsMatchingBag2Criteria <> "First n Lines" OrElse .BagsOfWordsMatchingBag3Criteria <> "First n Lines" Then
                    cleanUPs.Add("EliminarLineasVacias")
                    cleanUPs.Add("EliminarCortesDeLinea")

                    If Not ExtractData("", languageToExtractInTemplate, .BagsOfWordsMatchingExtractMode, "", Nothing, cleanUPs, "", text2Analyze, ocrResultRaw2, "", oUseThisImage, errMsg, "", Nothing) Then
                        errMsg = "Error extacting data from page: " & errMsg
                        detailResult = errMsg
                        Return False
                    End If
                End If

                If .BagsOfWordsMatchingBag1Criteria = "First n Lines" OrElse .BagsOfWordsMatchingBag2Criteria = "First n Lines" OrElse .BagsOfWordsMatchingBag3Criteria = "First n Lines" _
                  OrElse .BagsOfWordsMatchingBag1Criteria = "Last n Lines" OrElse .BagsOfWordsMatchingBag2Criteria = "Last n Lines" OrElse .BagsOfWordsMatchingBag3Criteria = "Last n Lines" Then
                    ' Uses a new list that only removes empty lines, so line breaks survive for
                    ' the line-based cuts. Both extractions write into ocrResultRaw2, so the
                    ' second overwrites the first.
                    cleanUPs = New List(Of String)
                    cleanUPs.Add("EliminarLineasVacias")

                    If Not ExtractData("", languageToExtractInTemplate, .BagsOfWordsMatchingExtractMode, "", Nothing, cleanUPs, "", text2AnalyzeByLayer, ocrResultRaw2, "", oUseThisImage, errMsg, "", Nothing) Then
                        errMsg = "Error extacting data from page: " & errMsg
                        detailResult = "Error"
                        Return False
                    End If
                End If

                Dim bagset1Lvl As Decimal = 0
                Dim bagSet2Lvl As Decimal = 0
                Dim bagSet3Lvl As Decimal = 0
                ' With doAllWords these levels stay zero, which makes every remaining-points bound
                ' zero. Otherwise each level is the count of non-blank bag lines times that bag's
                ' value per word. Example: bag 1 with 4 words at 2.5 gives 10 and bag 2 with 3
                ' words at 5 gives 15. With bag 3 empty the total is 25.
                If Not doAllWords Then
                    If Not String.IsNullOrEmpty(.BagsOfWordsMatchingBag1) Then
                        ' Lines are split on LF only; a leftover CR makes a line non-blank only if
                        ' it holds other text, because Trim removes it.
                        Dim words() As String = .BagsOfWordsMatchingBag1.Split(vbLf)
                        bagset1Lvl = CDec(words.Where(Function(w) w.Trim <> "").ToList.Count * .BagsOfWordsMatchingBag1Value)
                    End If
                    If Not String.IsNullOrEmpty(.BagsOfWordsMatchingBag2) Then
                        Dim words() As String = .BagsOfWordsMatchingBag2.Split(vbLf)
                        bagSet2Lvl = CDec(words.Where(Function(w) w.Trim <> "").ToList.Count * .BagsOfWordsMatchingBag2Value)
                    End If
                    If Not String.IsNullOrEmpty(.BagsOfWordsMatchingBag3) Then
                        Dim words() As String = .BagsOfWordsMatchingBag3.Split(vbLf)
                        bagSet3Lvl = CDec(words.Where(Function(w) w.Trim <> "").ToList.Count * .BagsOfWordsMatchingBag3Value)
                    End If
                End If
                Dim bagsetTotalLvl As Decimal = bagset1Lvl + bagSet2Lvl + bagSet3Lvl

                ' Line-based criteria get the text that keeps line breaks and all others get the
                ' flattened text. Bag 1 is told that all bags together can still add
                ' bagsetTotalLvl. A negative value per word in this or a later bag forces the full
                ' scan, because the remaining-points bound does not hold when words can lower the
                ' score.
                Call RecognizePageWithBagsOfWords(IIf(.BagsOfWordsMatchingBag1Criteria <> "First n Lines" AndAlso .BagsOfWordsMatchingBag1Criteria <> "Last n Lines", text2Analyze, text2AnalyzeByLayer),
                                                       .BagsOfWordsMatchingBag1Criteria, .BagsOfWordsMatchingBag1CriteriaParam, .BagsOfWordsMatchingBag1,
                                                       .BagsOfWordsMatchingBag1Error, .BagsOfWordsMatchingBag1Value,
                                                       .BagsOfWordsMatchingLvl, bagsetTotalLvl, matchingLvl, detailResult, IIf(.BagsOfWordsMatchingBag1Value < 0 OrElse .BagsOfWordsMatchingBag2Value < 0 OrElse .BagsOfWordsMatchingBag3Value < 0, True, doAllWords), errMsg)

                ' Bag 2 receives only the points of bags 2 and 3 as still reachable, since bag 1
                ' has already been scored into matchingLvl.
                Call RecognizePageWithBagsOfWords(IIf(.BagsOfWordsMatchingBag2Criteria <> "First n Lines" AndAlso .BagsOfWordsMatchingBag2Criteria <> "Last n Lines", text2Analyze, text2AnalyzeByLayer),
                                                       .BagsOfWordsMatchingBag2Criteria, .BagsOfWordsMatchingBag2CriteriaParam, .BagsOfWordsMatchingBag2,
                                                       .BagsOfWordsMatchingBag2Error, .BagsOfWordsMatchingBag2Value,
                                                       .BagsOfWordsMatchingLvl, bagSet2Lvl + bagSet3Lvl, matchingLvl, detailResult, IIf(.BagsOfWordsMatchingBag2Value < 0 OrElse .BagsOfWordsMatchingBag3Value < 0, True, doAllWords), errMsg)

                Call RecognizePageWithBagsOfWords(IIf(.BagsOfWordsMatchingBag3Criteria <> "First n Lines" AndAlso .BagsOfWordsMatchingBag3Criteria <> "Last n Lines", text2Analyze, text2AnalyzeByLayer),
                                                       .BagsOfWordsMatchingBag3Criteria, .BagsOfWordsMatchingBag3CriteriaParam, .BagsOfWordsMatchingBag3,
                                                      .BagsOfWordsMatchingBag3Error, .BagsOfWordsMatchingBag3Value,
                                                      .BagsOfWordsMatchingLvl, bagSet3Lvl, matchingLvl, detailResult, IIf(.BagsOfWordsMatchingBag3Value < 0, True, doAllWords), errMsg)
            End With
            Return True
        Catch ex As Exception
            Call TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Scores one bag into matchingLvl, which is shared across the calls for all bags.
    ''' dTopThreshold is the target level and dMaxThreshold is the number of points still reachable.
    ''' Unless bDoALLWords is set, the method stops early when the target is met or cannot be met.
    ''' Example: target 20, current 12, reachable 6 gives 18, which is below 20, so it returns True
    ''' without searching. It returns False when either the text or the bag is empty.
    ''' </summary>
    Function RecognizePageWithBagsOfWords(ByVal text2Analyze As String, ByVal limitStringSearchCriteria As String, ByVal limitStringSearchCriteriaParam As Integer, ByVal bagsOfWords As String, ByVal dTolerance As Decimal, ByRef dValuePerWord As Decimal,
                                                 ByVal dTopThreshold As Decimal, ByVal dMaxThreshold As Decimal, ByRef matchingLvl As Decimal, ByRef detailResult As String, Optional ByRef bDoALLWords As Boolean = False, Optional ByRef errMsg As String = "") As Boolean
        Try
            If String.IsNullOrEmpty(text2Analyze) OrElse String.IsNullOrEmpty(bagsOfWords) Then Return False
            If Not bDoALLWords Then
                If matchingLvl >= dTopThreshold OrElse matchingLvl + dMaxThreshold < dTopThreshold Then Return True
            End If

            ' Under Option Compare Text these criteria match without regard to case. An unknown
            ' criterion, "AllText" or an empty one leaves the text whole.
            Select Case limitStringSearchCriteria
                Case "First n Lines" : ThOCRLib.StringKeepLinesN(text2Analyze, limitStringSearchCriteriaParam)
                Case "First n Words" : ThOCRLib.StringKeepWordsN(text2Analyze, limitStringSearchCriteriaParam)
                Case "First n Chars" : text2Analyze = Mid(text2Analyze, 1, limitStringSearchCriteriaParam)
                Case "Last n Lines" : text2Analyze = alreTra.ExtractionEngine.KeepLastNLines(text2Analyze, limitStringSearchCriteriaParam)
                Case "Last n Words" : text2Analyze = alreTra.ExtractionEngine.KeepLastNWords(text2Analyze, limitStringSearchCriteriaParam)
                ' The text is cut only when it is longer than n. Example: with 10 characters and n
                ' = 4, Mid starts at position 7 and keeps the last 4. Shorter text stays whole.
                Case "Last n Chars" : If Len(text2Analyze) - limitStringSearchCriteriaParam > 0 Then text2Analyze = Mid(text2Analyze, Len(text2Analyze) - limitStringSearchCriteriaParam + 1)
                Case "AllText"
                Case ""
            End Select

            ' CR characters are removed first, so bags typed with CRLF line ends split into clean
            ' words.
            Dim words() As String = bagsOfWords.Replace(vbCr, "").Split(vbLf)
            For Each candidate In words
                If Not bDoALLWords Then
                    ' The check runs again before every word, so a full scan stops as soon as the
                    ' target is reached or becomes unreachable. The running total is added to the
                    ' trace when that happens.
                    If matchingLvl >= dTopThreshold OrElse matchingLvl + dMaxThreshold < dTopThreshold Then
                        detailResult &= vbCrLf & vbCrLf & "TOTAL BagsOfWords Lvl >>> " & matchingLvl
                        Return True
                    End If
                End If

                candidate = candidate.Trim
                If candidate <> "" Then
                    ' Each non-blank word takes its value off the reachable points whether or not
                    ' it matches. This keeps dMaxThreshold equal to what the remaining words could
                    ' still add.
                    dMaxThreshold -= dValuePerWord
                    ' A "[LIKE]" word is a VB Like pattern tested against the whole cut text, with
                    ' no tolerance applied. The prefix check is case-sensitive, while the Like
                    ' test ignores case under Option Compare Text.
                    If candidate.StartsWith("[LIKE]") Then
                        If text2Analyze Like candidate.Substring(6) Then
                            matchingLvl += dValuePerWord
                            detailResult &= vbCrLf & "(" & "100" & ") " & candidate
                        End If
                    ElseIf InStr(candidate, "[||Or||]") > 0 Then
                        Dim ws As String() = Split(candidate, "[||Or||]")
                        For Each w As String In ws
                            If RecognizePageWithBagsOfWordsDoJob(text2Analyze, w, dTolerance, dValuePerWord, matchingLvl, detailResult) Then Exit For
                        Next
                    Else
                        RecognizePageWithBagsOfWordsDoJob(text2Analyze, candidate, dTolerance, dValuePerWord, matchingLvl, detailResult)
                    End If
                End If
            Next
            detailResult &= vbCrLf & "TOTAL BagsOfWords Lvl " & matchingLvl & vbCrLf
            Return True
        Catch ex As Exception
            ' The error text is appended to the trace and the method reports False to the caller.
            detailResult &= "|Error: " & ex.Message
            Call TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks for one word in the text and, when found, adds dValuePerWord to matchingLvl and
    ''' returns True. An exact substring search comes first; InStr ignores case here because of
    ''' Option Compare Text. Only when that fails and dTolerance is above zero is an approximate
    ''' search tried.
    ''' </summary>
    Function RecognizePageWithBagsOfWordsDoJob(ByVal ocrResultRaw2 As String, ByVal word As String, ByVal dTolerance As Decimal, ByVal dValuePerWord As Decimal,
                                               ByRef matchingLvl As Decimal, ByRef detailResult As String) As Boolean
        If InStr(ocrResultRaw2, word) > 0 Then 'The "OCR"ed document has the word
            matchingLvl += dValuePerWord
            detailResult &= vbCrLf & "(" & "100" & ") " & word
            Return True
        Else 'The "OCR"ed document DON'T has the word, try fuzzy search
            If dTolerance > 0 Then
                ' ============================================================
                ' NUEVA VERSION USANDO FUZZY SEARCH FIRST (MAS PRECISA)
                ' ============================================================
                ' Debe escribir en el archivo de configuracion la siguiente sentencia para
                ' que utilice el metodo antiguo
                ' `DontUseNewSimilarityCheck - |DontUseNewSimilarityCheck|
                ' ============================================================
                If Not ckConfig.ConfigGeneralSettingsExists("|DontUseNewSimilarityCheck|") Then
                    'buscamos solo la primera coincidencia tolerada (la mejor)
                    Dim bestMatch = MelnoRo.Extraction.FuzzySearchFirst.FuzzyFindFirst(
                        ocrResultRaw2.ToLower(),
                        word.ToLower(),
                        CInt(100D - dTolerance),   ' convierte tolerancia a porcentaje
                        True
                    )
                    ' The minimum similarity passed is 100 minus the tolerance, so a tolerance of
                    ' 20 asks for 80. Any result with a positive SimilarityPercent counts as a
                    ' match.
                    If bestMatch IsNot Nothing AndAlso bestMatch.SimilarityPercent > 0 Then
                        matchingLvl += dValuePerWord
                        'obtenemos la cadena real encontrada
                        Dim matchText = ""
                        ' Start is treated as zero-based and shifted by one for Mid. The snippet
                        ' is taken from the original-case text, which is used only for the trace.
                        If Not String.IsNullOrEmpty(ocrResultRaw2) AndAlso bestMatch.Start >= 0 Then
                            Dim idx = bestMatch.Start + 1   ' +1 solo si start es 0-based
                            If idx <= ocrResultRaw2.Length Then matchText = Mid(ocrResultRaw2, idx, bestMatch.Length)
                        End If
                        ' The invariant culture keeps a dot as the decimal separator in the trace
                        ' whatever the machine's locale.
                        detailResult &= vbCrLf & "(" & bestMatch.SimilarityPercent.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) & ") " & word & " >> " & matchText
                        Return True
                    End If
                    Return False
                Else
                    Dim lDistance, Tol As Integer
                    Dim pValue2 As String
                    Dim sPattern As String
                    Dim i As Integer

                    ' The tolerance is a percentage of the word length, rounded by CInt. Example:
                    ' a 7-letter word at 30 gives 2.1, which becomes 2. Because the test below is
                    ' strict, only windows with 0 or 1 edits match.
                    Tol = CInt(dTolerance / 100 * Len(word))
                    Len(word)
                    pValue2 = ocrResultRaw2.ToLower
                    sPattern = word.ToLower
                    i = 1
                    ' A window as long as the word slides over the lowercased text, starting at
                    ' position 1. Near the end Mid returns shorter windows, and their missing
                    ' letters count as edits.
                    Do While i <= pValue2.Length
                        lDistance = ThOCRLib.StringSimilarityLevenshtein(Mid(pValue2, i, sPattern.Length), sPattern)
                        If lDistance < Tol Then 'When .BagsOfWordsMatchingBag1Error need to detect the same less a tolerance 
                            matchingLvl += dValuePerWord
                            ' Example: a distance of 1 for a 7-letter word gives (1 - 1/7) * 100,
                            ' which is 85.71.
                            Dim dProcent As Decimal = (1 - (CDec(lDistance) / word.Length)) * 100
                            detailResult &= vbCrLf & "(" & dProcent.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) & ") " & word & " >> " & Mid(pValue2, i, sPattern.Length)
                            Return True
                        End If
                        ' A window that shares nothing measurable with the word, with a distance
                        ' at least the word length, is skipped whole. Otherwise the window moves
                        ' by one character.
                        If lDistance >= sPattern.Length Then
                            i += sPattern.Length
                        Else
                            i += 1
                        End If
                    Loop
                End If
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Recognizes the page with one named template from a library held by the page's batch. If no
    ''' image is passed, it loads one from PagePath and marks it for release. On success it records
    ''' the config and template names, applies the config's colour, hidden and dual-stream settings,
    ''' and optionally extracts the template's data. The Finally block disposes only a bitmap loaded
    ''' here and clears the caller's reference to it. An image the caller supplied is left
    ''' untouched.
    ''' </summary>
    Function RecognizePageWithTemplateName(libraryName As String, templateName As String, Optional extractData As Boolean = True, Optional ByRef oUseThisImage As Bitmap = Nothing, Optional ByRef errMsg As String = "") As Boolean
        Dim bReleaseBmp As Boolean
        Try
            Dim oRecoConfig As ThImgRecognitionConfig = MyBase.DocumentParentGet.BatchParentGet.RecognitionLibraryGet(libraryName)
            If oRecoConfig Is Nothing Then
                errMsg = "Library " & libraryName & " not found"
                Return False
            End If
            Dim oTemplate As ThImgRecognitionTemplate = oRecoConfig.TemplateGetByName(templateName)
            If oTemplate Is Nothing Then
                errMsg = "Library: " & libraryName & "Template: " & templateName & " not found"
                Return False
            End If
            If oUseThisImage Is Nothing Then
                oUseThisImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream") 'need to take it from file
                bReleaseBmp = True
            End If

            If RecognizePageWithTemplate(oTemplate, errMsg, oUseThisImage, "") Then
                MyBase.PageRecognizedConfig = oRecoConfig.ConfigName
                MyBase.PageRecognizedTemplate = oTemplate.TemplateName
                If oRecoConfig.OutputAlertColor <> "" Then
                    PageBackColor = oRecoConfig.OutputAlertColor
                End If
                If oRecoConfig.PageHiddenSeparator = True Then
                    MyBase.PageHidden = True
                End If
                If oRecoConfig.UseAlternativeStream Then
                    MyBase.DualStreamPageAutoSwitch = True
                End If
                If extractData Then
                    If Not ExtractDataWithTemplate(oTemplate, oUseThisImage, errMsg) Then
                        errMsg = "Unable to extract data from template " & oTemplate.TemplateName
                        ' The recognition settings made above stay on the page even though False
                        ' is returned. The Finally block still runs after Exit Function.
                        RecognizePageWithTemplateName = False
                        Exit Function
                    End If
                End If
                ' Set only after recognition and any requested extraction have both succeeded.
                PageRecognizedAnalized = True

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Call TrackEx(ex)
            Return False
        Finally
            If bReleaseBmp Then
                oUseThisImage.Dispose
                oUseThisImage = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ocr Recognition as is used usually to search if the page has some keyword in some place
    ''' (with this nodel of recognition)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RecognizePageWithOcrFields(extractionTemplate As ThImgRecognitionTemplate, oUseThisImage As Image, Optional ByRef errMsg As String = "") As Integer
        ' Adds up the incidence points of the template's ZONALOCR rules whose incidence is
        ' positive and whose zone text passes the rule's test. On an exception errMsg gets the
        ' message and the function ends without a Return, so it yields 0.
        Try
            Dim lPoints As Integer = 0
            Dim detailResult As String = ""
            For Each fEach As ThImgRecognitionFieldExtractionRules In extractionTemplate.FieldExtractionRules
                If fEach.OCR_FieldPageRecognitionIncidence > 0 AndAlso fEach.FieldExtractionType = "ZONALOCR" Then
                    ' A rule whose extraction fails is skipped and adds no points. The same
                    ' detailResult variable is reused for every rule.
                    If Not ExtractData(fEach.OCR_Zone, fEach.OCR_Tesseract_Language, fEach.OCR_Tesseract_PageMode, fEach.OCR_Tesseract_ConfigFiles, fEach.OCR_ZoneEnhaceFilter, fEach.OCR_FieldCleanUp, fEach.OCR_FieldCleanUpScripting, detailResult, "", "", oUseThisImage, errMsg, "", Nothing) Then
                        Continue For
                    End If
                    If detailResult Is Nothing Then Continue For
                    ' Under Option Compare Text the "=" and "Like" tests and the operator names
                    ' ignore case. Contains is an ordinal, case-sensitive test. An unknown
                    ' operator adds nothing.
                    Select Case fEach.OCR_FieldPageRecognitionEvaluationOperator
                        Case "="
                            If detailResult = fEach.OCR_FieldPageRecognitionEvaluationValue Then
                                lPoints += fEach.OCR_FieldPageRecognitionIncidence
                            End If
                        Case "Like"
                            If detailResult Like fEach.OCR_FieldPageRecognitionEvaluationValue Then
                                lPoints += fEach.OCR_FieldPageRecognitionIncidence
                            End If
                        Case "Contain"
                            If detailResult.Contains(fEach.OCR_FieldPageRecognitionEvaluationValue) Then
                                lPoints += fEach.OCR_FieldPageRecognitionIncidence
                            End If
                        Case "Length"
                            If detailResult.ToString.Length = fEach.OCR_FieldPageRecognitionEvaluationValue Then
                                lPoints += fEach.OCR_FieldPageRecognitionIncidence
                            End If
                        Case "IsNotNull"
                            ' "IsNotNull" awards the points for any non-empty text.
                            If detailResult.ToString.Length > 0 Then
                                lPoints += fEach.OCR_FieldPageRecognitionIncidence
                            End If
                        Case "Not Contain"
                            If detailResult.Contains(fEach.OCR_FieldPageRecognitionEvaluationValue) = False Then
                                lPoints += fEach.OCR_FieldPageRecognitionIncidence
                            End If
                    End Select
                End If
            Next
            Return lPoints
        Catch ex As Exception
            Call TrackEx(ex)
            errMsg = ex.Message
        End Try
    End Function

End Class
