' Pulls data out of one page in several ways: barcode decoding, OCR over the page, the PDF text
' layer, and cloud services (Azure computer vision, AWS Textract and Rekognition). Each method
' first picks an input: the stored page image, the page PDF, or an image re-rendered from the PDF
' through RenderizePageFromPdf. It then hands that input to an engine and does one of three things
' with the answer: returns text through ByRef arguments, writes it into a document field, or
' checks that a serialized result file now exists. All routes read the page properties PagePath,
' PagePDFPath and PageCompression, and report failure as False with errMsg after logging
' exceptions through ckConfig.TrackEx. Option Compare Text makes every string = and Select Case
' here ignore case, so engine names, modes and the compression name match in any case.
Option Compare Text
Imports System.Drawing
Imports alreTra
Imports MelnoRo.Extraction
Imports ckUpload
Imports Functions

Partial Public Class ThDocumentPage
    Inherits talvaTia.ckPage

    ''' <summary>
    ''' Decodes the barcodes on the page with the chosen engine and appends their values to
    ''' sBarcodeResult, separated by "|". The argument is appended to, not cleared: a caller passing
    ''' "X" whose page yields "A" and "B" gets "X|A|B". Returns True whenever no step fails, even
    ''' when nothing is decoded or the engine name matches no case.
    ''' </summary>
    Public Function ExtractDataFromBarcodes(sBarcodeEngine As String, sBarcodeList As String, sReRenderPdfCriteria As String, ByRef sBarcodeResult As String, ByRef errMsg As String) As Boolean
        Dim tmpBarFullPath As String
        Try
            'Desc: Renderize a page with specified crite and detect barcodes. Return true false if fail, or no barcodes have been recognized
            'Input: sBarCodeEngine ("SOFT","VINTA","DYNA"), sBarcodeList: ("CODE128","CODE256","QRCODE"), sCriteria = Lib.RenderPdfCriteria
            If sBarcodeEngine = "" Then sBarcodeEngine = "SOFT"
            If sBarcodeList = "" Then sBarcodeList = "CODE128,CODE25,CODE39,CODABAR,DATAMATRIX,EAN13,EAN8,PDF417,PDF417E,UPCA,UPCE,QRCODE,PATCHCODES,UNREAD"
            tmpBarFullPath = ""
            ' Re-rendering happens only when criteria are given and the PDF exists. With criteria
            ' but no PDF file, the stored page image is used instead and the method does not fail.
            If sReRenderPdfCriteria <> "" AndAlso PagePDFPath <> "" AndAlso IO.File.Exists(PagePDFPath) Then
                'renderize
                If Not RenderizePageFromPdf(sReRenderPdfCriteria, False, tmpBarFullPath, errMsg) Then
                    Return False
                End If
            Else
                'was already renderized
                tmpBarFullPath = PagePath
            End If

            ' The bitmap is loaded for every engine, though DYNAPDF and VINTAPDF read from the
            ' path instead. Using disposes it before the method returns, including on the early
            ' Return False paths.
            Using tmpBmp As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(tmpBarFullPath, "FromStream")
                Dim ListOfResultBarcdes As New List(Of String)
                ' sBarcodeList reaches only the VINTA image reader and the SOFT engine; the DYNA
                ' readers and VINTAPDF are not given it.
                Select Case sBarcodeEngine
                    Case "DYNA"
                        If Not ckBarcodeDyna.ReadQRFromImage(tmpBmp, ListOfResultBarcdes, errMsg) Then
                            Return False
                        End If
                    Case "DYNAPDF"
                        If Not ckBarcodeDyna.ReadQRFromFile(tmpBarFullPath, ListOfResultBarcdes, errMsg) Then
                            Return False
                        End If
                    Case "VINTA"
                        If Not ckBarcodeVinta.ReadQRFromImage(tmpBmp, sBarcodeList, ListOfResultBarcdes, errMsg) Then
                            Return False
                        End If
                    Case "VINTAPDF"
                        If Not ckBarcodeVinta.ReadQRFromFile(tmpBarFullPath, ListOfResultBarcdes, errMsg) Then
                            Return False
                        End If
                    Case "SOFT"
                        Dim ckObjBarcode As New ckBarcode
                        ' These fixed settings match the defaults of ExtractDataFromPdfToField
                        ' except that multiple read is on and numeric reading is off, so several
                        ' barcodes can come back from one page. A False result is not an error
                        ' here; it only leaves the list empty.
                        Dim sucess As Boolean = ckObjBarcode.BarcodeSoftekReadFromImageParams(PagePDFPath, tmpBmp, sBarcodeList, 255, True, 0, 0, 1, 15, 0, 2, 1, 999, True, False, "", 0, False)
                        'Return results
                        If sucess Then
                            If ckObjBarcode._ResultBarcodes_Type IsNot Nothing Then
                                ' The type and value arrays are walked in parallel, so they must
                                ' have the same length. The loop turns its one-based counter into
                                ' zero-based indexes.
                                For ix As Integer = 1 To ckObjBarcode._ResultBarcodes_Type.Count
                                    ListOfResultBarcdes.Add(ckObjBarcode._ResultBarcodes_Value(ix - 1))
                                Next
                            End If
                        End If
                End Select

                For Each BarCodeValue As String In ListOfResultBarcdes
                    sBarcodeResult = sBarcodeResult & If(sBarcodeResult <> "", "|", "") & BarCodeValue
                Next
            End Using
            Return True
        Catch ex As Exception
            ' Exceptions are logged and reported with a method-name prefix; anything already
            ' appended to sBarcodeResult stays there.
            errMsg = "DralanexPage.ExtractDataFromBarcodes: " & ex.Message
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads barcodes from PagePDFPath with the Softek settings passed as arguments and writes them
    ''' into destinationField of the parent document. Without bMultiValue, the first barcode found
    ''' is stored with its location and the method returns at once. With bMultiValue, all values are
    ''' joined by commas and stored without a location. Returns False when nothing is found.
    ''' </summary>
    Public Function ExtractDataFromPdfToField(barcodeList As String, destinationField As String, Optional ByRef errMsg As String = "", Optional ByVal sBarcodeList As String = "", Optional ByVal iDatabarOptions As Integer = 255, Optional ByVal bMultipleRead As Boolean = False, Optional ByVal iNoiseReduction As Integer = 0, Optional ByVal iQuietZoneSize As Integer = 0, Optional ByVal iLineJump As Integer = 1, Optional ByVal iScanDirection As Integer = 15, Optional ByVal iSkewTolerance As Integer = 0, Optional ByVal iColorProcessingLevel As Integer = 2, Optional ByVal iMinLength As Integer = 1, Optional ByVal iMaxLength As Integer = 999, Optional ByVal bExtendedCode39 As Boolean = True, Optional ByVal bReadNumeric As Boolean = True, Optional ByVal sPattern As String = "", Optional ByVal iMinSpaceBarWidth As Integer = 0, Optional ByVal bMedianFilter As Boolean = False, Optional ByVal bMultiValue As Boolean = False, Optional ByVal sBarcodeZoneCropArea As String = "") As Boolean
        Dim ckObjBarcode As ckBarcode
        Dim localResult As String = ""
        Dim bIsOk As Boolean
        ckObjBarcode = New ckBarcode
        Try
            ' Only barcodeList chooses the symbologies here. No bitmap is passed, so the reader
            ' works from the PDF path.
            bIsOk = ckObjBarcode.BarcodeSoftekReadFromImageParams(PagePDFPath, Nothing, barcodeList, iDatabarOptions, bMultipleRead, iNoiseReduction, iQuietZoneSize, iLineJump, iScanDirection, iSkewTolerance, iColorProcessingLevel, iMinLength, iMaxLength, bExtendedCode39, bReadNumeric, sPattern, iMinSpaceBarWidth, bMedianFilter)
            If bIsOk AndAlso ckObjBarcode._ResultBarcodes_Type IsNot Nothing Then
                'found
                For ix As Integer = 1 To ckObjBarcode._ResultBarcodes_Type.Count
                    ' Coordinates are scaled to ten-thousandths of the page size, the same scale
                    ' as the "Per,0,0,10000,10000" zone used below. For example, X = 300 on a page
                    ' 2480 wide gives 300 * 10000 / 2480 = 1209.68, which the conversion to Long
                    ' rounds to 1210. A zero PageWidth or PageHeight gives an infinite quotient
                    ' whose conversion to Long throws, landing in the Catch.
                    Dim c1 As Long = ckObjBarcode._ResultBarcodes_Location(ix - 1).X * 10000 / PageWidth
                    Dim c2 As Long = ckObjBarcode._ResultBarcodes_Location(ix - 1).Y * 10000 / PageHeight
                    Dim c3 As Long = ckObjBarcode._ResultBarcodes_Location(ix - 1).Width * 10000 / PageWidth
                    Dim c4 As Long = ckObjBarcode._ResultBarcodes_Location(ix - 1).Height * 10000 / PageHeight
                    Dim Relative As String = c1 & "," & c2 & "," & c3 & "," & c4
                    If Not bMultiValue Then
                        DocumentParentGet.FieldSetValue(destinationField, ckObjBarcode._ResultBarcodes_Value(ix - 1), PageOrder, True, "Barcode", Relative)
                        Return True
                    Else
                        localResult = localResult & If(localResult <> "", ",", "") & ckObjBarcode._ResultBarcodes_Value(ix - 1)
                    End If
                Next
                ' In multi-value mode an empty join means nothing was found, so the field is left
                ' alone and False is returned.
                If localResult <> "" Then
                    DocumentParentGet.FieldSetValue(destinationField, localResult, PageOrder, True, "Barcode")
                    Return True
                End If
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            ' If errMsg already holds text from the caller or an earlier step, that text is kept
            ' with the prefix and the exception message is only logged.
            If errMsg = "" Then
                errMsg = "ThDocumentPage: ExtractDataFromBarcodes: " & ex.Message
            Else
                errMsg = "ThDocumentPage: ExtractDataFromBarcodes: " & errMsg
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs OCR over the whole page and saves the cleaned text as a "_PDFSmartLayerSorted_.txt"
    ''' file named from PathGetRoot of PagePDFPath. iOcrPageMode is passed in the page-mode position
    ''' of ExtractData.
    ''' </summary>
    Public Function PDFSmartLayerSetFromOcr(sOcrLanguage As String, iOcrPageMode As String, ByRef errMsg As String) As Boolean
        Try
            Dim sOcrResultInfoRaw As String = ""
            Dim sOcrResultInfoCleaned As String = ""
            Dim sOcrPositions As String
            Dim imgResult As Bitmap = Nothing
            Dim sCandidateList As String = ""
            Dim cleanUpRuleExecResults As List(Of ckRuleExecResult) = Nothing

            ' An empty language is replaced by the OCR library's default before the call.
            If sOcrLanguage = "" Then ThOCRLib.GetDefaultLanguage(sOcrLanguage)
            ' The zone covers the full page on the ten-thousandths scale: origin 0,0 with width
            ' and height 10000.
            sOcrPositions = "Per,0,0,10000,10000"
            ' No image and no field name are given, so the text reaches only the local variables.
            ' On False, errMsg keeps ExtractData's message and no file is written.
            If Not ExtractData(sOcrPositions, sOcrLanguage, iOcrPageMode, "", Nothing, Nothing, "", sOcrResultInfoCleaned, sOcrResultInfoRaw, "", imgResult, errMsg, sCandidateList, cleanUpRuleExecResults) Then Return False
            ' The file overwrites any earlier file for this page.
            System.IO.File.WriteAllText(PathGetRoot(PagePDFPath) & "_PDFSmartLayerSorted_.txt", sOcrResultInfoCleaned, System.Text.Encoding.UTF8)
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            errMsg = "ExtractDataFromOCRAndSetAsLayer:" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends the page to Azure computer vision and relies on the service wrapper to serialize the
    ''' answer into sDataExtractionFile. Success means the call reported success and that file
    ''' exists afterwards. The input is the page PDF when usePdf is set and the PDF exists;
    ''' otherwise it is the page image, with 1-bit pages converted first.
    ''' </summary>
    Public Function ExtractDataFromAzureDocumentVision(ByRef apiSecFile As String, featureList As String, sDataExtractionFile As String, usePdf As Boolean, ByRef errMsg As String) As Boolean
        Try
            'DESC: Uses AzureDocumentVision to extract data
            'Inputs: apiSecFile System path to the secret file, featureList list of features to call for, sDataExtractionFile= System path to the file with results serialized
            Dim useBilevel As Boolean = False
            Dim azureImgPath As String = ""
            Dim pageInputImage As String = PagePath
            Dim ckAzRes As ckAWSResponse

            'select input file type
            If usePdf AndAlso PagePDFPath <> "" AndAlso System.IO.File.Exists(PagePDFPath) Then
                pageInputImage = PagePDFPath
            Else
                ' Only images in 1bpp indexed format take the conversion path; any other format
                ' sends PagePath as stored.
                If PageCompression = "Format1bppIndexed" Then useBilevel = True
                If useBilevel Then
                    'because of tif requires to be under 1000x1000. Convert to larger DPI. 
                    If PagePDFPath <> "" Then
                        ' The render criteria come from azureImgPath, and the path of the rendered
                        ' file replaces pageInputImage.
                        If Not RenderizePageFromPdf(azureImgPath, False, pageInputImage, errMsg) Then Return False
                    Else
                        If PagePath = "" Then
                            errMsg = "ThPage.AzureDocumentVision: no image available to perform extraction"
                            Return False
                        Else
                            ' Without a PDF, a copy of the image is made with the CompressionRle
                            ' encoder and the values 75 and 75, named from PathGetRoot(PagePath)
                            ' plus "_CompressionRle_75x75_R0.tif". An existing file of that name
                            ' is reused rather than rebuilt, so it does not follow later changes
                            ' to the page image.
                            pageInputImage = PathGetRoot(PagePath) & "_" & "CompressionRle" & "_" & 75 & "x" & 75 & "_R0.tif"
                            If Not IO.File.Exists(pageInputImage) Then
                                If Not ThImgOps.ThGdip.ImgOpsSaveEncodersFromFilePath(PagePath, 75, 75, "CompressionRle", 0, pageInputImage, errMsg) Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'get result
            ckAzRes = ckAzure.CognitiveServiceComputerVision(apiSecFile, featureList, pageInputImage, True, sDataExtractionFile).Result
            ' A missing response returns False without setting errMsg, and so does any exception
            ' caught below.
            If ckAzRes Is Nothing Then Return False
            If Not ckAzRes.Success Then
                errMsg = ckAzRes.Error
                Return False
            End If

            ' The file check confirms that the wrapper wrote the results; a file left at the same
            ' path by an earlier run would also pass.
            If IO.File.Exists(sDataExtractionFile) Then
                Return True
            Else
                errMsg = "Error reading AzureDocumentVision file!"
                Return False
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Picks its input the same way as ExtractDataFromAzureDocumentVision but sends it
    ''' synchronously to AWS Textract with the credentials in sSecFile. Success again means the
    ''' result file exists afterwards. On failure errMsg carries the Textract wrapper's message; an
    ''' exception returns False and leaves errMsg as it was.
    ''' </summary>
    Public Function ExtractDataFromTextract(sDataExtractionFile As String, featureExtractionList As String, usePDF As Boolean, sSecFile As String, ByRef errMsg As String) As Boolean
        Try
            'DESC: Uses AWS:Textract serialized results to extract keywords
            'Input: sDataExtractionFile= System path to the file with results serialized, featureExtractionList= features to extract, usePDF= send the pdf instead of the image
            Dim useBilevel As Boolean = False
            Dim awsImgPath As String = ""
            Dim pageInputImage As String = PagePath

            'select input file type
            If usePDF AndAlso PagePDFPath <> "" AndAlso System.IO.File.Exists(PagePDFPath) Then
                pageInputImage = PagePDFPath

            Else
                If PageCompression = "Format1bppIndexed" Then useBilevel = True
                If useBilevel Then
                    'because of tif requires to be under 1000x1000. Convert to larger DPI. 
                    If PagePDFPath <> "" Then
                        ' Render criteria come from awsImgPath, and the rendered file becomes the
                        ' input.
                        If Not RenderizePageFromPdf(awsImgPath, False, pageInputImage, errMsg) Then Return False
                    Else
                        If PagePath = "" Then
                            errMsg = "ThPage.ExtractTextract: no image available to perform extraction"
                            Return False
                        End If
                        ' Unlike the Azure path, the empty-PagePath check returns directly and the
                        ' RLE tif is built outside an Else. The file name and the rule of reusing
                        ' an existing file are the same.
                        pageInputImage = PathGetRoot(PagePath) & "_" & "CompressionRle" & "_" & 75 & "x" & 75 & "_R0.tif"
                        If Not IO.File.Exists(pageInputImage) Then
                            If Not ThImgOps.ThGdip.ImgOpsSaveEncodersFromFilePath(PagePath, 75, 75, "CompressionRle", 0, pageInputImage, errMsg) Then
                                Return False
                            End If
                        End If

                    End If
                End If
            End If

            'get result
            If Not ckAWS.TextractDetectSync(pageInputImage, featureExtractionList, True, sDataExtractionFile, sSecFile, errMsg) Then
                Return False
            End If

            If IO.File.Exists(sDataExtractionFile) Then
                Return True
            Else
                errMsg = "Error reading AWSTextract file!"
                Return False
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls AWS Rekognition face or label detection on the page image, then checks that the result
    ''' file was written. The PDF is never sent; it is used only to re-render 1-bit pages with the
    ''' "PNG150" criteria. Every other page goes from PagePath as stored.
    ''' </summary>
    Public Function ExtractLabelsFromRekognition(rekognitionType As String, sDataExtractionFile As String, ByRef sSecFile As String, ByRef errMsg As String) As Boolean
        Try
            Dim useBilevel As Boolean = False
            Dim awsImgPath As String = ""
            Dim pageInputImage As String = PagePath

            'select input file type
            awsImgPath = "PNG150"
            If PageCompression = "Format1bppIndexed" Then useBilevel = True
            ' A 1-bit page without a PDF is sent unchanged, since this method has no RLE fallback.
            If useBilevel AndAlso PagePDFPath <> "" Then
                'because of tif requires to be under 1000x1000. Convert to larger DPI. 
                If Not RenderizePageFromPdf(awsImgPath, False, pageInputImage, errMsg) Then Return False
            End If


            ' Only "Faces" and "Labels" start a call, in any case. Any other value skips the
            ' service, and the result then depends only on whether sDataExtractionFile already
            ' exists.
            Select Case rekognitionType
                Case "Faces"
                    If Not ckAWS.RekognitionDetectFacesSync(pageInputImage, True, sDataExtractionFile, sSecFile, "", errMsg) Then
                        errMsg = "Error AWSRekognition:" & errMsg
                        Return False
                    End If
                Case "Labels"
                    If Not ckAWS.RekognitionDetectLabelsSync(pageInputImage, True, sDataExtractionFile, sSecFile, errMsg) Then
                        errMsg = "Error AWSRekognition:" & errMsg
                        Return False
                    End If
            End Select

            If IO.File.Exists(sDataExtractionFile) Then
                Return True
            Else
                errMsg = "Error reading AWSTextract file!"
                Return False
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns text from the PDF text layer within a zone, cleaned by the given rules or script. It
    ''' tries three sources in order: a matching entry in ListOfORCResults, then a text cache file
    ''' named from the PDF path, then a fresh read through DllLibPDFBox.TextLayerGet that also
    ''' writes that cache. Raw and cleaned text come back through ByRef arguments. A cleanup failure
    ''' returns False with errMsg from StringCleanUp.
    ''' </summary>
    Public Function ExtractDataPdfLayer(fromPdfPath As String, pdfExtractionMode As String, pdfExtractionZone As String, cleanUpRules As List(Of String), cleanUpScripting As String, ByRef sFieldOCRCleanedValue As String, ByRef sFieldOCRRawValue As String, ByRef sCandidateList As String, ByRef CleanUpRuleExecResults As List(Of ckRuleExecResult), ByRef errMsg As String) As Boolean
        Try
            Dim ocrExtractPdfLayerFromCache As Boolean = False
            Dim ocrExtractPdfLayerFromCalled As Boolean = False

            'Test if pdf file al path exists
            If Trim(fromPdfPath) = "" OrElse Not System.IO.File.Exists(fromPdfPath) Then
                sFieldOCRCleanedValue = ""
                sFieldOCRRawValue = ""
                sCandidateList = ""
                errMsg = "Page has not pdf layer"
                Return False
            End If

            ' Other modes accept an empty zone; only the zonal mode requires one.
            If pdfExtractionMode = "PDFSmartLayerZonal" Then
                ' zonal extraction mode requires a pdfExtractionZone defined
                If pdfExtractionZone Is Nothing OrElse Trim(pdfExtractionZone) = "" Then
                    errMsg = "No zone was defined for PDFSmartLayerZonal"
                    Return False
                End If
            End If

            ' The zone is part of the cache name only in zonal mode, so each zone gets its own
            ' file while other modes share one file per PDF and mode. For example, mode
            ' "PDFSmartLayerZonal" with zone "Per,10,20,30,40" gives root &
            ' "_PDFSmartLayerZonal_Per,10,20,30,40.txt", and mode "PDFSmartLayer" gives root &
            ' "_PDFSmartLayer_.txt".
            Dim CheckZoneCacheFileName As String = PathGetRoot(fromPdfPath) & "_" & pdfExtractionMode & "_" & IIf(pdfExtractionMode = "PDFSmartLayerZonal", pdfExtractionZone, "") & ".txt"

            'need to check str() of renderize caches to gather extraction
            For Each ocrRes As ThOCRResults In ListOfORCResults
                ' A match needs both the zone string and the mode to be equal, compared without
                ' case, and the first match wins. Only raw text is cached, so the cleanup runs
                ' again on every call.
                If ocrRes.OCRExpectedCoordinates = pdfExtractionZone AndAlso ocrRes.OCRConfigurationUsed = pdfExtractionMode Then
                    sFieldOCRRawValue = ocrRes.OCRResultRawData
                    sFieldOCRCleanedValue = ocrRes.OCRResultRawData
                    If Not ThOCRLib.StringCleanUp(sFieldOCRCleanedValue, "", Nothing, cleanUpRules, cleanUpScripting, Me, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        Return False
                    End If
                    ocrExtractPdfLayerFromCalled = True

                    ocrExtractPdfLayerFromCache = True

                    Exit For
                End If
            Next

            'do OCR if result not found in existing cache
            If Not ocrExtractPdfLayerFromCalled AndAlso IO.File.Exists(CheckZoneCacheFileName) Then
                sFieldOCRRawValue = System.IO.File.ReadAllText(CheckZoneCacheFileName)
                sFieldOCRCleanedValue = sFieldOCRRawValue
                If Not ThOCRLib.StringCleanUp(sFieldOCRCleanedValue, "", Nothing, cleanUpRules, cleanUpScripting, Me, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                    Return False
                End If
                ocrExtractPdfLayerFromCalled = True
                ocrExtractPdfLayerFromCache = True
            End If

            'read from caches and if not found, do the OCR call
            If Not ocrExtractPdfLayerFromCache Then
                'determine position
                Dim ocrPdfZone As Rectangle = ImageZoneDecipherCoordinatesPer(pdfExtractionZone)
                'do the OCR
                If DllLibPDFBox.TextLayerGet(PagePDFPath, pdfExtractionMode, ocrPdfZone, sFieldOCRRawValue, "") Then
                    Dim ocrPdfResult As New ThOCRResults
                    ocrPdfResult.OCRResultRawData = sFieldOCRRawValue
                    ocrPdfResult.OCRExpectedCoordinates = pdfExtractionZone 'already in % information
                    ocrPdfResult.OCRConfigurationUsed = pdfExtractionMode
                    'cache output data
                    System.IO.File.WriteAllText(CheckZoneCacheFileName, sFieldOCRRawValue, System.Text.Encoding.UTF8)
                    'clean up extraction
                    sFieldOCRRawValue = ocrPdfResult.OCRResultRawData
                    sFieldOCRCleanedValue = ocrPdfResult.OCRResultRawData
                    If Not ThOCRLib.StringCleanUp(sFieldOCRCleanedValue, "", Nothing, cleanUpRules, cleanUpScripting, Me, errMsg, sCandidateList, CleanUpRuleExecResults) Then
                        Return False
                    End If

                    ocrExtractPdfLayerFromCalled = True
                    ocrExtractPdfLayerFromCache = True
                End If
            End If

            Return True

        Catch ex As Exception
            ckConfig.TrackEx(ex)
            errMsg = "ckPage.ExtractDataPDFLayer: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' OCRs a zone of the page and delegates extraction, cleanup and the optional field setting to
    ''' ExtractData. The image is freshly rendered from the PDF with sRenderPdfCriteria, or is the
    ''' stored page image when the criteria are empty. The defaults are English and page mode "3-".
    ''' </summary>
    Public Function ExtractDataFromRenderized(sRenderPdfCriteria As String, sOcrZone As String, Optional sOcrLanguage As String = "eng", Optional sOcrPageMode As String = "3-", Optional sOcrConfigFiles As String = "", Optional OcrZoneEnhaceFilter As List(Of String) = Nothing, Optional OcrFieldCleanUp As List(Of String) = Nothing, Optional OcrFieldCleanUpScripting As String = "", Optional ByRef sFieldOcrCleanedValue As String = "", Optional ByRef sFieldOcrRawValue As String = "", Optional setToThisFieldName As String = "", Optional ByRef errMsg As String = "", Optional ByRef sCandidateList As String = "") As Boolean
        Try
            Dim renderizedImgPath As String = ""
            If sRenderPdfCriteria <> "" Then
                ' A missing PDF fails here with its path in errMsg, whereas
                ' ExtractDataFromBarcodes falls back to the page image.
                If Not IO.File.Exists(PagePDFPath) Then
                    errMsg = "Pdf file path to renderize don´t exist: " & PagePDFPath
                    Return False
                End If
                If Not RenderizePageFromPdf(sRenderPdfCriteria, False, renderizedImgPath, errMsg) Then Return False
            Else
                renderizedImgPath = PagePath
            End If

            ' The zone is read from the rendered image, which is disposed when the read ends.
            Using renderizedImg As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(renderizedImgPath, "FromStream")
                Return ExtractData(sOcrZone, sOcrLanguage, sOcrPageMode, sOcrConfigFiles, OcrZoneEnhaceFilter, OcrFieldCleanUp, OcrFieldCleanUpScripting, sFieldOcrCleanedValue, sFieldOcrRawValue, setToThisFieldName, renderizedImg, errMsg, sCandidateList, Nothing)
            End Using

        Catch ex As Exception
            ' Exceptions return False without touching errMsg.
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Short form of ExtractData. extractionType is forwarded in the page-mode position, and no
    ''' image, cleanup rules, field name or rule results are passed, so only the two text outputs
    ''' and errMsg come back.
    ''' </summary>
    Public Function ExtractData(extractionType As String, Optional extractionLanguage As String = "", Optional extractionZone As String = "", Optional ByRef extractionResultCleaned As String = "", Optional ByRef extractionResultRaw As String = "", Optional ByRef errMsg As String = "") As Boolean
        Return ExtractData(extractionZone, extractionLanguage, extractionType, "", Nothing, Nothing, "", extractionResultCleaned, extractionResultRaw, "", Nothing, errMsg, "", Nothing)
    End Function

End Class
