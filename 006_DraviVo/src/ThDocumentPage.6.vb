' Fills document fields for one page from its image, either by applying a recognition template's
' fixed-value and zonal OCR rules or by reading barcodes. The template methods first collect
' values into a name-to-value dictionary. They then scan the batch field definitions to choose at
' most one cut field, which is written through the parent document before the other values. The
' barcode methods load the page bitmap from disk when no image is passed, run the barcode reader,
' and scale pixel locations to 0–10000 page units. Option Compare Text makes every =, <> and
' Select Case string test below case-insensitive.
Option Compare Text

Imports talvaTia
Imports Newtonsoft.Json
Imports alreTra.ckGraph.ckTcfg
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Drawing
Imports Functions.ckConfig
Imports alreTra
Imports DraviVo.ThImgOps
Imports System.Security.Permissions
Imports DraviVo.ckUtils
Imports DraviVo.ThAppConfig
Imports DraviVo.ckPDFs
Imports DraviVo.ThField.FieldAutoFillOnFromDataSeedDataTypes
Imports System.Windows.Forms.VisualStyles.VisualStyleElement


Partial Public Class ThDocumentPage
    Inherits ckPage

#Region "OCR Text and Rules Engine for Data Extraction"

    ''' <summary>
    ''' Finds the named template in the batch's recognition library and runs only the rules whose
    ''' FieldName equals fieldName. Results go to the parent document for this PageOrder. Returns
    ''' False with errMsg set if the template is missing, a field action is unknown or anything
    ''' throws.
    ''' </summary>
    Public Function ExtractDataFieldWithTemplate(ByVal configName As String, ByVal templateName As String, ByVal fieldName As String, ByRef oUseThisImage As Drawing.Image, ByRef errMsg As String) As Boolean

        Try

            'Find image Extraction template
            Dim oConfigs As List(Of ThImgRecognitionConfig) = DocumentParentGet.BatchParentGet.oImageRecognitionLibrary
            Dim oUseTemplate As ThImgRecognitionTemplate = Nothing
            ' Exit For leaves only the template loop, so the config loop keeps going; a later
            ' config with the same name that holds the same template replaces the earlier match.
            For Each configItem In oConfigs
                If configItem.ConfigName = configName Then
                    For Each templateItem In configItem.TemplateList
                        If templateItem.TemplateName = templateName Then
                            'Wuau parece que lo encontramos
                            oUseTemplate = templateItem
                            Exit For
                        End If
                    Next
                End If
            Next
            If oUseTemplate Is Nothing Then 'No template? return
                errMsg = "Template " & templateName & " not found in Library"
                Return False
            End If



            ' Holds extracted values keyed by field name; a second rule for the same field makes
            ' Add throw, which the Catch turns into a False return.
            Dim casillero As New Dictionary(Of String, String)

            For Each aFExRule In oUseTemplate.FieldExtractionRules
                If aFExRule.FieldName = fieldName Then
                    Select Case aFExRule.FieldExtractionType
                        ' Empty and IGNORE rule types add nothing, and so does any type not listed
                        ' here (Case Else), so such fields are never written.
                        Case "IGNORE", ""

                        Case "FIXVALUE"

                            casillero.Add(aFExRule.FieldName, aFExRule.FieldFixValue)

                        Case "ZONALOCR"

                            Dim fieldValue As String = ""
                            Dim errorText As String = ""
                            ' Runs OCR on the rule's zone with its Tesseract language, page mode,
                            ' config files, enhancement filter and cleanup settings. If
                            ' ExtractData fails, the field is left out of casillero rather than
                            ' failing the whole call.
                            If ExtractData(aFExRule.OCR_Zone, aFExRule.OCR_Tesseract_Language, aFExRule.OCR_Tesseract_PageMode, aFExRule.OCR_Tesseract_ConfigFiles, aFExRule.OCR_ZoneEnhaceFilter, aFExRule.OCR_FieldCleanUp, aFExRule.OCR_FieldCleanUpScripting, fieldValue, errorText, "", oUseThisImage, errMsg, "", Nothing) Then

                                casillero.Add(aFExRule.FieldName, fieldValue)
                            End If

                        Case Else 'case value here is not supported

                    End Select
                End If
                aFExRule = Nothing
            Next

            'Apply generic post checking routine
            Dim fieldTarget As String = ""

            ' The cut-field scan needs the batch's field definitions, so it runs only when both
            ' the parent document and its batch exist.
            If DocumentParentGet() IsNot Nothing AndAlso DocumentParentGet.BatchParentGet IsNot Nothing Then   'Only checking to continue if a valid document
                For Each field In casillero
                    ' For each extracted value, its definition's FieldAction decides whether it
                    ' becomes the cut field. Both CUT actions pick it outright, while the
                    ' IFCHANGED actions pick it only when the page's current value differs
                    ' (case-insensitively) from the new one.
                    For Each fieldBaseDef In DocumentParentGet.BatchParentGet.GetElvenixFieldsDefinitions
                        If field.Key = fieldBaseDef.FieldName Then
                            'Check the field action type
                            Select Case fieldBaseDef.FieldAction
                                Case "DONT-CUT", "None", ""

                                Case "CUT-CLEARFIELDS", "CUT-KEEPFIELDS"
                                    'Should set value and cut the image? Set cut = true;  BMP bmpCutted for each page
                                    fieldTarget = field.Key
                                Case "CUT-IFCHANGED-CLEARFIELDS", "CUT-IFCHANGED-KEEPFIELDS"
                                    'Should set value and cut the image? only if value has changed
                                    If DocumentParentGet.FieldGetValue(field.Key, PageOrder) <> field.Value Then
                                        'Set value and cut image
                                        fieldTarget = field.Key
                                    End If

                                ' An unknown action aborts before any value has been written, so
                                ' the document is left unchanged.
                                Case Else
                                    errMsg = "Invalid field action for field " & fieldBaseDef.FieldName
                                    Return False
                            End Select
                        End If
                        ' Stops at the first cut field found, following the dictionary's
                        ' enumeration order; later candidates are never considered.
                        If fieldTarget <> "" Then Exit For
                    Next
                    If fieldTarget <> "" Then Exit For

                Next

            End If

            'Set fields if not target then set Fields
            If fieldTarget <> "" Then
                'Found the field already been cutted so set value get new image set it
                DocumentParentGet.FieldSetValue(fieldTarget, casillero(fieldTarget), PageOrder, True)

            End If

            ' The cut field was written above, ahead of the rest, and is skipped here so it is set
            ' once. Example: {InvoiceNo→"123", Total→"9"} with InvoiceNo as CUT-KEEPFIELDS writes
            ' InvoiceNo first, then Total.
            For Each fieldExtract In casillero
                If fieldTarget <> fieldExtract.Key Then
                    DocumentParentGet.FieldSetValue(fieldExtract.Key, fieldExtract.Value, PageOrder, True)
                End If
            Next

            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "|ThDocPage|ExtractDataUsingTemplate: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies every rule of the given template whose field exists in the batch definitions, then
    ''' uses the same cut-field ordering as ExtractDataFieldWithTemplate. Unlike that method, it
    ''' refuses up front when no parent document or batch is available.
    ''' </summary>
    Public Function ExtractDataWithTemplate(ByVal extractionTemplate As ThImgRecognitionTemplate, ByVal oUseThisImage As Drawing.Image, ByRef errMsg As String) As Boolean

        Try
            Dim casillero As New Dictionary(Of String, String)
            If DocumentParentGet() Is Nothing OrElse DocumentParentGet.BatchParentGet Is Nothing Then
                errMsg = "ExtractDataWithTemplate. No parent document or batch available to retrive fields definition"
                Return False
            End If
            ' The definitions list is read once and reused for the cut-field scan below.
            Dim oFieldsDefinitions As List(Of ThField) = DocumentParentGet.BatchParentGet.GetElvenixFieldsDefinitions
            Dim batchFieldsNames As New List(Of String)
            ' List.Contains uses the default ordinal comparer, so this name check is
            ' case-sensitive even though Option Compare Text makes the = tests elsewhere
            ' case-insensitive.
            For Each field In DocumentParentGet.BatchParentGet.GetElvenixFieldsDefinitions
                batchFieldsNames.Add(field.FieldName)
            Next


            For Each aFExRule In extractionTemplate.FieldExtractionRules
                If batchFieldsNames.Contains(aFExRule.FieldName) Then
                    Select Case aFExRule.FieldExtractionType
                        Case "IGNORE", ""

                        Case "FIXVALUE"

                            casillero.Add(aFExRule.FieldName, aFExRule.FieldFixValue)

                        Case "ZONALOCR"

                            Dim fieldValue As String = ""
                            Dim errorText As String = ""
                            ' On OCR failure the field gets no entry, and the other rules still
                            ' run.
                            If ExtractData(aFExRule.OCR_Zone, aFExRule.OCR_Tesseract_Language, aFExRule.OCR_Tesseract_PageMode, aFExRule.OCR_Tesseract_ConfigFiles, aFExRule.OCR_ZoneEnhaceFilter, aFExRule.OCR_FieldCleanUp, aFExRule.OCR_FieldCleanUpScripting, fieldValue, errorText, "", oUseThisImage, errMsg, "", Nothing) Then

                                casillero.Add(aFExRule.FieldName, fieldValue)
                            End If

                        Case Else 'case value here is not supported

                    End Select

                End If
                aFExRule = Nothing
            Next

            'Apply generic post checking routine
            Dim fieldTarget As String = ""

            ' Same cut-field selection as above: the first extracted field whose action is CUT, or
            ' IFCHANGED with a differing current value, becomes fieldTarget.
            For Each field In casillero
                For Each fieldBaseDef In oFieldsDefinitions
                    If field.Key = fieldBaseDef.FieldName Then
                        'Check the field action type
                        Select Case fieldBaseDef.FieldAction
                            Case "DONT-CUT", "None", ""

                            Case "CUT-CLEARFIELDS", "CUT-KEEPFIELDS"
                                'Should set value and cut the image? Set cut = true;  BMP bmpCutted for each page
                                fieldTarget = field.Key
                            Case "CUT-IFCHANGED-CLEARFIELDS", "CUT-IFCHANGED-KEEPFIELDS"
                                'Should set value and cut the image? only if value has changed
                                If DocumentParentGet.FieldGetValue(field.Key, PageOrder) <> field.Value Then
                                    'Set value and cut image
                                    fieldTarget = field.Key
                                End If

                            ' Returning here, before any FieldSetValue call, leaves the document
                            ' untouched when a definition has an unrecognised action.
                            Case Else
                                errMsg = "Invalid field action for field " & fieldBaseDef.FieldName
                                Return False
                        End Select
                    End If
                    If fieldTarget <> "" Then Exit For
                Next
                If fieldTarget <> "" Then Exit For

            Next


            'Set fields if not target then set Fields
            If fieldTarget <> "" Then
                'Found the field already been cutted so set value get new image set it
                DocumentParentGet.FieldSetValue(fieldTarget, casillero(fieldTarget), PageOrder, True)

            End If

            ' Writes the remaining values after the cut field; the comparison is case-insensitive
            ' under Option Compare Text.
            For Each fieldExtract In casillero
                If fieldTarget <> fieldExtract.Key Then
                    DocumentParentGet.FieldSetValue(fieldExtract.Key, fieldExtract.Value, PageOrder, True)
                End If
            Next

            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "|ThDocPage|ExtractDataUsingTemplate: " & ex.Message
            Return False
        End Try
    End Function

#Region "OBSOLETE - Migrate these functions to Field Methods"

    ''' <summary>
    ''' Reads every barcode of the enabled symbologies from the page image, then offers each result
    ''' to the page-scope fields. A field takes a result when its FieldBarcodes list holds that type
    ''' (or CODEANY), the value passes IsValidValue, and the barcode lies inside FieldBarcodeZone
    ''' when one is set.
    ''' </summary>
    Public Function ExtractDataFromBarcodes(ByVal fieldDefinitions As List(Of ThField), ByRef errMsg As String, Optional oUseThisImage As Bitmap = Nothing) As Boolean
        Dim oBarcode As New ckBarcode
        Dim oBarcodeConfig As New MelnoRo.ckBarcodeConfig
        ' True only when the bitmap is loaded from PagePath here; an image passed by the caller is
        ' never disposed by this method.
        Dim imgDispose As Boolean
        Dim imageToUse As Bitmap
        Dim fieldIsMultiValue As Boolean
        Dim fieldValue As String = ""
        Dim fieldLocation As String
        Try
            If fieldDefinitions Is Nothing Then
                errMsg = "Fields definitions not available"
                Return False
            End If

            If oUseThisImage Is Nothing Then

                ' Without a caller image the page file must already exist; nothing is generated
                ' here.
                If Not File.Exists(PagePath) Then
                    errMsg = "Page image file not available"
                    Return False
                End If

                imageToUse = ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                imgDispose = True
            Else
                imageToUse = oUseThisImage
            End If


            ' Nine symbologies are switched on for the read; other types stay at the config's
            ' defaults.
            oBarcodeConfig._Barcode128 = True
            oBarcodeConfig._Barcode25 = True
            oBarcodeConfig._Barcode39 = True
            oBarcodeConfig._BarcodeCodabar = True
            oBarcodeConfig._BarcodeDatabar = True
            oBarcodeConfig._BarcodeDataMatrix = True
            oBarcodeConfig._BarcodeEAN13 = True
            oBarcodeConfig._BarcodeEAN8 = True
            oBarcodeConfig._BarcodePDF417e = True
            If oBarcode.BarcodeSoftekReadFromImage(imageToUse, oBarcodeConfig) Then
                If oBarcode._ResultBarcodes_Type IsNot Nothing Then

                    ' The result Type, Value and Location collections are parallel and zero-based,
                    ' so index i - 1 addresses the same barcode in each.
                    For i As Integer = 1 To oBarcode._ResultBarcodes_Type.Count

                        'Hay que pegarle al campo q corresponda con las siguientes condiciones
                        '1. El barcode sólo debe pegar el que sea de scope a nivel de paginas (sea la imagen primaria o secundaria)
                        '2. El barcode debe caer si se encuentra definida la zona donde buscarlo en las zonas del campo
                        For Each oField In fieldDefinitions
                            ' Only fields with the three page-level scopes are candidates; other
                            ' scopes never receive barcode values here.
                            If oField.FieldScope = "Page" OrElse oField.FieldScope = "Page Temp" OrElse oField.FieldScope = "Page Inherit" Then
                                'Let's get into it and see if the barcode type/Value if it is being processed for this field
                                For Each bCodeType In oField.FieldBarcodes
                                    If bCodeType = oBarcode._ResultBarcodes_Type(i - 1) OrElse bCodeType = "CODEANY" Then

                                        If oField.IsValidValue(oBarcode._ResultBarcodes_Value(i - 1), DocumentParentGet, PageOrder, errMsg) Then
                                            'Validate if the barcode location is within the scope of the zone or zones for the field
                                            If oField.FieldBarcodeZone <> "" Then
                                                'Let's evaluate if it corresponds to the expected zone or zones
                                                Dim bCodeZone As New Rectangle
                                                ' The barcode must sit strictly inside the zone on
                                                ' every side. Example: zone X=100, Width=200 accepts
                                                ' X=150 with Width 100 (ends at 250 < 300) but
                                                ' rejects Width 160 (ends at 310). A rejection
                                                ' leaves this field's type loop and moves to the
                                                ' next field.
                                                bCodeZone = ImageZoneDecipherCoordinates(oField.FieldBarcodeZone)

                                                'Verifica que el barcode venga detectado en un area/zona donde se espera que esat el campo
                                                If oBarcode._ResultBarcodes_Location(i - 1).X <= bCodeZone.X OrElse
                                                    oBarcode._ResultBarcodes_Location(i - 1).X >= bCodeZone.X + bCodeZone.Width OrElse
                                                    oBarcode._ResultBarcodes_Location(i - 1).Y <= bCodeZone.Y OrElse
                                                    oBarcode._ResultBarcodes_Location(i - 1).Y >= bCodeZone.Y + bCodeZone.Height OrElse
                                                    oBarcode._ResultBarcodes_Location(i - 1).X + oBarcode._ResultBarcodes_Location(i - 1).Width >= bCodeZone.X + bCodeZone.Width OrElse
                                                    oBarcode._ResultBarcodes_Location(i - 1).Y + oBarcode._ResultBarcodes_Location(i - 1).Height >= bCodeZone.Y + bCodeZone.Height Then
                                                    'Not a valid barcode. Go next
                                                    Exit For
                                                End If
                                            End If

                                            'If arrived here. the barcode has been sucessfuly found in the field names;
                                            'Let's see if this is a multivalue field. 
                                            If fieldIsMultiValue Then
                                                'Yes it is
                                                fieldValue = IIf(fieldValue = "", oBarcode._ResultBarcodes_Value(i - 1), fieldValue & "," & oBarcode._ResultBarcodes_Value(i - 1))
                                            Else
                                                'No. not multivalue field, just assign the value

                                                Try
                                                    ' Page size is read from the image only when
                                                    ' unknown, because the scaling below divides by it.
                                                    If PageWidth = 0 OrElse PageHeight = 0 Then
                                                        ImageDimensionsGet(imageToUse)
                                                    End If
                                                    ' Scales pixels to 0–10000 of the page and rounds
                                                    ' the Double quotient into Long; X=333 on a
                                                    ' 2550-wide page gives 3330000/2550 ≈ 1305.9, stored
                                                    ' as 1306. If this throws, the empty Catch leaves
                                                    ' fieldLocation as it was.
                                                    Dim X As Long = (oBarcode._ResultBarcodes_Location(i - 1).X * 10000) / PageWidth
                                                    Dim Y As Long = (oBarcode._ResultBarcodes_Location(i - 1).Y * 10000) / PageHeight
                                                    Dim W As Long = (oBarcode._ResultBarcodes_Location(i - 1).Width * 10000) / PageWidth
                                                    Dim H As Long = (oBarcode._ResultBarcodes_Location(i - 1).Height * 10000) / PageHeight
                                                    fieldLocation = X & "," & Y & "," & W & "," & H
                                                Catch ex As Exception

                                                End Try
                                                ' Writes through this page's own FieldSetValue,
                                                ' tagging the source as Barcode and passing the
                                                ' scaled location string.
                                                FieldSetValue(oField.FieldName, oBarcode._ResultBarcodes_Value(i - 1), "Barcode", fieldLocation, True)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
            End If
            ' True means the read ran without error; it is also returned when no barcode was found
            ' or no field matched.
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ckPage.ExtractDataFromBarcodes: " & ex.Message
            Return False
        Finally
            ' Disposal errors are swallowed so they cannot replace the method's result.
            If imgDispose Then
                Try
                    imageToUse.Dispose()
                Catch ex As Exception

                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads barcodes with caller-tuned reader settings and puts the result into one destination
    ''' field on the parent document for this page. Unless bMultiValue is set, only the first
    ''' barcode found is used. usePrimarySecondaryImage 1 selects PagePath and 2 selects
    ''' PagePathDualPage.
    ''' </summary>
    Public Function ExtractDataFromBarcodesToField(barcodeList As String, destinationField As String, Optional ByVal usePrimarySecondaryImage As Integer = 1,
                                            Optional oUseThisImage As Drawing.Bitmap = Nothing, Optional ByRef errMsg As String = "",
                                            Optional sBarcodeList As String = "",
                                            Optional iDatabarOptions As Integer = 255,
                                            Optional bMultipleRead As Boolean = False,
                                            Optional iNoiseReduction As Integer = 0,
                                            Optional iQuietZoneSize As Integer = 0,
                                            Optional iLineJump As Integer = 1,
                                            Optional iScanDirection As Integer = 15,
                                            Optional iSkewTolerance As Integer = 0,
                                            Optional iColorProcessingLevel As Integer = 2,
                                            Optional iMinLength As Integer = 1,
                                            Optional iMaxLength As Integer = 999,
                                            Optional bExtendedCode39 As Boolean = True,
                                            Optional bReadNumeric As Boolean = True,
                                            Optional sPattern As String = "",
                                            Optional iMinSpaceBarWidth As Integer = 0,
                                            Optional bMedianFilter As Boolean = False,
                                            Optional ByVal bMultiValue As Boolean = False,
                                            Optional ByVal sBarcodeZoneCropArea As String = ""
                                            ) As Boolean

        Dim oBarcode As New ckBarcode
        Dim bDispose As Boolean = False
        Dim imgPrimarySecondaryDocument As String = ""
        Try
            'Let's make sure the page image is available in a file, if it is not, the function below will create or re-create the image in full color 
            'that is the source baseline for any image processing work and access
            If oUseThisImage Is Nothing Then
                ' If preparing the page image fails, the method returns False with whatever errMsg
                ' that call set.
                If Not PageImagePrepare2Publish("", 0, 0, 0, "", 100, False, errMsg) Then
                    Return False
                End If

                ' Any other selector value, or a missing file, returns False without setting
                ' errMsg.
                If usePrimarySecondaryImage = 1 AndAlso File.Exists(PagePath) Then
                    oUseThisImage = ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                    bDispose = True
                ElseIf usePrimarySecondaryImage = 2 AndAlso File.Exists(PagePathDualPage) Then
                    oUseThisImage = ImgOpsGetReadOnlyBitmapFromFile(PagePathDualPage, "FromStream")
                    bDispose = True
                Else 'Page image not found or base image type not recognized
                    Return False
                End If

            End If

            ' sBarcodeZoneCropArea restricts the read to one zone: that rectangle is copied into a
            ' new bitmap of its size, and this bitmap replaces the working image. Barcode
            ' locations found afterwards are relative to the crop.
            If sBarcodeZoneCropArea <> "" Then
                'Crop the image to the zone where the barcodes are expected
                Dim zoneToCopy As Rectangle = ImageZoneDecipherCoordinates(sBarcodeZoneCropArea)
                Dim zoneOriginImage As New Bitmap(zoneToCopy.Width, zoneToCopy.Height)
                Using g As Graphics = Graphics.FromImage(zoneOriginImage)
                    g.DrawImage(oUseThisImage, New Rectangle(0, 0, zoneToCopy.Width, zoneToCopy.Height), zoneToCopy, GraphicsUnit.Pixel)
                    oUseThisImage.Dispose()
                    oUseThisImage = zoneOriginImage
                    bDispose = True
                End Using

            End If

            ' When the page size is still unknown, it is taken from the working image, which is
            ' the cropped one if a crop zone was given.
            If PageWidth = 0 OrElse PageHeight = 0 Then
                ImageDimensionsGet(oUseThisImage)
            End If
            'OK now we are ready to start spotting the fields on the image
            If oBarcode.BarcodeSoftekReadFromImageParams(PagePDFPath, oUseThisImage, barcodeList, iDatabarOptions, bMultipleRead, iNoiseReduction, iQuietZoneSize, iLineJump, iScanDirection, iSkewTolerance, iColorProcessingLevel, iMinLength, iMaxLength, bExtendedCode39, bReadNumeric, sPattern, iMinSpaceBarWidth, bMedianFilter) Then
                If oBarcode._ResultBarcodes_Type IsNot Nothing Then
                    ' In single-value mode the first barcode sets the field with its scaled
                    ' location and returns at once. In multi-value mode values are joined with
                    ' commas, so "A1" then "B2" become "A1,B2".
                    For i As Integer = 1 To oBarcode._ResultBarcodes_Type.Count

                        'Let's calculate the barcode location in terms of Thuban coordinates
                        Dim X As Long = (oBarcode._ResultBarcodes_Location(i - 1).X * 10000) / PageWidth
                        ' Same 0–10000 scaling as in ExtractDataFromBarcodes, using PageWidth and
                        ' PageHeight; a zero dimension here ends in the Catch.
                        Dim Y As Long = (oBarcode._ResultBarcodes_Location(i - 1).Y * 10000) / PageHeight
                        Dim W As Long = (oBarcode._ResultBarcodes_Location(i - 1).Width * 10000) / PageWidth
                        Dim H As Long = (oBarcode._ResultBarcodes_Location(i - 1).Height * 10000) / PageHeight
                        Dim fieldLocation As String = X & "," & Y & "," & W & "," & H

                        If bMultiValue = False Then
                            DocumentParentGet.FieldSetValue(destinationField, oBarcode._ResultBarcodes_Value(i - 1), PageOrder, True, "Barcode", fieldLocation)
                            Return True
                        Else
                            imgPrimarySecondaryDocument &= If(imgPrimarySecondaryDocument <> "", ",", "") & oBarcode._ResultBarcodes_Value(i - 1)
                        End If
                    Next 'Barcode Found

                    ' The joined multi-value result is written without a location, because it
                    ' covers several barcodes.
                    If imgPrimarySecondaryDocument <> "" Then
                        DocumentParentGet.FieldSetValue(destinationField, imgPrimarySecondaryDocument, PageOrder, True, "Barcode")
                        Return True
                    End If

                End If
            End If

        Catch ex As Exception
            TrackEx(ex)
            ' An errMsg already set by an earlier step is kept and prefixed rather than replaced
            ' by the exception text.
            If errMsg = "" Then
                errMsg = "ThDocumentPage: ExtractDataFromBarcodes: " & ex.Message
            Else
                errMsg = "ThDocumentPage: ExtractDataFromBarcodes: " & errMsg
            End If

        Finally
            'Remember to dispose the image we created to process the barcodes
            If bDispose Then
                ' Disposes only bitmaps this method loaded or created by cropping, as tracked by
                ' bDispose.
                oUseThisImage.Dispose()
            End If
        End Try
        ' Reached when the reader fails, finds nothing, or an exception was caught; no field was
        ' written in these cases.
        Return False
    End Function

#End Region
#End Region

End Class
