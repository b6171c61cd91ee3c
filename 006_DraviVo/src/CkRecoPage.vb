' Holds the recognised text of one page as a list of lines, each with its words and boxes, and
' builds it from hOCR markup or from an XML copy of itself. LoadFromFile reads a file and passes
' the text to LoadFromText, which keeps pixel boxes shifted by an offset. LoadFromTextPer instead
' scales every box to a 0 to 10000 range of the page width and height, and GetRotatedPage and
' LineGetFirstLine rely on that range. SavePage writes the object back as XML, and LoadFromTextPer
' can read that XML again. The remaining methods query PageLines: text dumps, zone extraction,
' Like searches, nearest-neighbour lookup and line matching against another page. Option Compare
' Text makes string =, Like, Select Case and InStr without an explicit compare method ignore case
' throughout this file.
Option Compare Text
Imports System.Drawing
Imports Functions
Imports DraviVo.ThImgOps


''' <summary>
''' Serialised whole by XmlSerializer in SavePage and deserialised in LoadFromTextPer, so its public
''' fields are what survive a save and reload.
''' </summary>
Public Class CkRecoPage
    Implements IComparable(Of CkRecoPage)
    ''' <summary>
    ''' The loaders append to this list, and every search walks it in list order, so its order
    ''' decides which match is found first.
    ''' </summary>
    Public PageLines As New List(Of CkRecoLine)
    ''' <summary>
    ''' Set only by SavePage from its argument, just before serialising, so it reaches the saved
    ''' XML.
    ''' </summary>
    Public PageOrigin As String

    ''' <summary>
    ''' Returns False without touching errMsg when the file does not exist. On an exception errMsg
    ''' is set and the function ends without a Return, so it yields the Boolean default False.
    ''' </summary>
    Function LoadFromFile(oHocrFile As String, offSetX As Integer, offsetY As Integer, ByRef errMsg As String) As Boolean
        Try
            If Not IO.File.Exists(oHocrFile) Then
                Return False
            End If
            Dim oHocrText As String = FileIO.FileSystem.ReadAllText(oHocrFile)
            ' Boxes stay in image pixels moved by the two offsets; LoadFromTextPer is the loader
            ' that scales them to the page.
            Return LoadFromText(oHocrText, offSetX, offsetY, errMsg)
        Catch ex As Exception
            errMsg = "CkRecoPagePage.LoadFromFile:" & ex.Message & vbCrLf
        End Try
    End Function
    ''' <summary>
    ''' Parses with the invariant culture, so "12.5" reads the same on any machine locale;
    ''' NumberStyles.Any also accepts signs, thousands separators and exponents. Unparsable input,
    ''' including Nothing, yields 0 instead of throwing.
    ''' </summary>
    Private Shared Function ToDecimalVP(value As String) As Decimal
        Dim result As Decimal
        Return If(Decimal.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, result), result, 0D)
    End Function
    ''' <summary>
    ''' Coordinates are stored in ten-thousandths of the page: a word at x=300 on a 1200-pixel-wide
    ''' page gets Left = 300*10000/1200 = 2500. pageWidth and pageHeight must be non-zero, since
    ''' Decimal division by zero throws and the per-word or per-line Catch then drops that word or
    ''' line. On an exception in the outer Try the function ends without a Return and yields False.
    ''' </summary>
    Public Function LoadFromTextPer(hOCRString As String, pageWidth As Integer, pageHeight As Integer, ByRef errMsg As String) As Boolean
        ' Declared once per call and never reset, so each line's MaxWordHeight is the largest word
        ' height from the start of the page through that line.
        Dim maxCharHeight As Integer
        Try
            ' Text produced by SavePage is deserialised instead of parsed. Only PageLines is
            ' copied over, so this instance's PageOrigin is kept and its earlier lines are
            ' replaced, unlike the hOCR path, which appends.
            If hOCRString.Contains("<CkRecoPage xmlns:") Then
                Dim oStringReader As New System.IO.StringReader(hOCRString)
                Dim oXmlSerializer As New System.Xml.Serialization.XmlSerializer(Me.GetType)
                Dim RetObject As CkRecoPage = oXmlSerializer.Deserialize(oStringReader)
                Me.PageLines = RetObject.PageLines
                Return True
            End If
            ' Class values must be single-quoted, and case is ignored. Element 0 holds the text
            ' before the first line and is skipped. Lines are appended to PageLines, so loading
            ' twice keeps the earlier lines. Every line span counts: Tesseract also writes lines as
            ' ocr_caption, ocr_header and ocr_textfloat ("ocrx_word" does not start with "ocr_").
            Dim hOCRStringLines() As String = Split(hOCRString, "<span class='ocr_", , CompareMethod.Text)
            For hOCRStringLine = 1 To hOCRStringLines.Count - 1
                ' Each line has its own Try, so a malformed line is skipped and the rest of the
                ' page still loads; errMsg keeps only the last failure.
                Try
                    Dim lineText As String = ""
                    Dim prevWord As CkRecoWord = Nothing
                    Dim oCkRecoLine As New CkRecoLine
                    Try
                        ' Keeps the segment up to its first "<" plus the 10 characters after it,
                        ' so baseline is looked for only in the line's own opening tag and not in
                        ' the word spans that follow.
                        Dim hStringLines As String = Mid(hOCRStringLines(hOCRStringLine), 1, InStr(hOCRStringLines(hOCRStringLine), "<", CompareMethod.Text) + 10)
                        'Getting for 1st found option: BaseLine;
                        'or if not found
                        'Getting for 1st found option: Textangle;
                        If InStr(hStringLines, "baseline", CompareMethod.Text) > 0 Then
                            ' The position found in the window is applied to the whole segment,
                            ' which starts at the same character. +9 skips "baseline " and the
                            ' value ends at the next space, so only the first number is kept:
                            ' "baseline 0.015 -12" gives 0.015.
                            hStringLines = Microsoft.VisualBasic.Mid(hOCRStringLines(hOCRStringLine), InStr(hStringLines, "baseline", CompareMethod.Text) + 9)
                            hStringLines = Microsoft.VisualBasic.Mid(hStringLines, 1, InStr(hStringLines, " ", CompareMethod.Text) - 1)
                            oCkRecoLine.BaseLine = ToDecimalVP(hStringLines)
                            oCkRecoLine.BaseLineOrigin = "baseline"
                        ElseIf InStr(hStringLines, "textangle", CompareMethod.Text) > 0 Then
                            ' Here textangle is searched in the whole segment; +10 skips
                            ' "textangle " and the value ends at the next ";", so "textangle 90;
                            ' x_size 30" yields 90. BaseLineOrigin tells callers whether BaseLine
                            ' holds a slope or an angle.
                            hStringLines = Microsoft.VisualBasic.Mid(hOCRStringLines(hOCRStringLine), InStr(hOCRStringLines(hOCRStringLine), "textangle", CompareMethod.Text) + 10)
                            hStringLines = Microsoft.VisualBasic.Mid(hStringLines, 1, InStr(hStringLines, ";", CompareMethod.Text) - 1)
                            oCkRecoLine.BaseLine = ToDecimalVP(hStringLines) ' ATTENTION CAN BE 90-270 also
                            oCkRecoLine.BaseLineOrigin = "textangle"
                        End If
                    Catch exB As Exception
                        ' A failed baseline read is marked "err" and logged, and the words of the
                        ' line are still parsed.
                        oCkRecoLine.BaseLine = 0.0
                        oCkRecoLine.BaseLineOrigin = "err"
                        ckConfig.TrackEx(exB, 1)
                    End Try
                    ' The segment ends where the next "<span class='ocr_" began, so this split
                    ' yields only this line's words; element 0 is the line's own tag and is
                    ' skipped.
                    Dim hOCRStringWords() As String = Split(hOCRStringLines(hOCRStringLine), "<span class='ocrx_word'", , CompareMethod.Text)
                    For hOCRStringWord = 1 To hOCRStringWords.Count - 1
                        Try
                            Dim QCHOCRString As String = ""
                            Dim oCkRecoWord As New CkRecoWord
                            ' Text is read only when both "'>" and "</span" are present; otherwise
                            ' ReadString stays empty, but the word is still added with its box.
                            If InStr(hOCRStringWords(hOCRStringWord), "'>", CompareMethod.Text) > 0 AndAlso InStr(hOCRStringWords(hOCRStringWord), "</span", CompareMethod.Text) > 0 Then
                                ' The text runs from just after the first "'>", which closes the
                                ' title attribute, up to the first "</span".
                                QCHOCRString = Microsoft.VisualBasic.Mid(hOCRStringWords(hOCRStringWord), InStr(hOCRStringWords(hOCRStringWord), "'>", CompareMethod.Text) + 2)
                                QCHOCRString = Microsoft.VisualBasic.Mid(QCHOCRString, 1, InStr(QCHOCRString, "</span", CompareMethod.Text) - 1)
                                QCHOCRString = Me.TexthOCRDecode(QCHOCRString)
                                ' Each word is prefixed with a space, so a line's ReadString
                                ' starts with one: words "Total" and "12" give " Total 12".
                                lineText = lineText & " " & QCHOCRString
                            End If

                            oCkRecoWord.ReadString = QCHOCRString
                            ' Takes the text after "bbox " and cuts it 2 characters before the
                            ' first ">", dropping the closing quote too. From "bbox 10 20 110 40;
                            ' x_wconf 95'>" this leaves "10 20 110 40; x_wconf 95". Only the first
                            ' four space-separated fields are used, and the ";" is stripped from
                            ' the fourth.
                            Dim bbox = Mid(hOCRStringWords(hOCRStringWord), InStr(hOCRStringWords(hOCRStringWord), "bbox ", CompareMethod.Text) + 5).Remove(InStr(Mid(hOCRStringWords(hOCRStringWord), InStr(hOCRStringWords(hOCRStringWord), "bbox ", CompareMethod.Text) + 5), ">", CompareMethod.Text) - 2)
                            Dim QCBCh() As String = Split(bbox, " ")
                            ' With the example box on a 1000 by 500 page: Left = 10*10000/1000 =
                            ' 100, Top = 20*10000/500 = 400, Width = (110-10)*10000/1000 = 1000,
                            ' Height = (40-20)*10000/500 = 400.
                            oCkRecoWord.Left = ((ToDecimalVP(QCBCh(0)) * 10000) / pageWidth)
                            oCkRecoWord.Top = ((ToDecimalVP(QCBCh(1)) * 10000) / pageHeight)
                            oCkRecoWord.Width = (((ToDecimalVP(QCBCh(2)) - ToDecimalVP(QCBCh(0))) * 10000) / pageWidth) '0 rel length only 
                            oCkRecoWord.Height = (((ToDecimalVP(Replace(QCBCh(3), ";", "")) - ToDecimalVP(QCBCh(1))) * 10000) / pageHeight)  '0 rel length only 
                            ' prevWord is reset for each line, so the first word of every line
                            ' gets Nothing and the chain never crosses lines.
                            oCkRecoWord.PagePrevWord = prevWord
                            If maxCharHeight < oCkRecoWord.Height Then
                                maxCharHeight = oCkRecoWord.Height
                            End If
                            oCkRecoLine.Words.Add(oCkRecoWord)
                            prevWord = oCkRecoWord
                        Catch ex As Exception
                            ' A failed word is skipped and the rest of the line goes on; errMsg is
                            ' overwritten, not appended.
                            errMsg = "CkRecoPagePage.LoadFromText. Error on line " & hOCRStringLine & " word " & hOCRStringWord & " :" & ex.Message
                        End Try
                    Next
                    oCkRecoLine.ReadString = lineText
                    '         x1	y1	x2	y2
                    'char	15 	9 	25 	25
                    'word	15 	9 	65 	25
                    'line	15 	9 	77 	25
                    Dim bbox2 = Mid(hOCRStringLines(hOCRStringLine), InStr(hOCRStringLines(hOCRStringLine), "bbox ", CompareMethod.Text) + 5).Remove(InStr(Mid(hOCRStringLines(hOCRStringLine), InStr(hOCRStringLines(hOCRStringLine), "bbox ", CompareMethod.Text) + 5), ">", CompareMethod.Text) - 2)
                    Dim bbox2Ch() As String = Split(bbox2, " ")
                    oCkRecoLine.Left = ((ToDecimalVP(bbox2Ch(0)) * 10000) / pageWidth)
                    oCkRecoLine.Top = ((ToDecimalVP(bbox2Ch(1)) * 10000) / pageHeight)
                    oCkRecoLine.Width = (((ToDecimalVP(bbox2Ch(2)) - ToDecimalVP(bbox2Ch(0))) * 10000) / pageWidth) '0 rel length only 
                    oCkRecoLine.Height = (((ToDecimalVP(Replace(bbox2Ch(3), ";", "")) - ToDecimalVP(bbox2Ch(1))) * 10000) / pageHeight) '0 rel length only 
                    oCkRecoLine.MaxWordHeight = maxCharHeight
                    Me.PageLines.Add(oCkRecoLine)
                Catch ex As Exception
                    errMsg = "CkRecoPagePage.LoadFromText. Error on line " & hOCRStringLine & " :" & ex.Message
                    ckConfig.TrackEx(ex, 1)
                End Try
            Next hOCRStringLine
            ' True even when some lines or words failed; errMsg then holds the last failure.
            Return True
        Catch ex As Exception
            errMsg = "CkRecoPagePage.LoadFromText:" & ex.Message & vbCrLf
        End Try
    End Function
    ''' <summary>
    ''' Keeps hOCR pixel coordinates, shifting positions by offSetx and offsety, and sets no
    ''' BaseLine or MaxWordHeight. It has no XML branch. Box strings are converted by VB's late
    ''' string-to-number rules rather than ToDecimalVP.
    ''' </summary>
    Function LoadFromText(hocrString As String, offSetx As Integer, offsety As Integer, ByRef errMsg As String) As Boolean
        Try
            Dim hOCRStringLines() As String = Split(hocrString, "<span class='ocr_", , CompareMethod.Text)
            For hOCRStringLine = 1 To hOCRStringLines.Count - 1
                Try
                    Dim lineText As String = ""
                    Dim prevWord As CkRecoWord = Nothing
                    Dim oCkRecoLine As New CkRecoLine
                    Dim hOCRStringWords() As String = Split(hOCRStringLines(hOCRStringLine), "<span class='ocrx_word'", , CompareMethod.Text)
                    For hOCRStringWord = 1 To hOCRStringWords.Count - 1
                        ' A word that fails here is dropped silently, without setting errMsg.
                        Try
                            Dim QCHOCRString As String = ""
                            Dim oCkRecoWord As New CkRecoWord
                            If InStr(hOCRStringWords(hOCRStringWord), "'>", CompareMethod.Text) > 0 AndAlso InStr(hOCRStringWords(hOCRStringWord), "</span", CompareMethod.Text) > 0 Then
                                QCHOCRString = Mid(hOCRStringWords(hOCRStringWord), InStr(hOCRStringWords(hOCRStringWord), "'>", CompareMethod.Text) + 2)
                                QCHOCRString = Mid(QCHOCRString, 1, InStr(QCHOCRString, "</span", CompareMethod.Text) - 1)
                                QCHOCRString = Me.TexthOCRDecode(QCHOCRString)
                                lineText = lineText & " " & QCHOCRString
                            End If

                            oCkRecoWord.ReadString = QCHOCRString
                            Dim bbox = Mid(hOCRStringWords(hOCRStringWord), InStr(hOCRStringWords(hOCRStringWord), "bbox ", CompareMethod.Text) + 5).Remove(InStr(Mid(hOCRStringWords(hOCRStringWord), InStr(hOCRStringWords(hOCRStringWord), "bbox ", CompareMethod.Text) + 5), ">", CompareMethod.Text) - 2)
                            Dim QCBCh() As String = Split(bbox, " ")
                            ' With Option Strict Off a String plus an Integer is numeric addition,
                            ' so "10" + 5 gives 15, not "105".
                            oCkRecoWord.Left = QCBCh(0) + offSetx
                            oCkRecoWord.Top = QCBCh(1) + offsety
                            ' Width and Height are differences of two raw values, so the offsets
                            ' cancel and are not added.
                            oCkRecoWord.Width = QCBCh(2) - QCBCh(0) '0 rel length only 
                            oCkRecoWord.Height = Replace(QCBCh(3), ";", "") - QCBCh(1) '0 rel length only 
                            oCkRecoWord.PagePrevWord = prevWord
                            oCkRecoLine.Words.Add(oCkRecoWord)
                            prevWord = oCkRecoWord
                        Catch
                        End Try
                    Next
                    oCkRecoLine.ReadString = lineText
                    '         x1	y1	x2	y2
                    'char	15 	9 	25 	25
                    'word	15 	9 	65 	25
                    'line	15 	9 	77 	25
                    Dim bbox2 = Mid(hOCRStringLines(hOCRStringLine), InStr(hOCRStringLines(hOCRStringLine), "bbox ", CompareMethod.Text) + 5).Remove(InStr(Mid(hOCRStringLines(hOCRStringLine), InStr(hOCRStringLines(hOCRStringLine), "bbox ", CompareMethod.Text) + 5), ">", CompareMethod.Text) - 2)
                    Dim bbox2Ch() As String = Split(bbox2, " ")
                    ' The line box is read from the first "bbox " in the segment, which is the
                    ' line's own title, and is shifted by the same offsets as the words.
                    oCkRecoLine.Left = bbox2Ch(0) + offSetx
                    oCkRecoLine.Top = bbox2Ch(1) + offsety
                    oCkRecoLine.Width = bbox2Ch(2) - bbox2Ch(0) '0 rel length only 
                    oCkRecoLine.Height = Replace(bbox2Ch(3), ";", "") - bbox2Ch(1) '0 rel length only 
                    PageLines.Add(oCkRecoLine)
                Catch ex As Exception
                    ' The failed line is skipped; errMsg is overwritten with this line's error.
                    errMsg = "CkRecoPagePage.LoadFromText. Error on line " & hOCRStringLine & " :" & ex.Message & vbCrLf
                End Try
            Next hOCRStringLine
            Return True
        Catch ex As Exception
            errMsg = "CkRecoPagePage.LoadFromText:" & ex.Message & vbCrLf
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only these six named entities are decoded; numeric character references pass through
    ''' unchanged.
    ''' </summary>
    Function TexthOCRDecode(ByRef hocrString As String) As String
        Try
            ' The replacements run once, in this order, so "&amp;lt;" becomes "&lt;" and not "<".
            ' hocrString is ByRef, so the caller's variable also receives the decoded text.
            hocrString = Replace(hocrString, "&lt;", "<")
            hocrString = Replace(hocrString, "&gt;", ">")
            hocrString = Replace(hocrString, "&quot;", """")
            hocrString = Replace(hocrString, "&nbsp;", " ")
            hocrString = Replace(hocrString, "&apos;", "'")
            hocrString = Replace(hocrString, "&amp;", "&")

            Return hocrString
        Catch ex As Exception
            Return hocrString
        End Try
    End Function

    ''' <summary>
    ''' sReturn starts as Nothing and &amp;= treats it as empty, so an empty page returns Nothing.
    ''' Each line ends with vbCrLf and keeps the leading space from loading.
    ''' </summary>
    Function GetLines2TXT() As String
        Dim sReturn As String
        For Each oLine In PageLines
            sReturn &= oLine.ReadString & vbCrLf
        Next
        Return sReturn
    End Function
    ''' <summary>
    ''' Assumes the 0 to 10000 scale of LoadFromTextPer and maps each box into the page turned by
    ''' degrees, swapping width and height for 90 and 270. Only 0, 90, 180 and 270 are handled;
    ''' other values leave the new boxes unset. Boxes, ReadString and Words are copied, but
    ''' BaseLine, MaxWordHeight and PagePrevWord are not.
    ''' </summary>
    Function GetRotatedPage(degrees As Integer) As CkRecoPage
        Dim oReturn As New CkRecoPage

        For Each pageLine As CkRecoLine In Me.PageLines
            Dim newPageLine As New CkRecoLine
            ' Values are converted to Long on assignment, so any fractional coordinate is rounded
            ' before the mapping.
            Dim bBox(4) As Long
            bBox(0) = pageLine.Left
            bBox(1) = pageLine.Top
            bBox(2) = pageLine.Width
            bBox(3) = pageLine.Height

            Select Case degrees
                Case 90
                    ' Box Left 1000, Top 2000, Width 3000, Height 500 becomes Left 2000, Top
                    ' 10000-(1000+3000) = 6000, Width 500, Height 3000.
                    newPageLine.Left = bBox(1)
                    newPageLine.Top = 10000 - (CInt(bBox(0)) + CInt(bBox(2)))
                    newPageLine.Width = bBox(3)
                    newPageLine.Height = bBox(2)
                Case 270
                    ' The same box becomes Left 10000-(2000+500) = 7500, Top 1000, Width 500,
                    ' Height 3000.
                    newPageLine.Left = 10000 - (bBox(1) + bBox(3))
                    newPageLine.Top = bBox(0)
                    newPageLine.Width = bBox(3)
                    newPageLine.Height = bBox(2)
                Case 180
                    ' The same box becomes Left 10000-(1000+3000) = 6000, Top 10000-(2000+500) =
                    ' 7500, with width and height unchanged.
                    newPageLine.Left = 10000 - (bBox(0) + bBox(2))
                    newPageLine.Top = 10000 - (bBox(1) + bBox(3))
                    newPageLine.Width = bBox(2)
                    newPageLine.Height = bBox(3)
                Case 0
                    newPageLine.Left = bBox(0)
                    newPageLine.Top = bBox(1)
                    newPageLine.Width = bBox(2)
                    newPageLine.Height = bBox(3)
            End Select

            For Each pageWord In pageLine.Words
                Dim newPageWord As New CkRecoWord
                ' The array from the line is reused; each word refills all four slots before its
                ' mapping.
                bBox(0) = pageWord.Left
                bBox(1) = pageWord.Top
                bBox(2) = pageWord.Width
                bBox(3) = pageWord.Height
                Select Case degrees
                    Case 90
                        newPageWord.Left = bBox(1)
                        newPageWord.Top = 10000 - (bBox(0) + bBox(2))
                        newPageWord.Width = bBox(3)
                        newPageWord.Height = bBox(2)
                    Case 270
                        newPageWord.Left = 10000 - (bBox(1) + bBox(3))
                        newPageWord.Top = bBox(0)
                        newPageWord.Width = bBox(3)
                        newPageWord.Height = bBox(2)
                    Case 180
                        newPageWord.Left = 10000 - (bBox(0) + bBox(2))
                        newPageWord.Top = 10000 - (bBox(1) + bBox(3))
                        newPageWord.Width = bBox(2)
                        newPageWord.Height = bBox(3)
                    Case 0
                        newPageWord.Left = bBox(0)
                        newPageWord.Top = bBox(1)
                        newPageWord.Width = bBox(2)
                        newPageWord.Height = bBox(3)
                End Select
                newPageWord.ReadString = pageWord.ReadString
                newPageLine.Words.Add(newPageWord)
            Next
            newPageLine.ReadString = pageLine.ReadString
            oReturn.PageLines.Add(newPageLine)
        Next

        Return oReturn
    End Function

    ''' <summary>
    ''' lines is late-bound, so any items with Left, Top and Height work. Each line scores Top +
    ''' Height*Left/10000, so the further right it starts, the more of its height counts, and the
    ''' lowest score wins. Top 1000, Height 200, Left 5000 scores 1100; Top 1050, Height 200, Left 0
    ''' scores 1050 and is returned. An empty collection returns Nothing.
    ''' </summary>
    Function LineGetFirstLine(lines) As CkRecoLine
        Dim firstTop = 0
        Dim retLine As CkRecoLine = Nothing
        For Each oTextLine In lines
            Dim QCL = oTextLine.left / 10000
            If retLine Is Nothing OrElse oTextLine.Top + (oTextLine.Height * QCL) < firstTop Then
                firstTop = oTextLine.Top + (oTextLine.Height * QCL)
                retLine = oTextLine
            End If
        Next
        Return retLine
    End Function

    ''' <summary>
    ''' Sets PageOrigin, optionally hands this page to LinesOrderTop2Bottom, then serialises the
    ''' object to pathFileName, replacing any existing file. The XmlSerializer root tag carries
    ''' xmlns declarations, which is what LoadFromTextPer looks for.
    ''' </summary>
    Function SavePage(pathFileName As String, pageOrigin As String, reorderLines As Boolean, ByRef errMsg As String) As Boolean
        Dim oXmlSerializer As New System.Xml.Serialization.XmlSerializer(Me.GetType)
        Try
            Me.PageOrigin = pageOrigin
            If reorderLines Then LinesOrderTop2Bottom()
            Using oStringWriter As New System.IO.StreamWriter(pathFileName)
                oXmlSerializer.Serialize(oStringWriter, Me)
                oStringWriter.Close()
            End Using
            oXmlSerializer = Nothing

            Return True
        Catch ex As Exception
            errMsg = "CkRecoPage.SavePage:" & ex.Message
            oXmlSerializer = Nothing
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Passes this page to Functions.ckPdfium.PageGetTxtCkMergeLines. Returns True when that call
    ''' completes; on an exception the empty Catch falls through to the default False. SavePage
    ''' ignores the result and saves either way.
    ''' </summary>
    Public Function LinesOrderTop2Bottom() As Boolean
        Try
            Dim ckPdfium As New Functions.ckPdfium
            ckPdfium.PageGetTxtCkMergeLines(Me)
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gathers, line by line, the words whose box lies fully inside area, because
    ''' Rectangle.Contains with a rectangle needs full containment, and joins them with single
    ''' spaces. Lines with no such word are left out. area must use the same scale the page was
    ''' loaded with, and word boxes are converted to Integer. Any exception returns "".
    ''' </summary>
    Function GetLines2TXTFromZone(area As Rectangle) As String
        Try
            Dim returnLines As New List(Of CkRecoLine)
            Dim retStrings As String = ""
            For Each oTextLine In Me.PageLines
                Dim lineString As String = ""
                For Each oTextWord In oTextLine.Words
                    If area.Contains(New Rectangle(oTextWord.Left, oTextWord.Top, oTextWord.Width, oTextWord.Height)) Then
                        If lineString = "" Then
                            lineString = oTextWord.ReadString
                        Else
                            lineString &= " " & oTextWord.ReadString
                        End If
                        If Not returnLines.Contains(oTextLine) Then
                            returnLines.Add(oTextLine)
                        End If
                    End If
                Next
                If lineString <> "" Then
                    retStrings &= lineString & vbCrLf
                End If
            Next
            Return retStrings
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Late-bound, so it serves both lines and words; member names resolve regardless of case. An
    ''' object lacking these members yields an empty rectangle.
    ''' </summary>
    Function ObjGetRectangle(line) As Rectangle
        Try
            Dim retRect = New Rectangle
            retRect.X = line.LEFT
            retRect.Y = line.TOP
            retRect.Width = line.Width
            retRect.Height = line.Height
            Return retRect
        Catch ex As Exception
            Return New Rectangle
        End Try
    End Function
    ''' <summary>
    ''' Halves are rounded by CInt: X 100 with Width 51 gives 125.5, which rounds to 126.
    ''' </summary>
    Function ObjGetCenter(line) As Point
        Try
            Dim retPoint As New Point
            Dim lineRect As Rectangle = ObjGetRectangle(line)
            retPoint.X = CInt(lineRect.X + lineRect.Width / 2)
            retPoint.Y = CInt(lineRect.Y + lineRect.Height / 2)
            Return retPoint
        Catch ex As Exception
            Return New Point
        End Try
    End Function
    ''' <summary>
    ''' Euclidean distance between centers, rounded to Integer: centers (0,0) and (3,4) give 5. An
    ''' error returns 0, which ObjGetClosest treats as no candidate.
    ''' </summary>
    Function ObjGetDistance(line1, line2) As Integer
        Try
            Dim center1 = ObjGetCenter(line1)
            Dim center2 = ObjGetCenter(line2)
            Return Math.Sqrt(((Math.Abs(center2.X - center1.X)) ^ 2) + ((Math.Abs(center2.Y - center1.Y)) ^ 2))
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Searches lines when returnObjType is "Line", otherwise words, for the nearest object by
    ''' center distance. Candidates must pass GetClosestIsWithin, have non-blank text and a distance
    ''' above 0, so an object centered on fromObj is never returned; on ties the first found is
    ''' kept. GetClosestIsWithin also handles "H" and "V". With no candidate the function ends
    ''' without a Return, so it yields False and resultClosestObj is Nothing.
    ''' </summary>
    Function ObjGetClosest(fromObj As Object, ByRef direction As String, ByRef returnObjType As String, ByRef resultClosestObj As Object) As Boolean
        'direction : L: LeftIN, R: Right IN U: Up, D:Down A: Anywhere
        Try
            ' Starts at 0, but the first candidate is taken through the resultClosestObjTemp Is
            ' Nothing test, so that 0 never blocks it.
            Dim alreadyFoundDistance As Integer
            Dim resultClosestObjTemp As Object = Nothing
            resultClosestObj = Nothing
            For Each pageline In Me.PageLines
                If returnObjType = "Line" Then
                    If pageline IsNot fromObj Then
                        If GetClosestIsWithin(direction, fromObj, pageline) Then
                            Dim wordDistance = Math.Abs(ObjGetDistance(fromObj, pageline))
                            If pageline.ReadString.Trim <> "" AndAlso ((resultClosestObjTemp Is Nothing AndAlso wordDistance > 0) OrElse (wordDistance < alreadyFoundDistance AndAlso wordDistance > 0)) Then
                                alreadyFoundDistance = ObjGetDistance(fromObj, pageline)
                                resultClosestObjTemp = pageline
                            End If
                        End If
                    End If
                Else
                    For Each word In pageline.Words
                        If word IsNot fromObj Then
                            If GetClosestIsWithin(direction, fromObj, word) Then
                                Dim wordDistance = Math.Abs(ObjGetDistance(fromObj, word))
                                If word.ReadString.Trim <> "" Then
                                    If (resultClosestObjTemp Is Nothing AndAlso wordDistance > 0) OrElse (wordDistance < alreadyFoundDistance AndAlso wordDistance > 0) Then
                                        alreadyFoundDistance = ObjGetDistance(fromObj, word)
                                        resultClosestObjTemp = word
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            If resultClosestObjTemp IsNot Nothing Then
                resultClosestObj = resultClosestObjTemp
                Return True
            End If
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "ObjGetClosest", 1, 1, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' H keeps objects whose Top is within fromObj's Height of fromObj's Top; V keeps those whose
    ''' Left is within fromObj's Width. U keeps objects strictly above, D those strictly below, and
    ''' A or any other code keeps all. L rejects only objects off the row whose right edge is at or
    ''' left of fromObj's Left; R rejects only objects off the row that start at or right of
    ''' fromObj's right edge. Objects on the row pass L and R on either side.
    ''' </summary>
    Function GetClosestIsWithin(ByVal direction As String, ByVal fromObj As Object, ByVal toObj As Object) As Boolean
        Select Case direction
            Case "H"
                If Math.Abs(fromObj.top - toObj.Top) > fromObj.Height Then
                    Return False
                End If
            Case "V"
                If Math.Abs(fromObj.left - toObj.Left) > fromObj.Width Then
                    Return False
                End If
            Case "L"
                If Math.Abs(fromObj.top - toObj.Top) > fromObj.Height AndAlso Not fromObj.LEFT < toObj.Left + toObj.Width Then
                    Return False
                End If
            Case "R"
                If Math.Abs(fromObj.top - toObj.Top) > fromObj.Height AndAlso Not fromObj.LEFT + fromObj.width > toObj.Left Then
                    Return False
                End If
            Case "U"
                If fromObj.TOP <= toObj.Top Then
                    Return False
                End If
            Case "D"
                If fromObj.TOP >= toObj.Top Then
                    Return False
                End If
            Case "A"
        End Select
        Return True
    End Function
    ''' <summary>
    ''' For each line here longer than 4 characters, counting the leading space from loading, picks
    ''' the other page's line with the best score (Len - r)/Len. r is what
    ''' ThOCRLib.StringSimilarityLevenshtein returns, and Len is this line's length. A 10-character
    ''' line with r = 2 scores 0.8. The pair is recorded when the score reaches acceptanceLevel, so
    ''' the default 1 needs r = 0. A score must beat the best so far to replace it, so ties keep the
    ''' first line.
    ''' </summary>
    Public Function LinesGetSimilarFromOtherPage(ckOtherPage As CkRecoPage, Optional acceptanceLevel As Decimal = 1, Optional ByRef matchingLines As Dictionary(Of CkRecoLine, CkRecoLine) = Nothing, Optional ByRef errMsg As String = "") As Boolean
        Dim hitPerc As Decimal
        Dim counterEvaluated As Integer
        Try
            counterEvaluated = 0
            ' The caller's dictionary is always replaced by a new one, even when nothing matches.
            matchingLines = New Dictionary(Of CkRecoLine, CkRecoLine)
            Dim otherPageBestLine As CkRecoLine
            For Each pageLine In PageLines

                If Len(pageLine.ReadString) <= 4 Then
                    Continue For
                End If
                hitPerc = 0
                For Each otherPageLine In ckOtherPage.PageLines
                    If Len(otherPageLine.ReadString) <= 4 Then
                        Continue For
                    End If
                    Dim processedSimilarity = ThOCRLib.StringSimilarityLevenshtein(pageLine.ReadString, otherPageLine.ReadString)
                    If (Len(pageLine.ReadString) - processedSimilarity) / Len(pageLine.ReadString) > hitPerc Then
                        hitPerc = (Len(pageLine.ReadString) - processedSimilarity) / Len(pageLine.ReadString)
                        otherPageBestLine = otherPageLine
                    End If
                Next
                If hitPerc >= acceptanceLevel Then
                    matchingLines.Add(pageLine, otherPageBestLine)
                End If
                counterEvaluated += 1
            Next
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "ObjGetClosest", 1, 1, errMsg)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Two passes: first an exact, case-insensitive match of the trimmed text against likeParam or
    ''' likeParam with "*" removed, then a Like pattern match. An exact hit anywhere therefore beats
    ''' a pattern hit earlier in the list. "Total*" finds a line "Total" in the first pass and
    ''' "Total due" in the second. Width+Height of 0 means the whole page; otherwise the line box
    ''' must lie fully inside searchArea.
    ''' </summary>
    Function LineGetLike(likeParam As String, ByRef searchArea As Rectangle, ByRef line As CkRecoLine) As Boolean
        Try
            For Each pageLine In Me.PageLines
                If Trim(pageLine.ReadString) = likeParam OrElse Trim(pageLine.ReadString) = likeParam.Replace("*", "") Then
                    If searchArea.Width + searchArea.Height = 0 OrElse searchArea.Contains(New Rectangle(pageLine.Left, pageLine.Top, pageLine.Width, pageLine.Height)) Then
                        line = pageLine
                        Return True
                    End If
                End If
            Next
            For Each pageLine In Me.PageLines
                If searchArea.Width + searchArea.Height = 0 OrElse searchArea.Contains(New Rectangle(pageLine.Left, pageLine.Top, pageLine.Width, pageLine.Height)) Then
                    If Trim(pageLine.ReadString) Like likeParam Then
                        line = pageLine
                        Return True
                    End If
                End If
            Next


            Return False
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "DralanexRecoPage", 1, 1, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A single pass tests exact, star-stripped and Like matches together, first on the line, then
    ''' on its words. A matching line without a matching word does not stop the search; it moves on
    ''' to the next line. The area test applies to the line box, not the word's.
    ''' </summary>
    Function LineWordGetLike(lineLikeParam As String, wordLikeWord As String, ByRef searchArea As Rectangle, ByRef word As CkRecoWord) As Boolean
        Try
            For Each pageLine In Me.PageLines
                If Trim(pageLine.ReadString) = lineLikeParam OrElse Trim(pageLine.ReadString) = lineLikeParam.Replace("*", "") OrElse Trim(pageLine.ReadString) Like lineLikeParam Then
                    If searchArea.Width + searchArea.Height = 0 OrElse searchArea.Contains(New Rectangle(pageLine.Left, pageLine.Top, pageLine.Width, pageLine.Height)) Then
                        For Each lineWord As CkRecoWord In pageLine.Words
                            If Trim(lineWord.ReadString) = wordLikeWord OrElse Trim(lineWord.ReadString) = wordLikeWord.Replace("*", "") OrElse Trim(lineWord.ReadString) Like wordLikeWord Then
                                word = lineWord
                                Return True
                            End If
                        Next
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "DralanexRecoPage", 1, 1, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Two passes as in LineGetLike, but over every word of every line; the area test applies to
    ''' each word's own box.
    ''' </summary>
    Function WordGetLike(likeParam As String, ByRef searchArea As Rectangle, ByRef word As CkRecoWord) As Boolean
        Try
            For Each pageLine In Me.PageLines
                For Each pageWord In pageLine.Words
                    If Trim(pageWord.ReadString) = likeParam OrElse Trim(pageWord.ReadString) = likeParam.Replace("*", "") Then
                        If searchArea.Width + searchArea.Height = 0 OrElse searchArea.Contains(New Rectangle(pageWord.Left, pageWord.Top, pageWord.Width, pageWord.Height)) Then
                            word = pageWord
                            Return True
                        End If
                    End If
                Next
            Next
            For Each pageLine In Me.PageLines
                For Each pageWord In pageLine.Words
                    If Trim(pageWord.ReadString) Like likeParam Then
                        If searchArea.Width + searchArea.Height = 0 OrElse searchArea.Contains(New Rectangle(pageWord.Left, pageWord.Top, pageWord.Width, pageWord.Height)) Then
                            word = pageWord
                            Return True
                        End If
                    End If
                Next
            Next
            Return False
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "DralanexRecoPage.WordLikeGet", 1, 1, ex.Message)
            Return False
        End Try
    End Function
    Public Function CompareTo(other As CkRecoPage) As Integer Implements IComparable(Of CkRecoPage).CompareTo
        ' A page has no ordering key, so every pair of pages compares as equal.
        Return 0
    End Function
End Class
