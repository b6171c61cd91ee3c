' Manages a batch's barcode settings and extracted barcode values, its image-recognition library,
' its field definitions and its save and load as XML. FieldsDefinition is the shared input.
' BarcodeCheckIFNeeded turns its barcode types into flags on the release instructions'
' BarcodeConfig, and BarcodeExtractFields matches them against the reader's result arrays.
' BatchSave and BatchImport both use a file named BatchDefinition.xml appended directly to a
' folder path, so that path must end with a separator. Option Compare Text makes every "=" string
' comparison here case-insensitive, including barcode type names, recognition times and library
' names.
Option Compare Text

Imports System.Drawing
Imports talvaTia
Imports ckDefinitions
Imports MelnoRo
Imports Functions

Partial Public Class ThBatch
    Inherits talvaTia.ckBatch

    ''' <summary>
    ''' Flags are only ever set, never cleared, so calling this again adds to earlier flags. Type
    ''' names it does not know are ignored. It returns True on success. On an exception it logs and
    ''' falls off the end, which returns the Boolean default False.
    ''' </summary>
    Public Function BarcodeCheckIFNeeded() As Boolean
        Try
            ' This is a reference to the release instructions' own config object, so every flag
            ' set below persists on it after this method returns.
            Dim oBarCodeConfig As ckBarcodeConfig = Me.oThBatchReleaseInstructions.BarcodeConfig
            For Each oField In FieldsDefinition
                For Each fBc As String In oField.FieldBarcodes
                    ' The comparison is case-insensitive, so "code128" also matches here, and
                    ' "PDF417E" reaches the "PDF417e" branch.
                    If fBc = "CODE128" Then
                        oBarCodeConfig._Barcode128 = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "CODE25" Then
                        oBarCodeConfig._Barcode25 = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "CODE39" Then
                        oBarCodeConfig._Barcode39 = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "CODABAR" Then
                        oBarCodeConfig._BarcodeCodabar = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "DATABAR" Then
                        oBarCodeConfig._BarcodeDatabar = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "DATAMATRIX" Then
                        oBarCodeConfig._BarcodeDataMatrix = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "EAN13" Then
                        oBarCodeConfig._BarcodeEAN13 = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "EAN8" Then
                        oBarCodeConfig._BarcodeEAN8 = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "PDF417" Then
                        ' A plain "PDF417" entry sets the MicroPDF417 flag, not a flag of its own.
                        oBarCodeConfig._BarcodeMicroPDF417 = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "PDF417e" Then
                        oBarCodeConfig._BarcodePDF417e = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "UPCA" Then
                        oBarCodeConfig._BarcodeUPCA = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "UPCE" Then
                        oBarCodeConfig._BarcodeUPCE = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "QRCODE" Then
                        oBarCodeConfig._BarcodeQR = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "PDF417a" Then
                        oBarCodeConfig._BarcodePDF417a = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "PATCHCODES" Then
                        oBarCodeConfig._PatchCodes = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "UNREAD" Then
                        oBarCodeConfig._BarcodeUnread = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    ElseIf fBc = "CODEANY" Then
                        oBarCodeConfig._Barcode39 = True
                        oBarCodeConfig._Barcode128 = True
                        oBarCodeConfig._Barcode25 = True
                        oBarCodeConfig._BarcodeUPCA = True
                        oBarCodeConfig._BarcodePDF417a = True
                        oBarCodeConfig._PatchCodes = True
                        oBarCodeConfig._BarcodeCodabar = True
                        oBarCodeConfig._BarcodeDatabar = True
                        oBarCodeConfig._BarcodeDataMatrix = True
                        oBarCodeConfig._BarcodeEAN13 = True
                        oBarCodeConfig._BarcodeEAN8 = True
                        oBarCodeConfig._BarcodeMicroPDF417 = True
                        oBarCodeConfig._BarcodePDF417e = True
                        oBarCodeConfig._BarcodeUPCE = True
                        oBarCodeConfig._BarcodeQR = True
                        oBarCodeConfig._BarcodeUnread = True
                        oBarCodeConfig.bBarcodeNeeded = True
                    End If
                Next
            Next
            ' This only clears the local variable; the flags stay on the release instructions'
            ' config.
            oBarCodeConfig = Nothing
            Return True
        Catch ex As Exception
            TrackLog("DRALANEX", "ckBatch.BarcodeChk", 3, 3, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loops over each detected barcode, then each field in the workset, then each barcode type
    ''' that field accepts. A value is written when four things hold: the type matches or the field
    ''' takes CODEANY, the value is not blank, the field's IsValidValue accepts it, and it lies
    ''' inside the field's zone if one is set. It writes to the page's parent document together with
    ''' the barcode's position. Errors are logged for each combination, and the method always
    ''' returns True.
    ''' </summary>
    Public Function BarcodeExtractFields(ByVal oThDocument As ThDocument, ByRef oDocumentPage As ThDocumentPage, ByVal fieldsWorkSet As List(Of ThField)) As Boolean
        'llena los valores detectados en los campos del documento
        Dim sGroupLocation As String = ""
        Dim bStoringBarcodesFields As Boolean = False
        Dim sConcatBarCodesValues As String = ""
        If Not oThBarcodereader._ResultBarcodes_Type Is Nothing Then
            For nB As Integer = 1 To oThBarcodereader._ResultBarcodes_Type.Count
                For Each oField In fieldsWorkSet
                    For Each fieldBarcode As String In oField.FieldBarcodes
                        Try
                            ' The Type, Value and Location arrays are read in parallel at the same
                            ' index. The loop counter starts at 1, hence nB - 1. A length mismatch
                            ' throws here and is only logged for that combination.
                            Dim sBarcodeVal As String = oThBarcodereader._ResultBarcodes_Value(nB - 1)
                            ' Replace maps the field's "PATCHCODES" to "PATCH" without regard to
                            ' case, so it can be compared with the reader's type name. CODEANY
                            ' accepts any type.
                            If Replace(fieldBarcode, "PATCHCODES", "PATCH", , , CompareMethod.Text) = oThBarcodereader._ResultBarcodes_Type(nB - 1) Or fieldBarcode = "CODEANY" Then
                                If Not String.IsNullOrEmpty(sBarcodeVal) AndAlso sBarcodeVal.Trim.Length > 0 Then ' Asegura que no es null, vacío o solo espacios
                                    'valida si esta dentro de un area correcta
                                    If oField.IsValidValue(sBarcodeVal, oDocumentPage.DocumentParentGet, oDocumentPage.PageOrder, "") Then
                                        ' A field with no zone accepts the barcode wherever it
                                        ' lies on the page.
                                        If oField.FieldBarcodeZone <> "" Then
                                            Dim fieldRectangle As New Rectangle
                                            fieldRectangle = oDocumentPage.ImageZoneDecipherCoordinates(oField.FieldBarcodeZone)
                                            ' The whole barcode box must lie strictly inside the
                                            ' zone, and touching an edge fails. For example, with
                                            ' zone X=100 and Width=200, a barcode at X=150 with
                                            ' Width 140 ends at 290 and passes, while Width 150
                                            ' ends at 300 and fails.
                                            If (oThBarcodereader._ResultBarcodes_Location(nB - 1).X > fieldRectangle.X) AndAlso (oThBarcodereader._ResultBarcodes_Location(nB - 1).X < fieldRectangle.X + fieldRectangle.Width) AndAlso (oThBarcodereader._ResultBarcodes_Location(nB - 1).Y > fieldRectangle.Y) AndAlso (oThBarcodereader._ResultBarcodes_Location(nB - 1).Y < fieldRectangle.Y + fieldRectangle.Height) AndAlso (oThBarcodereader._ResultBarcodes_Location(nB - 1).X + oThBarcodereader._ResultBarcodes_Location(nB - 1).Width < fieldRectangle.X + fieldRectangle.Width) AndAlso (oThBarcodereader._ResultBarcodes_Location(nB - 1).Y + oThBarcodereader._ResultBarcodes_Location(nB - 1).Height < fieldRectangle.Y + fieldRectangle.Height) Then
                                                'ok dentro de la cooordenada detectada
                                            Else
                                                ' This leaves only the loop over this field's
                                                ' barcode types, so the field's other types are
                                                ' skipped for this barcode. Later fields and later
                                                ' barcodes are still examined.
                                                Exit For
                                            End If
                                        Else
                                            'el campo no tiene una zona especifica, se puede tomar el valor
                                        End If
                                        'puede haber multiples codigos & UNión, el primero la hace
                                        If bStoringBarcodesFields Then
                                            sConcatBarCodesValues = IIf(sConcatBarCodesValues = "", sBarcodeVal, sConcatBarCodesValues & "," & sBarcodeVal)
                                        Else
                                            ' The position is scaled to ten-thousandths of the
                                            ' page size; for example, X=850 on a page 1700 wide
                                            ' gives 5000. A zero page width yields infinity, which
                                            ' throws on conversion to Integer and is logged by the
                                            ' Catch below.
                                            Dim xPosCode As Integer = oThBarcodereader._ResultBarcodes_Location(nB - 1).X * 10000 / oDocumentPage.PageWidth
                                            Dim yPosCode As Integer = oThBarcodereader._ResultBarcodes_Location(nB - 1).Y * 10000 / oDocumentPage.PageHeight
                                            Dim wPosCode As Integer = oThBarcodereader._ResultBarcodes_Location(nB - 1).Width * 10000 / oDocumentPage.PageWidth
                                            Dim hPosCode As Integer = oThBarcodereader._ResultBarcodes_Location(nB - 1).Height * 10000 / oDocumentPage.PageHeight
                                            ' The location is stored as "x,y,w,h" in those scaled
                                            ' units, e.g. "5000,1200,800,300".
                                            sGroupLocation = xPosCode & "," & yPosCode & "," & wPosCode & "," & hPosCode
                                            ' The value is written to the page's parent document,
                                            ' not to the oThDocument argument. A later matching
                                            ' barcode for the same field calls this again.
                                            oDocumentPage.DocumentParentGet.FieldSetValue(oField.FieldName, sBarcodeVal, oDocumentPage.PageOrder, True, "Barcode", sGroupLocation)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            TrackLog("DRALANEX", "ckBatch", 3, 3, $"BarcodeExtractFields: {ex.Message}")
                        End Try
                    Next
                    If bStoringBarcodesFields AndAlso sConcatBarCodesValues <> "" Then
                        oThDocument.FieldSetValue(oField.FieldName, sConcatBarCodesValues, oDocumentPage.PageOrder, True, "Barcode")
                    End If
                Next
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first enabled configuration whose RecognitionTime matches. It returns
    ''' False, the Boolean default, when none matches or the library is empty.
    ''' </summary>
    Public Function RecognitionLibraryCheckByRecognitionTime(ByVal recognitionTime As String) As Boolean
        Try
            For Each oConfig In oImageRecognitionLibrary
                If oConfig.ConfigEnabled Then
                    If oConfig.RecognitionTime = recognitionTime Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    ''' <summary>
    ''' The library is emptied before loading, so after a failure it holds only what the loader
    ''' added. A default message is supplied only when the loader left errMsg blank, and the failure
    ''' path returns False by default.
    ''' </summary>
    Public Function RecognitionLibraryLoadFromDirectory(ByVal definitionPath As String, ByRef errMsg As String) As Boolean
        Try
            oImageRecognitionLibrary.Clear()
            If ThImgOps.ThGdip.RecoLoadLibraryFromPath(definitionPath, oImageRecognitionLibrary, errMsg) Then
                Return True
            Else
                If errMsg = "" Then
                    errMsg = "LoadRecognitionLibraryFromDirectory: Invalid Folder: " & definitionPath
                End If
            End If
        Catch ex As Exception
            errMsg = "ThBatch:LoadRecognitionLibraryFromDirectory: Err: " & ex.Message
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the first configuration whose name matches, or Nothing when there is none or an
    ''' exception occurs.
    ''' </summary>
    Public Function RecognitionLibraryGet(ByVal libraryName As String) As ThImgRecognitionConfig
        Try
            For Each oConfig In oImageRecognitionLibrary
                If oConfig.ConfigName = libraryName Then
                    Return oConfig
                End If
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores the caller's list reference itself, so later changes to that list are seen by
    ''' BarcodeCheckIFNeeded, BarcodeExtractFields and the XML export.
    ''' </summary>
    Public Function LoadElvenixFieldsDefinitions(ByVal oThFieldDefinition As List(Of ThField), ByRef errMsg As String) As Boolean
        Try
            FieldsDefinition = oThFieldDefinition
            Return (True)
        Catch ex As Exception
            errMsg = "ThBatch:LoadRecognitionLibraryFromDirectory: Err: " & ex.Message
            ckConfig.TrackEx(ex, 1, "")
            Return (False)
        End Try
    End Function
    Public Function GetElvenixFieldsDefinitions() As List(Of ThField)
        Return FieldsDefinition
    End Function

    ''' <summary>
    ''' Serializes a fresh ThBatch that carries only the properties copied below, overwriting any
    ''' existing file. On each page the image zones and both fingerprints are set to Nothing while
    ''' writing, so they are left out of the file. They are then restored. Returns False after
    ''' logging any failure.
    ''' </summary>
    Public Function BatchXmlExport(ByVal pathFileName As String) As Boolean
        Try
            Dim oThbatch As New ThBatch
            ' Documents is the same collection as this batch's, so image zones and fingerprints
            ' cleared below are put back on the live pages after writing.
            oThbatch.Documents = Me.Documents
            oThbatch.WorksetName = WorksetName
            oThbatch.BatchName = BatchName
            oThbatch.BatchState = BatchState
            oThbatch.oThBatchReleaseInstructions = oThBatchReleaseInstructions
            oThbatch.Fields = Fields
            oThbatch.FieldsDefinition = FieldsDefinition
            ' Each entry holds the page, its image zones, its fingerprint and its colour-distance
            ' fingerprint, in the index order the Finally block reads back.
            Dim savedPageData As New List(Of Object())
            For Each oDoc As ThDocument In oThbatch.Documents
                For Each oPag As ThDocumentPage In oDoc.Pages
                    savedPageData.Add(New Object() {oPag, oPag.oImageZones, oPag.oPageFingerPrint, oPag.oPageFingerPrintColorDist})
                    oPag.oImageZones = Nothing
                    oPag.oPageFingerPrint = Nothing
                    oPag.oPageFingerPrintColorDist = Nothing
                Next
            Next
            ' The Finally block restores the page data even when serialization throws; the
            ' exception then reaches the outer Catch, which returns False.
            Try
                Using writer As New System.IO.StreamWriter(pathFileName)
                    Dim oXmlser As New Xml.Serialization.XmlSerializer(oThbatch.GetType)
                    oXmlser.Serialize(writer, oThbatch)
                    writer.Close()
                End Using
            Finally
                For Each saved As Object() In savedPageData
                    Dim oSavedPag As ThDocumentPage = CType(saved(0), ThDocumentPage)
                    oSavedPag.oImageZones = saved(1)
                    oSavedPag.oPageFingerPrint = saved(2)
                    oSavedPag.oPageFingerPrintColorDist = saved(3)
                Next
            End Try
            Return (True)
        Catch ex As Exception
            TrackLog("DRALANEX", "ckBatch.XMLExport", 1, 1, ex.Message & " File: " & pathFileName)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Deserializes into a temporary batch and copies its properties onto this one. It then
    ''' re-links each document and page to its parent and moves file paths into the folder that
    ''' holds the XML file. Because of this, a batch folder that has been moved or copied still
    ''' finds its images. It returns False if loading fails or anything throws.
    ''' </summary>
    Public Function BatchXmlImport(ByVal pathFileName As String) As Boolean
        Try
            Dim sErr As String = ""
            Dim oTmpBatch As New ThBatch
            If ThImgOps.ThGdip.ImgOpsCreateObjectFromXml(pathFileName, oTmpBatch, sErr) = False Then
                Return (False)
            End If
            Me.Documents = oTmpBatch.Documents
            Me.WorksetName = oTmpBatch.WorksetName
            Me.BatchName = oTmpBatch.BatchName
            Me.BatchDateCreation = oTmpBatch.BatchDateCreation
            Me.BatchState = oTmpBatch.BatchState
            ' For example, with the file at D:\b\BatchDefinition.xml, a page path of C:\old\p1.tif
            ' becomes D:\b\p1.tif.
            Dim pathfolder As String = System.IO.Path.GetDirectoryName(pathFileName)
            ' WorkingPath is taken from the file as stored, not derived from the folder it was
            ' loaded from.
            Me.WorkingPath = oTmpBatch.WorkingPath
            Me.oThBatchReleaseInstructions = oTmpBatch.oThBatchReleaseInstructions
            Me.Fields = oTmpBatch.Fields
            Me.FieldsDefinition = oTmpBatch.FieldsDefinition
            For Each oDoc As ThDocument In Me.Documents
                ' Parent links are set before paths are touched, so each document and page can
                ' reach its batch or document.
                oDoc.BatchParentSet(Me)
                If Not oDoc.DocumentFilePath Is Nothing AndAlso oDoc.DocumentFilePath <> "" AndAlso System.IO.Path.GetDirectoryName(oDoc.DocumentFilePath) <> pathfolder Then
                    oDoc.DocumentFilePath = pathfolder & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(oDoc.DocumentFilePath)
                End If
                If Not oDoc.DocumentOriginalFilePath Is Nothing AndAlso oDoc.DocumentOriginalFilePath <> "" AndAlso System.IO.Path.GetDirectoryName(oDoc.DocumentOriginalFilePath) <> pathfolder Then
                    oDoc.DocumentOriginalFilePath = pathfolder & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(oDoc.DocumentOriginalFilePath)
                End If
                For Each oPag As ThDocumentPage In oDoc.Pages
                    oPag.DocumentParentSet(oDoc)
                    If System.IO.Path.GetDirectoryName(oPag.PagePath) <> pathfolder Then
                        oPag.PagePath = pathfolder & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(oPag.PagePath)
                    End If
                    ' The dual-page path is rebuilt in the XML's folder whenever it has any
                    ' directory part, even if that is already the folder; a bare file name is left
                    ' alone.
                    If oPag.PagePathDualPage <> "" AndAlso System.IO.Path.GetDirectoryName(oPag.PagePathDualPage) <> "" Then
                        oPag.PagePathDualPage = pathfolder & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(oPag.PagePathDualPage)
                    End If
                    ' An empty PDF path is left empty rather than being turned into the bare
                    ' folder path.
                    If oPag.PagePDFPath <> "" AndAlso System.IO.Path.GetDirectoryName(oPag.PagePDFPath) <> pathfolder Then
                        oPag.PagePDFPath = pathfolder & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(oPag.PagePDFPath)
                    End If
                Next
            Next
            Return (True)
        Catch ex As Exception
            TrackLog("DRALANEX", "ckBatch.XMLImport", 1, 1, "BatchXMLImport File: " & pathFileName & " Error: " & ex.Message)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Does nothing and returns True when the batch has no name, or when saving is prevented and
    ''' not forced. Otherwise it returns the export result for BatchDefinition.xml under
    ''' WorkingPath.
    ''' </summary>
    Public Function BatchSave(Optional ByVal forceSave As Boolean = False) As Boolean
        If Me.BatchName <> "" Then
            If Not bPreventSaving OrElse forceSave Then
                Return BatchXmlExport(WorkingPath & "BatchDefinition.xml")
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' An empty name leaves BatchName unchanged. Both branches return True, and errMsg is never
    ''' set.
    ''' </summary>
    Public Function BatchRename(ByVal newName As String, ByRef errMsg As String) As Boolean
        If newName <> "" Then
            Me.BatchName = newName
            Return (True)
        Else
            'ok, no new name, 1/1 will be deleted in processing
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' The folder must exist and end with a separator, because the file name is appended directly;
    ''' for example, "D:\b\" gives "D:\b\BatchDefinition.xml".
    ''' </summary>
    Public Function BatchImport(ByVal batchDefinitionXmlPath As String, ByRef errMsg As String) As Boolean
        If batchDefinitionXmlPath <> "" AndAlso System.IO.Directory.Exists(batchDefinitionXmlPath) Then
            Return Me.BatchXmlImport(batchDefinitionXmlPath & "BatchDefinition.xml")
        Else
            errMsg = "ThBatch.BatchImport: invalid batch path: " & batchDefinitionXmlPath
            Return False
        End If
    End Function

End Class
