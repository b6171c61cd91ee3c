' Shared helpers on ThGdip for forms and strings: they fill a capture-strategy combo box, read
' "name=(value)" settings from a config string, check field text and date strings against rules
' and masks, replace characters XML cannot hold, and split delimited strings into lists, hex or
' dictionaries. The methods are independent: none calls another, and the only state they touch is
' the config, localization and logging objects they read. Option Compare Text makes plain "=",
' "<>" and Select Case string comparisons here case-insensitive.
Option Compare Text

Imports Dralanex.Session
Imports MelnoRo.Functions
Imports MelnoRo.Localizations
Imports DralanexOCR
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace ThImgOps
    Partial Public Class ThGdip

        ''' <summary>
        ''' Clears the late-bound combo and refills it in a fixed order: an optional blank, the
        ''' three extraction choices gated by includeNone, the numbered and named strategies, the
        ''' zonal entry gated by includeZonals, then the cloud options. Any exception is swallowed,
        ''' so a partly filled list can remain.
        ''' </summary>
        Public Shared Function SetComboCaptureStrategies(ByRef comboBoxCaptureStrategies As Object, ByVal includeBlank As Boolean, ByVal includeNone As Boolean, ByVal includeZonals As Boolean)
            Try
                With comboBoxCaptureStrategies
                    .Items.Clear()
                    If includeBlank Then .Items.Add("")
                    ' All three extraction choices depend on includeNone; there is no separate
                    ' flag for fix-value or rules.
                    If includeNone Then .Items.Add(ckLocalizations.ckRecognitionExtractionNone)
                    If includeNone Then .Items.Add(ckLocalizations.ckRecognitionExtractionFixValue)
                    If includeNone Then .Items.Add(ckLocalizations.ckRecognitionExtractionWithRules)
                    .Items.Add("0- Orientation and script detection (OSD) only")
                    .Items.Add("1- Automatic page segmentation with OSD.")
                    .Items.Add("2- Automatic page segmentation, but no OSD, or OCR")
                    .Items.Add("3- Fully automatic page segmentation, but no OSD. (Default)")
                    .Items.Add("4- Assume a single column of text of variable sizes.")
                    .Items.Add("5-Assume a single uniform block of vertically aligned text.")
                    .Items.Add("6- Assume a single uniform block of text.")
                    .Items.Add("7- Treat the image as a single text line.")
                    .Items.Add("8-Treat the image as a single word.")
                    .Items.Add("9-Treat the image as a single word in a circle.")
                    .Items.Add("10-Treat the image as a single character.")
                    .Items.Add("11-OCROnceFullPage with lines and fields location")
                    .Items.Add("PDFSmartLayer")
                    If includeZonals Then .Items.Add("PDFSmartLayerZonal")
                    .Items.Add("PDFSmartLayerSorted")
                    .Items.Add("PDFSmartLayerSorted+OCR")
                    .Items.Add("PDFSmartLayerSorted+OCR (Larger)")
                    .Items.Add("PDFSmartLayerSorted+Force")
                    .Items.Add("AmazonTextract")
                    .Items.Add("AmazonTextractTables")
                    .Items.Add("AmazonTextractTablesForms")
                    .Items.Add("AmazonTextractForms")
                    .Items.Add("AmazonTextractSignatures")
                    .Items.Add("AmazonRekognitionFaces")
                    .Items.Add("AmazonRekognitionLabels")

                    ' Azure and Google entries appear only when their credential files exist under
                    ' the working path's SecFiles\Api folder, so the list can differ between
                    ' installations.
                    If IO.File.Exists(ckConfig.oDralanexConfig.GeneralWorkingPath + "\SecFiles\Api\ocrVision.cfg") Then .Items.Add("AzureComputerVision")
                    If IO.File.Exists(ckConfig.oDralanexConfig.GeneralWorkingPath + "\SecFiles\Api\googleVision.json") Then .Items.Add("GoogleVision")
                    .Items.Add("ExcelDoc")
                    .Items.Add("WordDoc")
                End With
            Catch ex As Exception
                'nada
            End Try
        End Function

        ''' <summary>
        ''' Finds configVariable followed by "=(" and returns the text up to the next ")". For
        ''' example, with "a=(1) b=(xyz)" and variable "b", the match is at 7, reading starts at
        ''' 7+1+2=10 and gives "xyz)", and the cut leaves "xyz" with True. The match is a
        ''' case-insensitive substring search, and the value cannot contain ")". Otherwise the
        ''' result is False with an empty configReturned.
        ''' </summary>
        Public Shared Function DataExtractConfig(ByVal configString As String, ByVal configVariable As String, ByRef configReturned As String) As Boolean
            Try
                configReturned = ""
                If InStr(configString, configVariable + "=(", vbTextCompare) > 0 Then
                    ' Adding Len(configVariable) + 2 skips the name, "=" and "(".
                    configReturned = Mid(configString, InStr(configString, configVariable + "=(", vbTextCompare) + Len(configVariable) + 2)
                    If InStr(configReturned, ")", vbTextCompare) > 0 Then
                        configReturned = Mid(configReturned, 1, InStr(configReturned, ")", vbTextCompare) - 1)
                        Return True
                    Else
                        ' With no closing ")", the value is cleared and the method falls through
                        ' to False.
                        configReturned = ""
                    End If
                End If
            Catch ex As Exception
                configReturned = ""
            End Try
        End Function

        ''' <summary>
        ''' Runs the type check, then the minimum, maximum and value-list checks; the first failure
        ''' sets errMsg and returns False. On success errMsg is left untouched. Only "Entero" has a
        ''' type rule; "Texto" and any other type go straight to the size checks.
        ''' </summary>
        Public Shared Function DataValidateText(ByVal txtToValidate As String, ByVal fieldType As String, ByVal fieldMask As String, ByVal fieldMinSize As Integer, ByVal fieldMaxSize As Integer, ByVal fieldValueList As String, ByRef errMsg As String) As Boolean
            Select Case fieldType
                Case "Entero"
                    If Not IsNumeric(txtToValidate) Then
                        errMsg = ckLocalizations.TelmerenScanDesktopText26
                        Return False
                    End If
                Case "Texto"
            End Select

            ' A fieldMinSize of 0 turns the minimum off, and a fieldMaxSize of 0 or less turns the
            ' maximum off.
            If fieldMinSize <> 0 AndAlso Len(txtToValidate) < fieldMinSize Then
                errMsg = ckLocalizations.ThFieldText2 & fieldMinSize & ckLocalizations.ThFieldText4
                Return False
            ElseIf fieldMaxSize > 0 AndAlso Len(txtToValidate) > fieldMaxSize Then
                errMsg = ckLocalizations.ThFieldText3 & fieldMaxSize & ckLocalizations.ThFieldText4
                Return False
            ElseIf fieldValueList <> "" AndAlso InStr("," + fieldValueList + ",", "," + txtToValidate + ",", vbTextCompare) = 0 Then
                errMsg = ckLocalizations.ThFieldText5
                Return False
            End If
            Return True

        End Function

        ''' <summary>
        ''' objField is late-bound and needs Text, Name and Focus members. Empty text builds a
        ''' message naming sFriendlyName, or the control's Name when that is blank. The message box
        ''' is shown only outside service mode and when bShowErrMsg is set. Any exception gives
        ''' False.
        ''' </summary>
        Public Shared Function DataValidateField(ByVal objField As Object, ByVal sFriendlyName As String, ByVal bShowErrMsg As Boolean, ByVal bMandatory As Boolean, ByVal bDoFocusOnError As Boolean, ByRef errorMsg As String) As Boolean
            Try
                If objField.Text = "" Then
                    errorMsg = ckLocalizations.TelmerenScanDesktopText27 & " " & IIf(sFriendlyName = "", objField.Name, sFriendlyName)
                    If Not ckConfig.runningAsService Then
                        If bShowErrMsg Then ShowMsg(errorMsg, MessageBoxButtons.OK, ckLocalizations.ThFieldPaneText3, 0, Nothing)
                    End If
                    If bDoFocusOnError Then objField.Focus()
                    Return False
                Else
                    Return True
                End If
            Catch
                Return False
            End Try
        End Function

        Public Shared Function DataValidateTextForFileSystem(ByVal fileName As String) As Boolean
            ' Despite its name, the string lists the allowed characters: digits, a to z, ñ, dot,
            ' hyphen and underscore. An empty fileName passes.
            Dim badChars As String = "0123456789abcdefghijklmnñopqrstuvwxyz.-_"

            For i As Integer = 1 To Len(fileName)
                ' Each character is tested as-is and uppercased, case-insensitively, so uppercase
                ' letters are accepted too.
                If InStr(badChars, Mid(fileName, i, 1), vbTextCompare) = 0 AndAlso InStr(badChars.ToUpper, Mid(fileName.ToUpper, i, 1), vbTextCompare) = 0 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The string must be as long as the mask; each part is read at the mask's position of its
        ''' letters. For example, mask "dd/MM/yyyy" with "31/04/2024" gives year "2024", month "04"
        ''' and day "31", and the separator "/" is then checked at positions 3 and 6.
        ''' </summary>
        Public Shared Function StringValidateDateMask(ByVal dateString As String, ByVal dateMask As String, ByRef errMsg As String) As Boolean
            Dim dateyyyy As String = ""
            Dim datedd As String = ""
            Dim datemm As String = ""

            Try
                If Len(dateMask) <> Len(dateString) Then
                    errMsg = "Formato esperado: " & dateMask
                    Return False
                End If

                Dim workingDate As String = dateMask
                Dim separator As String = ""

                'Extraer el año
                If InStr(workingDate, "yyyy", vbTextCompare) > 0 Then
                    ' workingDate still equals the mask here, so the position found is the mask
                    ' position.
                    dateyyyy = Mid(dateString, InStr(workingDate, "yyyy", vbTextCompare), 4)
                    workingDate = Replace(workingDate, "yyyy", "", , , vbTextCompare)
                ElseIf InStr(workingDate, "yy", vbTextCompare) > 0 Then
                    dateyyyy = Mid(dateString, InStr(workingDate, "yy", vbTextCompare), 2)
                    workingDate = Replace(workingDate, "yy", "", , , vbTextCompare)
                End If

                'Extraer el mes
                If InStr(workingDate, "MM", vbTextCompare) > 0 Then
                    ' The position comes from dateMask, because the year letters have already been
                    ' removed from workingDate.
                    datemm = Mid(dateString, InStr(dateMask, "MM", vbTextCompare), 2)
                    ' A non-numeric month makes CInt throw, which lands in the Catch with the
                    ' exception text as errMsg.
                    If CInt(datemm) < 1 OrElse CInt(datemm) > 12 Then
                        errMsg = "Formato esperado: " & dateMask
                        Return False
                    End If
                    workingDate = Replace(workingDate, "MM", "", , , vbTextCompare)
                End If

                'Extraer el dia
                If InStr(workingDate, "dd", vbTextCompare) > 0 Then
                    datedd = Mid(dateString, InStr(dateMask, "dd", vbTextCompare), 2)
                    If CInt(datedd) < 1 OrElse CInt(datedd) > 31 Then
                        errMsg = "Formato esperado: " & dateMask
                        Return False
                    End If
                    workingDate = Replace(workingDate, "dd", "", , , vbTextCompare)
                End If

                'Extraer el separador
                If workingDate <> "" Then
                    ' A separator is found only when exactly two characters remain, as with
                    ' "dd//". A mask like "yyyyMMdd" leaves nothing, so no separator check runs.
                    If Len(workingDate) = 2 Then
                        separator = Mid(workingDate, 1, 1)
                    End If
                End If

                If separator <> "" Then
                    For i As Integer = 1 To Len(dateMask)
                        If Mid(dateMask, i, 1) = separator Then
                            If Mid(dateMask, i, 1) <> Mid(dateString, i, 1) Then
                                errMsg = "Formato esperado: " & dateMask
                                Return False
                            End If
                        End If
                    Next
                End If

                ' A mask without a year, month or day part leaves that string empty; CInt("") then
                ' throws and the Catch handles it.
                Dim fecha As Date = DateSerial(CInt(dateyyyy), CInt(datemm), CInt(datedd))
                If Not IsDate(fecha) Then
                    errMsg = "Formato esperado: " & dateMask
                    Return False
                Else
                    ' DateSerial rolls excess days into the next month, so 31 April becomes 1 May.
                    ' The day mismatch (1 vs 31) is what rejects it.
                    If fecha.Day <> CInt(datedd) Then
                        errMsg = "Formato esperado: " & dateMask
                        Return False
                    End If
                End If

                Return True
            Catch ex As Exception
                errMsg = "StringValidateDateMask: " & ex.Message
                Return False
            End Try
        End Function

        Public Shared Function EscapeXmlCharacters(ByRef text As String) As Boolean
            Try
                If text = "" Then Return True
                ' Replaces with "?" each lone high or low surrogate, and each character outside
                ' tab, LF, CR and 0x20 to 0xFFFD. Correctly paired surrogates fall inside that
                ' range and are kept. The 5-second timeout makes a long match throw rather than
                ' hang.
                text = Regex.Replace(text, "[\uD800-\uDBFF](?![\uDC00-\uDFFF])|(?<![\uD800-\uDBFF])[\uDC00-\uDFFF]|[^\x09\x0A\x0D\x20-\uFFFD]", "?", RegexOptions.None, TimeSpan.FromSeconds(5))
                ' The regex sees only real characters. A form feed that is already written as the
                ' character reference text "&#xC;" passes it, so that text is removed here.
                text = Replace(text, "&#xC;", "")  'No sé por qué pero de este carácter no se sale con el regex anterior.
                Return True
            Catch ex As Exception
                ' Because of ByRef, text keeps its last assigned value on failure; the error is
                ' logged and False is returned.
                DralanexTrackLog("DRALANEX", "ThGdip.EscapeXMLChrs", 1, 1, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Parameters are untyped. Split matches the separator case-insensitively. Consecutive
        ''' separators give empty entries, and an empty input gives a one-item list holding "".
        ''' </summary>
        Public Shared Function StringToList(ByVal stringList, ByVal listSeparator) As List(Of String)
            Dim res As New List(Of String)
            Dim list() As String = Split(stringList, listSeparator, , vbTextCompare)

            For Each token In list
                res.Add(token)
            Next
            Return res
        End Function

        Public Shared Function StringToHex(ByVal text As String) As String
            Dim res As String = ""
            For i As Integer = 0 To text.Length - 1
                ' Asc gives each character's code in the system ANSI code page, written in
                ' uppercase hex without padding: "Hi" gives "4869", but a line feed gives just
                ' "A". Output that mixes one- and two-digit codes cannot always be split back into
                ' characters.
                res = res & Asc(text.Substring(i, 1)).ToString("x").ToUpper
            Next
            Return res

        End Function

        ''' <summary>
        ''' Splits on "|" and keeps entries whose "=" is past the first character, so an empty key
        ''' is skipped. The key is the text before the first "=" and the value is everything after
        ''' it. Later duplicates overwrite earlier ones: "a=1|b=x=y|a=2" gives a="2" and b="x=y".
        ''' </summary>
        Public Shared Function StringFieldValueList2Dictionary(ByVal stringFields As String) As Dictionary(Of String, String)
            Dim fieldsList() As String = Split(stringFields, "|", , vbTextCompare)
            Dim newDictionary As New Dictionary(Of String, String)

            For Each prop In fieldsList
                If InStr(prop, "=", vbTextCompare) > 1 Then
                    Dim fieldKey As String = Mid(prop, 1, InStr(prop, "=", vbTextCompare) - 1)
                    Dim fielValue As String = Mid(prop, InStr(prop, "=", vbTextCompare) + 1)
                    ' The dictionary uses the default case-sensitive key comparer, which Option
                    ' Compare Text does not change, so "A" and "a" are kept as separate keys.
                    If newDictionary.ContainsKey(fieldKey) Then
                        newDictionary(fieldKey) = fielValue
                    Else
                        newDictionary.Add(fieldKey, fielValue)
                    End If
                End If
            Next
            Return newDictionary
        End Function
    End Class
End Namespace
