' Wraps a barcode SDK object held in oBarcode. CreateBarcodeObj creates it on demand, the scan
' methods set its symbology flags and scan options, and then it is asked to scan a bitmap or a
' file. Each scan method clears _ResultMsg and _ResultNumBarcodes, copies every hit into the five
' parallel _ResultBarcodes_ arrays and appends a "type :value" line to _ResultMsg, so callers read
' those public fields after the call returns. The same object also converts a PDF into a
' multi-page TIFF, which ExtractPagesThumbs then splits into per-page JPEG files. One object is
' reused throughout, so any setting a call leaves on it carries into the next call. Option Compare
' Text makes string comparisons case-insensitive, including the quality codes in Select Case.
Option Compare Text

Imports MelnoRo.Localizations.ckLocalizations
Imports DraviVo.ThImgOps.ThGdip
Imports MelnoRo
Imports MelnoRo.DocBase
Imports MelnoRo.ckImageFilesFunc
Imports System.Drawing.Imaging


Public Class DllBarcodeReader
    ''' <summary>
    ''' Declared without a type, so it is Object and every property and method call on it is
    ''' resolved at run time; a misspelled member fails only when that line executes. It stays
    ''' Nothing until CreateBarcodeObj succeeds, and the scan methods test it before use.
    ''' </summary>
    Public oBarcode
    ''' <summary>
    ''' Holds the outcome text of the latest scan: empty on entry, then one line per kept barcode or
    ''' a single error text.
    ''' </summary>
    Public _ResultMsg As String
    ''' <summary>
    ''' Count of valid entries in the result arrays; each scan resets it to 0 before scanning.
    ''' </summary>
    Public _ResultNumBarcodes As Integer
    ''' <summary>
    ''' Parallel arrays: entry k of each one describes the same barcode. They are not cleared when a
    ''' scan finds nothing, so only the first _ResultNumBarcodes entries belong to the latest call.
    ''' </summary>
    Public _ResultBarcodes_Value() As String
    Public _ResultBarcodes_Type() As String
    Public _ResultBarcodes_Direction() As Integer
    Public _ResultBarcodes_Page() As Integer
    Public _ResultBarcodes_Location() As Rectangle


    ''' <summary>
    ''' Returns True only when oBarcode ends up non-Nothing. The SDK DLL must exist in the
    ''' configured executable folder; otherwise nothing is created and the default False is returned
    ''' unless an object already existed. When the DLL is present, any existing oBarcode is
    ''' replaced.
    ''' </summary>
    Public Function CreateBarcodeObj() As Boolean

        Try
            ' The inner Try logs creation errors under its own tag and lets the check that follows
            ' decide the result, so an object created earlier still counts as success.
            Try
                If System.IO.File.Exists(Functions.ckConfig.DralanexPathExeGet + "\SoftekBarcodeNet.dll") Then
                    ' Construction is delegated to DllBarcodeReader821; if it returns Nothing,
                    ' control falls through to the check below.
                    oBarcode = DllBarcodeReader821.CreateBarcodeObj
                    If oBarcode IsNot Nothing Then CreateBarcodeObj = True : Exit Function
                End If
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "CreateBarcodeObj.SoftekBarcodeNet", 1, 1, ex.Message)
            End Try
            If oBarcode IsNot Nothing Then CreateBarcodeObj = True : Exit Function
        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "CreateBarcodeObj", 1, 1, "Err: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads barcodes using options passed as arguments and writes each of them to the shared
    ''' object before scanning. Returns True once at least one barcode is stored. It returns False
    ''' on a creation failure or a negative SDK code, and the default False when nothing is found or
    ''' an exception is logged.
    ''' </summary>
    Function BarcodeSoftekReadFromImageParams(ByVal PDFFilePath As String, ByVal Image As Bitmap,
                                              Optional ByVal sBarcodeList As String = "",
                                              Optional ByVal iDatabarOptions As Integer = 255,
                                              Optional ByVal bMultipleRead As Boolean = True,
                                              Optional ByVal iNoiseReduction As Integer = 0,
                                              Optional ByVal iQuietZoneSize As Integer = 0,
                                              Optional ByVal iLineJump As Integer = 1,
                                              Optional ByVal iScanDirection As Integer = 15,
                                              Optional ByVal iSkewTolerance As Integer = 0,
                                              Optional ByVal iColorProcessingLevel As Integer = 2,
                                              Optional ByVal iMinLength As Integer = 1,
                                              Optional ByVal iMaxLength As Integer = 999,
                                              Optional ByVal bExtendedCode39 As Boolean = True,
                                              Optional ByVal bReadNumeric As Boolean = False,
                                              Optional ByVal sPattern As String = "",
                                              Optional ByVal iMinSpaceBarWidth As Integer = 0,
                                              Optional ByVal bMedianFilter As Boolean = False) As Boolean
        Try
            _ResultMsg = ""
            _ResultNumBarcodes = 0

            ' Creates the object on first use; if creation fails, the call returns False with
            ' _ResultMsg still empty.
            If oBarcode Is Nothing AndAlso CreateBarcodeObj() = False Then BarcodeSoftekReadFromImageParams = False : Exit Function

            ' Revisar Lista de Barcodes a Leer
            sBarcodeList = UCase("," & sBarcodeList & ",")

            ' The list is wrapped in commas so each name matches only as a whole token. For
            ' example, "code39,qrcode" becomes ",CODE39,QRCODE,", which contains ",CODE39,", while
            ' a list holding only PDF417E never matches ",PDF417,". An empty list becomes ",," and
            ' turns every type off.
            If InStr(sBarcodeList, ",CODE128,", CompareMethod.Text) > 0 Then
                oBarcode.ReadCode128 = True
            Else
                oBarcode.ReadCode128 = False
            End If

            If InStr(sBarcodeList, ",CODE25,", CompareMethod.Text) > 0 Then
                oBarcode.ReadCode25 = True
            Else
                oBarcode.ReadCode25 = False
            End If

            If InStr(sBarcodeList, ",CODE39,", CompareMethod.Text) > 0 Then
                oBarcode.ReadCode39 = True
            Else
                oBarcode.ReadCode39 = False
            End If

            If InStr(sBarcodeList, ",CODABAR,", CompareMethod.Text) > 0 Then
                oBarcode.ReadCodabar = True
            Else
                oBarcode.ReadCodabar = False
            End If

            If InStr(sBarcodeList, ",DATABAR,", CompareMethod.Text) > 0 Then
                oBarcode.ReadDatabar = True
            Else
                oBarcode.ReadDatabar = False
            End If

            If InStr(sBarcodeList, ",DATAMATRIX,", CompareMethod.Text) > 0 Then
                oBarcode.ReadDataMatrix = True
            Else
                oBarcode.ReadDataMatrix = False
            End If

            If InStr(sBarcodeList, ",EAN13,", CompareMethod.Text) > 0 Then
                oBarcode.ReadEAN13 = True
            Else
                oBarcode.ReadEAN13 = False
            End If

            If InStr(sBarcodeList, ",EAN8,", CompareMethod.Text) > 0 Then
                oBarcode.ReadEAN8 = True
            Else
                oBarcode.ReadEAN8 = False
            End If

            ' The name PDF417 in the list enables the micro variant; PDF417E enables the full one.
            If InStr(sBarcodeList, ",PDF417,", CompareMethod.Text) > 0 Then
                oBarcode.ReadMicroPDF417 = True
            Else
                oBarcode.ReadMicroPDF417 = False
            End If

            If InStr(sBarcodeList, ",PDF417E,", CompareMethod.Text) > 0 Then
                oBarcode.ReadPDF417 = True
            Else
                oBarcode.ReadPDF417 = False
            End If

            If InStr(sBarcodeList, ",UPCA,", CompareMethod.Text) > 0 Then
                oBarcode.ReadUPCA = True
            Else
                oBarcode.ReadUPCA = False
            End If

            If InStr(sBarcodeList, ",UPCE,", CompareMethod.Text) > 0 Then
                oBarcode.ReadUPCE = True
            Else
                oBarcode.ReadUPCE = False
            End If

            If InStr(sBarcodeList, ",QRCODE,", CompareMethod.Text) > 0 Then
                oBarcode.ReadQRCode = True
            Else
                oBarcode.ReadQRCode = False
            End If

            If InStr(sBarcodeList, ",PATCHCODES,", CompareMethod.Text) > 0 Then
                oBarcode.ReadPatchCodes = True
            Else
                oBarcode.ReadPatchCodes = False
            End If

            ' UNREAD is not a symbology; it switches on the SDK's reporting of barcodes it found
            ' but could not decode.
            If InStr(sBarcodeList, ",UNREAD,", CompareMethod.Text) > 0 Then
                oBarcode.ReportUnreadBarcodes = True
            Else
                oBarcode.ReportUnreadBarcodes = False
            End If

            oBarcode.DatabarOptions = iDatabarOptions
            oBarcode.MultipleRead = bMultipleRead
            oBarcode.NoiseReduction = iNoiseReduction
            oBarcode.QuietZoneSize = iQuietZoneSize
            oBarcode.LineJump = iLineJump
            oBarcode.ScanDirection = iScanDirection
            oBarcode.SkewTolerance = iSkewTolerance
            oBarcode.ColorProcessingLevel = iColorProcessingLevel
            oBarcode.MinLength = iMinLength
            oBarcode.MaxLength = iMaxLength
            oBarcode.ExtendedCode39 = bExtendedCode39
            ' Pattern is assigned only when one is given, so an empty argument keeps whatever
            ' pattern an earlier call left on the object.
            If sPattern <> "" Then oBarcode.Pattern = sPattern
            oBarcode.MedianFilter = bMedianFilter
            oBarcode.MinSpaceBarWidth = iMinSpaceBarWidth
            ' ReadNumeric is only ever set to True here; passing False leaves the previous value
            ' on the shared object.
            If bReadNumeric = True Then oBarcode.ReadNumeric = True

            Dim RetVal As Integer

            ' The file path is scanned only when the file exists and no bitmap was passed. In
            ' every other case the bitmap is scanned, even when the path is valid.
            If IO.File.Exists(PDFFilePath) = True AndAlso Image Is Nothing Then
                oBarcode.pdfimageonly = True
                RetVal = oBarcode.ScanBarCode(PDFFilePath)
            Else
                RetVal = oBarcode.ScanBarCodeFromBitmap(Image)
            End If

            ' A non-negative result is the number of barcodes found. Codes of -6 and below share
            ' one localized message; -1 to -5 get a generic message with the code appended, so -3
            ' yields ThBarcodeReaderText2 followed by "-3".
            If RetVal <= -6 Then
                _ResultMsg = ThBarcodeReaderText1
                BarcodeSoftekReadFromImageParams = False
                Exit Function
            ElseIf RetVal < 0 Then
                _ResultMsg = ThBarcodeReaderText2 & CStr(RetVal)
                BarcodeSoftekReadFromImageParams = False
                Exit Function
            End If

            Dim i As Integer

            If RetVal > 0 Then
                ' The SDK getters are 1-based while the arrays are 0-based, hence i - 1. ReDim
                ' Preserve grows all five arrays by one slot per hit, which keeps them the same
                ' length.
                For i = 1 To RetVal
                    _ResultNumBarcodes += 1
                    ReDim Preserve _ResultBarcodes_Value(i - 1), _ResultBarcodes_Type(i - 1),
                              _ResultBarcodes_Direction(i - 1), _ResultBarcodes_Page(i - 1),
                              _ResultBarcodes_Location(i - 1)

                    _ResultBarcodes_Value(i - 1) = oBarcode.GetBarString(i)
                    _ResultBarcodes_Type(i - 1) = oBarcode.GetBarStringType(i)
                    _ResultBarcodes_Direction(i - 1) = oBarcode.GetBarStringDirection(i)
                    _ResultBarcodes_Page(i - 1) = oBarcode.GetBarStringPage(i)
                    _ResultBarcodes_Location(i - 1) = oBarcode.GetBarStringRect(i)

                    _ResultMsg = _ResultMsg & vbCrLf & _ResultBarcodes_Type(i - 1) & " :" & _ResultBarcodes_Value(i - 1)
                    BarcodeSoftekReadFromImageParams = True
                Next
            End If

            ' Overwrites the counter with the SDK count; the two agree here because every hit is
            ' stored.
            _ResultNumBarcodes = RetVal

            ' Forces a collection to free memory held from the scan before returning.
            GC.Collect()
            Exit Function

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "BarcodeSoftekReadFromImageParams", 1, 1, ex.Message)
        End Try


    End Function


    ''' <summary>
    ''' Reads barcodes from a bitmap using a ThBarcodeReaderConfig. The config's scan options are
    ''' applied only when oBarcode is created during this call; if the object already exists,
    ''' options set earlier stay in force. The symbology flags, by contrast, are reapplied on every
    ''' call. Returns True only when at least one non-empty barcode is kept.
    ''' </summary>
    Function BarcodeSoftekReadFromImage(ByRef Image As System.Drawing.Bitmap, ByVal oBarcodeConfig As ThBarcodeReaderConfig) As Boolean

        Try
            _ResultMsg = ""
            _ResultNumBarcodes = 0

            If oBarcode Is Nothing Then
                If Not CreateBarcodeObj() Then BarcodeSoftekReadFromImage = False : Exit Function

                oBarcode.DatabarOptions = oBarcodeConfig._DatabarOptions
                oBarcode.MultipleRead = oBarcodeConfig._MultipleRead
                oBarcode.NoiseReduction = oBarcodeConfig._NoiseReduction
                oBarcode.QuietZoneSize = oBarcodeConfig._QuietZoneSize
                oBarcode.LineJump = oBarcodeConfig._LineJump
                oBarcode.ScanDirection = oBarcodeConfig._ScanDirection
                oBarcode.SkewTolerance = oBarcodeConfig._SkewTolerance
                oBarcode.ColorProcessingLevel = oBarcodeConfig._ColorProcessingLevel
                oBarcode.MinLength = oBarcodeConfig._MinLength
                oBarcode.MaxLength = oBarcodeConfig._MaxLength
                oBarcode.ExtendedCode39 = oBarcodeConfig._ExtendedCode39
                oBarcode.MedianFilter = oBarcodeConfig._MedianFilter
            End If

            ' Each flag is written explicitly, so a type enabled by a previous call is switched
            ' off when this config does not ask for it.
            If oBarcodeConfig._Barcode128 = True Then
                oBarcode.ReadCode128 = True
            Else
                oBarcode.ReadCode128 = False
            End If

            If oBarcodeConfig._Barcode25 = True Then
                oBarcode.ReadCode25 = True
            Else
                oBarcode.ReadCode25 = False
            End If

            If oBarcodeConfig._Barcode39 = True Then
                oBarcode.ReadCode39 = True
            Else
                oBarcode.ReadCode39 = False
            End If

            If oBarcodeConfig._BarcodeCodabar = True Then
                oBarcode.ReadCodabar = True
            Else
                oBarcode.ReadCodabar = False
            End If

            If oBarcodeConfig._BarcodeDatabar = True Then
                oBarcode.ReadDatabar = True
            Else
                oBarcode.ReadDatabar = False
            End If

            If oBarcodeConfig._BarcodeDataMatrix = True Then
                oBarcode.ReadDataMatrix = True
            Else
                oBarcode.ReadDataMatrix = False
            End If

            If oBarcodeConfig._BarcodeEAN13 = True Then
                oBarcode.ReadEAN13 = True
            Else
                oBarcode.ReadEAN13 = False
            End If

            If oBarcodeConfig._BarcodeEAN8 = True Then
                oBarcode.ReadEAN8 = True
            Else
                oBarcode.ReadEAN8 = False
            End If

            If oBarcodeConfig._BarcodeMicroPDF417 = True Then
                oBarcode.ReadMicroPDF417 = True
            Else
                oBarcode.ReadMicroPDF417 = False
            End If

            If oBarcodeConfig._BarcodePDF417e = True Then
                oBarcode.ReadPDF417 = True
            Else
                oBarcode.ReadPDF417 = False
            End If

            If oBarcodeConfig._BarcodeUPCA = True Then
                oBarcode.ReadUPCA = True
            Else
                oBarcode.ReadUPCA = False
            End If

            If oBarcodeConfig._BarcodeUPCE = True Then
                oBarcode.ReadUPCE = True
            Else
                oBarcode.ReadUPCE = False
            End If

            If oBarcodeConfig._BarcodeQR = True Then
                oBarcode.ReadQRCode = True
            Else
                oBarcode.ReadQRCode = False
            End If

            If oBarcodeConfig._PatchCodes = True Then
                oBarcode.ReadPatchCodes = True
            Else
                oBarcode.ReadPatchCodes = False
            End If

            If oBarcodeConfig._BarcodeUnread = True Then
                oBarcode.ReportUnreadBarcodes = True
            Else
                oBarcode.ReportUnreadBarcodes = False
            End If

            ' The return value follows the same convention as in the parameter-driven scan:
            ' non-negative is a count, negative an error code.
            Dim retVal As Integer = oBarcode.ScanBarCodeFromBitmap(Image)

            ' Exit Try skips the result loop and lands after the handler. The function then
            ' returns its default False, with _ResultMsg already holding the error text.
            If retVal <= -6 Then
                _ResultMsg = ThBarcodeReaderText1
                Exit Try
            ElseIf retVal < 0 Then
                _ResultMsg = ThBarcodeReaderText2 & CStr(retVal)
                Exit Try
            End If

            Dim i As Integer

            If retVal > 0 Then
                For i = 1 To retVal
                    ' Filtrar barcodes con valor vacío: el SDK a veces reporta
                    ' un barcode adicional sin valor, que no debe guardarse
                    ' como código válido de documento.
                    Dim sBarcodeVal As String = oBarcode.GetBarString(i)

                    ' Blank or whitespace-only values are logged with their type and dropped, so
                    ' _ResultNumBarcodes counts only kept barcodes and can be smaller than retVal.
                    ' With retVal 3 and hit 2 blank, the arrays hold hits 1 and 3 at indexes 0 and
                    ' 1.
                    If String.IsNullOrWhiteSpace(sBarcodeVal) Then
                        DralanexTrackLog("DRALANEX", "Barcode", 3, 4,
                            String.Format("BarcodeRead: Código #{0} descartado: tipo={1}, valor vacío",
                                          i, oBarcode.GetBarStringType(i)))
                    Else
                        _ResultNumBarcodes += 1
                        ReDim Preserve _ResultBarcodes_Value(_ResultNumBarcodes - 1),
                                       _ResultBarcodes_Type(_ResultNumBarcodes - 1),
                                       _ResultBarcodes_Direction(_ResultNumBarcodes - 1),
                                       _ResultBarcodes_Page(_ResultNumBarcodes - 1),
                                       _ResultBarcodes_Location(_ResultNumBarcodes - 1)

                        _ResultBarcodes_Value(_ResultNumBarcodes - 1) = sBarcodeVal
                        ' GS1-128 results are renamed to CODE128 so callers see one name for both;
                        ' the other scan methods keep the SDK's type text unchanged.
                        _ResultBarcodes_Type(_ResultNumBarcodes - 1) = oBarcode.GetBarStringType(i).ToString.Replace("GS1-128", "CODE128")
                        _ResultBarcodes_Direction(_ResultNumBarcodes - 1) = oBarcode.GetBarStringDirection(i)
                        _ResultBarcodes_Page(_ResultNumBarcodes - 1) = oBarcode.GetBarStringPage(i)
                        _ResultBarcodes_Location(_ResultNumBarcodes - 1) = oBarcode.GetBarStringRect(i)

                        _ResultMsg = _ResultMsg & vbCrLf & _ResultBarcodes_Type(_ResultNumBarcodes - 1) & " :" & sBarcodeVal
                    End If
                Next
            End If

            If _ResultNumBarcodes > 0 Then BarcodeSoftekReadFromImage = True

            GC.Collect()
            Exit Function

        Catch ex As Exception
            _ResultMsg = "BarcodeReading: " & ex.Message
            DralanexTrackLog("DRALANEX", "BarcodeSoftekReadFromImage.Err", 1, 1, _ResultMsg)
        End Try

        ' Reached after an Exit Try or an exception; the message is taken from the VB Err object
        ' only if nothing was recorded.
        If _ResultMsg = "" Then _ResultMsg = Err.Description
    End Function


    ''' <summary>
    ''' Follows the same flow as BarcodeSoftekReadFromImage, but the SDK scans a file path with
    ''' pdfImageOnly set. Empty values are not filtered here and type names are not renamed. The
    ''' config's scan options are applied only when the object is created during this call.
    ''' </summary>
    Function BarcodeSoftekReadFromFile(ByRef FilePath As String, ByVal oBarcodeConfig As ThBarcodeReaderConfig) As Boolean
        ' Counts retries so the jump back to Redo into the Try happens at most once.
        Dim iIter As Integer = 0
Redo:
        Try
            _ResultMsg = ""
            _ResultNumBarcodes = 0

            If oBarcode Is Nothing Then
                If Not CreateBarcodeObj() Then BarcodeSoftekReadFromFile = False : Exit Function

                oBarcode.DatabarOptions = oBarcodeConfig._DatabarOptions
                oBarcode.MultipleRead = oBarcodeConfig._MultipleRead
                oBarcode.NoiseReduction = oBarcodeConfig._NoiseReduction
                oBarcode.QuietZoneSize = oBarcodeConfig._QuietZoneSize
                oBarcode.LineJump = oBarcodeConfig._LineJump
                oBarcode.ScanDirection = oBarcodeConfig._ScanDirection
                oBarcode.SkewTolerance = oBarcodeConfig._SkewTolerance
                oBarcode.ColorProcessingLevel = oBarcodeConfig._ColorProcessingLevel
                oBarcode.MinLength = oBarcodeConfig._MinLength
                oBarcode.MaxLength = oBarcodeConfig._MaxLength
                oBarcode.ExtendedCode39 = oBarcodeConfig._ExtendedCode39
                oBarcode.MedianFilter = oBarcodeConfig._MedianFilter
            End If

            If oBarcodeConfig._Barcode128 = True Then
                oBarcode.ReadCode128 = True
            Else
                oBarcode.ReadCode128 = False
            End If

            If oBarcodeConfig._Barcode25 = True Then
                oBarcode.ReadCode25 = True
            Else
                oBarcode.ReadCode25 = False
            End If

            If oBarcodeConfig._Barcode39 = True Then
                oBarcode.ReadCode39 = True
            Else
                oBarcode.ReadCode39 = False
            End If

            If oBarcodeConfig._BarcodeCodabar = True Then
                oBarcode.ReadCodabar = True
            Else
                oBarcode.ReadCodabar = False
            End If

            If oBarcodeConfig._BarcodeDatabar = True Then
                oBarcode.ReadDatabar = True
            Else
                oBarcode.ReadDatabar = False
            End If

            If oBarcodeConfig._BarcodeDataMatrix = True Then
                oBarcode.ReadDataMatrix = True
            Else
                oBarcode.ReadDataMatrix = False
            End If

            If oBarcodeConfig._BarcodeEAN13 = True Then
                oBarcode.ReadEAN13 = True
            Else
                oBarcode.ReadEAN13 = False
            End If

            If oBarcodeConfig._BarcodeEAN8 = True Then
                oBarcode.ReadEAN8 = True
            Else
                oBarcode.ReadEAN8 = False
            End If

            If oBarcodeConfig._BarcodeMicroPDF417 = True Then
                oBarcode.ReadMicroPDF417 = True
            Else
                oBarcode.ReadMicroPDF417 = False
            End If

            If oBarcodeConfig._BarcodePDF417e = True Then
                oBarcode.ReadPDF417 = True
            Else
                oBarcode.ReadPDF417 = False
            End If

            If oBarcodeConfig._BarcodeUPCA = True Then
                oBarcode.ReadUPCA = True
            Else
                oBarcode.ReadUPCA = False
            End If

            If oBarcodeConfig._BarcodeUPCE = True Then
                oBarcode.ReadUPCE = True
            Else
                oBarcode.ReadUPCE = False
            End If

            If oBarcodeConfig._BarcodeQR = True Then
                oBarcode.ReadQRCode = True
            Else
                oBarcode.ReadQRCode = False
            End If

            If oBarcodeConfig._PatchCodes = True Then
                oBarcode.ReadPatchCodes = True
            Else
                oBarcode.ReadPatchCodes = False
            End If

            If oBarcodeConfig._BarcodeUnread = True Then
                oBarcode.ReportUnreadBarcodes = True
            Else
                oBarcode.ReportUnreadBarcodes = False
            End If

            ' pdfImageOnly stays True on the shared object after this call, so it also affects
            ' later scans.
            oBarcode.pdfImageOnly = True

            ' Uses the same return convention as the bitmap scans: non-negative is a count,
            ' negative an error code.
            Dim retVal As Integer = oBarcode.ScanBarCode(FilePath)

            If retVal <= -6 Then
                _ResultMsg = ThBarcodeReaderText1
                Exit Try
            ElseIf retVal < 0 Then
                _ResultMsg = ThBarcodeReaderText2 & CStr(retVal)
                Exit Try
            End If

            Dim i As Integer

            If retVal > 0 Then
                For i = 1 To retVal
                    _ResultNumBarcodes += 1
                    ReDim Preserve _ResultBarcodes_Value(_ResultNumBarcodes - 1),
                                   _ResultBarcodes_Type(_ResultNumBarcodes - 1),
                                   _ResultBarcodes_Direction(_ResultNumBarcodes - 1),
                                   _ResultBarcodes_Page(_ResultNumBarcodes - 1),
                                   _ResultBarcodes_Location(_ResultNumBarcodes - 1)

                    _ResultBarcodes_Value(_ResultNumBarcodes - 1) = oBarcode.GetBarString(i)
                    _ResultBarcodes_Type(_ResultNumBarcodes - 1) = oBarcode.GetBarStringType(i)
                    _ResultBarcodes_Direction(_ResultNumBarcodes - 1) = oBarcode.GetBarStringDirection(i)
                    _ResultBarcodes_Page(_ResultNumBarcodes - 1) = oBarcode.GetBarStringPage(i)
                    _ResultBarcodes_Location(_ResultNumBarcodes - 1) = oBarcode.GetBarStringRect(i)

                    _ResultMsg = _ResultMsg & vbCrLf & _ResultBarcodes_Type(_ResultNumBarcodes - 1) & " :" & _ResultBarcodes_Value(_ResultNumBarcodes - 1)
                Next
            End If

            ' Returns True only when the SDK reported at least one barcode; a zero count leaves
            ' the default False.
            If _ResultNumBarcodes > 0 Then BarcodeSoftekReadFromFile = True

            GC.Collect()
            Exit Function

        Catch ex As Exception
            _ResultMsg = "BarcodeReading: " & ex.Message
            DralanexTrackLog("DRALANEX", "BarcodeSoftekReadFromImage.Err", 1, 1, _ResultMsg)
            ' On the first exception, the code scans an embedded resource bitmap through
            ' BarcodeSoftekReadFromImage, which also creates the object if it is missing, and
            ' discards that result. It then jumps back to Redo, which clears the result fields and
            ' repeats the file scan. A second exception falls through to the message fallback and
            ' returns False.
            If iIter = 0 Then
                BarcodeSoftekReadFromImage(My.Resources.btnWorkbenchPDF, oBarcodeConfig)
                iIter += 1
                GoTo Redo
            End If
        End Try

        If _ResultMsg = "" Then _ResultMsg = Err.Description
    End Function


    ''' <summary>
    ''' Splits the multi-page TIFF that BarcodeSoftekPDF2TIF writes beside the PDF into one JPEG per
    ''' frame. For dir\doc.pdf it opens dir\doc1.tif and writes doc1.jpg, doc2.jpg and so on into
    ''' the same folder. Returns True when every frame is saved; any error sets errMsg, is logged
    ''' and yields False.
    ''' </summary>
    Public Function ExtractPagesThumbs(ByVal ThumbsQuality As String, ByVal PdfFilePath As String, ByRef errMsg As String) As Boolean
        Dim img As Image
        Dim pageNum As Integer
        Try
            Dim PdfDirPath As String = IO.Path.GetDirectoryName(PdfFilePath) & "\"
            Dim tiffpath As String = PdfDirPath & IO.Path.GetFileNameWithoutExtension(PdfFilePath) & ".tif"
            ' Both derived names come from the PDF's base name, so the first-page file is always
            ' "<base>1.tif" in the PDF's folder.
            Dim FirstpagePath As String = PdfDirPath & IO.Path.GetFileNameWithoutExtension(tiffpath) & "1.tif"
            Dim objGUID As Guid
            Dim objDimension As FrameDimension

            Try
                img = Image.FromFile(FirstpagePath)
                ' Frames are addressed through the image's first frame dimension; GetFrameCount on
                ' that dimension gives the number of frames the loop visits.
                objGUID = img.FrameDimensionsList(0)
                objDimension = New FrameDimension(objGUID)
                For j As Integer = 0 To img.GetFrameCount(objDimension) - 1
                    ' pageNum starts at 0 and rises with j, so it selects the same frame as the
                    ' loop index; each Save then writes the currently active frame.
                    img.SelectActiveFrame(objDimension, pageNum)

                    img.Save(PdfDirPath & IO.Path.GetFileNameWithoutExtension(PdfFilePath) & (j + 1) & ".jpg", ImageFormat.Jpeg)

                    pageNum += 1
                Next

                Return True
            Catch ex As Exception
                errMsg = "PageAddFromMultiTif: " & ex.Message

                DralanexTrackLog("DRALANEX", "BarcodeReader.ExtractPagesThumbsSplitting", 1, 1, errMsg)

                Return False

            Finally

                ' Disposing in Finally releases the lock that Image.FromFile holds on the TIFF,
                ' whether or not every frame was saved.
                If img IsNot Nothing Then img.Dispose()

                objDimension = Nothing
                objGUID = Nothing

            End Try

        Catch ex As Exception
            errMsg = ex.Message
            DralanexTrackLog("DRALANEX", "BarcodeReader.ExtractPagesThumbs", 1, 1, errMsg)
        End Try

    End Function

    ''' <summary>
    ''' Uses the scan SDK as a PDF-to-TIFF converter. The listed symbologies are switched off, the
    ''' split path and conversion flag are set, and scanning the PDF writes the page images. Success
    ''' is judged afterwards by a file check that looks in the PDF's folder and uses only the TIFF's
    ''' base name.
    ''' </summary>
    Function BarcodeSoftekPDF2TIF(ByVal PDFPath As String, ByVal TIFPath As String, ByVal ThumbsQuality As String) As Boolean

        Try
            If oBarcode Is Nothing Then
                CreateBarcodeObj()
            End If

            oBarcode.ReadCode128 = False
            oBarcode.ReadCode25 = False
            oBarcode.ReadCode39 = False
            oBarcode.ReadCodabar = False
            oBarcode.ReadDatabar = False
            oBarcode.ReadDataMatrix = False
            oBarcode.ReadEAN13 = False
            oBarcode.ReadEAN8 = False
            oBarcode.ReadMicroPDF417 = False
            oBarcode.ReadPDF417 = False
            oBarcode.ReadUPCA = False
            oBarcode.ReadUPCE = False
            oBarcode.ReadQRCode = False
            oBarcode.TifSplitPath = TIFPath
            oBarcode.convertPDFToTIF = True

            ' ThumbsQuality picks resolution and bit depth. PNG codes use 8 bits per pixel and TIF
            ' codes use 1, each at the dpi in its name, so TIF075 gives 75 dpi at 1 bit. ONEIMAGE
            ' changes neither and only sets pdfimageonly. Any unknown code falls back to 300 dpi
            ' at 8 bits.
            Select Case ThumbsQuality
                Case "PNG600"
                    oBarcode.pdfdpi = 600
                    oBarcode.pdfbpp = 8

                Case "PNG300"
                    oBarcode.pdfdpi = 300
                    oBarcode.pdfbpp = 8

                Case "PNG200"
                    oBarcode.pdfdpi = 200
                    oBarcode.pdfbpp = 8

                Case "PNG150"
                    oBarcode.pdfdpi = 150
                    oBarcode.pdfbpp = 8

                Case "TIF600"
                    oBarcode.pdfdpi = 600
                    oBarcode.pdfbpp = 1

                Case "TIF300"
                    oBarcode.pdfdpi = 300
                    oBarcode.pdfbpp = 1

                Case "TIF200"
                    oBarcode.pdfdpi = 200
                    oBarcode.pdfbpp = 1

                Case "TIF150"
                    oBarcode.pdfdpi = 150
                    oBarcode.pdfbpp = 1

                Case "TIF075"
                    oBarcode.pdfdpi = 75
                    oBarcode.pdfbpp = 1

                Case "ONEIMAGE"
                    oBarcode.pdfimageonly = True

                Case Else
                    oBarcode.pdfdpi = 300
                    oBarcode.pdfbpp = 8
            End Select

            ' The Finally turns conversion off and clears the split path even if the scan throws,
            ' so later barcode scans on the shared object do not write TIFF files.
            Try
                oBarcode.ScanBarCode(PDFPath)
            Finally
                oBarcode.convertPDFToTIF = False
                oBarcode.TifSplitPath = ""
            End Try

            GC.Collect()

            ' The scan's return value is ignored here, so the existence of the first-page TIFF
            ' alone decides the result.
            If IO.File.Exists(IO.Path.GetDirectoryName(PDFPath) + "\" + IO.Path.GetFileNameWithoutExtension(TIFPath) + "1.tif") Then
                BarcodeSoftekPDF2TIF = True

            Else
                BarcodeSoftekPDF2TIF = False

            End If

            Exit Function

        Catch ex As Exception
            ' Exceptions are logged at a different level from the scan methods, and the function
            ' returns its default False.
            DralanexTrackLog("DRALANEX", "BarcodeReader.BarcodeSoftekPDF2TIF", 3, 3, ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Clears the symbology flags and scans PDFPath with the shared object, returning True whenever
    ''' the scan call completes. A creation failure is only logged through TrackEx. If oBarcode is
    ''' still Nothing, the next property access throws, and the outer handler stores that message in
    ''' _ResultMsg unless one is already there.
    ''' </summary>
    Function BarcodeSoftekTIF2PDF(ByVal PDFPath As String, ByVal TIFPath As String) As Boolean

        Try
            If oBarcode Is Nothing Then
                Try
                    CreateBarcodeObj()
                Catch ex As Exception
                    Functions.ckConfig.TrackEx(ex)
                End Try
            End If

            oBarcode.ReadCode128 = False
            oBarcode.ReadCode25 = False
            oBarcode.ReadCode39 = False
            oBarcode.ReadCodabar = False
            oBarcode.ReadDatabar = False
            oBarcode.ReadDataMatrix = False
            oBarcode.ReadEAN13 = False
            oBarcode.ReadEAN8 = False
            oBarcode.ReadMicroPDF417 = False
            oBarcode.ReadPDF417 = False
            oBarcode.ReadUPCA = False
            oBarcode.ReadUPCE = False
            oBarcode.ReadQRCode = False

            oBarcode.ScanBarCode(PDFPath)

            GC.Collect()

            BarcodeSoftekTIF2PDF = True

            Exit Function

        Catch ex As Exception
            If _ResultMsg = "" Then _ResultMsg = ex.Message
        End Try

    End Function

End Class
