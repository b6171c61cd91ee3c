' Runs a pipeline of text cleanup rules over a stream, which may first be replaced by the text of
' a recognized page zone, and rewrites the stream one rule at a time. It returns True when the
' pipeline completes or is finalized, and False on cancel, error or stop. Each rule string is
' split into a function name and parameters, and field references in the parameters are resolved.
' A large Select Case then dispatches the rule: text edits, loading page or document text, field
' reads and writes, word lookups, zone relocation, database matching and cloud service calls. Any
' other name goes to boxOfRules.ExecuteRule. Every rule appends a ckRuleExecResult, which
' If/IfError skipping relies on, and flags set by ErrorHandling are applied in Finally when the
' result is False. Option Compare Text makes Select Case, =, Like and InStr comparisons
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports alreTra

Partial Public Class ThOCRLib
    ''' <summary>
    ''' Returns the selected tokens of a test stream, after applying all cleanup rules.
    ''' </summary>
    ''' <param name="textStream">
    ''' Text Stream is the text to cleanup as a result of the preceding tokens.
    ''' The cleanUpRules is executed as a sequence of commands that individually alter the tokens. 
    ''' </param>
    ''' <param name="cleanUpRules">
    ''' The cleanUpRules is executed as a sequence of commands that individually alter the tokens. 
    ''' </param>
    ''' <param name="cleanUpScripting">Code running over the embeded interpreter to get a final Result.Value</param>
    Public Shared Function StringCleanUp(ByRef ruleContext As rulesContext, ByRef textStream As String, extractArea As String, cleanUpRules As IList(Of String), cleanUpScripting As String, ByRef errMsg As String, Optional ByRef candidateList As String = "", Optional ByRef CleanUpRuleExecResults As List(Of ckRuleExecResult) = Nothing) As Boolean

        ' Declared outside the loop and filled inside the parameter Try below. If that Try throws,
        ' the array from the previous rule stays in place; on the very first rule it stays
        ' Nothing.
        Dim parms() As String

        ' Snapshot of the starting stream, or of the zone text once it replaces it below.
        ' LoadTextPage with no parameters restores the stream to this value.
        Dim streamAux As String = textStream
        Dim txtFunction As String = ""
        Dim txtParms As String = ""
        ' Set by the first ErrorTracking parameter and handed to every StringRuleErrorProcess
        ' call.
        Dim scriptError As Boolean = False
        ' When True, a False result halts the parent batch in Finally. Set by the fourth
        ' ErrorHandling parameter.
        Dim articleNumberError As Boolean = False
        ' Passed as the last argument to most StringRuleErrorProcess calls; If/IfError pass True
        ' there instead. Set by the first ErrorHandling parameter.
        Dim saveInField As Boolean = False
        ' When True, a False result sets RecoHalt on the page in Finally. Set by the second
        ' ErrorHandling parameter.
        Dim showErrorInField As Boolean = False
        ' When True, a False result sets RecoHalt on the parent document in Finally. Set by the
        ' third ErrorHandling parameter.
        Dim dontValidate As Boolean = False
        ' Field name given as the second ErrorTracking parameter and passed along on every error
        ' path.
        Dim errorTrackingField As String = ""
        ' Holds the raw text of the rule being run, so the outer Catch can put the failing rule
        ' into errMsg.
        Dim currentScriptingError As String = ""
        ' Read only in Finally: when non-empty it replaces errMsg and becomes the halt message on
        ' page, document or batch. Here it is only passed to StringRuleErrorProcess.
        Dim notActiveScriptError As String = ""
        ' Set by the Finalize family of rules. It is tested at the top of the loop, so the
        ' finalizing rule still records its StreamAfter, but no later rule is recorded or run.
        Dim blnFinalize As Boolean = False
        ' Receives the match found by TryExtractMostRepeatedMatch for KeepMaskRepeated.
        Dim arg01 As String
        ' Object staging variable for MaskSpecialCharacters. The result is copied back into the
        ' parameter array element.
        Dim aValue As Object
        ' Filled by ObjGetClosest in the Locate rules; its trimmed ReadString becomes the stream.
        Dim hocrValue As Object
        ' Passed to ScriptingExecute along with the scripting code.
        Dim scriptLineNumber As Integer
        ' Passed to boxOfRules.ExecuteRule for rules not handled in this Select Case.
        Dim cond01 As Boolean

        Try
            ' The ByRef list is replaced with a new one, not appended to, so each call reports
            ' only the rules of this run.
            CleanUpRuleExecResults = New List(Of alreTra.ckRuleExecResult)

            ' An empty area means the whole page in this "0,0,10000,10000" form. The same default
            ' is used when a Locate rule gives an empty search region.
            If extractArea = "" Then extractArea = "0,0,10000,10000"
            ' positionInPage is the zone used for reading text. It is also the default search area
            ' for the Locate rules, and AreaRelocate rules shift it in place, so later rules see
            ' the moved zone.
            Dim positionInPage As Drawing.Rectangle = ThImgOps.ThGdip.DralanexStringToRectangle(extractArea)

            ' The caller's stream is replaced by the zone text only when a recognized page with
            ' lines exists and the rectangle has a positive width and height. Because textStream
            ' is ByRef, the caller sees this zone text even when no rules follow.
            If (Not ruleContext.ckRecoPage Is Nothing) AndAlso (ruleContext.ckRecoPage.PageLines.Count > 0) AndAlso positionInPage.Size.Width > 0 AndAlso positionInPage.Size.Height > 0 Then
                textStream = ruleContext.ckRecoPage.GetLines2TXTFromZone(positionInPage)
                streamAux = textStream
            End If

            ' With no rules the function returns True straight away. candidateList and the exec
            ' result list are left as they are, apart from the list having been reset above.
            If cleanUpRules Is Nothing OrElse cleanUpRules.Count = 0 Then Return True

            ' cleanupRuleNo is the zero-based index of the rule in cleanUpRules and in
            ' CleanUpRuleExecResults. PreviousIFjump is compared with that index: every rule
            ' numbered below it is skipped.
            Dim cleanupRuleNo As Integer = 0
            Dim PreviousIFjump As Integer = 0
            For Each rule As String In cleanUpRules

                ' Checked before the rule is recorded, so rules after a finalizing one leave no
                ' exec result at all.
                If blnFinalize Then Exit For

                ' A Nothing stream is normalised to "". Otherwise non-ASCII escaping runs before
                ' every rule, so each rule, and StreamBefore, sees the escaped text.
                If textStream Is Nothing Then
                    textStream = ""
                Else
                    textStream = Functions.ckConfig.EscapeNoAsciiCharcters(textStream)
                End If

                currentScriptingError = rule

                ' The result is added to the list before the rule runs. A rule that returns False
                ' or throws therefore still leaves an entry with StreamBefore set, while
                ' StreamAfter is only filled at NextRule or by Cancel.
                Dim cleanupRuleExecResult As New ckRuleExecResult
                cleanupRuleExecResult.RuleNo = cleanupRuleNo
                cleanupRuleExecResult.Rule = rule
                cleanupRuleExecResult.StreamBefore = textStream
                CleanUpRuleExecResults.Add(cleanupRuleExecResult)

                rule = Trim(rule)

                ' The function name is the text before the first "(", and the parameters are the
                ' text between that "(" and the last ")". Scanning backward for the last ")" keeps
                ' nested parentheses in the arguments. Example: Replace("a","b") gives txtFunction
                ' Replace and txtParms "a","b".
                If rule.Contains("(") Then
                    txtFunction = rule.Substring(0, InStr(rule, "(", vbTextCompare) - 1).Trim
                    Dim parameterEndAt As Integer = 0
                    For BucleFor As Integer = Len(rule) To 0 Step -1
                        If (Mid(rule, BucleFor, 1) = ")") Then
                            parameterEndAt = BucleFor
                            Exit For
                        End If
                    Next
                    ' The first Substring cuts off the last ")" and everything after it. The
                    ' second starts at the 1-based position of "(" used as a 0-based index, which
                    ' is the character just after "(". For Replace("a","b") the last ")" is at 16
                    ' and "(" at 8, leaving "a","b".
                    txtParms = rule.Substring(0, parameterEndAt - 1).Substring(InStr(rule, "(", vbTextCompare))
                Else
                    txtFunction = rule.Trim
                    txtParms = ""
                End If

                cleanupRuleExecResult.Statement = txtFunction

                ' Rules inside a jumped If block are marked NoExec and go straight to NextRule.
                ' They keep the stream unchanged and skip parameter resolution, but still take a
                ' rule number.
                If PreviousIFjump > 0 AndAlso cleanupRuleNo < PreviousIFjump Then
                    cleanupRuleExecResult.Status = "NoExec"
                    GoTo NextRule
                End If

                Try
                    ' "/," is swapped for a placeholder first, so an escaped comma is not treated
                    ' as a separator. The separator and the text start and end marks come from the
                    ' rule context.
                    Dim parmList As List(Of String) = Functions.ckConfig.ExtractParms(Replace(txtParms, "/,", "%%comma%%"), ruleContext.ruleParamSeparator, ruleContext.ruleParamTxtStart, ruleContext.ruleParamTxtEnd)
                    ' A Nothing result becomes an empty list, so the parms.Any and parms.Count
                    ' checks further down see zero parameters instead of failing.
                    If parmList Is Nothing Then parmList = New List(Of String)
                    parms = parmList.ToArray

                    Dim parmsCount As Integer = parms.Count - 1
                    For parmsWalker As Integer = 0 To parmsCount
                        ' Only a parameter that contains both "%%[" and "]%%", on a page with a
                        ' parent document, is resolved against that document's fields for this
                        ' page's order. A Nothing result becomes "". Without a parent document the
                        ' text stays literal.
                        If InStr(parms(parmsWalker), "%%[", vbTextCompare) > 0 AndAlso InStr(parms(parmsWalker), "]%%", vbTextCompare) > 0 AndAlso Not ruleContext.ckPage.DocumentParentGet Is Nothing Then
                            parms(parmsWalker) = ruleContext.ckPage.DocumentParentGet.FieldDecipherStringSecure(parms(parmsWalker), ruleContext.ckPage.PageOrder, "%%[", "]%%", "")
                            If parms(parmsWalker) = Nothing Then parms(parmsWalker) = ""
                        End If
                        ' Every parameter passes through MaskSpecialCharacters via the Object
                        ' variable, and the result is stored back into the array.
                        aValue = parms(parmsWalker) : MaskSpecialCharacters(aValue) : parms(parmsWalker) = aValue
                    Next

                    ' With exactly one parameter, txtParms is replaced by that processed value, so
                    ' rules that read txtParms get the resolved text. With several parameters,
                    ' txtParms keeps the raw text between the parentheses.
                    If parms.Count = 1 Then txtParms = parms(0)
                Catch ex As Exception

                End Try

                ' The run state is checked before each rule is dispatched. A False answer ends the
                ' pipeline with False, so the Finally block applies the halt flags.
                If Not ruleContext.checkRunning(errMsg) Then Return False

                ' Each Case lists Spanish and English aliases. Under Option Compare Text the names
                ' match regardless of case, so "replace" selects the Replace case.
                Select Case txtFunction
                    ' Up to four positional flags, each switched on by "1" or "TRUE" in any case.
                    ' The flags only ever turn on: a later ErrorHandling(0) does not clear them.
                    ' Example: ErrorHandling(1,0,1) sets saveInField and dontValidate.
                    Case "ManejoErrores", "ErrorHandling"
                        If parms.Any Then
                            If parms(0) = "1" OrElse parms(0).ToUpper = "TRUE" Then saveInField = True
                        End If
                        If parms.Length > 1 Then
                            If parms(1) = "1" OrElse parms(1).ToUpper = "TRUE" Then showErrorInField = True
                        End If
                        If parms.Length > 2 Then
                            If parms(2) = "1" OrElse parms(2).ToUpper = "TRUE" Then dontValidate = True
                        End If
                        If parms.Length > 3 Then
                            If parms(3) = "1" OrElse parms(3).ToUpper = "TRUE" Then articleNumberError = True
                        End If
                    ' Enables scriptError when the first parameter is "1" or "TRUE", and stores
                    ' the second parameter as the tracking field. Both are forwarded on every
                    ' error path after this rule.
                    Case "TrackeoErrores", "ErrorTracking"
                        If parms.Any Then
                            If parms(0) = "1" OrElse parms(0).ToUpper = "TRUE" Then scriptError = True
                        End If
                        If parms.Length > 1 Then
                            errorTrackingField = parms(1)
                        End If
                    ' With parameters, the page text is extracted again. The parameters are the
                    ' model, the language, the zone and an optional "|"-separated cleanup list
                    ' that ExtractData applies. With no parameters the stream is restored to the
                    ' zone text taken at entry. Defaults: model PDFSmartLayerSorted+OCR, language
                    ' spa, whole page.
                    Case "CargarTextoPagina", "CargarTodoTextoReconocido", "LoadTextPage"
                        Dim globalModel As String = "PDFSmartLayerSorted+OCR"
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        Dim cleanUpList As String = ""
                        If txtParms <> "" Then
                            If parms.Any Then globalModel = parms(0)
                            If parms.Count > 1 Then globalLanguage = parms(1)
                            ' The zone is written with "|" so it survives the comma split of the
                            ' rule parameters. "Per|0|0|5000|2000" becomes "Per,0,0,5000,2000".
                            If parms.Count > 2 Then positionInSource = Replace(parms(2), "|", ",")
                            If parms.Count > 3 Then cleanUpList = parms(3)
                            Dim cleanUpRulesX As New List(Of String)
                            If cleanUpList <> "" Then
                                For Each item As String In Split(cleanUpList, "|", , vbTextCompare)
                                    cleanUpRulesX.Add(item)
                                Next
                            End If
                            Dim strFinalText As String = ""
                            If Not ruleContext.ckPage.ExtractData(positionInSource, globalLanguage, globalModel, "", cleanUpRulesX, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing) Then
                                ' When StringRuleErrorProcess returns True the whole pipeline
                                ' stops with False. Otherwise the rule goes on and the stream
                                ' takes whatever strFinalText holds, possibly "". The same
                                ' convention holds at every StringRuleErrorProcess call.
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                            textStream = strFinalText
                        Else
                            textStream = streamAux
                        End If
                    ' Same model, language and zone parameters as LoadTextPage, without a cleanup
                    ' list, read from the next page. When there is no next page the stream becomes
                    ' "".
                    Case "CargarTextoPaginaProxima", "LoadTextNextPage"
                        Dim globalModel As String = "PDFSmartLayerSorted+OCR"
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        If txtParms <> "" Then
                            If parms.Any Then globalModel = parms(0)
                            If parms.Count > 1 Then globalLanguage = parms(1)
                            If parms.Count > 2 Then positionInSource = Replace(parms(2), "|", ",")
                        End If
                        If Not ruleContext.ckPage.PageGetNext Is Nothing Then
                            Dim strFinalText As String = ""
                            If Not ruleContext.ckPage.PageGetNext.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                            textStream = strFinalText
                        Else
                            textStream = ""
                        End If
                    ' Mirror of LoadTextNextPage for the previous page. When there is no previous
                    ' page the stream becomes "".
                    Case "CargarTextoPaginaPrevia", "LoadTextPrevPage"
                        Dim globalModel As String = "PDFSmartLayerSorted+OCR"
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        If txtParms <> "" Then
                            If parms.Any Then globalModel = parms(0)
                            If parms.Count > 1 Then globalLanguage = parms(1)
                            If parms.Count > 2 Then positionInSource = Replace(parms(2), "|", ",")
                        End If
                        If Not ruleContext.ckPage.PageGetPrevious Is Nothing Then
                            Dim strFinalText As String = ""
                            If Not ruleContext.ckPage.PageGetPrevious.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                            textStream = strFinalText
                        Else
                            textStream = ""
                        End If
                    ' The current page is always extracted first and its failure is not checked.
                    ' When a next page exists, the stream becomes current text, a space, then next
                    ' page text; otherwise it is the current text alone.
                    Case "CargarTextoPaginaProximaSumar", "LoadTextNextPageAdd"
                        Dim globalModel As String = "PDFSmartLayerSorted+OCR"
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        If txtParms <> "" Then
                            If parms.Any Then globalModel = parms(0)
                            If parms.Count > 1 Then globalLanguage = parms(1)
                            If parms.Count > 2 Then positionInSource = Replace(parms(2), "|", ",")
                        End If
                        Dim strFinalText As String = ""
                        ruleContext.ckPage.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing)
                        textStream = strFinalText
                        If Not ruleContext.ckPage.PageGetNext Is Nothing Then
                            Dim strFinalTextNext As String = ""
                            If Not ruleContext.ckPage.PageGetNext.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalTextNext, "", "", Nothing, errMsg, "", Nothing) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                            textStream = strFinalText & " " & strFinalTextNext
                        End If
                    ' The previous page's text is placed before the current page's, joined by one
                    ' space, so the result follows page order.
                    Case "CargarTextoPaginaPreviaSumar", "LoadTextPrevPageAdd"
                        Dim globalModel As String = "PDFSmartLayerSorted+OCR"
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        If txtParms <> "" Then
                            If parms.Any Then globalModel = parms(0)
                            If parms.Count > 1 Then globalLanguage = parms(1)
                            If parms.Count > 2 Then positionInSource = Replace(parms(2), "|", ",")
                        End If
                        Dim strFinalText As String = ""
                        ruleContext.ckPage.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing)
                        textStream = strFinalText
                        If Not ruleContext.ckPage.PageGetPrevious Is Nothing Then
                            Dim strFinalTextPrev As String = ""
                            If Not ruleContext.ckPage.PageGetPrevious.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalTextPrev, "", "", Nothing, errMsg, "", Nothing) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                            textStream = strFinalTextPrev & " " & strFinalText
                        End If
                    ' Appends every page's text with no separator. A fourth parameter caps the
                    ' size in tokens counted by ckOpenAI.TokenCount. The check runs after each
                    ' page is added, so the result can exceed the cap by the last page. A
                    ' non-numeric cap throws into the outer Catch.
                    Case "CargarTextoDocumentoCompleto", "LoadTextCompleteDocument"
                        Dim globalModel As String = "PDFSmartLayerSorted+OCR"
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        Dim maxLenOut As Integer = 0
                        If txtParms <> "" Then
                            If parms.Any Then globalModel = parms(0)
                            If parms.Count > 1 Then globalLanguage = parms(1)
                            If parms.Count > 2 Then positionInSource = Replace(parms(2), "|", ",")
                            If parms.Count > 3 Then maxLenOut = parms(3)
                        End If
                        Dim ThisDocument As ThDocument = ruleContext.ckPage.DocumentParentGet
                        Dim historyTxt As String = ""
                        ' Without a parent document the stream is left as it was.
                        If Not ThisDocument Is Nothing Then
                            For Each item As ThDocumentPage In ThisDocument.Pages
                                Dim strFinalText As String = ""
                                If Not item.ExtractData(positionInSource, globalLanguage, globalModel, "", Nothing, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing) Then
                                    If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                                End If
                                historyTxt = historyTxt & strFinalText
                                If maxLenOut > 0 Then
                                    If Functions.ckOpenAI.TokenCount(historyTxt, "") > maxLenOut Then
                                        Exit For
                                    End If
                                End If
                            Next
                            textStream = historyTxt
                        End If
                    ' The first parameter is the metadata layer; anything from the first "-" on is
                    ' dropped, so "11-OCR" becomes "11". The language comes from the second
                    ' parameter and a third one overrides it. On success the text is extracted
                    ' again with model PDFSmartLayerSorted and taken from the ninth ExtractData
                    ' argument.
                    Case "SetearCapaPDFConNuevoOCR", "PDFSmartLayerSetFromOCR"
                        Dim metadataLayer As String = "1"
                        Dim globalLanguage As String = "spa"
                        If parms.Any Then
                            metadataLayer = parms(0)
                            If metadataLayer.Contains("-") Then
                                metadataLayer = metadataLayer.Substring(0, InStr(metadataLayer, "-", vbTextCompare) - 1)
                            End If
                        End If
                        If parms.Count > 1 Then globalLanguage = parms(1)
                        If parms.Count > 2 Then globalLanguage = parms(2)
                        If ruleContext.ckPage.PDFSmartLayerSetFromOcr(globalLanguage, metadataLayer, errMsg) Then
                            Dim cleanText As String = ""
                            ruleContext.ckPage.ExtractData("", globalLanguage, "PDFSmartLayerSorted", "", Nothing, Nothing, Nothing, "", cleanText, "", Nothing, errMsg, "", Nothing)
                            textStream = cleanText
                        Else
                            ' This inverted form keeps the same convention: a False answer
                            ' continues with the next rule, and a True answer returns False.
                            If Not StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                            Return False
                        End If
                    ' txtParms is used as a case-sensitive regex with a five-second timeout. Each
                    ' non-empty match adds to its counter in ruleContext.candidates, and the
                    ' stream itself is left unchanged. A timeout throws into the outer Catch.
                    Case "CandidatosAgregarPorMascaraRegEx", "CandidatesAddByMaskRegEx"
                        For Each itemRegex As Match In Regex.Matches(textStream, txtParms, RegexOptions.None, TimeSpan.FromSeconds(5))
                            If itemRegex.Success AndAlso itemRegex.Value <> "" Then IncrementFieldCounter(ruleContext.candidates, itemRegex.Value)
                        Next
                    ' Candidate names are joined with "," by default, or with "|" when any
                    ' parameter is given. The list replaces the stream.
                    Case "CandidatosListar", "CandidateGetList"
                        Dim itemSeparator As String = ","
                        If txtParms <> "" Then
                            itemSeparator = "|"
                        End If
                        textStream = ""
                        For Each item As ThFieldValue In ruleContext.candidates
                            textStream = textStream & If(textStream = "", "", itemSeparator) & item.FieldName
                        Next
                    Case "CandidatosLimpiar", "CandidateClear"
                        ruleContext.candidates.Clear()
                    ' The whole current stream is added as a candidate through
                    ' IncrementFieldCounter.
                    Case "CandidatoProponer", "CandidatePropose"
                        IncrementFieldCounter(ruleContext.candidates, textStream)
                    ' The parameter is a 1-based rank turned into a 0-based index. Empty text,
                    ' non-numeric text and values below 1 all give index 0. Example: "2" gives 1,
                    ' and "abc" gives Val 0, then -1, then 0.
                    Case "CandidatoPromover", "CandidateElect"
                        Dim pos As Integer
                        If txtParms = "" Then pos = 0 Else pos = CInt(Val(txtParms) - 1)
                        If pos < 0 Then pos = 0
                        GetMostFrequentField(ruleContext.candidates, pos, textStream)
                    ' parms(0) is required; without parameters the indexing throws into the outer
                    ' Catch. parms(1) picks the extraction type, default "date", and "RegexDate"
                    ' switches to StringRegexCaptureDate. parms(2) to parms(4) are the SelectData
                    ' criteria, with select1 defaulting to "First".
                    Case "CapturarFecha", "CaptureDate"
                        Dim lgg As String = parms(0)

                        Dim language As String = "date"
                        If parms.Count > 1 Then language = parms(1)

                        Dim select1 As String = "First"
                        If parms.Count > 2 Then
                            select1 = parms(2)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 3 Then
                            select2 = parms(3)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 4 Then
                            select3 = parms(4)
                        End If

                        Dim results As List(Of ExtractionResult)
                        If language = "RegexDate" Then
                            Call StringRegexCaptureDate(lgg, textStream, results, errMsg)
                        Else
                            results = ExtractionEngine.ExtractData(lgg, textStream, language, errMsg)
                        End If

                        textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)
                    ' Runs the extraction engine with the fixed type "email". The optional
                    ' parameters are language, default "en", and then the three SelectData
                    ' criteria.
                    Case "CapturarMails", "CaptureMails"
                        Dim language As String = "en"
                        If parms.Any Then
                            language = parms(0)
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 1 Then
                            select1 = parms(1)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 2 Then
                            select2 = parms(2)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 3 Then
                            select3 = parms(3)
                        End If

                        Dim pattern As String = "email"
                        Dim results As List(Of ExtractionResult) = ExtractionEngine.ExtractData(language, textStream, pattern, errMsg)
                        textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)
                    ' Same parameter layout as CaptureMails, with the fixed extraction type "URL".
                    Case "CapturarURLs", "CaptureURLS"
                        Dim language As String = "en"
                        If parms.Any Then
                            language = parms(0)
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 1 Then
                            select1 = parms(1)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 2 Then
                            select2 = parms(2)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 3 Then
                            select3 = parms(3)
                        End If

                        Dim pattern As String = "URL"
                        Dim results As List(Of ExtractionResult) = ExtractionEngine.ExtractData(language, textStream, pattern, errMsg)
                        textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)
                    Case "CapturarCUITCUILArgentino", "CaptureCUITCUILArgentino"
                        Dim regextStream As String = "TODO"
                        If parms.Any Then
                            regextStream = parms(0)
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 1 Then
                            select1 = parms(1)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 2 Then
                            select2 = parms(2)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 3 Then
                            select3 = parms(3)
                        End If

                        Dim resultsCuilCuitNumber As List(Of ExtractionResult)
                        If StringRegexCaptureCUIL(regextStream, textStream, resultsCuilCuitNumber, errMsg) Then
                            textStream = ExtractionEngine.SelectData(resultsCuilCuitNumber, textStream, select1, select2, select3, errMsg)
                        Else
                            textStream = ""
                        End If
                    ' Runs only on a non-empty stream, so an empty stream stays empty. A failed
                    ' capture clears it; otherwise SelectData picks among the results.
                    Case "CapturarRFCMexico", "CaptureRFCMexico"
                        Dim regextStream As String = "TODO"
                        If parms.Any Then
                            regextStream = parms(0)
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 1 Then
                            select1 = parms(1)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 2 Then
                            select2 = parms(2)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 3 Then
                            select3 = parms(3)
                        End If

                        If textStream <> "" Then

                            Dim results As List(Of ExtractionResult)
                            If StringRegexCaptureRfc(regextStream, textStream, results, errMsg) Then
                                textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)
                            Else
                                textStream = ""
                            End If
                        End If

                    ' Same pattern as CaptureRFCMexico, using StringRegexCaptureRUT.
                    Case "CapturarRUTChileno", "CaptureRUTChileno"
                        Dim regextStream As String = "TODO"
                        If parms.Any Then
                            regextStream = parms(0)
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 1 Then
                            select1 = parms(1)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 2 Then
                            select2 = parms(2)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 3 Then
                            select3 = parms(3)
                        End If

                        If textStream <> "" Then

                            Dim results As List(Of ExtractionResult)
                            If StringRegexCaptureRUT(regextStream, textStream, results, errMsg) Then
                                textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)
                            Else
                                textStream = ""
                            End If

                        End If

                    ' Rebuilds an identifier written as digits followed by a spelled-out check
                    ' digit. Numbers above a threshold are taken, up to three following words are
                    ' read, and the check word becomes a digit. The result is kept only when
                    ' StringCustomChileanRUT2 accepts it. The threshold is 100000, or 50000000
                    ' when the first parameter is "EMPRESA".
                    Case "CapturarRUTChilenoEscrito", "CaptureRUTChilenoWritten"
                        Dim lg As String = "TODO"
                        If parms.Any Then
                            lg = parms(0)
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 1 Then
                            select1 = parms(1)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 2 Then
                            select2 = parms(2)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 3 Then
                            select3 = parms(3)
                        End If

                        If textStream <> "" Then

                            ' Line breaks become spaces, so a check word on the next line is still
                            ' found by WordsAfter.
                            textStream = Replace(textStream, vbCrLf, " ")
                            textStream = Replace(textStream, vbLf, " ")

                            Dim newResults As New List(Of ExtractionResult)
                            Dim results As List(Of ExtractionResult) = ExtractionEngine.ExtractData("es", textStream, "number", errMsg)
                            If results.Count > 0 Then
                                For Each result As ExtractionResult In results
                                    Try
                                        Dim threshold As Integer = 100000
                                        If lg = "EMPRESA" Then
                                            threshold = 50000000
                                        End If
                                        ' Numbers that CInt cannot hold throw, and the per-item
                                        ' Catch skips them without stopping the loop.
                                        If IsNumeric(result.TextSolved) AndAlso CInt(result.TextSolved) > threshold Then

                                            Dim alternatives As New List(Of String)
                                            Dim tokenFound As String = ""

                                            ' Reading starts just after the number's original
                                            ' text, and at most three words are collected.
                                            Call WordsAfter(textStream, result.Start + Len(result.TextOriginal) + 1, 3, alternatives, tokenFound)

                                            If alternatives.Count > 0 Then
                                                Dim posible As String = ""
                                                ' When the first word is GUION or GUIÓN, the word
                                                ' after it is the check digit. Example: "12345678
                                                ' guion cinco" gives CINCO, then 5, then
                                                ' "12345678-5".
                                                If alternatives.Count > 1 AndAlso (UCase(alternatives(0)) = "GUION" OrElse UCase(alternatives(0)) = "GUIÓN") Then
                                                    posible = alternatives(1)
                                                ElseIf alternatives.Count > 2 AndAlso (UCase(alternatives(0)) = "GUION" OrElse UCase(alternatives(0)) = "GUIÓN") Then
                                                    posible = alternatives(2)
                                                Else
                                                    posible = alternatives(0)
                                                End If

                                                ' Commas are removed, and each Spanish digit word is
                                                ' replaced by its digit, after uppercasing.
                                                posible = UCase(Trim(Replace(posible, ",", "")))
                                                posible = Trim(Replace(posible, "CERO", "0"))
                                                posible = Trim(Replace(posible, "UNO", "1"))
                                                posible = Trim(Replace(posible, "DOS", "2"))
                                                posible = Trim(Replace(posible, "TRES", "3"))
                                                posible = Trim(Replace(posible, "CUATRO", "4"))
                                                posible = Trim(Replace(posible, "CINCO", "5"))
                                                posible = Trim(Replace(posible, "SEIS", "6"))
                                                posible = Trim(Replace(posible, "SIETE", "7"))
                                                posible = Trim(Replace(posible, "OCHO", "8"))
                                                posible = Trim(Replace(posible, "NUEVE", "9"))

                                                Dim valueToCheck As String = result.TextSolved & "-" & posible

                                                Dim re As String = ""
                                                If StringCustomChileanRUT2(valueToCheck, re) Then
                                                    result.TextSolved = re
                                                    newResults.Add(result)
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Next
                            Else
                                ' When no number at all is found the stream is cleared. Otherwise
                                ' SelectData runs over the validated results only, which may be an
                                ' empty list.
                                textStream = ""
                            End If

                            If textStream <> "" Then
                                textStream = ExtractionEngine.SelectData(newResults, textStream, select1, select2, select3, errMsg)
                            End If
                        End If
                    Case "BorrarTodo", "CleanStream"
                        textStream = ""
                    ' Clears the stream and records StreamAfter here because it returns before
                    ' NextRule. Returning False lets the Finally block apply any halt flags.
                    Case "Cancelar", "Cancel"
                        textStream = ""
                        cleanupRuleExecResult.Finalized = True
                        cleanupRuleExecResult.StreamAfter = ""
                        Return False
                    ' Uppercases the whole stream.
                    Case "Capitalizar", "Capitalize"
                        textStream = UCase(textStream)
                    ' Both parameters are required. The replacement is case-insensitive, so "abc"
                    ' also replaces "ABC".
                    Case "Reemplazar", "Replace"
                        Dim strToReplace As String = parms(0)
                        Dim replacementStr As String = parms(1)
                        textStream = Replace(textStream, strToReplace, replacementStr, , , vbTextCompare)
                    ' The whole txtParms is the template configuration name. The stream becomes
                    ' the page's PageRecognizedTemplate after recognition.
                    Case "EjecutarReconocimientoDeTemplate", "ExecuteRecognitionTemplate"
                        Dim templateConfigName As String = txtParms
                        ruleContext.ckPage.RecognizePageWithConfigName(templateConfigName, True, Nothing, errMsg)
                        textStream = ruleContext.ckPage.PageRecognizedTemplate
                    ' The first parameter is required and always replaces the stage default.
                    ' PageRecognizedTemplate is cleared first, so a stage that recognizes nothing
                    ' yields "".
                    Case "EjecutarReconocimientoDeTemplates", "ExecuteRecognitionTemplates"
                        Dim recognitionStage As String = "OnPublish"
                        recognitionStage = parms(0)
                        Dim skip As String = ""
                        If parms.Count > 1 Then skip = parms(1)

                        ruleContext.ckPage.PageRecognizedTemplate = ""
                        ruleContext.ckPage.RecognizeStage(recognitionStage, skip, errMsg)

                        textStream = ruleContext.ckPage.PageRecognizedTemplate
                    ' When the script succeeds, the stream stays as ScriptingExecute left it. On
                    ' failure the stream is cleared before StringRuleErrorProcess decides whether
                    ' to stop.
                    Case "EjecutarScripting", "ExecuteScripting"
                        If ScriptingExecute(textStream, ruleContext.ckPage, txtParms, cleanUpScripting, errMsg, scriptLineNumber) Then Exit Select
                        textStream = ""
                        If Not StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                        Return False
                    ' txtParms is the list of characters that KeepCharacters keeps.
                    Case "Conservar", "Keep"
                        Call KeepCharacters(textStream, txtParms)
                    Case "ConservarAlfanumericos", "KeepAlphanumeric"
                        ' The list holds Spanish letters with accented vowels, the space, digits,
                        ' "." and ",".
                        Call KeepCharacters(textStream, "qwertyuiopasdfghjklñzxcvbnmáéíóúÁÉÍÓÚQWERTYUIOPASDFGHJKLÑZXCVBNM 0123456789.,")
                    Case "ConservarNumeros", "KeepNumbers"
                        Call KeepCharacters(textStream, "0123456789.,")
                    Case "ConservarTexto", "KeepText"
                        Call KeepCharacters(textStream, "qwertyuiopasdfghjklñzxcvbnmáéíóúÁÉÍÓÚQWERTYUIOPASDFGHJKLÑZXCVBNM ")
                    ' The first two parameters, start and end markers, are required and read
                    ' before any check. Optional parameters follow: an omit mode, default "0", and
                    ' three SelectData criteria.
                    Case "ConservarTextoEntre", "KeepTextBetween"
                        Dim startTxt As String = parms(0)
                        Dim endTxt As String = parms(1)

                        If txtParms.Count >= 2 Then
                            If Not String.IsNullOrWhiteSpace(textStream) Then

                                Dim omitBitWise As String = "0"
                                If parms.Count > 2 Then omitBitWise = parms(2)

                                Dim select1 As String = "First"
                                If parms.Count > 3 Then
                                    select1 = parms(3)
                                End If

                                Dim select2 As String = ""
                                If parms.Count > 4 Then
                                    select2 = parms(4)
                                End If

                                Dim select3 As String = ""
                                If parms.Count > 5 Then
                                    select3 = parms(5)
                                End If

                                Dim results As List(Of ExtractionResult)
                                ' In the "Standard" mode the markers may hold page field
                                ' references, and they are used as regex text. Omit 0 excludes
                                ' both markers, 1 keeps the start, 2 keeps the end, and 3 keeps
                                ' both. Example: "Total:" and "EUR" on "Total: 12 EUR" with 0
                                ' gives " 12 ".
                                If select1 = "Standard" Then
                                    ReplacePageFieldReferences(startTxt, textStream, ruleContext.ckPage)
                                    ReplacePageFieldReferences(endTxt, textStream, ruleContext.ckPage)

                                    Dim reg As String = "(?<=" & startTxt & ")(.*)(?=" & endTxt & ")"
                                    Select Case omitBitWise
                                        Case "1"
                                            reg = startTxt & "(.*)(?=" & endTxt & ")"
                                        Case "2"
                                            reg = "(?<=" & startTxt & ")(.*)" & endTxt
                                        Case "3"
                                            reg = startTxt & "(.*)" & endTxt
                                    End Select

                                    Dim res As ExtractionResult
                                    results = New List(Of ExtractionResult)
                                    ' "." does not cross line breaks, so each match lies within
                                    ' one line. The greedy ".*" runs to the last end marker on
                                    ' that line.
                                    For Each itemRegex As Match In Regex.Matches(textStream, reg, RegexOptions.None, TimeSpan.FromSeconds(5))
                                        res = New ExtractionResult
                                        res.TextOriginal = itemRegex.value
                                        res.TextSolved = itemRegex.value
                                        res.Start = itemRegex.index
                                        results.Add(res)
                                    Next

                                Else
                                    ' Any other select1 value delegates to ExtractBetween with the
                                    ' same omit mode.
                                    Call ExtractBetween(startTxt, endTxt, omitBitWise, textStream, ruleContext.ckPage, results)
                                End If

                                textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)
                            End If
                        End If
                    ' Keeps the text after the first match of the marker, excluding the marker.
                    ' Example: "Nro: 123" with "Nro:" gives " 123". When the marker is missing the
                    ' stream becomes "".
                    Case "ConservarDesde", "KeepFrom"
                        If InStr(textStream, txtParms, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, InStr(textStream, txtParms, vbTextCompare) + Len(txtParms))
                        Else
                            textStream = ""
                        End If
                    ' The +2 skips the newline itself, which is two characters as a CRLF pair.
                    Case "ConservarDesdeSaltoLinea", "KeepFromNewline"
                        If InStr(textStream, Environment.NewLine, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, InStr(textStream, Environment.NewLine, vbTextCompare) + 2)
                        Else
                            textStream = ""
                        End If
                    ' Like KeepFrom, but the marker stays at the start of the result.
                    Case "ConservarDesdeIncluyendo", "KeepFromIncluding"
                        If InStr(textStream, txtParms, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, InStr(textStream, txtParms, vbTextCompare))
                        Else
                            textStream = ""
                        End If
                    ' Cuts after each occurrence in turn, leaving the text after the last one.
                    ' Example: "a-b-c" with "-" gives "c". The stream becomes "" when the marker
                    ' never occurs.
                    Case "ConservarDesdeUltimo", "KeepFromLast"
                        Dim b As Boolean
                        Do While InStr(textStream, txtParms, vbTextCompare) > 0
                            textStream = Mid(textStream, InStr(textStream, txtParms, vbTextCompare) + Len(txtParms))
                            b = True
                        Loop
                        If Not b Then
                            textStream = ""
                        End If
                    ' Scans backward for the last ASCII or ñ letter and keeps what follows it.
                    ' Example: "Total 123,45" gives " 123,45". The stream becomes "" when it has
                    ' no such letter. The check is case-sensitive, and the list holds both cases.
                    Case "ConservarDesdeUltimoTexto", "KeepSinceFromText"
                        Dim b As Boolean
                        Dim txtKeeps As String = "qwertyuiopasdfghjklñzxcvbnmQWERTYUIOPASDFGHJKLÑZXCVBNM"
                        If textStream IsNot Nothing Then
                            For BucleFor As Integer = textStream.Length To 1 Step -1
                                If txtKeeps.Contains(Mid(textStream, BucleFor, 1)) Then
                                    b = True
                                    textStream = Mid(textStream, BucleFor + 1)
                                    Exit For
                                End If
                            Next
                        End If
                        If Not b Then
                            textStream = ""
                        End If
                    ' Mid with a 1-based start and a length. Example: "ABCDEFG" with (3,2) gives
                    ' "CD".
                    Case "ConservarDesdePosicion", "KeepFromCharPosition"
                        textStream = Mid(textStream, CInt(parms(0)), CInt(parms(1)))
                    Case "ConservarDesdePrimerNumero", "KeepFromFirstNumber"
                        KeepFromCharacters(textStream, "0123456789.,")
                    Case "ConservarDesdePrimerTexto", "KeepFromFirstText"
                        Call KeepFromCharacters(textStream, "qwertyuiopasdfghjklñzxcvbnmQWERTYUIOPASDFGHJKLÑZXCVBNM ")
                    Case "ConservarDesdePrimerCaracteresDeLista", "KeepFromFirstCharacterFromList"
                        KeepFromCharacters(textStream, txtParms)
                    ' Keeps up to and including the first marker. Unlike KeepFrom, a missing
                    ' marker leaves the stream unchanged.
                    Case "ConservarHasta", "KeepUntil"
                        If InStr(textStream, txtParms, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, 1, InStr(textStream, txtParms, vbTextCompare) + Len(txtParms) - 1)
                        End If
                    ' Keeps the text before the first marker. A missing marker leaves the stream
                    ' unchanged.
                    Case "ConservarHastaInicio", "KeepUntilStarts"
                        If InStr(textStream, txtParms, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, 1, InStr(textStream, txtParms, vbTextCompare) - 1)
                        End If

                    Case "ConservarHastaSaltoDeLinea", "KeepUntilNewline", "KeepTillNewline"
                        ' Cuts at the first LF or tab through KeepUntilCharacters, then drops a
                        ' trailing CR left from a CRLF pair.
                        KeepUntilCharacters(textStream, vbLf & vbTab)
                        Try
                            If textStream <> "" AndAlso Asc(Right(textStream, 1)) = 13 Then
                                textStream = Mid(textStream, 1, Len(textStream) - 1)
                            End If
                        Catch ex As Exception

                        End Try
                    ' Keeps the first N lines, split on Environment.NewLine. Example: N=2 on three
                    ' lines keeps the first two joined by a newline. N of 0 or less leaves the
                    ' stream unchanged, and a non-numeric N throws into the outer Catch.
                    Case "ConservarHastaLineaNumero", "KeepUntilLineNo"
                        If CInt(txtParms) > 0 Then
                            Dim res As String = ""
                            Dim lines() As String = Split(textStream, Environment.NewLine)
                            For BucleFor As Integer = 0 To lines.Length - 1
                                If BucleFor >= CInt(txtParms) Then Exit For
                                res = res & IIf(BucleFor = 0, "", Environment.NewLine) & lines(BucleFor)
                            Next
                            textStream = res
                        End If
                    Case "ConservarHastaUltimoNumero", "KeepUntilLastNumber"
                        KeepLeadingAllowedChars(textStream, "0123456789.,")
                    Case "ConservarHastaUltimoTexto", "KeepUntilLastText"
                        KeepLeadingAllowedChars(textStream, "qwertyuiopasdfghjklñzxcvbnmQWERTYUIOPASDFGHJKLÑZXCVBNM ")
                    Case "ConservarHastaUltimoCaracteresDeLista", "KeepUntilLastCharacterInList"
                        KeepLeadingAllowedChars(textStream, txtParms)
                    Case "ConservarLineaLike", "KeepLineLike"
                        ' A filter failure goes through StringRuleErrorProcess. The plural form
                        ' below ignores failures and passes an empty error string.
                        If Not FilterLinesLike(textStream, txtParms, True, errMsg) Then
                            If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                            Return False
                        End If
                    Case "ConservarLineasLike", "KeepLinesLike"
                        FilterLinesLike(textStream, txtParms, False, "")
                    Case "ConservarLineasPrimerasN", "KeepLinesFirstN"
                        StringKeepLinesN(textStream, CInt(txtParms))
                    Case "ConservarPalabrasPrimerasN", "KeepPalabrasFirstN"
                        StringKeepWordsN(textStream, CInt(txtParms))
                    Case "ConservarMascara", "KeepMask"
                        ' The stream is cleared when the Like mask finds nothing.
                        If Not alreTra.VbLikeExtractor.StringKeepPatternLike(textStream, txtParms) Then
                            textStream = ""
                        End If
                    Case "ConservarRepetido", "ConservarMascaraRepetida", "KeepMaskRepeated"
                        If Not alreTra.VbLikeExtractor.TryExtractMostRepeatedMatch(textStream, txtParms, arg01) Then
                            textStream = ""
                        Else
                            textStream = arg01
                        End If
                    ' Keeps only the first match of the regex in parms(0), matched
                    ' case-sensitively. An empty stream is left as it is.
                    Case "ConservarMascaraRegEx", "KeepMaskRegEx"
                        Dim reg As String = parms(0)
                        If textStream <> "" Then
                            Dim rs As Match
                            rs = Regex.Match(textStream, reg, RegexOptions.None, TimeSpan.FromSeconds(5))
                            If rs.Success AndAlso rs.Value <> "" Then
                                textStream = rs.Value
                            Else
                                textStream = ""
                            End If
                        End If
                    Case "ConservarSiCaracteresMin", "KeepIfHasLessThanCharacters"
                        ' Clears the stream when it is shorter than the number. Example: 5 on
                        ' "abc" gives "".
                        If Len(textStream) < CDbl(txtParms) Then textStream = ""
                    Case "ConservarSiCaracteresMax", "KeepIfHasMoreThanCharacters"
                        ' Clears the stream when it is longer than the number.
                        If Len(textStream) > CDbl(txtParms) Then textStream = ""
                    Case "ConservarPalabrasAnterioresA", "KeepWordsPriorTo"
                        Dim searchForStream As String = parms(0)
                        Dim numberOfWords As String = parms(1)
                        Dim priorWords As New List(Of String)
                        ' Zero-based index of the first occurrence, or -1 when the text is absent.
                        ' The stream is passed both as source and target, and it is cleared when
                        ' the call returns False.
                        Dim pos As Integer = InStr(textStream, searchForStream, vbTextCompare) - 1
                        If Not alreTra.ExtractionEngine.StringGetPriorWordZeroBased(textStream, pos, CInt(numberOfWords), priorWords, textStream) Then
                            textStream = ""
                        End If
                    ' Optional parameters: input language, default "es", output format, default
                    ' "dd/MM/YYYY", and output culture, default "".
                    Case "ConvertirAFecha", "Convert2Date"
                        Dim language As String = "es"
                        If parms.Any Then
                            language = parms(0)
                        End If

                        Dim strFormatOut As String = "dd/MM/YYYY"
                        If parms.Length > 1 Then
                            strFormatOut = parms(1)
                        End If

                        Dim CultureDateOutput As String = ""
                        If parms.Count > 2 Then
                            CultureDateOutput = parms(2)
                        End If

                        Call DateConvertFormat(language, strFormatOut, CultureDateOutput, textStream)
                    Case "Eliminar", "Discard"
                        RemoveCharacters(textStream, txtParms)
                    Case "EliminarCortesDeLinea", "DiscardLineBreaks"
                        Try
                            ' CRLF, lone CR and lone LF each become one space. A regex failure
                            ' empties the stream.
                            textStream = Regex.Replace(textStream, "\r\n?|\n", " ", RegexOptions.None, TimeSpan.FromSeconds(5))
                        Catch ex As Exception
                            textStream = ""
                        End Try
                    Case "EliminarCortesDeLineaYGuionesSilabicos", "DiscardLineBreaksAndHyphens"
                        Try
                            ' Hyphens at the end of a line are joined first, so "docu-" followed
                            ' by "ment" gives "document". Doing the space replacement first would
                            ' leave "docu- ment".
                            textStream = Regex.Replace(textStream, "-\r\n|-\n", "", RegexOptions.None, TimeSpan.FromSeconds(5))
                            textStream = Regex.Replace(textStream, "\r\n?|\n", " ", RegexOptions.None, TimeSpan.FromSeconds(5))
                        Catch ex As Exception
                            textStream = ""
                        End Try
                    Case "EliminarEspaciosDobles", "DiscardDobleSpaces"
                        ' Collapses runs of two or more spaces into one; tabs are left alone.
                        textStream = Regex.Replace(textStream, " {2,}", " ", RegexOptions.None, TimeSpan.FromSeconds(5))
                    Case "EliminarNumeros", "DiscardNumbers"
                        RemoveCharacters(textStream, "0123456789.,")
                    Case "EliminarLineasVacias", "DiscardBlankLines"
                        Try
                            Dim lines() As String
                            StringLinesGet(textStream, lines)
                            textStream = ""
                            For Each item As String In lines
                                ' A line is kept when its text is non-blank after
                                ' ExtractDataCleanResults. Kept lines are trimmed and joined with
                                ' CRLF. On an error the stream keeps the lines built up to that
                                ' point.
                                If ruleContext.ckPage.ExtractDataCleanResults(item).Trim <> "" Then
                                    textStream = textStream & IIf(textStream = "", "", vbCrLf) & item.Trim
                                End If
                            Next
                        Catch ex As Exception
                            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DiscardBlankLines", 1, 1, ex.Message)
                        End Try
                    Case "EliminarLineasConPocosCaracteres", "DiscardLinesWithFewChars"
                        Dim lines() As String
                        StringLinesGet(textStream, lines)
                        textStream = ""
                        For Each item As String In lines
                            ' A line is kept only when its trimmed length is strictly greater than
                            ' N. Example: N=3 drops "ab" and keeps "abcd".
                            If Len(Trim(item)) > CDbl(txtParms) Then textStream = textStream & IIf(textStream = "", "", vbCrLf) & item.Trim
                        Next
                    Case "EliminarTexto", "DiscardText"
                        RemoveCharacters(textStream, "qwertyuiopasdfghjklñzxcvbnmQWERTYUIOPASDFGHJKLÑZXCVBNM ")
                    Case "EliminarDesde", "DiscardFrom"
                        ' Keeps the text before the first marker. A missing marker leaves the
                        ' stream unchanged.
                        If InStr(textStream, txtParms, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, 1, InStr(textStream, txtParms, vbTextCompare) - 1)
                        End If
                    Case "EliminarHasta", "DiscardUntil"
                        ' Keeps the text from the first marker on, marker included. A missing
                        ' marker leaves the stream unchanged.
                        If InStr(textStream, txtParms, vbTextCompare) > 0 Then
                            textStream = Mid(textStream, InStr(textStream, txtParms, vbTextCompare))
                        End If

                    Case "ForzarANumeros", "ForceToNumbers"
                        LettersToDigits(textStream)
                    Case "ForzarATexto", "ForceToText"
                        If textStream <> "" Then DigitsToLetters(textStream)
                    Case "ForzarA", "ForceTo"
                        ' The second parameter is a percentage turned into a fraction, so 80
                        ' becomes 0.8.
                        If textStream <> "" Then FuzzyReplace(textStream, parms(0), CDec(CDbl(parms(1)) / 100))
                    Case "CampoExtraerDatosConTemplate", "FieldExtractDataWithTemplate"
                        ' FieldExtractDataWithTemplate("DocumentClassName", "FieldName", "TemplateFieldName")
                        Dim documentClass As String = parms(0)
                        Dim stringFieldName As String = parms(1)
                        Dim templateFieldName As String = parms(2)
                        ' Runs only when the page has a parent document, and the stream is not
                        ' changed.
                        If Not ruleContext.ckPage.DocumentParentGet Is Nothing Then
                            ruleContext.ckPage.ExtractDataFieldWithTemplate(documentClass, stringFieldName, templateFieldName, Nothing, errMsg)
                        End If
                    ' The value defaults to the current stream. Without a parent document it is
                    ' stored on the page; otherwise on the document for this page's order. The
                    ' stream is not changed.
                    Case "CampoSetear", "FieldSet", "CampoEstablecer"
                        Dim pageField As String = parms(0)
                        Dim pageFieldValue As String = textStream
                        If parms.Count > 1 Then pageFieldValue = parms(1)

                        If ruleContext.ckPage.DocumentParentGet Is Nothing Then
                            ruleContext.ckPage.FieldSetValue(pageField, pageFieldValue, "", "", True)
                        Else
                            ruleContext.ckPage.DocumentParentGet.FieldSetValue(pageField, pageFieldValue, ruleContext.ckPage.PageOrder)
                        End If
                    Case "CampoRecuperar", "FieldGet"
                        ' An optional second parameter chooses the page order. Without a parent
                        ' document it is ignored and the page's own field is read.
                        Dim pageOrder As Integer
                        If parms.Count > 1 Then
                            pageOrder = CInt(parms(1))
                        Else
                            pageOrder = ruleContext.ckPage.PageOrder
                        End If
                        If ruleContext.ckPage.DocumentParentGet Is Nothing Then
                            textStream = ruleContext.ckPage.FieldGetValue(parms(0), False)
                        Else
                            textStream = ruleContext.ckPage.DocumentParentGet.FieldGetValue(parms(0), pageOrder)
                        End If
                    Case "Trim"
                        textStream = Trim(textStream)
                    ' Both forms work by jumping: when isTrow is True, the rules up to the
                    ' matching end are skipped. IfError jumps when this is the first rule, when
                    ' fewer than two results exist, or when the previous rule's recorded Status is
                    ' "Ok". Its block therefore runs only after a previous rule whose Status is
                    ' not "Ok".
                    Case "Si", "If", "SiError", "IfError"

                        Dim IfCondictionParmLeft As String = ""
                        Dim IfCondictionParmOpr As String = ""
                        Dim IfCondictionParmRight As String = ""
                        Dim isTrow As Boolean = False
                        If txtFunction = "SiError" OrElse txtFunction = "IfError" Then
                            If cleanupRuleNo = 0 OrElse CleanUpRuleExecResults.Count < 2 OrElse CleanUpRuleExecResults(cleanupRuleNo - 1).Status = "Ok" Then
                                isTrow = True
                            End If
                        Else
                            ' txtParms is split into left side, operator and right side. Each side
                            ' is evaluated against the stream and page, and a failure is reported
                            ' with the save flag forced to True.
                            If Not alreTra.boxOfRules.RuleConditionaStrip(txtParms, IfCondictionParmLeft, IfCondictionParmOpr, IfCondictionParmRight, errMsg) OrElse
                                (Not CalculateExpression(IfCondictionParmLeft, textStream, ruleContext.ckPage, IfCondictionParmLeft, errMsg)) OrElse
                                (Not CalculateExpression(IfCondictionParmRight, textStream, ruleContext.ckPage, IfCondictionParmRight, errMsg)) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, True) Then Return False
                            End If

                            ' isTrow marks the condition as false. AndAlso binds tighter than
                            ' OrElse, so each operator pairs with its own test. "=" and "<>"
                            ' ignore case under Option Compare Text, while Contains and StartsWith
                            ' do not. Example: "ABC" contains "b" fails, so the block is skipped.
                            ' An unknown operator never skips.
                            If IfCondictionParmOpr = "=" AndAlso IfCondictionParmLeft <> IfCondictionParmRight OrElse
                            IfCondictionParmOpr = "<>" AndAlso IfCondictionParmLeft = IfCondictionParmRight OrElse
                            IfCondictionParmOpr = "||contains||" AndAlso Not IfCondictionParmLeft.Contains(IfCondictionParmRight) OrElse
                            IfCondictionParmOpr = "||!contains||" AndAlso IfCondictionParmLeft.Contains(IfCondictionParmRight) OrElse
                            IfCondictionParmOpr = "||startWith||" AndAlso Not IfCondictionParmLeft.StartsWith(IfCondictionParmRight) OrElse
                            IfCondictionParmOpr = "||!startWith||" AndAlso IfCondictionParmLeft.StartsWith(IfCondictionParmRight) Then
                                isTrow = True
                            End If
                        End If

                        If isTrow Then
                            Dim jumpLongitud As Integer = 0
                            ' The jump target is worked out from the rule list and this rule's
                            ' number. It becomes PreviousIFjump and replaces any earlier target.
                            If Not StringCleanUPCalculateIfJump(cleanUpRules, cleanupRuleNo, jumpLongitud, errMsg) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, True) Then Return False
                            End If
                            cleanupRuleExecResult.Status = "NoExec"
                            PreviousIFjump = jumpLongitud
                        End If
                    ' Has no effect when executed.
                    Case "SiFin", "IfEnd"

                    ' The current stream is returned as final, and no later rule runs.
                    Case "Finalizar", "Finalize"
                        blnFinalize = True
                        cleanupRuleExecResult.Finalized = True
                    Case "FinalizarSiLargo", "FinalizeIfLength"
                        ' Requires an exact length match. Example: 5 matches "12345" only.
                        If Len(textStream) = CDbl(txtParms) Then
                            blnFinalize = True
                            cleanupRuleExecResult.Finalized = True
                        End If
                    Case "FinalizarSiLike", "FinalizeIfIsLike"
                        ' Like ignores case here under Option Compare Text. Example: "a123"
                        ' matches "?###".
                        If textStream Like txtParms Then
                            blnFinalize = True
                            cleanupRuleExecResult.Finalized = True
                        End If
                    Case "FinalizarSiLikeEntoncesDevolver", "FinalizeIfIsLikeThenReturn"
                        ' On a match the stream becomes parms(1) and the pipeline ends.
                        If textStream Like parms(0) Then
                            textStream = parms(1)
                            blnFinalize = True
                            cleanupRuleExecResult.Finalized = True
                        End If
                    Case "FinalizarSiLargoEntoncesDevolver", "FinalizeIfLengthThenReturn"
                        If Len(textStream) = CDbl(parms(0)) Then
                            textStream = parms(1)
                            blnFinalize = True
                            cleanupRuleExecResult.Finalized = True
                        End If
                    Case "FinalizarSiNoNulo", "FinalizeIfNotNull", "FinalizeIfIsNotNull"
                        ' Any non-empty stream, even whitespace only, finalizes.
                        If textStream <> "" Then
                            blnFinalize = True
                            cleanupRuleExecResult.Finalized = True
                        End If

                    Case "FinalizarSiNulo", "FinalizeIfNull", "FinalizeIfIsNull"
                        ' Whitespace counts as null here, so a stream of spaces satisfies both
                        ' this rule and FinalizeIfNotNull.
                        If String.IsNullOrWhiteSpace(textStream) Then
                            blnFinalize = True
                            cleanupRuleExecResult.Finalized = True
                        End If
                    ' When the named document field for this page holds a value, that value
                    ' becomes the stream and the pipeline ends. Without a parent document nothing
                    ' happens.
                    Case "FinalizarSiCampoNoNulo", "FinalizeIfFieldIsNotNull"
                        If Not ruleContext.ckPage.DocumentParentGet Is Nothing Then
                            Dim document As ThDocument = ruleContext.ckPage.DocumentParentGet
                            Dim fieldValue As String = document.FieldGetValue(txtParms, ruleContext.ckPage.PageOrder)
                            If fieldValue <> Nothing AndAlso fieldValue <> "" Then
                                textStream = fieldValue
                                blnFinalize = True
                                cleanupRuleExecResult.Finalized = True
                            End If
                        End If
                    Case "FinalizarSiCampoValorEs", "FinalizeIfFieldValueIs"
                        Dim fieldName As String = parms(0)
                        Dim fieldValueToCheck As String = parms(1)
                        If Not ruleContext.ckPage.DocumentParentGet Is Nothing Then
                            Dim document As ThDocument = ruleContext.ckPage.DocumentParentGet
                            Dim fieldValue As String = document.FieldGetValue(fieldName, ruleContext.ckPage.PageOrder)
                            ' The comparison ignores case, and the stream is set to the parameter
                            ' text, not to the stored value.
                            If fieldValueToCheck = fieldValue Then
                                textStream = fieldValueToCheck
                                blnFinalize = True
                                cleanupRuleExecResult.Finalized = True

                            End If
                        End If
                    ' The aliases are reduced to three searches: word, line, and word within a
                    ' line. The remaining parameters are the Like pattern, the return mode, the
                    ' object type, the search region, recognition models and the language. The
                    ' defaults are "R", "Word", the current zone, and the page's existing
                    ' recognition. txtFunction is overwritten, so later error reports carry the
                    ' reduced name.
                    Case "LocalizarPalabra", "LocateWord", "LocalizarLinea", "LocateLine", "LocalizarPalabraEnArea", "LocateWordInArea", "LocalizarPalabraEnPagina", "LocateWordInPage", "LocalizarLineaLikeEnPagina", "LocateLineLikeInPage", "LocalizarLineaLikeEnArea", "LocateLineLikeInArea", "LocalizarPalabraEnLinea", "LocalizarPalabraEnLineaEnPagina", "LocateLineWordLikeInPage", "LocateWordInLine"
                        If parms.Any Then

                            Dim parmsAdj As List(Of String) = parms.ToList
                            Dim locateItem As Object = Nothing
                            Dim locateItemLike As String = ""

                            Select Case txtFunction
                                Case "LocalizarPalabra", "LocalizarPalabraEnArea", "LocateWordInArea", "LocalizarPalabraEnPagina", "LocateWordInPage"
                                    txtFunction = "LocateWord"
                                Case "LocalizarLinea", "LocalizarLineaLikeEnPagina", "LocateLineLikeInPage", "LocalizarLineaLikeEnArea", "LocateLineLikeInArea"
                                    txtFunction = "LocateLine"
                                Case "LocateWordInLine", "LocalizarPalabraEnLinea", "LocalizarPalabraEnLineaEnPagina", "LocateLineWordLikeInPage"
                                    txtFunction = "LocateWordInLine"
                                    ' For the word-in-line form, the second parameter is the word
                                    ' pattern. It is removed so the other parameters keep the same
                                    ' positions as in the other forms.
                                    locateItemLike = parmsAdj(1)
                                    parmsAdj.RemoveAt(1)
                            End Select

                            ' "%%textStream%%" in the pattern is replaced by the current stream,
                            ' so an earlier rule can feed the search text.
                            Dim strLike As String = parmsAdj(0).Replace("%%textStream%%", textStream)
                            Dim aReturn As String = "R"
                            If parmsAdj.Count > 1 Then aReturn = parmsAdj(1)
                            Dim aType As String = "Word"
                            If parmsAdj.Count > 2 Then aType = parmsAdj(2)

                            Dim searchArea As Drawing.Rectangle = positionInPage
                            Dim SearchRegionStr As String = ""
                            ' An empty region means the whole page; an absent one keeps the
                            ' current zone.
                            If parmsAdj.Count > 3 Then
                                SearchRegionStr = parmsAdj(3)
                                If SearchRegionStr = "" Then
                                    SearchRegionStr = "0,0,10000,10000"
                                End If
                                searchArea = ThImgOps.ThGdip.DralanexStringToRectangle(SearchRegionStr)
                            End If

                            Dim recoPage As CkRecoPage = ruleContext.ckRecoPage
                            ' Naming models triggers a fresh recognition into a new CkRecoPage,
                            ' loaded with the page size, instead of reusing the context's
                            ' recognized page.
                            If parmsAdj.Count > 4 Then
                                Dim models As String = parmsAdj(4)

                                Dim language As String = ""
                                If parmsAdj.Count > 5 Then
                                    language = parmsAdj(5)
                                End If

                                Dim newReco As String = ""
                                recoPage = New CkRecoPage

                                If Not ruleContext.ckPage.ExtractData("", language, models, "", Nothing, Nothing, Nothing, "", newReco, "", Nothing, errMsg, "", Nothing) OrElse
                                (Not recoPage.LoadFromTextPer(newReco, ruleContext.ckPage.PageWidth, ruleContext.ckPage.PageHeight, errMsg)) Then
                                    If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                                End If
                            End If

                            ' Reached when no recognized page exists and no models were given.
                            If recoPage Is Nothing Then
                                If Not StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction,
                                                          "Select a recognition model for this page (11-OCR,AmazonTextract,etc)", scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                                Return False
                            End If
                            If txtFunction = "LocateWord" Then
                                If recoPage.WordGetLike(strLike, searchArea, locateItem) Then GoTo Processing
                            End If
                            If txtFunction = "LocateLine" Then
                                If recoPage.LineGetLike(strLike, searchArea, locateItem) Then GoTo Processing
                            End If
                            If txtFunction = "LocateWordInLine" Then
                                If recoPage.LineWordGetLike(strLike, locateItemLike, searchArea, locateItem) Then GoTo Processing
                            End If

                            ' When no search finds a match the stream is cleared.
                            textStream = ""
                            Exit Select
Processing:
                            If aReturn = "Coordinates" Then
                                ' "Coordinates" returns the found object's left, top, width and
                                ' height with commas. "CoordinatesPer" uses "|" after a "Per"
                                ' prefix, so the result can be passed as a zone parameter such as
                                ' LoadTextPage's third. Any other mode asks ObjGetClosest for a
                                ' neighbouring object of the given type and returns its trimmed
                                ' text.
                                textStream = Trim(locateItem.left & "," & locateItem.top & "," & locateItem.Width & "," & locateItem.Height)
                            ElseIf aReturn = "CoordinatesPer" Then
                                textStream = "Per|" & Trim(locateItem.left & "|" & locateItem.top & "|" & locateItem.Width & "|" & locateItem.Height)
                            Else
                                recoPage.ObjGetClosest(locateItem, aReturn, aType, hocrValue)
                                If hocrValue Is Nothing Then
                                    textStream = ""
                                Else
                                    textStream = Trim(hocrValue.ReadString)
                                End If
                            End If
                        End If
                    ' Parameters come in pairs of "prefix|left|top|width|height", and the offset
                    ' is the second minus the first. Each pair overwrites the previous one, so
                    ' only the last pair counts, and an odd count throws. Example:
                    ' "Per|100|200|50|20","Per|110|190|50|20" moves the zone 10 right and 10 up.
                    Case "AreaAjustarZona", "AreaRelocate"
                        Dim offSetRectangleH As Integer = 0

                        Dim offSetRectangleV As Integer = 0

                        Dim offSetWidth As Integer = 0

                        Dim offSetHeight As Integer = 0

                        For BucletFor As Integer = 0 To parms.Count - 1 Step 2

                            Dim parmsRectangle1 As String() = Split(parms(BucletFor), "|")
                            Dim parmsRectangle2 As String() = Split(parms(BucletFor + 1), "|")
                            offSetRectangleH = CInt(CDbl(parmsRectangle2(1)) - CDbl(parmsRectangle1(1)))
                            offSetRectangleV = CInt(CDbl(parmsRectangle2(2)) - CDbl(parmsRectangle1(2)))
                            offSetWidth = CInt(CDbl(parmsRectangle2(3)) - CDbl(parmsRectangle1(3)))
                            offSetHeight = CInt(CDbl(parmsRectangle2(4)) - CDbl(parmsRectangle1(4)))
                        Next
                        ' The offsets are added straight to the zone's own units, and the moved
                        ' zone persists for later rules.
                        positionInPage.X = positionInPage.X + offSetRectangleH
                        positionInPage.Y = positionInPage.Y + offSetRectangleV
                        positionInPage.Width = positionInPage.Width + offSetWidth
                        positionInPage.Height = positionInPage.Height + offSetHeight

                        textStream = ruleContext.ckRecoPage.GetLines2TXTFromZone(positionInPage)
                    ' The offsets are worked out as in AreaRelocate but applied in Per space. The
                    ' zone is converted to Per text, shifted, and converted back to page
                    ' coordinates. Example: "1000,2000,3000,500" plus (10,-10,0,0) gives
                    ' "Per,1010,1990,3000,500".
                    Case "AreaAjustarZonaConPalabras", "AreaRelocateWithWords"
                        ' Rectangle Pattern
                        Dim offSetRectangleH As Integer = 0

                        Dim offSetRectangleV As Integer = 0

                        Dim offSetWidth As Integer = 0

                        Dim offSetHeight As Integer = 0

                        Dim zonePer As String

                        For BucletFor As Integer = 0 To parms.Count - 1 Step 2

                            Dim parmsRectangle1 As String() = Split(parms(BucletFor), "|")
                            Dim parmsRectangle2 As String() = Split(parms(BucletFor + 1), "|")
                            offSetRectangleH = CInt(CDbl(parmsRectangle2(1)) - CDbl(parmsRectangle1(1)))
                            offSetRectangleV = CInt(CDbl(parmsRectangle2(2)) - CDbl(parmsRectangle1(2)))
                            offSetWidth = CInt(CDbl(parmsRectangle2(3)) - CDbl(parmsRectangle1(3)))
                            offSetHeight = CInt(CDbl(parmsRectangle2(4)) - CDbl(parmsRectangle1(4)))


                        Next

                        zonePer = ruleContext.ckPage.ImageZoneCipherPer(positionInPage)

                        Dim zoneParts() As String = Split(zonePer, ",")
                        positionInPage.X = CInt(CDbl(zoneParts(0)) + offSetRectangleH)
                        positionInPage.Y = CInt(CDbl(zoneParts(1)) + offSetRectangleV)
                        positionInPage.Width = CInt(CDbl(zoneParts(2)) + offSetWidth)
                        positionInPage.Height = CInt(CDbl(zoneParts(3)) + offSetHeight)

                        zonePer = "Per," & positionInPage.X & "," & positionInPage.Y & "," & positionInPage.Width & "," & positionInPage.Height

                        positionInPage = ruleContext.ckPage.ImageZoneDecipherCoordinates(zonePer)

                        textStream = ruleContext.ckRecoPage.GetLines2TXTFromZone(positionInPage)

                    ' A template page is located under ImageTemplates by document type, sample and
                    ' page number. A saved .ckpage file is preferred. Otherwise the hOCR file is
                    ' loaded and scaled with the image size, and OCR is run first when that hOCR
                    ' file does not yet exist.
                    Case "AreaAjustarZonaConTemplate", "AreaRelocateWithTemplate"
                        ' Rectangle Pattern
                        Dim tipoDocNombre As String = parms(0)
                        Dim muestraId As String = parms(1)
                        Dim numPag As String = parms(2)
                        Dim imagePathName As String = Functions.ckConfig.RootPathGet & "ImageTemplates\" & tipoDocNombre & "\" & muestraId & "_" & numPag & ".tif"
                        Dim hocrFile As String = Functions.ckConfig.RootPathGet & "ImageTemplates\" & tipoDocNombre & "\" & muestraId & "_" & numPag & ".tif_FULL_eng_11.hocr"
                        Dim ckPageTemplateReco As String = Functions.ckConfig.RootPathGet & "ImageTemplates\" & tipoDocNombre & "\" & muestraId & "_" & numPag & ".ckpage"
                        Dim recoTEMPLATE As New CkRecoPage
                        If Not File.Exists(ckPageTemplateReco) Then

                            Dim tPage As New ThDocumentPage
                            tPage.PagePath = imagePathName
                            tPage.ImageDimensionsGet(Nothing)
                            Dim hocrStream As String
                            If Not File.Exists(hocrFile) Then
                                Call ReadZoneOcrFromFile(Nothing, imagePathName, "Per,0,0,10000,10000", Nothing, Nothing, "eng", "11-", "", Nothing, Nothing, "", 0, errMsg)
                            End If
                            hocrStream = FileIO.FileSystem.ReadAllText(hocrFile)
                            Call recoTEMPLATE.LoadFromTextPer(hocrStream, tPage.PageWidth, tPage.PageHeight, errMsg)

                        Else
                            ' A saved .ckpage (CkRecoPage.SavePage) already holds the lines in
                            ' ten-thousandths, so no page size is needed.
                            Call recoTEMPLATE.LoadFromTextPer(FileIO.FileSystem.ReadAllText(ckPageTemplateReco), 0, 0, errMsg)
                        End If

                        ' Pairs lines of the template with similar lines of the current recognized
                        ' page.
                        Dim aArea2AreaKeyValue As Dictionary(Of CkRecoLine, CkRecoLine)
                        recoTEMPLATE.LinesGetSimilarFromOtherPage(ruleContext.ckRecoPage, 1, aArea2AreaKeyValue, errMsg)

                        Dim strArea As New List(Of Drawing.Rectangle)

                        ' A word contributes an offset only when the same text appears once in
                        ' both paired lines. The offset is current minus template for left, top,
                        ' width and height. Example: template (100,200,40,10) and page
                        ' (112,195,42,10) give (12,-5,2,0).
                        For Each pair As KeyValuePair(Of CkRecoLine, CkRecoLine) In aArea2AreaKeyValue
                            For Each aWord1 As CkRecoWord In pair.Key.Words
                                For Each aWord2 As CkRecoWord In pair.Value.Words
                                    If aWord2.ReadString = aWord1.ReadString Then
                                        If pair.Key.WordCount(aWord2.ReadString) <= 1 AndAlso pair.Value.WordCount(aWord2.ReadString) <= 1 Then
                                            Dim offsetArea As New Drawing.Rectangle(aWord2.Left - aWord1.Left, aWord2.Top - aWord1.Top, aWord2.Width - aWord1.Width, aWord2.Height - aWord1.Height)
                                            strArea.Add(offsetArea)
                                        End If
                                    End If
                                Next
                            Next
                        Next
                        ' These per-offset components supply the averages used below.
                        Dim hArray(strArea.Count - 1) As Integer
                        Dim vArray(strArea.Count - 1) As Integer
                        Dim aWidth(strArea.Count - 1) As Integer
                        Dim aHeitght(strArea.Count - 1) As Integer
                        Dim aArea(strArea.Count - 1) As String

                        For BucketFor As Integer = 0 To strArea.Count - 1
                            hArray(BucketFor) = strArea(BucketFor).Left
                            vArray(BucketFor) = strArea(BucketFor).Top
                            aWidth(BucketFor) = strArea(BucketFor).Width
                            aHeitght(BucketFor) = strArea(BucketFor).Height
                            aArea(BucketFor) = strArea(BucketFor).Top & "," & strArea(BucketFor).Left & "," & strArea(BucketFor).Width & "," & strArea(BucketFor).Height

                        Next

                        Dim vDistance As Long = 0
                        Dim hDistance As Long = 0
                        Dim offsets As New List(Of CkOffSetAdjustments)
                        ' Identical offsets are merged into one entry with a vote count. Each new
                        ' entry records its squared distance from the mean offset.
                        For Each item As Drawing.Rectangle In strArea
                            vDistance = Math.Pow(item.X - hArray.Average, 2)
                            hDistance = Math.Pow(item.Y - vArray.Average, 2)
                            Dim armeOffSet As Boolean = False

                            Try
                                For Each offset As CkOffSetAdjustments In offsets
                                    If offset.Rectangle.X = item.X AndAlso offset.Rectangle.Y = item.Y AndAlso offset.Rectangle.Height = item.Height AndAlso offset.Rectangle.Width = item.Width Then
                                        offset.Count += 1
                                        armeOffSet = True
                                        Exit For
                                    End If
                                Next
                                If Not armeOffSet Then
                                    Dim nOffset As New CkOffSetAdjustments
                                    nOffset.Count = 1
                                    nOffset.DistanceAvg = vDistance + hDistance
                                    nOffset.Rectangle = item
                                    offsets.Add(nOffset)
                                End If


                            Catch ex As Exception

                            End Try
                        Next
                        Dim bestOffset As CkOffSetAdjustments = Nothing

                        For Each item As CkOffSetAdjustments In offsets
                            ' The offset with the most votes wins. Because the test is strict, a
                            ' tie keeps the first one seen.
                            If bestOffset Is Nothing OrElse item.Count > bestOffset.Count Then
                                bestOffset = item
                            End If
                        Next

                        Dim newX As Integer = 0, newY As Integer = 0, newH As Integer = 0, newV As Integer = 0

                        ' With no shared word the zone is not moved. When the winner holds at
                        ' least half the votes it is used directly. Example: 6 of 10 identical
                        ' offsets settle the shift.
                        If bestOffset Is Nothing Then
                            ' Without a matching word the zone keeps its position.
                        ElseIf bestOffset.Count >= strArea.Count / 2 Then
                            newX = bestOffset.Rectangle.X
                            newY = bestOffset.Rectangle.Y
                            newH = bestOffset.Rectangle.Width
                            newV = bestOffset.Rectangle.Height


                        Else

                            Dim rAverage As Drawing.Rectangle

                            Dim averages As New SortedList(Of Long, CkOffSetAdjustments)

                            ' Ordeno en funcion de la distancia de la estimacion primaria
                            If bestOffset.Count >= strArea.Count / 2 Then
                                rAverage = bestOffset.Rectangle
                            Else
                                ' Without a majority, the reference point is the mean of all
                                ' offsets.
                                rAverage = New Drawing.Rectangle(hArray.Average, vArray.Average, aWidth.Average, aHeitght.Average)
                            End If

                            ' Distinct offsets are sorted by squared distance from the mean. When
                            ' two share a distance, only the first is kept.
                            For Each item As CkOffSetAdjustments In offsets
                                vDistance = Math.Pow(CInt(item.Rectangle.X - rAverage.X), 2)
                                hDistance = Math.Pow(CInt(item.Rectangle.Y - rAverage.Y), 2)
                                Dim totalDistance As Long = vDistance + hDistance
                                If Not averages.ContainsKey(totalDistance) Then
                                    averages.Add(totalDistance, item)
                                End If
                            Next

                            ' Acumulo en funcion de una cuota de resultados estimada
                            Dim limit As Decimal = 0.7
                            Dim ITEMSSTOKES As Integer = 0
                            ' Working outward from the nearest offset, values are summed until the
                            ' accumulated votes reach 70 percent of all offsets. Example: with 10
                            ' offsets this stops once 7 votes are gathered. The sums are then
                            ' divided by that vote total.
                            For Each item As KeyValuePair(Of Long, CkOffSetAdjustments) In averages
                                newX += item.Value.Rectangle.X
                                newY += item.Value.Rectangle.Y
                                newH += item.Value.Rectangle.Width
                                newV += item.Value.Rectangle.Height
                                ITEMSSTOKES += item.Value.Count
                                If ITEMSSTOKES / strArea.Count >= limit Then Exit For

                            Next
                            ' Calculo el promedio.
                            newX = newX / ITEMSSTOKES
                            newY = newY / ITEMSSTOKES
                            newH = newH / ITEMSSTOKES
                            newV = newV / ITEMSSTOKES
                        End If


                        ' The chosen shift is added to the zone in page units, the zone text is
                        ' read again, and the moved zone persists.
                        positionInPage.X += newX
                        positionInPage.Y += newY
                        positionInPage.Width += newH
                        positionInPage.Height += newV
                        textStream = ruleContext.ckRecoPage.GetLines2TXTFromZone(positionInPage)

                    ' Reads candidate values from the first column of a SQL query. The parameters
                    ' are server, database, SQL with "|" for commas, a threshold default 70, and
                    ' selection criteria. Exact matches are tried first, then fuzzy matches, and
                    ' the chosen values replace the stream.
                    Case "SelectFromList"

                        Dim serverName As String = ""
                        If parms.Any Then serverName = parms(0)

                        Dim dbName As String = ""
                        If parms.Count > 1 Then dbName = parms(1)

                        Dim sql As String = ""
                        If parms.Count > 2 Then
                            sql = parms(2)
                            sql = Replace(sql, "|", ",")
                        End If

                        Dim matchingUmbral As Integer = 70
                        If parms.Count > 3 AndAlso IsNumeric(parms(3)) Then
                            matchingUmbral = CInt(parms(3))
                        End If

                        Dim select1 As String = "First"
                        If parms.Count > 4 Then
                            select1 = parms(4)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 5 Then
                            select2 = parms(5)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 6 Then
                            select3 = parms(6)
                        End If

                        Dim resultset As DataSet

                        If Not ThImgOps.ThGdip.SqlGenericConnectAndGetRecordSet(serverName, dbName, sql, resultset, errMsg) Then
                            textStream = ""
                        End If

                        If resultset.Tables.Count = 0 Then
                            textStream = ""
                        Else
                            Dim dicSimilarity As New Dictionary(Of String, Decimal)
                            Dim resultX As New List(Of ExtractionResult)
                            Dim aItem As Object
                            Dim cScore As Decimal

                            For Each aItem In resultset.Tables(0).Rows
                                Dim itemString As String = aItem(0).ToString
                                Dim inStrPos As Integer = 0
                                cScore = 0
                                If Not dicSimilarity.ContainsKey(itemString) Then
                                    ' A row scores 1 when it equals the stream or occurs inside
                                    ' it, ignoring case under Option Compare Text. With First or
                                    ' MostConfident, the first exact hit skips the fuzzy pass.
                                    If aItem(0) = textStream Then
                                        inStrPos = 1
                                        cScore = 1
                                    ElseIf InStr(textStream, aItem(0)) > 0 Then
                                        inStrPos = InStr(textStream, aItem(0))
                                        cScore = 1
                                    End If
                                    If cScore = 1 Then
                                        dicSimilarity.Add(aItem(0).ToString, cScore)
                                        Dim res As New ExtractionResult With {.TextOriginal = itemString,
                                            .TextSolved = itemString, .Start = inStrPos, .Type = "text"}
                                        resultX.Add(res)
                                        If select1 = "First" OrElse select1 = "MostConfident" Then
                                            GoTo selection
                                        End If
                                    End If
                                End If
                            Next

                            ' Fuzzy matching runs only for thresholds strictly between 0 and 100,
                            ' and rows already scored are skipped.
                            If matchingUmbral > 0 AndAlso matchingUmbral < 100 Then
                                For Each aItem In resultset.Tables(0).Rows
                                    Dim itemString As String = aItem(0).ToString
                                    Dim highlightChunk As String = ""
                                    Dim inStrPos As Integer = 0
                                    cScore = 0
                                    Dim levenPoints As Integer
                                    ' The allowed edit distance is the threshold share of the
                                    ' candidate's length. Example: "ACME" at 70 gives 2.8, stored
                                    ' as 3.
                                    Dim umbral As Integer = matchingUmbral / 100 * Len(itemString)
                                    If Not dicSimilarity.ContainsKey(itemString) Then
                                        For BucleFor As Integer = 1 To Len(textStream)
                                            Try
                                                ' A window the length of the candidate slides over
                                                ' the stream. A distance below the limit scores 1
                                                ' minus distance over length, and the best window is
                                                ' kept. Example: distance 1 on "ACME" scores 0.75.
                                                levenPoints = StringSimilarityLevenshtein(Mid(textStream, BucleFor, Len(itemString)), itemString)
                                                If levenPoints < umbral Then
                                                    If (1 - (levenPoints / Len(itemString))) > cScore Then
                                                        highlightChunk = Mid(textStream, BucleFor, Len(itemString))
                                                        inStrPos = InStr(textStream, highlightChunk)
                                                        cScore = (1 - (levenPoints / Len(itemString)))
                                                    End If
                                                ElseIf levenPoints >= Len(itemString) Then
                                                    BucleFor = BucleFor + Len(itemString)
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        Next
                                        If cScore > 0 Then
                                            dicSimilarity.Add(aItem(0).ToString, cScore)
                                            Dim res As New ExtractionResult With {.TextOriginal = highlightChunk,
                                                .TextSolved = itemString, .Start = inStrPos, .Type = "text"}
                                            resultX.Add(res)
                                            ' With First or MostConfident, the first fuzzy hit
                                            ' ends the scan of rows.
                                            If select1 = "First" OrElse select1 = "MostConfident" Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If

selection:

                            textStream = ""

                            ' MostConfident returns the row value with the highest score.
                            ' ConfidentList returns every row value and its score, tab-separated,
                            ' one per line. Any other mode passes the matched results to
                            ' SelectData.
                            If select1 = "MostConfident" Then
                                Dim ordered = dicSimilarity.OrderByDescending(Function(item) item.Value).ToDictionary(Function(item) item.Key, Function(item) item.Value)
                                If ordered.Count > 0 Then
                                    textStream = ordered.Keys(0)
                                End If
                            ElseIf select1 = "ConfidentList" Then
                                Dim ordered = dicSimilarity.OrderByDescending(Function(item) item.Value).ToDictionary(Function(item) item.Key, Function(item) item.Value)
                                For Each item In ordered
                                    textStream = textStream & item.Key & vbTab & item.Value & vbCrLf
                                Next
                            Else
                                textStream = ExtractionEngine.SelectData(resultX, textStream, select1, select2, select3, errMsg)
                            End If
                        End If
                    ' The rule name itself is the extraction model. The parameters are language,
                    ' zone with "|" for commas, and an optional "|"-separated cleanup list.
                    Case "AmazonTextract", "AmazonTextractTables", "AmazonTextractForms", "AmazonTextractTablesForms", "AmazonTextractSignatures", "AmazonRekognitionLabels", "AmazonRekognitionFaces"
                        Dim globalModel As String = txtFunction
                        Dim globalLanguage As String = "spa"
                        Dim positionInSource As String = "Per,1,1,10000,10000"
                        Dim cleanUpList As String = ""
                        If parms.Any Then
                            globalLanguage = parms(0)
                        End If
                        If parms.Count > 1 Then positionInSource = Replace(parms(1), "|", ",")
                        If parms.Count > 2 Then cleanUpList = parms(2)
                        Dim cleanUpRulesX As New List(Of String)
                        If cleanUpList <> "" Then
                            For Each item As String In Split(cleanUpList, "|", , vbTextCompare)
                                cleanUpRulesX.Add(item)
                            Next
                        End If
                        Dim strFinalText As String = ""
                        If Not ruleContext.ckPage.ExtractData(positionInSource, globalLanguage, globalModel, "", cleanUpRulesX, Nothing, Nothing, strFinalText, "", "", Nothing, errMsg, "", Nothing) Then
                            If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                        End If
                        textStream = strFinalText
                    ' Optional language, default "es", and endpoint ARN. The stream takes the
                    ' returned sentiment, which stays "" when the call fails and the pipeline
                    ' continues.
                    Case "AmazonComprehendSentiment"
                        Dim language As String = "es"
                        If parms.Any Then
                            language = parms(0)
                        End If
                        Dim endpointArn As String = ""
                        If parms.Count > 1 Then
                            endpointArn = parms(1)
                        End If

                        Dim sentimentResult As String = ""
                        If Not Functions.ckAWS.ComprehendDetectSentimentSync(textStream, language, endpointArn, sentimentResult, errMsg) Then
                            If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                        End If
                        textStream = sentimentResult
                    ' Optional language (an empty value keeps "es"), entity type, and SelectData
                    ' criteria with select1 defaulting to "Detail". The rule name chooses between
                    ' entity and key phrase detection.
                    Case "AmazonComprehendDetectEntities", "AmazonComprehendDetectKeyPhrases"
                        ' Amazon Comprehend: Entidades
                        Dim language As String = "es"
                        If parms.Any AndAlso parms(0) <> "" Then
                            language = parms(0)
                        End If

                        Dim entityType As String = ""
                        If parms.Count > 1 Then
                            entityType = parms(1)
                        End If

                        Dim select1 As String = "Detail"
                        If parms.Count > 2 Then
                            select1 = parms(2)
                        End If

                        Dim select2 As String = ""
                        If parms.Count > 3 Then
                            select2 = parms(3)
                        End If

                        Dim select3 As String = ""
                        If parms.Count > 4 Then
                            select3 = parms(4)
                        End If

                        Dim results As List(Of ExtractionResult)
                        If txtFunction = "AmazonComprehendDetectEntities" OrElse txtFunction = "AmazonComprehendDetectCustomEntities" Then
                            If Not Functions.ckAWS.ComprehendDetectEntitiesSync(textStream, language, entityType, "", results, errMsg) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                        Else
                            If Not Functions.ckAWS.ComprehendDetectKeyPhrasesSync(textStream, language, entityType, results, errMsg) Then
                                If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                            End If
                        End If

                        textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)

                    ' Uses a custom model: the parameters are language, project ARN, endpoint ARN
                    ' and then the SelectData criteria.
                    Case "AmazonComprehendDetectEntitiesCustom"
                        ' Amazon Comprehend: Entidades
                        Dim language As String = "es"
                        If parms.Any AndAlso parms(0) <> "" Then
                            language = parms(0)
                        End If
                        Dim projectArn As String = ""
                        If parms.Count > 1 Then
                            projectArn = parms(1)
                        End If
                        Dim endpointArn As String = ""
                        If parms.Count > 2 Then
                            endpointArn = parms(2)
                        End If
                        Dim select1 As String = "Detail"
                        If parms.Count > 3 Then
                            select1 = parms(3)
                        End If
                        Dim select2 As String = ""
                        If parms.Count > 4 Then
                            select2 = parms(4)
                        End If
                        Dim select3 As String = ""
                        If parms.Count > 5 Then
                            select3 = parms(5)
                        End If

                        Dim results As List(Of ExtractionResult)
                        If Not Functions.ckAWS.ComprehendDetectEntitiesSync(textStream, language, projectArn, endpointArn, results, errMsg) Then
                            If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                        End If

                        textStream = ExtractionEngine.SelectData(results, textStream, select1, select2, select3, errMsg)

                    ' Parameters: endpoint, language, a confidence threshold (default 90) and a
                    ' class selection (default "First"), both passed to getResult. An empty stream
                    ' makes no call and stays empty.
                    Case "AmazonComprehendClassify"
                        Dim endpointArn As String = ""

                        If parms.Any Then
                            endpointArn = parms(0)
                        End If
                        Dim language As String = ""
                        If parms.Count > 1 Then language = parms(1)

                        Dim umbral As Decimal = 90
                        If parms.Count > 2 Then
                            umbral = parms(2)
                        End If
                        Dim recoClasses As String = "First"
                        If parms.Count > 3 Then recoClasses = parms(3)

                        If textStream = "" Then Exit Select
                        Dim resultClassify As prireVia.ML.DralanexPredictionLabeled

                        If Functions.ckAWS.ComprehendClassifySync(textStream, endpointArn, language, resultClassify, errMsg) Then
                            textStream = resultClassify.getResult(recoClasses, umbral)
                            Exit Select
                        End If
                        If Not StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                        Return False
                    ' Parameters: language, default "es", and endpoint. An empty stream makes no
                    ' call; on success the stream becomes the returned result.
                    Case "AmazonSageMakerInfere"
                        Dim language As String = "es"
                        If parms.Any Then
                            language = parms(0)
                        End If
                        Dim endpointArn As String = ""
                        If parms.Count > 1 Then endpointArn = parms(1)

                        If textStream = "" Then Exit Select

                        Dim resultSageMaker As String = ""
                        If Functions.ckAWS.SageMakerClassifySync(textStream, language, endpointArn, resultSageMaker, errMsg) Then
                            textStream = resultSageMaker
                            Exit Select
                        End If

                        If Not StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                        Return False

                    ' The prompt in parms(0) is required. "[TextStream]" in it is replaced,
                    ' case-sensitively, by the current stream. Defaults: model gpt-4o, 0 earlier
                    ' responses, 360 max tokens, temperature 1, top-p 0, frequency 0. The Azure
                    ' variant is chosen by the rule name.
                    Case "OpenAIPrompt", "AzureOpenAIPrompt"
                        Dim pPrompt As String = parms(0)
                        Dim model As String = "gpt-4o"
                        If parms.Count > 1 Then model = parms(1)
                        Dim numResponsesBack As Integer = 0
                        If parms.Count > 2 Then numResponsesBack = CInt(parms(2))
                        Dim maxToken As Integer = 360
                        If parms.Count > 3 Then maxToken = CInt(parms(3))
                        Dim temperature As Decimal = 1
                        If parms.Count > 4 Then temperature = CDec(parms(4))
                        Dim topP As Decimal = 0
                        If parms.Count > 5 Then topP = CDec(parms(5))
                        Dim frequenceP As Decimal = 0
                        If parms.Count > 6 Then frequenceP = CDec(parms(6))

                        pPrompt = pPrompt.Replace("[TextStream]", textStream)

                        Dim openAIResult As Functions.ckOpenAI.ckOpenAiResponse = Functions.ckOpenAI.Prompt(IIf(txtFunction = "AzureOpenAIPrompt", True, False), "", model, pPrompt, numResponsesBack, maxToken, temperature, topP, frequenceP)

                        If openAIResult.Success = True Then
                            textStream = openAIResult.TextResult
                            ' Token usage is added up in the rule context across every prompt of
                            ' the run.
                            ruleContext.tokenPrompt += openAIResult.tokenPrompt
                            ruleContext.tokenCompletion += openAIResult.tokenCompletion
                            Exit Select
                        End If

                        errMsg = openAIResult.Error
                        If Not StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Exit Select
                        Return False
                    Case Else
                        ' errMsg is cleared so only a message from this rule is reported. Every
                        ' name not handled above, known or not, goes to boxOfRules.ExecuteRule
                        ' with the parsed parameters.
                        errMsg = ""
                        If Not alreTra.boxOfRules.ExecuteRule(txtFunction, parms, textStream, ruleContext, cond01, errMsg) Then
                            If StringRuleErrorProcess(errorTrackingField, ruleContext, notActiveScriptError, cleanupRuleNo, txtFunction, errMsg, scriptError, cleanupRuleExecResult, saveInField) Then Return False
                        End If
                End Select
NextRule:
                ' Reached by executed and skipped rules alike. The counter always advances, so
                ' rule numbers stay aligned with cleanUpRules and the exec result list.
                cleanupRuleExecResult.StreamAfter = If(textStream Is Nothing, "", textStream)
                cleanupRuleNo = cleanupRuleNo + 1
            Next

            ' Rebuilt only on a normal finish, including Finalize, as the candidate names joined
            ' with commas.
            candidateList = ""
            For Each item As ThFieldValue In ruleContext.candidates
                candidateList = candidateList & If(candidateList = "", "", ",") & item.FieldName
            Next

            Return True

        Catch ex As Exception
            ' Any unhandled exception clears the stream and reports the failing rule's raw text
            ' with the message. It is logged at level 3 and ends the pipeline with False.
            textStream = ""
            errMsg = "StringCleanUp: " & "(" & currentScriptingError & ") " & ex.Message
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkOCRLib.StringCleanUP", 3, 3, errMsg)
            Return False
        Finally
            ' Runs on every exit. A non-empty notActiveScriptError replaces whatever errMsg holds.
            If Not String.IsNullOrEmpty(notActiveScriptError) Then
                errMsg = notActiveScriptError
            End If
            ' Inside the function its own name reads the value being returned, so the halt flags
            ' apply only when the result is False. The flags halt the page, the parent document or
            ' the batch, each with notActiveScriptError as the message.
            If Not StringCleanUp AndAlso Not ruleContext.ckPage Is Nothing Then
                If showErrorInField Then
                    ruleContext.ckPage.RecoHalt = True
                    ruleContext.ckPage.RecoHaltMsg = notActiveScriptError
                End If
                If dontValidate AndAlso Not ruleContext.ckPage.DocumentParentGet Is Nothing Then
                    ruleContext.ckPage.DocumentParentGet.RecoHalt = True
                    ruleContext.ckPage.DocumentParentGet.RecoHaltMsg = notActiveScriptError
                End If
                If articleNumberError AndAlso Not ruleContext.ckPage.DocumentParentGet Is Nothing AndAlso Not ruleContext.ckPage.DocumentParentGet.BatchParentGet Is Nothing Then
                    ruleContext.ckPage.DocumentParentGet.BatchParentGet.RecoHalt = True
                    ruleContext.ckPage.DocumentParentGet.BatchParentGet.RecoHaltMsg = notActiveScriptError
                End If
            End If
        End Try

    End Function

End Class
