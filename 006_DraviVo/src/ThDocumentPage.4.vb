' Decides which recognition template, if any, describes this page, and records the result.
' RecognizePageWithLibrary walks the enabled configs and their templates and tests each template
' with RecognizePageWithTemplate; the first match is handed to RecognizePageSetRecognizedTemplate
' and its result is returned. RecognizePageWithTemplate runs a chain of optional checks (field
' values, page number, byte size, dimensions, fingerprint, image patterns, script, bags of words,
' text similarity, OCR), and the first failing check rejects the template. The bitmap travels
' ByRef through every check, so an image loaded by one check is reused by the later ones. Option
' Compare Text makes every = and InStr comparison below case-insensitive.
Option Compare Text

Partial Public Class ThDocumentPage
    Inherits talvaTia.ckPage
    'OBSOLETE Recognition Library Function
    'Look for the document in all available library. If a match found, applies field extraction and rename rules
    '14.02.12
    Public Function RecognizePageWithLibrary(ByVal oImageRecognitionLibrary As List(Of ThImgRecognitionConfig), _
                                             ByVal recognitionTime As String, _
                                             ByRef recognizedConfig As ThImgRecognitionConfig, _
                                             ByRef recognizedTemplate As ThImgRecognitionTemplate, _
                                             ByRef detailedRecognitionInfo As String, _
                                             ByVal extractData As Boolean, _
                                             Optional ByRef oUseThisImage As System.Drawing.Bitmap = Nothing, _
                                             Optional ByRef errMsg As String = "") As Boolean
        ' startTime measures the whole search, while partialStartTime is reset after each template
        ' so that each template's own duration can be logged.
        Dim startTime As Date = Now
        Dim partialStartTime As Date = Now
        Dim timeConsumed As Long
        Dim passedFromImage As Boolean = False
        Dim iDx As Integer = 0
        Dim recognitionCompleted As Boolean = False
        Dim isRecognized As Boolean = False
        Try
            If oUseThisImage IsNot Nothing Then
                passedFromImage = True
            End If
            ' Clears any earlier result before searching, so a page that no template matches is
            ' left with no recognized config or template.
            PageRecognizedConfig = Nothing
            PageRecognizedTemplate = ""
            ' ToList enumerates a new list rather than the caller's, so the loop is not broken if
            ' the library list is changed during recognition.
            For Each oLib As ThImgRecognitionConfig In oImageRecognitionLibrary.ToList
                If oLib.ConfigEnabled Then
                    ' An empty recognitionTime accepts every config. A config whose own
                    ' RecognitionTime is empty is accepted only when recognitionTime is
                    ' "OnCapture". Any other value must equal the config's RecognitionTime,
                    ' ignoring case. For example, "oncapture" matches a config set to "OnCapture".
                    If recognitionTime = "" OrElse ((oLib.RecognitionTime = "" AndAlso recognitionTime = "OnCapture") OrElse oLib.RecognitionTime = recognitionTime) Then
                        For Each oRule As ThImgRecognitionTemplate In oLib.TemplateList
                            detailedRecognitionInfo = ""
                            ' Checked before each template so a long search can stop between
                            ' templates. RecoStateGet may fill errMsg; if it does not, "RecoState"
                            ' is used so the caller still receives a reason.
                            If Me.DocumentParentGet IsNot Nothing AndAlso Me.DocumentParentGet.BatchParentGet IsNot Nothing AndAlso DocumentParentGet.BatchParentGet.RecoHaltProtection AndAlso RecoStateGet(errMsg) Then
                                If errMsg = "" Then errMsg = "RecoState"
                                Return False
                            End If
                            ' detailedRecognitionInfo was reset just above, so after a failure it
                            ' holds only the reasons for this template.
                            If RecognizePageWithTemplate(oRule, detailedRecognitionInfo, oUseThisImage) Then
                                If isRecognized Then
                                    errMsg = "Two or more templates matched the current page: " & Me.PageRecognizedConfig & "-" & PageRecognizedTemplate & " and " & oLib.ConfigName & "-" & oRule.TemplateName
                                    Return False
                                Else
                                    recognizedConfig = oLib
                                    recognizedTemplate = oRule
                                    isRecognized = True
                                    If recognitionCompleted = False Then
                                        ' On the first match the method returns immediately with
                                        ' the outcome of applying the template, for example field
                                        ' extraction when extractData is True. The Finally block
                                        ' below still runs.
                                        Return RecognizePageSetRecognizedTemplate(recognizedConfig, recognizedTemplate, extractData, oUseThisImage, errMsg)
                                    End If
                                End If
                            End If
                            iDx = iDx + 1
                            Dim actDuration As Integer = DateDiff(DateInterval.Second, partialStartTime, Now)
                            ' The log level is 5 when this template took more than 5 seconds and 6
                            ' otherwise; the fourth argument is 1 once a match has been found.
                            Me.TrackLog("DRALANEX", "cKPage.RecoLibrary", IIf(actDuration > 5, 5, 6), IIf(isRecognized, 1, 0), "Template: " & oLib.ConfigName & "." & oRule.TemplateName & " sec: " & actDuration)
                            partialStartTime = Now
                        Next
                    End If
                End If
            Next
            If isRecognized Then
                'extract data if template recognized or has recognition config
                If Not RecognizePageSetRecognizedTemplate(recognizedConfig, recognizedTemplate, extractData, oUseThisImage, errMsg) Then
                    Return False
                End If
            End If
            ' Reached only when the loop ends without an early return.
            Return isRecognized
        Catch ex As Exception
            errMsg = "ThDocumentPage-RecognizePageUsingLibrary: " & ex.Message
            Functions.ckConfig.trackEx(ex)
            Return False
        Finally
            Try
                ' The fingerprint and zone data computed for the page are dropped, so the next
                ' recognition run computes them afresh.
                oPageFingerPrint = Nothing
                oPageFingerPrintColorDist = Nothing
                oImageZones = Nothing
                PageRecognizedAnalized = True
                timeConsumed = DateDiff(DateInterval.Second, startTime, Now)
                PageRecognizedTimeConsumed = timeConsumed
                ' The bitmap is disposed only when the caller passed none and a check loaded one
                ' through the ByRef parameter, so an image the caller owns is never disposed here.
                If passedFromImage = False AndAlso oUseThisImage IsNot Nothing Then
                    oUseThisImage.Dispose()
                End If
                If iDx > 0 Then
                    ' The summary log line is written only if at least one template was tested.
                    Me.TrackLog("DRALANEX", "cKPage.RecoLibrary", 6, IIf(RecognizePageWithLibrary, 1, 0), "All " & recognitionTime & ": sec: " & timeConsumed)
                End If
            Catch ex As Exception
                Call Functions.ckConfig.trackEx(ex)
            End Try
        End Try
    End Function
    '17.06.13
    Public Function RecognizePageWithConfigName(ByVal libraryName As String, _
                                                Optional ByVal extractData As Boolean = True, _
                                                Optional ByRef oUseThisImage As System.Drawing.Bitmap = Nothing, _
                                                Optional ByVal errMsg As String = "") As Boolean
        Dim releaseImage As Boolean
        Try
            Dim dummyString As String = ""
            ' Looks up a single config by name through the batch that owns the page's document, so
            ' the page must have a parent document with a parent batch.
            Dim oConfigGot As ThImgRecognitionConfig = Me.DocumentParentGet.BatchParentGet.RecognitionLibraryGet(libraryName)
            If oConfigGot Is Nothing Then
                errMsg = "Library " & libraryName & " not found"
                Me.TrackLog("DRALANEX", "ckPage.RecoLibraryName", 1, 1, errMsg)
                Return False
            End If
            Dim oListGot As New List(Of ThImgRecognitionConfig)
            oListGot.Add(oConfigGot)
            ' The config is wrapped in a one-item list and passed an empty recognitionTime, so its
            ' RecognitionTime filter is skipped. The matched config and template are not passed
            ' back to the caller.
            Return RecognizePageWithLibrary(oListGot, "", Nothing, Nothing, dummyString, extractData, oUseThisImage, errMsg)
        Catch ex As Exception
            Call Functions.ckConfig.trackEx(ex)
            Return False
        Finally
            If releaseImage Then
                oUseThisImage.Dispose()
                oUseThisImage = Nothing
            End If
        End Try
    End Function


    'Given a specific field NAME access document's field list, search for a specific FIELD VALUE, if the value matches return true
    '15.11.12
    Public Function RecognizePageByFieldMatch(ByVal fieldName As String, ByVal fieldValue As String) As Boolean
        If Me.DocumentParentGet IsNot Nothing Then
            Dim curFieldValue As String
            ' Reads the named field's value for this page's position within the parent document.
            curFieldValue = Me.DocumentParentGet.FieldGetValue(fieldName, Me.PageOrder)
            ' "(IsNull)" matches an empty value and "(IsNotNull)" matches any non-empty value.
            ' These markers are tested before the list form, so they are never split on "|".
            If fieldValue = "(IsNull)" Then
                If curFieldValue = "" Then
                    Return True  'is null and I expected null
                Else
                    Return False
                End If
            ElseIf fieldValue = "(IsNotNull)" Then
                If curFieldValue <> "" Then
                    Return True  'I expected value and I have value
                Else
                    Return False
                End If
            ElseIf InStr(fieldValue, "|") > 0 Then
                ' Both strings are wrapped in pipes so that only whole entries match. For example,
                ' fieldValue "A|B" with current value "b" tests whether "|A|B|" contains "|b|",
                ' which is True because comparison ignores case. An empty current value matches
                ' only when the list has an empty entry, such as "A||B".
                If InStr("|" & fieldValue & "|", "|" & curFieldValue & "|") > 0 Then
                    Return True 'I expected in list and I am in list
                Else
                    Return False
                End If
            ElseIf fieldValue = curFieldValue Then
                ' A plain value must equal the field value exactly, apart from case. If the page
                ' has no parent document, the function falls through and returns the Boolean
                ' default, False.
                Return True
            Else
                Return False
            End If
        End If
    End Function

    '12.12.14
    Public Function RecognizePageWithTemplate(ByVal oThImgRecognitionRules As ThImgRecognitionTemplate, _
                                              Optional ByRef sDetailedResult As String = "", _
                                              Optional ByRef oUseThisImage As System.Drawing.Bitmap = Nothing, _
                                              Optional ByVal errMsg As String = "") As Boolean
        Dim tmpDec As Decimal
        Try
            'Uses barcodes and field values, to recognize 
            If oThImgRecognitionRules.BarcodeMatchingFieldName <> "" Then
                ' An empty value list is replaced on the template object itself, so the
                ' "(IsNotNull)" default remains on the template for later calls.
                If String.IsNullOrEmpty(oThImgRecognitionRules.BarcodeMatchingFieldValues) Then
                    'no value given get always not null
                    oThImgRecognitionRules.BarcodeMatchingFieldValues = "(IsNotNull)"
                End If

                If RecognizePageByFieldMatch(oThImgRecognitionRules.BarcodeMatchingFieldName, oThImgRecognitionRules.BarcodeMatchingFieldValues) = False Then
                    sDetailedResult = sDetailedResult & "BarcodeMatching failed: " & oThImgRecognitionRules.BarcodeMatchingFieldName & vbCrLf
                    Return False
                End If
            End If

            'Uses barcodes and field values, to recognize 
            If oThImgRecognitionRules.FieldMatchingFieldName <> "" Then
                If RecognizePageByFieldMatch(oThImgRecognitionRules.FieldMatchingFieldName, oThImgRecognitionRules.FieldMatchingFieldValues) = False Then
                    sDetailedResult = sDetailedResult & "FieldMatching failed: " & oThImgRecognitionRules.FieldMatchingFieldName & vbCrLf
                    Return False
                End If
            End If

            'Page Number
            If oThImgRecognitionRules.PageNumberMatching > 0 Then
                ' PageNumberMatching is compared with PageOrder, so a value of 0 or less disables
                ' this check.
                If PageOrder <> oThImgRecognitionRules.PageNumberMatching Then
                    sDetailedResult = sDetailedResult & "Page Order Recognition Failed: " & _
                        "Page No: " & PageOrder & " " & _
                        " Required Page No: " & CStr(oThImgRecognitionRules.PageNumberMatching) & vbCrLf
                    Return False
                Else
                    sDetailedResult = "Page Order Ok "
                End If
            End If

            'GlobalBytesMatchingLvl
            If oThImgRecognitionRules.GlobalBytesMatchingLvl > 0 Then
                ' Compares the page size in KB with the expected KB in
                ' GlobalBytesMatchingParameter, giving a percentage of closeness. For example,
                ' expected 200 and actual 180 gives 100 - 20/200*100 = 90, which fails when
                ' GlobalBytesMatchingLvl is above 90.
                tmpDec = 100 - (Math.Abs(oThImgRecognitionRules.GlobalBytesMatchingParameter - (Me.PageSize / 1024)) / oThImgRecognitionRules.GlobalBytesMatchingParameter * 100)
                sDetailedResult = sDetailedResult & "Bytes Recognition: " & Math.Round(tmpDec, 2) & " %" & vbCrLf
                If tmpDec < oThImgRecognitionRules.GlobalBytesMatchingLvl Then
                    Return False
                End If
            End If

            'GlobalSizeMatchingLvl
            If oThImgRecognitionRules.GlobalSizeMatchingLvl > 0 Then
                'format: "55,66" is width,height
                Dim params() As String
                ' The parameter is split on "," into width and height; the code reads both parts,
                ' so each must convert to an integer.
                params = Split(oThImgRecognitionRules.GlobalSizeMatchingParameter, ",")
                Dim diff1 As Decimal
                Dim diff2 As Decimal
                ' diff1 and diff2 give how closely the width and the height match, as percentages.
                diff1 = 100 - (Math.Abs(CInt(params(0)) - Me.PageWidth) / CInt(params(0)) * 100)
                diff2 = 100 - (Math.Abs(CInt(params(1)) - Me.PageHeight) / CInt(params(1)) * 100)
                ' The check measures how far the two closeness values differ from each other, so
                ' it tests proportions rather than absolute size. A 900x1800 page against
                ' "1000,2000" gives 90 and 90, so tmpDec is 0 and the page passes. A 1000x1800
                ' page gives 100 and 90, so tmpDec is 10 and the page fails any level above 90.
                tmpDec = Math.Abs((diff1 - diff2) / diff1 * 100)
                If tmpDec > 100 - oThImgRecognitionRules.GlobalSizeMatchingLvl Then
                    sDetailedResult = sDetailedResult & "Size Recognition (Dif%): " & Math.Round(tmpDec, 2) & " %" & vbCrLf
                    Return False
                Else
                    sDetailedResult = sDetailedResult & "Size Recognition (Dif%): " & Math.Round(tmpDec, 2) & " %" & vbCrLf
                End If
            End If

            'FingerPrinting Compare
            If oThImgRecognitionRules.ColorDistributionToleranceLevel > 0 OrElse oThImgRecognitionRules.GlobalZonalMatchingLvl > 0 Then
                ' The fingerprint must be computed before the comparison that reads it from Me; it
                ' is cleared again in RecognizePageWithLibrary's Finally block.
                FingerPrintGet(oUseThisImage)
                Dim fingerBackDetailedRes As String = ""
                If ThImgOps.ThGdip.ImgOpsFingerPrintCompare(oThImgRecognitionRules, Me, tmpDec, fingerBackDetailedRes) = False Then
                    sDetailedResult = sDetailedResult & fingerBackDetailedRes
                    Return False
                Else
                    sDetailedResult = sDetailedResult & fingerBackDetailedRes
                End If
            End If

            'Pattern Matching
            Dim patternFound As Boolean
            Dim arrFoundPosition() As System.Drawing.Rectangle
            For Each pattern In oThImgRecognitionRules.PatternMatching
                ' The bitmap is loaded from PagePath only when a pattern actually needs it. It is
                ' stored ByRef, so later checks and the caller reuse the same image.
                If oUseThisImage Is Nothing Then
                    oUseThisImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                End If
                arrFoundPosition = Nothing
                patternFound = ThOpenCV.ImageSearchPatterns(oUseThisImage, pattern, arrFoundPosition, "")
                If patternFound = False Then
                    sDetailedResult = sDetailedResult & "Pattern Recognition: " & pattern & " Not Found!"
                    Return False
                Else
                    sDetailedResult = sDetailedResult & "Pattern Recognition: " & pattern & " Found!"
                End If
            Next

            'recognize also with scripting
            If oThImgRecognitionRules.ScriptingMatchingEnabled Then
                If oThImgRecognitionRules.ScriptingMatchingCode <> "" Then
                    Dim recognitionFailed As Boolean = False
                    Dim printerMessage As String = ""
                    ' A script can reject the page in two ways: by setting recognitionFailed, or
                    ' by ScriptingExecute itself returning False. Either way the template is
                    ' rejected.
                    If ScriptingExecute(oThImgRecognitionRules.ScriptingMatchingCode, "TemplateRecognize", False, oUseThisImage, oThImgRecognitionRules, Nothing, recognitionFailed, printerMessage) Then
                        If recognitionFailed Then
                            sDetailedResult = sDetailedResult & "Scripting: NotMatched! " & printerMessage & vbCrLf
                            Return False
                        Else
                            sDetailedResult = sDetailedResult & "Scripting: OK! " & printerMessage & vbCrLf
                        End If
                    Else
                        recognitionFailed = True
                    End If

                    If recognitionFailed Then
                        sDetailedResult = sDetailedResult & "Scripting: NotMatched! " & printerMessage & vbCrLf
                        Return False
                    End If
                End If
            End If

            'BagsOfWords Matching
            If oThImgRecognitionRules.BagsOfWordsMatchingLvl > 0 Then
                Dim matchDetailedResult As String = ""
                ' The Boolean result is not checked; only the score left in tmpDec is compared
                ' with the level.
                RecognizePageWithBagsOfWords(oThImgRecognitionRules, tmpDec, matchDetailedResult, False, oUseThisImage, errMsg)
                sDetailedResult = sDetailedResult & matchDetailedResult & vbCrLf
                If tmpDec < oThImgRecognitionRules.BagsOfWordsMatchingLvl Then Return False
            End If

            'Similarity Matching
            If oThImgRecognitionRules.SimilarityMatchingLvl > 0 Then
                Dim detailResult = ""
                ' Resetting tmpDec means that if the similarity call fails before it sets a score,
                ' the check sees 0 and rejects the template, instead of reusing an earlier check's
                ' score.
                tmpDec = 0
                RecognizePageWithTextSimilarity(oThImgRecognitionRules.SimilarityMatchingExtractMode, oThImgRecognitionRules.SimilarityMatchingExtractLanguage, oThImgRecognitionRules.SimilarityMatchingWords, tmpDec, detailResult, oUseThisImage, errMsg)
                sDetailedResult = sDetailedResult & detailResult & vbCrLf
                If tmpDec < oThImgRecognitionRules.SimilarityMatchingLvl Then
                    Return False
                End If
            End If

            'OCR Field
            If oThImgRecognitionRules.GlobalOCRMatchingLvl > 0 Then
                tmpDec = RecognizePageWithOcrFields(oThImgRecognitionRules, oUseThisImage, "")
                sDetailedResult = sDetailedResult & "OCR Field Recognition: " & tmpDec & " %" & vbCrLf
                ' The OCR score is compared as a percentage from 0 to 100, the same scale as
                ' GlobalOCRMatchingLvl.
                If tmpDec < oThImgRecognitionRules.GlobalOCRMatchingLvl Then  'returns %: 0..100
                    Return False
                End If
            End If

            ' The event is raised only after every enabled check has passed.
            RaiseEvent PageRecognized(Me.PageOrder, oThImgRecognitionRules.TemplateName)
            Return True

        Catch ex As Exception
            sDetailedResult = sDetailedResult & vbCrLf & vbCrLf & "ERROR: |ThDocPage|RecognizePage: " & ex.Message
            Functions.ckConfig.trackEx(ex)
            Return False
        End Try
    End Function


    Public Function RecognizePageWithTextSimilarity(ByVal extractMode As String, ByVal extractLanguage As String, ByVal baseText As String, ByRef matchingLvl As Decimal, ByRef detailResult As String, Optional ByRef oUseThisImage As System.Drawing.Bitmap = Nothing, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim ocrText As String = ""
            Dim extractText As String = ""
            ' extractMode: HOCR, OCR, Text, Hybrid
            If Not Me.ExtractData("", extractLanguage, extractMode, "", Nothing, Nothing, "", extractText, ocrText, "", oUseThisImage, errMsg, "", Nothing) Then
                errMsg = "Error extacting data from page: " & errMsg
                detailResult = "Error"
                Return False
            End If

            Dim matchingScore As New alreTra.ckTextSimilarity.MatchsMaker(baseText, extractText)
            ' The score is multiplied by 100 so that it is on the same percentage scale as
            ' SimilarityMatchingLvl. For example, a score of 0.82 becomes 82.
            matchingLvl = matchingScore.Score * 100
            ' CInt rounds only the displayed value; matchingLvl keeps its fractional part for the
            ' comparison in RecognizePageWithTemplate.
            detailResult = "TextSimilarity Lvl: " & CInt(matchingLvl) & " %"

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Functions.ckConfig.trackEx(ex)
            detailResult = "Error: " & errMsg
            Return False
        End Try
    End Function

End Class
