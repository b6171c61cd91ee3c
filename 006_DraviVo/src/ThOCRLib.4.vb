' Text-processing helpers for a rule-driven cleanup of recognized text: the StringCleanUp
' overloads wrap a page or a batch in a rules context and hand it to the overload that takes that
' context. StringRuleErrorProcess and StringCleanUPCalculateIfJump support rule execution by
' recording errors and finding the end of If blocks. The private helpers trim, filter, split and
' extract pieces of the text stream, and ExtractBetween resolves field references through
' CalculateExpression before building its patterns. Option Compare Text makes the string =, Like,
' InStr-default and Select Case comparisons here case-insensitive, while .NET methods such as
' Contains, StartsWith and Replace stay case-sensitive.
Option Compare Text
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
#If NETCOREAPP = False Then
Imports System.Net.Mail
#End If
Imports System.Linq
Imports System.Dynamic

Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint.Client.Taxonomy
Imports System.Security.Principal
Imports System.Globalization
Imports System.IO.FileSystem
Imports System.Windows.Forms
Imports ckCfg
Imports ckOCR
Imports alreTra
Imports alreTra.ckCFields
Partial Public Class ThOCRLib

    ''' <summary>
    ''' Page variant: a recognition page is built from the hOCR text only when that text is
    ''' non-empty and the extraction rectangle has a positive width and height; otherwise the
    ''' context carries a Nothing reco page. The hOCR is loaded against the document page's width
    ''' and height.
    ''' </summary>
    Public Shared Function StringCleanUp(ByRef textStream As String, textStreamhOCR As String, extractArea As String, ByVal cleanUpRules As IList(Of String) _
    , cleanUpScripting As String _
    , ByVal ckDocPage As ThDocumentPage _
    , ByRef errMsg As String, Optional ByRef candidateList As String = "", Optional ByRef CleanUpRuleExecResults As List(Of alreTra.ckRuleExecResult) = Nothing) As Boolean
        Dim recoPage As CkRecoPage = Nothing
        If extractArea = "" Then
            ' An empty area defaults to a rectangle large enough to cover the whole page, so the
            ' rectangle checks below pass.
            extractArea = "0,0,10000,10000"
        End If

        Dim rExtractionArea As Rectangle = ThImgOps.ThGdip.DralanexStringToRectangle(extractArea)
        If textStreamhOCR <> "" Then
            If (rExtractionArea.Size.Width > 0) Then
                If (rExtractionArea.Size.Height > 0) Then
                    recoPage = New CkRecoPage()
                    recoPage.LoadFromTextPer(textStreamhOCR, ckDocPage.PageWidth, ckDocPage.PageHeight, "")
                End If
            End If
        End If


        ' Context pairs the document page with the optional reco page; the area string, not the
        ' parsed rectangle, travels on.
        Dim ckrulescontext As New alreTra.rulesContext() With {.ckPage = ckDocPage, .ckRecoPage = recoPage}
        Return StringCleanUp(ckrulescontext, textStream, extractArea, cleanUpRules, cleanUpScripting, errMsg, candidateList, CleanUpRuleExecResults)
    End Function


    ''' <summary>
    ''' Batch variant: the recoPage variable is never assigned, so the context always carries the
    ''' batch with a Nothing reco page.
    ''' </summary>
    Public Shared Function StringCleanUp(ByRef textStream As String, textStreamhOCR As String, extractArea As String, ByVal cleanUpRules As IList(Of String) _
       , cleanUpScripting As String _
       , ByVal ckBatch As ThBatch _
       , ByRef errMsg As String, Optional ByRef candidateList As String = "", Optional ByRef CleanUpRuleExecResults As List(Of alreTra.ckRuleExecResult) = Nothing) As Boolean

        Dim recoPage As CkRecoPage = Nothing
        If extractArea = "" Then
            extractArea = "0,0,10000,10000"
        End If
        Dim rExtractionArea As Rectangle = ThImgOps.ThGdip.DralanexStringToRectangle(extractArea)

        Dim ckrulescontext As New alreTra.rulesContext() With {.ckBatch = ckBatch, .ckRecoPage = recoPage}
        Return StringCleanUp(ckrulescontext, textStream, extractArea, cleanUpRules, cleanUpScripting, errMsg, candidateList, CleanUpRuleExecResults)
    End Function

    ''' <summary>
    ''' Records one rule failure and returns haltOnError, so a caller can return this result
    ''' directly as its decision to stop.
    ''' </summary>
    Public Shared Function StringRuleErrorProcess(trackErrorOnField As String, ruleContext As alreTra.rulesContext,
                                                  ByRef errorCumulative As String, ruleNo As String, executionStatement As String, errMsg As String,
                                                  trackErrorOnLog As String, ByRef updateRuleResult As alreTra.ckRuleExecResult, haltOnError As Boolean) As Boolean

        ' ruleNo is zero-based and shown one-based: ruleNo "2" yields "Rule 3 : <statement>
        ' Err:<msg>", appended on a new line after earlier errors; a non-numeric ruleNo makes CDbl
        ' throw.
        errorCumulative &= IIf(errorCumulative = "", "", Environment.NewLine) & "Rule " & (CDbl(ruleNo) + 1) & " : " & executionStatement & " Err:" & errMsg
        If Not String.IsNullOrEmpty(trackErrorOnField) Then
            If Not String.IsNullOrEmpty(errorCumulative) Then
                ' The field receives the whole accumulated error text, not just this error.
                ruleContext.ckPage.FieldSetValue(trackErrorOnField, errorCumulative, "", "", True)

            End If
        End If
        ' trackErrorOnLog is a string converted to Boolean here, so it must hold text such as
        ' "True" or "False".
        If trackErrorOnLog Then
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CleanUpRules.ExecutionContextC", ckOCR.ThProcessMsgType.INFORMATION, ckOCR.ThLogLevel.DETAIL, "Rule: " & executionStatement & " Err:" & errMsg)
        End If
        If Not updateRuleResult Is Nothing Then
            updateRuleResult.Status = "Err" : updateRuleResult.ErrMsg = errMsg
        End If

        Return haltOnError
    End Function


    ''' <summary>
    ''' Finds the rule index just after the IfEnd/SiFin that closes the If starting at fromRule,
    ''' which must point at the opening If itself, since the level starts at 0.
    ''' </summary>
    Public Shared Function StringCleanUPCalculateIfJump(ByVal ruleList As List(Of String), fromRule As Integer,
                                                        ByRef jumpToRule As Integer, ByRef errMsg As String) As Boolean
        Dim ifLevel As Integer = 0
        Dim ruleInstruction As String = 0
        For iRule As Integer = fromRule To ruleList.Count - 1
            ' The instruction is the trimmed text before the first "("; a rule with no "(" is
            ' taken whole and untrimmed.
            If ruleList(iRule).Contains("(") Then
                ruleInstruction = ruleList(iRule).Substring(0, InStr(ruleList(iRule), "(", CompareMethod.Text) - 1).Trim
            Else
                ruleInstruction = ruleList(iRule)

            End If
            ' The closing test runs before the level changes on this row, so at level 1 an IfEnd
            ' is taken as the match. Example: [0 If(x), 1 A, 2 If(y), 3 IfEnd, 4 IfEnd] from 0
            ' reaches level 2 at row 2, drops to 1 at row 3 and matches at row 4, giving
            ' jumpToRule 5.
            If ifLevel = 1 Then
                If ruleInstruction.StartsWith("IfEnd") OrElse ruleInstruction.StartsWith("SiFin") Then
                    jumpToRule = 1 + iRule

                    Return True
                End If
            End If
            ' IfError and SiError open a level just like If and Si, and share the same IfEnd/SiFin
            ' closers.
            If ruleInstruction = "If" OrElse ruleInstruction = "Si" OrElse
                ruleInstruction = "IfError" OrElse ruleInstruction = "SiError" Then
                ifLevel += 1

            ElseIf ruleInstruction = "IfEnd" OrElse ruleInstruction = "SiFin" Then
                ifLevel -= 1
            End If

        Next
        ' Reached when no closing rule is found at level 1 before the list ends.
        errMsg = "If/EndIf inconsistency. Please check If clauses"
        Return False
    End Function

    ''' <summary>
    ''' Turns placeholders back into literal commas and brackets, working through the ByRef
    ''' argument; the function itself returns Nothing.
    ''' </summary>
    Private Shared Function MaskSpecialCharacters(ByRef text As Object) As Object
        text = text.Replace("%%comma%%", ",")
        text = text.Replace("/,", ",")
        text = text.Replace("%%bracketStart%%", "(")
        text = text.Replace("%%bracketEnd%%", ")")
        ' A lone quote passes both StartsWith and EndsWith but fails the length test, so it is
        ' left as is. Example: a quoted a%%comma%%b becomes a,b.
        If text.StartsWith("""") AndAlso text.EndsWith("""") AndAlso text.Length >= 2 Then
            text = text.Substring(1, text.Length - 2)
        End If
    End Function 'maskSpecialCharacters
    Private Shared Function DateConvertFormat(cultureName As String, inputFormat As String, outputFormat As String, ByRef dateValue As String) As Boolean
        Try
            ' An unknown culture name throws here, and the catch clears dateValue and returns
            ' False.
            Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(cultureName)
            If outputFormat = "" Then outputFormat = "yyyy-MM-dd"
            ' Parsing is exact for the given culture. Example: culture "es-ES", format
            ' "dd/MM/yyyy", value "05/03/2024" gives 2024-03-05 with the default output format.
            Dim dte As Date = Date.ParseExact(dateValue, inputFormat, ci, DateTimeStyles.None)
            ' No format provider is passed, so the output uses the current thread culture.
            dateValue = dte.ToString(outputFormat)
            Return True
        Catch ex As Exception
            dateValue = ""
        End Try
    End Function


    ''' <summary>
    ''' Adds one to each counter whose name matches (case-insensitively), or appends a new counter
    ''' at 1; blank names are ignored.
    ''' </summary>
    Private Shared Function IncrementFieldCounter(ByRef counters As List(Of ThFieldValue), fieldName As String) As Object
        If Trim(fieldName) <> "" Then
            Dim found As Boolean
            For Each item As ThFieldValue In counters
                If item.FieldName = fieldName Then
                    item.FieldValue += 1 : found = True
                End If
            Next
            If Not found Then
                Dim newCounter As New ThFieldValue
                newCounter.FieldName = fieldName : newCounter.FieldValue = 1
                counters.Add(newCounter)
            End If
        End If

    End Function


    ''' <summary>
    ''' Picks the first counter with the highest count strictly above minCount, then clears the list
    ''' so each tally is used once. Example: A=3, B=5, C=5 with minCount 2 gives B; with minCount 5
    ''' it gives "".
    ''' </summary>
    Private Shared Function GetMostFrequentField(counters As List(Of ThFieldValue), minCount As Integer, ByRef fieldName As String) As Boolean
        Try
            If counters.Count > 0 Then
                Dim cumulative As Integer = 0
                For Each item As ThFieldValue In counters
                    ' The strict greater-than keeps the earlier entry on ties.
                    If cumulative < item.FieldValue AndAlso minCount < item.FieldValue Then

                        fieldName = item.FieldName
                        cumulative = item.FieldValue
                    End If
                Next
                If cumulative = 0 Then
                    fieldName = ""
                End If
            Else
                fieldName = ""
            End If

            ' If counters is Nothing the exception is swallowed and fieldName keeps its incoming
            ' value.
            counters.Clear()
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Collects up to maxWords words that end before the 1-based position, walking backwards and
    ''' returning them in reading order; maxWords of 0 or less means no limit, since the count check
    ''' never equals it.
    ''' </summary>
    Private Shared Function WordsBefore(text As String, position As Integer, maxWords As Integer, ByRef words As List(Of String), ByRef wordsText As String) As Boolean
        Dim backTrackBuffer As New List(Of String)
        words = New List(Of String)
        Dim wordInProgress As String = ""
        For i As Integer = 1 To position - 1
            Dim actChar As String = Mid(text, position - i, 1)
            ' Only a space ends a word. Example: in "the total amount 50" with position 18 and
            ' maxWords 2, the walk adds "amount" then "total" and stops, giving "total amount".
            If InStr(" ", actChar, CompareMethod.Text) > 0 AndAlso wordInProgress <> "" Then
                backTrackBuffer.Add(wordInProgress)
                If backTrackBuffer.Count = maxWords Then
                    Exit For
                End If
                wordInProgress = ""
            End If
            ' CR and LF are dropped from words but do not split them, so text broken across a line
            ' without a space joins into one word.
            If InStr(vbCrLf & " ", actChar, CompareMethod.Text) = 0 Then
                wordInProgress = actChar & wordInProgress
            End If
        Next
        ' Adds the word still being built when the walk reaches the start of the text, unless the
        ' limit is already met.
        If wordInProgress <> "" AndAlso (maxWords <= 0 OrElse backTrackBuffer.Count < maxWords) Then
            backTrackBuffer.Add(wordInProgress)
        End If
        wordsText = ""
        For i As Integer = backTrackBuffer.Count - 1 To 0 Step -1
            words.Add(backTrackBuffer(i))
            wordsText = IIf(wordsText = "", "", wordsText & " ") & backTrackBuffer(i)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Collects up to maxWords words starting at the 0-based index position, inclusive, split on
    ''' any whitespace. This contrasts with WordsBefore, which uses a 1-based position and splits
    ''' only on spaces.
    ''' </summary>
    Private Shared Function WordsAfter(ByVal text As String, ByVal position As Integer, ByVal maxWords As Integer, ByRef words As List(Of String), ByRef wordsText As String) As Boolean
        Try
            words = New List(Of String)
            wordsText = String.Empty

            If String.IsNullOrEmpty(text) Then
                Return True
            End If

            ' Unlike WordsBefore, a limit of 0 or less yields no words here.
            If maxWords <= 0 Then
                Return True
            End If

            If position < 0 Then
                position = 0
            End If

            If position >= text.Length Then
                Return True
            End If

            Dim wordBuilder As New StringBuilder()

            ' Example: "total amount 50 EUR" from index 13 with maxWords 2 yields "50" and "EUR".
            For i As Integer = position To text.Length - 1
                Dim actChar As Char = text(i)

                If Char.IsWhiteSpace(actChar) Then
                    If wordBuilder.Length > 0 Then
                        words.Add(wordBuilder.ToString())
                        wordBuilder.Clear()

                        If words.Count >= maxWords Then
                            Exit For
                        End If
                    End If
                Else
                    wordBuilder.Append(actChar)
                End If
            Next

            ' Add the last word if there's one pending
            If wordBuilder.Length > 0 AndAlso words.Count < maxWords Then
                words.Add(wordBuilder.ToString())
            End If

            wordsText = String.Join(" ", words)
            Return True

        Catch ex As Exception

            words = New List(Of String)
            wordsText = String.Empty
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces each CampoPaginaRecuperar(...) reference in a "|"-separated expression with the
    ''' field value that CalculateExpression returns for it.
    ''' </summary>
    Private Shared Function ReplacePageFieldReferences(ByRef expression As String, ByRef textStream As String, ByRef docPage As ThDocumentPage) As Boolean
        Dim errMsgDebug As String = ""
        Try
            If expression.Contains("CampoPaginaRecuperar(") Then  'different pages
                Dim fields() As String = Split(expression, "|")
                For Each item As String In fields
                    If item Like "CampoPaginaRecuperar(*" Then
                        ' The replaced text runs from the start of the segment to its first ")"
                        ' plus one further character, if there is one.
                        Dim fieldToReplace As String = Mid(item, 1, InStr(item, ")") + 1)
                        Dim fieldValue As String = ""
                        If Not CalculateExpression(item, textStream, docPage, fieldValue, errMsgDebug) Then
                            Return False
                        End If

                        expression = Replace(expression, fieldToReplace, fieldValue)
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            ' On an exception the function falls through and returns False; the message stays
            ' local.
            errMsgDebug = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns every regex match between each start alternative and each end alternative.
    ''' Alternatives are "|"-separated and tried as separate pairs, so overlapping pairs can add the
    ''' same text more than once.
    ''' </summary>
    Private Shared Function ExtractBetween(startPattern As String, endPattern As String, matchMode As String, ByRef textStream As String, ByRef docPage As ThDocumentPage, ByRef results As List(Of ExtractionResult)) As Boolean
        results = New List(Of ExtractionResult)
        Dim extractionItem As ExtractionResult

        Try
            Dim i, j As String
            If Not ReplacePageFieldReferences(startPattern, textStream, docPage) Then Return False
            If Not ReplacePageFieldReferences(endPattern, textStream, docPage) Then Return False

            ' One outer pair of brackets is removed; an empty pattern makes Substring throw, which
            ' ends in a False return.
            If startPattern.Substring(0, 1) = "(" AndAlso startPattern.Substring(Len(startPattern) - 1, 1) = ")" Then startPattern = Mid(startPattern, 2, Len(startPattern) - 2)
            If endPattern.Substring(0, 1) = "(" AndAlso endPattern.Substring(Len(endPattern) - 1, 1) = ")" Then endPattern = Mid(endPattern, 2, Len(endPattern) - 2)
            Dim toMatches As String() = Split(startPattern, "|")
            Dim fromMatches As String() = Split(endPattern, "|")

            Dim stringToMatch As String
            For Each j In toMatches
                For Each stringToMatch2 In fromMatches


                    ' Default mode excludes both delimiters; mode 1 keeps the start, mode 2 keeps
                    ' the end and mode 3 keeps both. Example: "Total:" and "EUR" on "Total: 50
                    ' EUR" give " 50 " by default and the whole text in mode 3.
                    stringToMatch = "(?<=" & j & ")(.*)(?=" & stringToMatch2 & ")"

                    Select Case matchMode
                        Case "1"
                            stringToMatch = j & "(.*)(?=" & stringToMatch2 & ")"
                        Case "2"
                            stringToMatch = "(?<=" & j & ")(.*)" & stringToMatch2
                        Case "3"
                            stringToMatch = j & "(.*)" & stringToMatch2
                    End Select
                    Dim matches As MatchCollection

                    ' The greedy ".*" does not cross line breaks, so a match stays on one line and
                    ' reaches the last end delimiter on it; an invalid pattern or a 5-second
                    ' timeout throws, and the function returns False with any results already
                    ' added.
                    matches = Regex.Matches(textStream, stringToMatch, RegexOptions.None, TimeSpan.FromSeconds(5))

                    For Each rmatch As Object In matches
                        extractionItem = New ExtractionResult()
                        extractionItem.TextOriginal = rmatch.value
                        extractionItem.TextSolved = rmatch.value
                        extractionItem.Start = rmatch.index
                        results.Add(extractionItem)
                    Next

                Next
            Next

            Return True

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Evaluates one Name(argument) expression into a lowercased string. The argument is the text
    ''' after the first "(" minus the final character, which is assumed to be ")".
    ''' </summary>
    Private Shared Function CalculateExpression(expression As String, ByRef textStream As String, ByRef docPage As ThDocumentPage, ByRef result As String, ByRef errMsg As String) As Boolean
        Dim id As String = ""
        Try
            Dim Parameters As String
            If expression.Contains("(") Then
                Parameters = expression.Substring(0, InStr(expression, "(", CompareMethod.Text) - 1).Trim
                ' Example: "CampoValor(Total)" gives name "CampoValor" and id "Total"; the id is
                ' not trimmed.
                id = (expression.Substring(InStr(expression, "(", CompareMethod.Text), expression.Substring(InStr(expression, "(", CompareMethod.Text)).Length - 1))
            Else
                Parameters = expression
            End If
            Dim isParameter As String = Trim(Parameters)

            ' Field values come from the parent document at this page's order when there is one,
            ' or else from the page itself.
            If isParameter = "CampoPaginaRecuperar" OrElse isParameter = "CampoValor" OrElse isParameter = "FieldValue" Then
                If docPage.DocumentParentGet IsNot Nothing Then
                    result = docPage.DocumentParentGet.FieldGetValue(id, docPage.PageOrder)
                Else
                    result = docPage.FieldGetValue(id, False)
                End If
            ElseIf isParameter = "TextoReconocido" OrElse isParameter = "TextStream" Then
                result = textStream
            ElseIf isParameter = "LargoTextoReconocido" OrElse isParameter = "TextStreamLenght" Then
                result = textStream.Length
            ElseIf isParameter = "Largo" OrElse isParameter = "Length" Then
                Dim fieldValue As String = textStream
                Dim tmp As String = ""
                ' Length evaluates its argument as a nested expression: "Largo(Valor(abc))"
                ' evaluates "Valor(abc)" to "abc" and returns "3".
                If Not CalculateExpression(id, fieldValue, docPage, tmp, errMsg) Then
                    Return False
                End If

                result = Len(tmp)
            ElseIf isParameter = "Valor" OrElse isParameter = "Value" Then
                result = id
            Else
                errMsg = "Expresion '" & Parameters & "' invalida: Los valores posibles son: CampoValor (ValorCampo),TextoReconocido,Largo(Expresion),Valor(TextoValor)"
                Return False
            End If

            ' Every result is lowercased, including field values and the raw text stream.
            result = result.ToLower()
            Return True
        Catch ex As Exception
            errMsg = String.Format("StringCalculateExpression {0}", ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Splits text into trimmed lines; Nothing gives an empty array, an empty string gives one
    ''' empty line, and the function always returns True.
    ''' </summary>
    Public Shared Function StringLinesGet(textStream As String, ByRef oLines() As String) As Boolean
        If textStream Is Nothing Then
            oLines = {}
        Else
            ' Normalizar saltos de línea
            textStream = textStream.Replace(vbCrLf, vbLf) ' nueva línea estilo Unix (solo LF)
            ' CRLF is replaced before lone CR, since the reverse order would turn each CRLF into
            ' two LFs and add blank lines.
            textStream = textStream.Replace(vbCr, vbLf) ' Mac viejo a Unix

            ' Dividir en líneas
            oLines = textStream.Split(New String() {vbLf}, StringSplitOptions.None)

            ' Recortar caracteres innecesarios
            For i As Integer = 0 To oLines.Length - 1
                ' Trim() already removes whitespace; the second trim removes stray NUL characters.
                oLines(i) = oLines(i).Trim().Trim(ChrW(13), ChrW(10), ChrW(0))
            Next
        End If
        Return True
    End Function
    ''' <summary>
    ''' Keeps only the first specified number of words in the input string.
    ''' </summary>
    ''' <param name="textStream">The input string to be modified.</param>
    ''' <param name="noWords">The number of words to keep.</param>
    ''' <returns>Always returns nothing; textStream is truncated in place.</returns>
    Public Shared Function StringKeepWordsN(ByRef textStream As String, noWords As Integer)
        ' Each counted word must be followed by whitespace, so trailing whitespace is kept.
        ' Example: "Invoice number 123 date" with 2 gives "Invoice number "; text starting with
        ' whitespace does not match and is left unchanged.
        Dim match As Match = Regex.Match(textStream, "(^(?:\S+\s+\n?){1," & noWords & "})", RegexOptions.None, TimeSpan.FromSeconds(5))
        If match.Success AndAlso match.Value <> "" Then
            textStream = match.Value
        End If
        ' Do not throw exception if no match (e.g., empty string)
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only the first specified number of lines in the input string.
    ''' </summary>
    ''' <param name="textStream">The input string to be modified.</param>
    ''' <param name="noLines">The number of lines to keep.</param>
    ''' <returns>Always returns nothing; textStream is truncated in place.</returns>
    Public Shared Function StringKeepLinesN(ByRef textStream As String, noLines As Integer)
        Try
            ' Matches noLines full lines plus the first character of the next line, then drops
            ' that character. Text with no more than noLines lines, or whose next line is empty,
            ' gives no match and stays unchanged. Example: "a", "b", "c" on LF-separated lines
            ' with 2 keeps "a" and "b" with the trailing LF.
            Dim match As Match = Regex.Match(textStream, "\A(?:.*\n){" & noLines & "}.", RegexOptions.None, TimeSpan.FromSeconds(5))
            If match.Success AndAlso match.Value <> "" Then
                If match.Value <> "" Then
                    textStream = match.Value.Substring(0, match.Value.Length - 1).TrimEnd("\"c).TrimEnd(vbCr)
                Else
                    textStream = ""
                End If
            End If
            ' Do not throw exception if no match (e.g., empty string)
        Catch ex As Exception
            ' A regex failure, including a timeout or a Nothing input, empties the text.
            textStream = ""
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Keeps lines matching a VB Like pattern, compared case-insensitively. firstOnly returns the
    ''' first match; otherwise matches are joined with CRLF, and no match leaves the text empty.
    ''' </summary>
    Private Shared Function FilterLinesLike(ByRef text As String, pattern As String, Optional firstOnly As Boolean = True, Optional ByRef errMsg As String = "") As Boolean
        Dim j As String()
        Try
            StringLinesGet(text, j)

            Dim returnValue As String = ""
            For Each item As String In j
                item = Trim(item)    ' remove leading and trailing blanks
                ' Blank lines never qualify, even for a pattern such as "*".
                If item Like pattern AndAlso Trim(item) <> "" Then
                    If firstOnly Then
                        text = item
                        Return True
                    Else
                        returnValue = IIf(returnValue = "", "", returnValue & vbCrLf) & item.Trim()

                    End If
                End If
            Next item
            text = returnValue
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Keeps only characters found in allowedChars, using case-sensitive Contains, in their
    ''' original order; an empty allowedChars empties the text, and a Nothing allowedChars leaves it
    ''' unchanged through the swallowed exception.
    ''' </summary>
    Private Shared Function KeepCharacters(ByRef text As String, allowedChars As String) As Object
        Dim returnValue As String = ""
        Try

            If text IsNot Nothing Then
                For iPointer As Integer = 1 To text.Length
                    If allowedChars.Contains(Mid(text, iPointer, 1)) Then
                        returnValue &= Mid(text, iPointer, 1)
                    End If
                Next
                text = returnValue
            End If
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Drops every character found in removedChars, case-sensitively, and keeps all the others in
    ''' order.
    ''' </summary>
    Private Shared Function RemoveCharacters(ByRef text As String, removedChars As String) As Object
        Dim returnValue As String = ""
        Try

            If text IsNot Nothing Then
                For iPointer As Integer = 1 To text.Length
                    If Not removedChars.Contains(Mid(text, iPointer, 1)) Then
                        returnValue &= Mid(text, iPointer, 1)
                    End If
                Next
                text = returnValue
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Keeps the prefix before the first stop character; with no stop character present, the text
    ''' is unchanged.
    ''' </summary>
    Private Shared Function KeepUntilCharacters(ByRef text As String, stopChars As String) As Object
        Dim returnValue As String = ""
        Try
            If text IsNot Nothing Then
                For iPointer As Integer = 1 To text.Length

                    If stopChars.Contains(Mid(text, iPointer, 1)) Then Exit For
                    returnValue &= Mid(text, iPointer, 1)
                Next
                text = returnValue
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Keeps the text from the first start character, inclusive, to the end; with no start
    ''' character present, the text becomes empty.
    ''' </summary>
    Private Shared Function KeepFromCharacters(ByRef text As String, startChars As String) As Object
        Dim returnValue As String = ""
        Dim foundbase As Boolean
        Try
            If text IsNot Nothing Then
                For iPointer As Integer = 1 To text.Length
                    If startChars.Contains(Mid(text, iPointer, 1)) Then foundbase = True
                    If foundbase Then
                        returnValue &= Mid(text, iPointer, 1)
                    End If
                Next
                text = returnValue
            End If
        Catch ex As Exception
        End Try
    End Function

End Class
