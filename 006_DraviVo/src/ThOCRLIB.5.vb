' Finds dates, Argentine CUIL/CUIT numbers, Mexican RFCs and Chilean RUTs in OCR text, and
' provides helpers that repair OCR text: trimming to allowed leading characters, swapping
' look-alike letters and digits, fuzzy replacement of a target word, and Levenshtein distance.
' Each capture function builds a dictionary of format key to regex and runs every regex over the
' text with a five-second timeout. Each candidate must pass a validator or converter before it
' becomes an alreTra.ExtractionResult in the ByRef list. FuzzyReplace gets its regexes from
' BuildFuzzyPatterns, which gets them from AddWildcardPatterns. Option Compare Text makes the =
' and Select Case tests on selector arguments case-insensitive, so "persona" acts like "PERSONA",
' and the capture functions swallow exceptions and return False.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Text

Imports System.Text.RegularExpressions
Imports System.Windows

Partial Public Class ThOCRLib


#Region "regex readings"




    ''' <summary>
    ''' Shortens text in place to its longest prefix made only of characters in allowedChars; the
    ''' scan stops at the first other character, so "12A34" with allowed "0123456789" becomes "12".
    ''' Nothing stays Nothing, and the result comes back only through the ByRef argument.
    ''' </summary>
    Private Shared Function KeepLeadingAllowedChars(ByRef text As String, allowedChars As String)
        Dim cc As String = ""
        Try
            If Not text Is Nothing Then
                For i As Integer = 1 To text.Length
                    ' String.Contains is ordinal, so Option Compare Text does not make this check
                    ' case-insensitive.
                    If Not allowedChars.Contains(Mid$(text, i, 1)) Then
                        Exit For
                    Else
                        cc = cc + Mid$(text, i, 1)
                    End If
                Next

                text = cc
            End If

        Catch

        End Try
    End Function

    ''' <summary>
    ''' Rewrites in place the letters and symbols OCR confuses with digits, for fields expected to
    ''' be numeric; "SO1?" becomes "5017". String.Replace is case-sensitive, so only the listed
    ''' cases change: "t" becomes 1 but "T" stays.
    ''' </summary>
    Private Shared Function LettersToDigits(ByRef text As String)
        Try
            If Not text Is Nothing Then
                text = text.Replace("O", "0")
                text = text.Replace("S", "5")
                text = text.Replace("G", "6")
                text = text.Replace("H", "8")
                text = text.Replace("t", "1")
                text = text.Replace("o", "0")
                text = text.Replace("s", "5")
                text = text.Replace("Z", "2")
                text = text.Replace("z", "2")
                text = text.Replace("?", "7")
                text = text.Replace("!", "1")
            End If

        Catch

        End Try
    End Function

    ''' <summary>
    ''' Reverse of LettersToDigits for fields expected to be alphabetic, limited to four pairs;
    ''' "5H0" becomes "SHO".
    ''' </summary>
    Private Shared Function DigitsToLetters(ByRef text As String)
        Try
            If Not text Is Nothing Then
                text = text.Replace("0", "O")
                text = text.Replace("5", "S")
                text = text.Replace("6", "G")
                text = text.Replace("8", "H")
            End If
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Repairs OCR-damaged occurrences of target in place by replacing them with target. Patterns
    ''' are tried in the order BuildFuzzyPatterns returns them, each used as a regex, so a '.'
    ''' position accepts any character; only the first pattern that matches is applied, to all of
    ''' its occurrences.
    ''' </summary>
    Private Shared Function FuzzyReplace(ByRef text As String, target As String, similarity As Decimal)


        Dim patterns As List(Of String) = BuildFuzzyPatterns(target, similarity)

        For Each pattern As String In patterns

            If Regex.IsMatch(text, pattern, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromSeconds(5)) Then
                text = Regex.Replace(text, pattern, target, RegexOptions.None, TimeSpan.FromSeconds(5))
                Exit Function
            End If
        Next

        ' Second pass, reached only when no pattern matched: removing the dots turns each pattern
        ' into target with those characters dropped, so text missing a character is repaired; for
        ' "TOTAL", ".OTAL" becomes "OTAL" and any "OTAL" is replaced by "TOTAL".
        For Each pattern As String In patterns
            If Regex.IsMatch(text, Replace(pattern, ".", ""), System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromSeconds(5)) Then
                text = Regex.Replace(text, Replace(pattern, ".", ""), target, RegexOptions.None, TimeSpan.FromSeconds(5))
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' The tolerated error count _s is the target length times (1 - similarity), rounded by
    ''' Convert.ToInt32 (half to even). For "FACTURA" at 0.8, 7 × 0.2 = 1.4 gives 1. That yields the
    ''' seven one-wildcard patterns of the full word, then six one-wildcard patterns for each of its
    ''' seven one-letter deletions, 49 in all.
    ''' </summary>
    Private Shared Function BuildFuzzyPatterns(text As String, similarity As Decimal) As List(Of String)

        Dim patterns As New List(Of String)

        Dim _s As Integer = Convert.ToInt32(text.Length * (1 - similarity))

        Try
            ' When errors times length exceeds 50, an empty list is returned and FuzzyReplace
            ' changes nothing. "FACTURACION" (11 letters) at 0.6 gives _s = 4 and a product of 44,
            ' so it passes; a 20-letter word at 0.8 gives 4 × 20 = 80 and is skipped.
            If (_s * Len(text)) > 50 Then
                Return patterns
            End If

            AddWildcardPatterns(text, _s, patterns)
            ' Even with _s = 0 the call above adds one-wildcard patterns, because
            ' AddWildcardPatterns always builds its first level; deletion variants are added only
            ' when at least one error is allowed.
            If _s > 0 Then
                For ii As Integer = 1 To text.Length
                    ' For ii = 1 the prefix is empty, so "ABC" produces the deletions "BC", "AC"
                    ' and "AB", each expanded with one wildcard level fewer than requested above.
                    AddWildcardPatterns(IIf(ii = 1, "", Mid$(text, 1, ii - 1) & "") & Mid$(text, ii + 1), _s - 1, patterns)
                Next
            End If


            Return patterns
        Catch ex As Exception
            Return patterns
        End Try

    End Function


    ''' <summary>
    ''' Finds dates in textStream, using Spanish formats when sCulture is "es" and US month-first
    ''' numeric formats for any other value, and converts each through DateConvertFormat toward
    ''' "yyyy-MM-dd". On success oExtractionList is replaced with the results and True is returned;
    ''' with no results it is left untouched and False is returned. errMsg is not set here.
    ''' </summary>
    Public Shared Function StringRegexCaptureDate(sCulture As String, textStream As String, ByRef oExtractionList As List(Of alreTra.ExtractionResult), ByRef errMsg As String) As Boolean

        Try
            Dim oDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
            If sCulture = "es" Then
                oDict.Add("dd/MM/yyyy", "\d\d/\d\d/\d\d\d\d")
                oDict.Add("dd/MM/yy", "\d\d/\d\d/\d\d(?!\d)")
                oDict.Add("d/M/yy", "\d/\d/\d\d(?!\d)")
                oDict.Add("dd-MM-yyyy", "\d\d-\d\d-\d\d\d\d")
                oDict.Add("dd-MM-yy", "\d\d-\d\d-\d\d(?!\d)")
                oDict.Add("dd MMM yyyy", "\d\d\s(ENE|FEB|MAR|ABR|MAY|JUN|JUL|AGO|SEP|OCT|NOV|DIC)\s\d\d\d\d")
                oDict.Add("dd/MMM/yyyy", "\d\d/(ENE|FEB|MAR|ABR|MAY|JUN|JUL|AGO|SEP|OCT|NOV|DIC)/\d\d\d\d")
                oDict.Add("dd MMMMM yyyy", "\d\d\s(ENERO|FEBRERO|MARZO|ABRIL|MAYO|JUNIO|JULIO|AGOSTO|SEPTIEMBRE|OCTUBRE|NOVIEMBRE|DICIEMBRE)\s\d\d\d\d")
                oDict.Add("dd ""DE"" MMMMM ""DE"" yyyy", "\d\d( DE |.DE.)(ENERO|FEBRERO|MARZO|ABRIL|MAYO|JUNIO|JULIO|AGOSTO|SEPTIEMBRE|OCTUBRE|NOVIEMBRE|DICIEMBRE)( DE |.DE.)\d\d\d\d")
                oDict.Add("MMMMM yyyy", "(ENERO|FEBRERO|MARZO|ABRIL|MAYO|JUNIO|JULIO|AGOSTO|SEPTIEMBRE|OCTUBRE|NOVIEMBRE|DICIEMBRE)\s\d\d\d\d")
                oDict.Add("MMMMM - yyyy", "(ENERO|FEBRERO|MARZO|ABRIL|MAYO|JUNIO|JULIO|AGOSTO|SEPTIEMBRE|OCTUBRE|NOVIEMBRE|DICIEMBRE)\s-\s\d\d\d\d")
                oDict.Add("MMM yyyy", "(ENE|FEB|MAR|ABR|MAY|JUN|JUL|AGO|SEP|OCT|NOV|DIC)\s\d\d\d\d")
                ' Uppercasing makes month names and the DE connector comparable to the all-caps
                ' patterns; Replace collapses each pair of spaces once, so four spaces become two,
                ' not one.
                textStream = UCase(textStream)
                textStream = Replace(textStream, "  ", " ")
                ' The text is already uppercase here, and full month names are left as they are.
                ' Abbreviations are expanded to full month names before matching.
                textStream = Regex.Replace(textStream, "ENE(?!RO)", "ENERO", RegexOptions.None, TimeSpan.FromSeconds(5))
                ' Matching runs on this rewritten text, so Start in each result indexes it rather
                ' than the caller's input; "FEB" expanded before a date shifts that date four
                ' characters to the right.
                textStream = Regex.Replace(textStream, "FEB(?!RERO)", "FEBRERO", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "MAR(?!ZO)", "MARZO", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "ABR(?!IL)", "ABRIL", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "MAY(?!O)", "MAYO", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "JUN(?!IO)", "JUNIO", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "JUL(?!IO)", "JULIO", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "AGO(?!STO)", "AGOSTO", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "SEP(?!TIEMBRE)", "SEPTIEMBRE", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "OCT(?!UBRE)", "OCTUBRE", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "NOV(?!IEMBRE)", "NOVIEMBRE", RegexOptions.None, TimeSpan.FromSeconds(5))
                textStream = Regex.Replace(textStream, "DIC(?!IEMBRE)", "DICIEMBRE", RegexOptions.None, TimeSpan.FromSeconds(5))
            Else
                'us
                oDict.Add("MM/dd/yyyy", "\d\d/\d\d/\d\d\d\d")
                ' The key is the format handed to DateConvertFormat; this branch covers only
                ' month-first numeric dates with slashes or hyphens.
                oDict.Add("MM/dd-yyyy", "\d\d-\d\d-\d\d\d\d")
            End If


            Dim oList As New List(Of alreTra.ExtractionResult)
            Dim convResult As String
            Dim ultResult As String
            convResult = "yyyy-MM-dd"
            textStream = UCase(textStream)
            ultResult = textStream
            ' Every pattern scans the whole text independently, so results are grouped by pattern
            ' rather than sorted by position, and one date can appear twice if two patterns match
            ' it. The (?!\d) lookaheads stop two-digit-year patterns from also matching the start
            ' of a four-digit year, so "12/05/2023" is not also read as "12/05/20".
            For Each oMatch In oDict
                Dim oMatches As MatchCollection = Regex.Matches(textStream, oMatch.Value, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromSeconds(5))
                For Each oItem In oMatches
                    ultResult = UCase(Trim(oItem.Value))
                    ' ultResult carries the trimmed match into DateConvertFormat, and whatever it
                    ' holds after a True result is stored as both TextSolved and Timex; matches
                    ' the converter rejects are dropped.
                    If DateConvertFormat(sCulture, oMatch.Key, convResult, ultResult) Then
                        Dim oExt As New alreTra.ExtractionResult With {
                        .TextOriginal = oItem.value,
                        .TextSolved = ultResult,
                        .Timex = ultResult,
                        .Timextype = "date",
                        .Start = oItem.index
                    }
                        oList.Add(oExt)
                    End If
                Next
            Next

            If oList.Count > 0 Then
                oExtractionList = oList
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

        End Try
    End Function

    Public Shared Function StringRegexCaptureCUIL(CUITCUILALL As String, TextStream As String, ByRef oExtractionList As List(Of alreTra.ExtractionResult), ByRef errMsg As String) As Boolean
        Try
            Dim oDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
            If (CUITCUILALL.Trim = "") Then
                CUITCUILALL = "TODO"
            End If
            If (CUITCUILALL = "CUIL" OrElse CUITCUILALL = "TODO") Then
                ' The unhyphenated patterns have no boundaries, so they can also match eleven
                ' digits inside a longer digit run; the validator decides whether such a candidate
                ' is kept.
                oDict.Add("(20|23|24|25|26|27)-########-#", "(20|23|24|25|26|27)-\d{8}-\d")
                oDict.Add("(20|23|24|25|26|27)#########", "(20|23|24|25|26|27)\d{9}")
            End If
            If (CUITCUILALL = "CUIT" OrElse CUITCUILALL = "TODO") Then
                oDict.Add("3#-########-#", "(3)\d{1}-\d{8}-\d")
                oDict.Add("3##########", "(3)\d{10}")
            End If


            oExtractionList = New List(Of alreTra.ExtractionResult)

            Dim cuit As String = ""

            For Each oMatch In oDict
                Dim oMatches As MatchCollection = Regex.Matches(TextStream, oMatch.Value, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromSeconds(5))
                For Each oItem In oMatches
                    If StringCustomArgentineCUIT(UCase(Trim(oItem.Value)), cuit) Then
                        Dim oExt As New alreTra.ExtractionResult With {
                            .TextOriginal = oItem.value,
                            .TextSolved = cuit,
                            .Start = oItem.index
                        }
                        oExtractionList.Add(oExt)
                    End If

                Next
            Next

            ' With no results the function falls through and returns False.
            If oExtractionList.Count > 0 Then

                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function StringRegexCaptureRfc(empresaPersonaTodo As String, textStream As String, ByRef oExtractionList As List(Of alreTra.ExtractionResult), ByRef errMsg As String) As Boolean
        Try
            Dim oDict As Dictionary(Of String, String) = New Dictionary(Of String, String)

            If (empresaPersonaTodo = "") Then
                empresaPersonaTodo = "TODO"
            End If
            If (empresaPersonaTodo = "PERSONA" Or empresaPersonaTodo = "TODO") Then
                oDict.Add("AAAA######AAA", "[A-z]{4}[0-9]{6}[A-z0-9]{3}")
            End If
            If (empresaPersonaTodo = "EMPRESA" Or empresaPersonaTodo = "TODO") Then
                oDict.Add("AAA######AAA", "[A-z]{3}[0-9]{6}[A-z0-9]{3}")
            End If

            oExtractionList = New List(Of alreTra.ExtractionResult)
            ' Uppercasing before matching lets lowercase input match, and TextOriginal and
            ' TextSolved then hold the uppercased form.
            textStream = UCase(textStream)

            For Each oMatch In oDict
                Dim oMatches As MatchCollection = Regex.Matches(textStream, oMatch.Value, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromSeconds(5))
                For Each oItem In oMatches
                    If alreTra.ExtractionEngine.checkMexicanRfc(UCase(Trim(oItem.value)), errMsg) Then
                        Dim oExt As New alreTra.ExtractionResult With {
                        .TextOriginal = oItem.value,
                        .TextSolved = oItem.value,
                        .Start = oItem.index
                    }
                        oExtractionList.Add(oExt)
                    End If

                Next
            Next

            If oExtractionList.Count > 0 Then

                Return True
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds Chilean RUTs in many separator layouts. intro limits the first digit: 5–9 for
    ''' "EMPRESA", the PERSONA alternation for "PERSONA", and any digit otherwise. Each candidate is
    ''' normalised by StringCustomChileanRUT2 into rut, and overlapping candidates are merged by
    ''' start position.
    ''' </summary>
    Public Shared Function StringRegexCaptureRUT(empresaPersonaTodo As String, textStream As String, ByRef oExtractionList As List(Of alreTra.ExtractionResult), ByRef errMsg As String) As Boolean
        Try

            Dim oDict As Dictionary(Of String, String) = New Dictionary(Of String, String)

            Dim intro As String = "#"
            Select Case empresaPersonaTodo
                Case "EMPRESA"
                    intro = "(5|6|7|8|9)"
                Case "PERSONA"
                    intro = "(1|2|3|4|5|/s|^|)"
                Case Else
                    intro = "\d"
            End Select

            ' Chr(173) becomes a plain hyphen so that a check digit set off by it still fits the
            ' "-" in the patterns.
            textStream = textStream.Replace(Chr(173), "-")

            ' intro is part of both the key and the regex, so the keys stay unique for each intro.
            ' An unescaped '.' in these regexes accepts any single character, so "12.345.678-9"
            ' and "12 345 678-9" both fit the dotted layout.
            oDict.Add(intro & "#######-#", intro & "\d{7}-(\d|K)")
            oDict.Add(intro & "#.###.###-#", intro & "\d{1}.\d{3}.\d{3}-(\d|K)")
            oDict.Add(intro & "#,###,###-#", intro & "\d{1},\d{3},\d{3}-(\d|K)")
            oDict.Add(intro & "#,###.###-#", intro & "\d{1},\d{3}.\d{3}-(\d|K)")
            oDict.Add(intro & "#.###,###-#", intro & "\d{1}.\d{3},\d{3}-(\d|K)")
            oDict.Add(intro & "#.,###.###-#", intro & "\d{1}.,\d{3}.\d{3}-(\d|K)")
            oDict.Add(intro & "####.###-#", intro & "\d{4}.\d{3}-(\d|K)")
            oDict.Add(intro & "#.######-#", intro & "\d{1}.\d{6}-(\d|K)")
            oDict.Add(intro & "#.###.####", intro & "\d{1}.\d{3}.\d{3}(\d|K)")
            ' These three layouts have no hyphen before the check digit. The first needs
            ' whitespace on both sides, the second only after, and the last neither, so the last
            ' can match inside longer digit runs and relies on the validator and the position
            ' merge.
            oDict.Add(" ######## ", "\s" & intro & "\d{7}(\d|K)\s")
            oDict.Add("######## ", intro & "\d{7}(\d|K)\s")
            oDict.Add(" ########", intro & "\d{7}(\d|K)")


            ' Spaces beside a hyphen are removed before matching, so "12345678 - 9" becomes
            ' "12345678-9".
            textStream = textStream.Replace(" -", "-").Replace("- ", "-")

            oExtractionList = New List(Of alreTra.ExtractionResult)

            Dim rut As String = ""
            ' Uppercasing lets a lowercase "k" check digit match (\d|K).
            textStream = UCase(textStream)

            For Each oMatch In oDict
                Dim oMatches As MatchCollection = Regex.Matches(textStream, oMatch.Value, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromSeconds(5))
                For Each oItem In oMatches
                    If StringCustomChileanRUT2(UCase(Trim(oItem.Value)), rut) Then
                        ' For "PERSONA", a 10-character rut whose first character compares at or
                        ' above "4" is skipped: one starting with "7" is dropped, one starting
                        ' with "1" is kept. This is a string comparison under Option Compare Text.
                        If (rut.Length = 10 AndAlso empresaPersonaTodo = "PERSONA" AndAlso rut.Substring(0, 1) >= "4") Then
                            Continue For
                        End If
                        ' Matches are merged by position: the earliest existing extraction
                        ' starting within this match is replaced only when the new solved
                        ' value is longer. Otherwise a new extraction is added. For example, a
                        ' later pattern matching at the same index with a shorter result leaves
                        ' the first one untouched.
                        Dim oExtract = oExtractionList.Where(Function(aa) aa.Start >= oItem.index AndAlso aa.Start < oItem.index + oItem.Length).OrderBy(Function(bb) bb.Start).FirstOrDefault
                        If Not oExtract Is Nothing Then
                            If Len(oExtract.TextSolved) < Len(rut) Then
                                oExtract.TextOriginal = oItem.value
                                oExtract.TextSolved = rut
                                oExtract.Start = oItem.index
                            End If
                        Else
                            Dim oExt As New alreTra.ExtractionResult With {
                            .TextOriginal = oItem.value,
                            .TextSolved = rut,
                            .Start = oItem.index
                        }
                            oExtractionList.Add(oExt)
                        End If

                    End If

                Next
            Next

            ' Returns True only when at least one RUT was kept; otherwise False, with
            ' oExtractionList left as a new empty list.
            If oExtractionList.Count > 0 Then

                Return True
            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Appends to patterns every way of replacing characters of text with '.', level by level.
    ''' Level one replaces each single position, and each further level, up to wildcardCount,
    ''' replaces each position again in every pattern of the previous level. Repeats are kept: for
    ''' "AB" with count 2 the additions are ".B", "A.", ".B", "..", "..", "A.". The first level is
    ''' built even when wildcardCount is 0 or less.
    ''' </summary>
    Private Shared Function AddWildcardPatterns(text As String, wildcardCount As Integer, ByRef patterns As List(Of String))

        Dim allPatterns As List(Of String) = New List(Of String)
        Dim currentLevel As List(Of String) = New List(Of String)
        Dim nextLevel As List(Of String) = New List(Of String)

        For i As Integer = 1 To text.Length
            allPatterns.Add(IIf(i = 1, ".", Mid$(text, 1, i - 1) & ".") & Mid$(text, i + 1))
            currentLevel.Add(IIf(i = 1, ".", Mid$(text, 1, i - 1) & ".") & Mid$(text, i + 1))
        Next


        ' Level k holds length^k entries, so the list grows fast: length 7 with count 3 gives 7 +
        ' 49 + 343 patterns.
        For i As Integer = 2 To wildcardCount
            For Each j As String In currentLevel
                For ii As Integer = 1 To text.Length
                    nextLevel.Add(IIf(ii = 1, ".", Mid$(j, 1, ii - 1) & ".") & Mid$(j, ii + 1))
                Next
            Next

            currentLevel.Clear()
            For Each j As String In nextLevel
                allPatterns.Add(j)
                currentLevel.Add(j)
            Next

            nextLevel.Clear()
        Next

        For Each item As String In allPatterns
            patterns.Add(item)
        Next

    End Function


    ''' <summary>
    ''' Returns the edit distance, the fewest single-character insertions, deletions and
    ''' substitutions that turn s into t. d(i, j) holds the distance between the first i characters
    ''' of s and the first j of t, so "CAT" against "CUT" gives 1 and "KITTEN" against "SITTING"
    ''' gives 3. An empty string on either side returns the other string's length.
    ''' </summary>
    Public Shared Function StringSimilarityLevenshtein(s As String, t As String) As Integer
        Dim n As Integer = s.Length
        Dim m As Integer = t.Length
        Dim d(,) As Integer = New Integer(n + 1, m + 1) {}

        If n = 0 Then
            Return m
        End If
        If m = 0 Then
            Return n
        End If

        For i As Integer = 0 To n
            d(i, 0) = i
        Next

        For j As Integer = 0 To m
            d(0, j) = j
        Next

        For i As Integer = 1 To n
            For j As Integer = 1 To m
                Dim cost As Integer = If((t(j - 1) = s(i - 1)), 0, 1)
                ' Each cell takes the cheapest of a deletion from s (cell above), an insertion
                ' (cell to the left) or a keep or substitution (diagonal, cost 0 when the
                ' characters are equal).
                d(i, j) = Math.Min(Math.Min(d(i - 1, j) + 1, d(i, j - 1) + 1), d(i - 1, j - 1) + cost)
            Next
        Next

        Return d(n, m)
    End Function
#End Region


End Class
