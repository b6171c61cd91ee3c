' Stamps page, document and batch field values onto the page PDF, building that PDF first from the
' page image when needed. It also prepares the publish image and manages page-level field values,
' the dual-stream image swap and the template recognition entry points. Publishing runs through
' PDFPageGenerate, which calls PageImagePrepare2Publish; that call repoints PagePath at the
' prepared image before the PDF is built from it. Option Compare Text makes every = and <> string
' test below case-insensitive, including field name lookups and the compression type check.
Option Compare Text

Imports MelnoRo
Imports DralanexOCR
Imports talvaTia
Imports Functions
Imports System.Drawing
Imports System.IO


Partial Public Class ThDocumentPage
    Inherits ckPage


    ''' <summary>
    ''' Gathers stamp texts into one dictionary, makes sure a page PDF exists, stamps it, then
    ''' re-renders the page from the stamped PDF. The Catch sets errMsg and the function then
    ''' returns its default False.
    ''' </summary>
    Public Function PdfPageStampFields(Optional ByVal fontFamily As String = "Times New Roman", Optional ByVal fontSize As Integer = 10, Optional ByVal fontSytle As Integer = 1, Optional ByRef errMsg As String = "") As Boolean
        Dim dictStampingText As New Dictionary(Of String, String)
        Try
            Dim oFieldDef As ThField = Nothing
            Dim oDoc As ThDocument = DocumentParentGet()
            Dim oBatch As ThBatch = oDoc.BatchParentGet()

            'first page
            Dim keyName As String
            ' Page fields are read first, then the parent document's, then the batch's. All three
            ' lists look up their definitions through the batch, and only fields with a value and
            ' a non-empty FieldConfig are stamped.
            For Each oFieldV As ThFieldValue In Me.Fields
                If oFieldV.FieldValue <> "" Then
                    If oBatch.FieldGetDefinition(oFieldV.FieldName, oFieldDef) Then
                        If oFieldDef.FieldConfig <> "" Then
                            keyName = oFieldDef.FieldConfig
                            ' The "Per," and "Fix," prefixes are removed without regard to case,
                            ' so a FieldConfig of "per,Header" gives the key "Header".
                            keyName = Replace(keyName, "Per,", "", , , CompareMethod.Text)
                            keyName = Replace(keyName, "Fix,", "", , , CompareMethod.Text)
                            ' Dictionary.Add throws if the key is already present, so the same
                            ' config key appearing on two levels ends in the Catch with a False
                            ' result.
                            dictStampingText.Add(keyName, oFieldV.FieldValue)
                        End If
                    End If
                End If
            Next

            'father document
            For Each oFieldV As ThFieldValue In oDoc.Fields
                If oFieldV.FieldValue <> "" Then
                    If oBatch.FieldGetDefinition(oFieldV.FieldName, oFieldDef) Then
                        If oFieldDef.FieldConfig <> "" Then
                            keyName = oFieldDef.FieldConfig
                            keyName = Replace(keyName, "Per,", "", , , CompareMethod.Text)
                            keyName = Replace(keyName, "Fix,", "", , , CompareMethod.Text)
                            dictStampingText.Add(keyName, oFieldV.FieldValue)
                        End If
                    End If
                End If
            Next

            For Each oFieldV As ThFieldValue In oBatch.Fields
                If oFieldV.FieldValue <> "" Then
                    If oBatch.FieldGetDefinition(oFieldV.FieldName, oFieldDef) Then
                        If oFieldDef.FieldConfig <> "" Then
                            keyName = oFieldDef.FieldConfig
                            keyName = Replace(keyName, "Per,", "", , , CompareMethod.Text)
                            keyName = Replace(keyName, "Fix,", "", , , CompareMethod.Text)
                            dictStampingText.Add(keyName, oFieldV.FieldValue)
                        End If
                    End If
                End If
            Next

            Dim originalPDF As String = ""
            ' The PDF is generated before the empty-dictionary check, so a page with nothing to
            ' stamp still leaves here with a page PDF.
            If (PagePDFPath = "" OrElse Not IO.File.Exists(PagePDFPath)) Then
                If Not Me.PDFPageGenerate(0, 0, 0, errMsg:=errMsg) Then
                    Return False
                End If
            End If

            If dictStampingText.Count = 0 Then
                Return True
            End If

            ' The default parameter only covers a missing argument; this check also covers an
            ' explicit Nothing or empty string from the caller.
            If fontFamily Is Nothing OrElse fontFamily = "" Then
                fontFamily = "Times New Roman"
            End If

            If Not A.CkLibPDFSharp.StampText(PagePDFPath, dictStampingText, fontFamily, fontSize, fontSytle, errMsg) Then
                Return False
            End If

            ' The copy expects the stamped output beside the page PDF with "-STAMPED.PDF"
            ' appended, and overwrites the page PDF with it.
            IO.File.Copy(PagePDFPath & "-STAMPED.PDF", PagePDFPath, True)

            ' originalPDF is still empty here, so the render is driven from the now-stamped
            ' PagePDFPath.
            Return Me.RenderizePageFromPdf("", True, originalPDF, errMsg)
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "PdfPageStampFields", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            errMsg = "PagePDFStampFields: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Removes images from the page PDF by passing the "PDFDeleteImages" command to the PDFBox
    ''' layer call. It returns False when the PDF file is missing or the call fails.
    ''' </summary>
    Public Function PdfDeleteImage(ByVal imageNumber As Integer, ByRef errMsg As String) As Boolean
        Try
            If IO.File.Exists(PagePDFPath) Then
                Dim newColor As String = ""
                If DllLibPDFBox.TextLayerGet(PagePDFPath, "PDFDeleteImages", New Rectangle, newColor, errMsg) Then
                    ' Only a successful call marks the owning document as changed.
                    DocumentParentGet().DocumentChanged = True
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "PdfDeleteImage", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the page PDF in a fixed order: an existing _ORIGINAL.pdf, then an existing
    ''' _SIMPLE.pdf, then a new _SIMPLE.pdf built from the prepared image. Each success stores the
    ''' chosen path in PagePDFPath.
    ''' </summary>
    Public Function PDFPageGenerate(Optional ByVal doRotation As Integer = 0,
                                     Optional ByVal iResolutionx As Integer = 0, Optional ByVal iResolutiony As Integer = 0,
                                      Optional ByVal sCompressionType As String = "CompressionNone", Optional ByVal iCompressionTolerance As Integer = 100,
                                      Optional ByVal sRenderConfig As String = "PNG150", Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim newOutputFile As String = ""
            Dim currentImageFile As String = ""

            ' Backslashes are turned into forward slashes before taking the folder of PagePath. A
            ' known PagePDFPath takes priority as the folder.
            Dim directory As String = Path.GetDirectoryName(PagePath.Replace("\", "/"))
            If PagePDFPath <> "" Then
                directory = Path.GetDirectoryName(PagePDFPath)
            End If

            Dim pdfORI As String = Path.Combine(directory, PagePhysicalID & "_ORIGINAL.pdf")
            If File.Exists(pdfORI) Then
                ' An original PDF is used as it is, and no image preparation or conversion takes
                ' place.
                Me.PagePDFPath = pdfORI
                Return True
            End If

            Dim bToleranceExceeded As Boolean = False

            ' This call must come before PathGetRoot below, because it replaces PagePath with the
            ' prepared image, and the _SIMPLE.pdf name is derived from that new path.
            If Not Me.PageImagePrepare2Publish(sRenderConfig, 0, iResolutionx, iResolutiony, sCompressionType, iCompressionTolerance, bToleranceExceeded, errMsg) Then
                Return False
            End If

            Dim root As String = PathGetRoot(Me.PagePath)
            Dim list As New List(Of String)
            ' Path.Combine with one argument returns that string unchanged, so this is just root
            ' plus "_SIMPLE.pdf".
            list.Add(Path.Combine(root & "_SIMPLE.pdf"))

            For Each pdfFile As String In list
                If File.Exists(pdfFile) Then
                    Me.PagePDFPath = pdfFile
                    Return True
                End If
            Next

            newOutputFile = Path.Combine(root & "_SIMPLE.pdf")

            ' If the compressed image grew past the tolerance, the PDF is built from the original
            ' TIF instead of the prepared image.
            If bToleranceExceeded AndAlso File.Exists(Path.Combine(directory, PagePhysicalID & "_ORIGINAL.TIF")) Then
                currentImageFile = Path.Combine(directory, PagePhysicalID & "_ORIGINAL.TIF")
            Else
                currentImageFile = Me.PagePath
            End If

            If Not A.CkLibPDFSharp.CreatePdfPage(currentImageFile, newOutputFile, errMsg) Then
                Return False
            Else
                Me.PagePDFPath = newOutputFile
                Return True
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "PDFPageGenerate", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes its render, resolution and compression settings from the batch release instructions.
    ''' Without a parent document or batch, it uses an empty render config, no resizing and a
    ''' tolerance of 5000.
    ''' </summary>
    Public Function PageImagePrepare2Publish(ByRef bToleranceExceeded As Boolean, ByRef errMsg As String) As Boolean
        If Not Me.DocumentParentGet Is Nothing AndAlso Not DocumentParentGet.BatchParentGet Is Nothing Then
            With DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions
                Return PageImagePrepare2Publish(.ExportPDFRenderize, 0, .ExportFormatResolutionX,
                                         .ExportFormatResolutionY, .ExportFormatCompressionType, .ExportFormatCompressionTolerance, bToleranceExceeded, errMsg)
            End With
        End If
        Return PageImagePrepare2Publish("", 0, 0, 0, "", 5000, bToleranceExceeded, errMsg)
    End Function

    ''' <summary>
    ''' Chooses a source image and can write a resized or compressed copy of it. It then sets
    ''' PagePath to the result; bToleranceExceeded reports whether that copy grew too large.
    ''' </summary>
    Public Function PageImagePrepare2Publish(ByVal sRenderConfig As String, ByVal DoRotation As Integer, ByVal iResolutionX As Integer, ByVal iResolutionY As Integer,
                                              ByVal sCompressionType As String, ByVal iCompressionTolerance As Integer, ByRef bToleranceExceeded As Boolean, ByRef errMsg As String) As Boolean

        Try
            If PagePhysicalID = "" Then
                errMsg = "Page without PhysicalID"
                Return False
            End If

            Dim iFile As System.IO.FileInfo
            Dim directory As String = Path.GetDirectoryName(PagePath.Replace("\", "/"))
            ' Source order: the page image when an _ORIGINAL.TIF exists, otherwise
            ' _EXTRACTION.tif, then _PDFium.tif, and otherwise a _RENDER_<config>.TIF rendered
            ' from the page's PDF.
            Dim newOutputFile As String = Path.Combine(directory, PagePhysicalID & "_ORIGINAL.TIF")

            If File.Exists(newOutputFile) Then
                ' The original TIF is used only if PagePath is missing; iFile becomes the size
                ' baseline for the tolerance check.
                If File.Exists(PagePath) Then newOutputFile = PagePath
                iFile = New FileInfo(newOutputFile)

            Else

                Dim filePDF As String = Path.Combine(directory, PagePhysicalID & "_ORIGINAL.pdf")
                ' In this branch the size baseline is the original PDF, not the image that gets
                ' compressed.
                iFile = New FileInfo(filePDF)

                newOutputFile = Path.Combine(directory, PagePhysicalID & "_EXTRACTION.tif")
                If Not File.Exists(newOutputFile) Then

                    If File.Exists(Path.Combine(directory, PagePhysicalID & "_PDFium.tif")) Then
                        newOutputFile = Path.Combine(directory, PagePhysicalID & "_PDFium.tif")

                    Else

                        Dim oBatchConfig As ckWorksetConfig = Nothing
                        ' An empty render config is taken from the instructions first, and falls
                        ' back to PNG150 if it is still empty.
                        If sRenderConfig = "" AndAlso Me.InstructionsGet(oBatchConfig) Then
                            sRenderConfig = oBatchConfig.ExportPDFRenderize
                        End If

                        If sRenderConfig Is Nothing OrElse sRenderConfig = "" Then
                            sRenderConfig = "PNG150"
                        End If

                        If Not DllLibPDFBox.RenderizationCheckConfig(sRenderConfig) Then
                            TrackLog("DRALANEX", "ckPage.RenderizePDF", 4, 4, "Invalid PDF renderization changed to PNG150")
                        End If

                        ' The render config is part of the file name, so each configuration is
                        ' rendered once and reused on later calls.
                        newOutputFile = Path.Combine(directory, PagePhysicalID & "_RENDER_" & sRenderConfig & ".TIF")

                        If Not File.Exists(newOutputFile) Then
                            If Not Me.RenderizePageFromPdf(sRenderConfig, True, errMsg) Then
                                Return False
                            End If
                        End If
                    End If
                End If

            End If

            ' Or on two Integers is bitwise, so this is true when either resolution is non-zero:
            ' 200 Or 0 gives 200, which is true, while 0 Or 0 is false and skips compression.
            If iResolutionX Or iResolutionY Then
                If sCompressionType <> "CompressionNone" AndAlso sCompressionType <> "" Then
                    ' The name holds every parameter, so identical settings reuse an earlier
                    ' output. For example, type G4 at 200x200 with rotation 0 adds
                    ' "_G4_200x200_R0.tif" to the root.
                    Dim compressedFile As String = PathGetRoot(newOutputFile) & "_" & sCompressionType & "_" & iResolutionX & "x" & iResolutionY & "_R" & DoRotation & ".tif"
                    Dim bCompressionExecuted As Boolean = False
                    If Not File.Exists(compressedFile) Then
                        If Not ThImgOps.ThGdip.ImgOpsSaveEncodersFromFilePath(newOutputFile, iResolutionX, iResolutionY, sCompressionType, 0, compressedFile, errMsg) Then
                            Return False
                        End If
                        bCompressionExecuted = True
                    End If

                    newOutputFile = compressedFile
                    Dim iFile2 As System.IO.FileInfo = New FileInfo(newOutputFile)

                    bToleranceExceeded = False
                    If iCompressionTolerance > 0 Then
                        ' The limit is the baseline size raised by a percentage. A 100000-byte
                        ' baseline with a tolerance of 100 allows up to 200000 bytes, so 250000
                        ' sets the flag.
                        Dim iTolerance As Double = iFile.Length * (1 + (iCompressionTolerance / 100))
                        If iFile2.Length > iTolerance Then
                            bToleranceExceeded = True
                        End If
                    End If

                    ' Only a fresh encode is logged; an exceeded tolerance is logged at level 6
                    ' and a normal result at level 5.
                    If bCompressionExecuted Then
                        If bToleranceExceeded Then
                            TrackLog("CkDeflate", "CkPage.Prepare2Publish", 6, 6, "Image deflated from " & iFile.Length & " to " & iFile2.Length & " " & Format(iFile2.Length / iFile.Length * 100, "###0.00") & "%")
                        Else
                            TrackLog("CkDeflate", "CkPage.Prepare2Publish", 5, 5, "Image deflated from " & iFile.Length & " to " & iFile2.Length & " " & Format(iFile2.Length / iFile.Length * 100, "###0.00") & "%")
                        End If
                    End If
                End If
            End If

            ' PagePath is replaced even when no compression ran, so later callers read the chosen
            ' source image through it.
            PagePath = newOutputFile
            Return True

        Catch ex2 As Exception
            TrackLog("DRALANEX", "ckPage", 1, 1, "Prepare2Publish: ImageProcess compression failed for page " & PageOrder & " Err: " & errMsg)
            Return False
        End Try
    End Function


#Region "Manage page level fields values"
    ''' <summary>
    ''' Unless dontScaleteToFather is set, the lookup goes to the parent document together with this
    ''' page's PageOrder. The local search returns the first case-insensitive name match, or Nothing
    ''' if none is found.
    ''' </summary>
    Public Function FieldGetValue(ByVal fieldname As String, Optional ByVal dontScaleteToFather As Boolean = False) As String
        Try
            If Not dontScaleteToFather AndAlso Not Me.DocumentParentGet Is Nothing Then
                Return Me.DocumentParentGet.FieldGetValue(fieldname, PageOrder)
            Else
                For Each oItem As ThFieldValue In Fields
                    If oItem.FieldName = fieldname Then
                        Return oItem.FieldValue
                    End If
                Next
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "FieldGetValue", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
        End Try
    End Function
    ''' <summary>
    ''' With a parent and scalateRequestToParent set, storage goes to the document with this page
    ''' order, and no local change or event takes place. Otherwise the value is stored in this
    ''' page's Fields list.
    ''' </summary>
    Public Function FieldSetValue(ByVal fieldName As String, ByVal fieldValue As String, Optional ByVal fieldSource As String = "", Optional ByVal fieldSourceCoordinates As String = "", Optional ByVal scalateRequestToParent As Boolean = True) As Boolean
        Try
            If scalateRequestToParent AndAlso Not Me.DocumentParentGet Is Nothing Then
                Me.DocumentParentGet.FieldSetValue(fieldName, fieldValue, Me.PageOrder, False, fieldSource, fieldSourceCoordinates)
                Return True
            End If

            Dim oFld As ThFieldValue
            Dim bExists As Boolean = False

            If fieldValue <> "" Then
                ' Non-empty values go through the XML escape helper before being stored.
                ThImgOps.ThGdip.EscapeXmlCharacters(fieldValue)
            End If

            ' oFld is declared outside the loop so that after Exit For it still refers to the
            ' matching entry that gets updated below.
            For Each oFld In Fields
                If oFld.FieldName = fieldName Then
                    bExists = True
                    Exit For
                End If
            Next

            If Not bExists Then
                oFld = New ThFieldValue
                oFld.FieldName = fieldName
                Fields.Add(oFld)
            End If

            oFld.FieldValue = fieldValue
            oFld.FieldSource = fieldSource
            oFld.FieldSourceCoordinates = fieldSourceCoordinates

            ' PageFieldChanged is raised only on the local path, after the value, source and
            ' coordinates are all written.
            RaiseEvent PageFieldChanged(Me.PageOrder, fieldName, fieldValue)
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "FieldSetValue", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the first entry with a matching name. It returns right after Remove, so
    ''' enumeration never continues over the changed list.
    ''' </summary>
    Public Function FieldRemove(ByVal fieldname As String) As Boolean
        Try
            For Each oItem As ThFieldValue In Fields
                If oItem.FieldName = fieldname Then
                    Fields.Remove(oItem)
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "FieldRemove", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the first ThFieldValue whose name matches without regard to case, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function FieldGetObject(ByVal fieldName As String) As ThFieldValue
        For Each oItem As ThFieldValue In Fields
            If oItem.FieldName = fieldName Then
                Return oItem
            End If
        Next
    End Function
#End Region

#Region "OCR DualStream Separation"
    ''' <summary>
    ''' Saves the alternative stream image beside the page image and switches to it when
    ''' DualStreamPageAutoSwitch is set. On an exception, errMsg gets the message and the result is
    ''' False.
    ''' </summary>
    Public Function DualStreamPageSet(ByVal oImage As Bitmap, Optional ByRef errMsg As String = "") As Boolean
        Try
            ' After a switch, PagePathDualPage points at the former main image, so a later
            ' call switches back before writing the dual file.
            If PagePathDualPage <> "" AndAlso PagePath = PagePathDualPage & "_DUAL.TIF" Then DualStreamPageSwitch()
            ' On the first call the dual file name is the page path plus "_DUAL.TIF", so "p1.tif"
            ' becomes "p1.tif_DUAL.TIF".
            If PagePathDualPage = "" Then PagePathDualPage = PagePath & "_DUAL.TIF"
            ' Any earlier dual file is deleted before the new bitmap is saved under the same name.
            If File.Exists(PagePathDualPage) Then IO.File.Delete(PagePathDualPage)
            oImage.Save(PagePathDualPage)
            If DualStreamPageAutoSwitch Then
                DualStreamPageSwitch()
            End If
            Return True
        Catch ex As Exception
            errMsg = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Swaps PagePath and PagePathDualPage, but only when both files exist; otherwise neither path
    ''' changes. A successful swap raises PageChanged, and a second call swaps the paths back.
    ''' </summary>
    Public Function DualStreamPageSwitch() As Boolean
        Try
            Dim auxPath As String = PagePath
            If File.Exists(PagePath) AndAlso File.Exists(PagePathDualPage) Then
                PagePath = PagePathDualPage
                PagePathDualPage = auxPath
                RaiseEvent PageChanged(Me.PageOrder)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "DualStreamPageSwitch", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            Return False
        End Try
    End Function
#End Region

#Region "OCR Recognization Library"
    ''' <summary>
    ''' Returns the batch's recognition library with the listed configs removed; an empty filter
    ''' returns the batch list itself.
    ''' </summary>
    Public Function GetRecogitionLibrary(ByVal filterConfigList As String) As List(Of ThImgRecognitionConfig)
        Dim oLibrary As List(Of ThImgRecognitionConfig) = Me.DocumentParentGet.BatchParentGet.oImageRecognitionLibrary
        If filterConfigList <> "" Then
            Dim oFLibrary As New List(Of ThImgRecognitionConfig)
            For Each item As ThImgRecognitionConfig In oLibrary.ToList
                ' Both sides are wrapped in pipes so only whole names match. With the filter
                ' "A|B", config B is found in "|A|B|" and left out, while a config named "AB" is
                ' kept.
                If InStr("|" & filterConfigList & "|", "|" & item.ConfigName & "|", CompareMethod.Text) = 0 Then
                    oFLibrary.Add(item)
                End If
            Next
            Return oFLibrary
        End If
        Return oLibrary
    End Function
    ''' <summary>
    ''' Runs the recognition library for the given stage without the configs named in
    ''' noExecuteThisConfigs, and returns the result of RecognizePageWithLibrary.
    ''' </summary>
    Public Function RecognizeStage(Optional ByVal recogntionStage As String = "", Optional ByVal noExecuteThisConfigs As String = "", Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim oFocusConfig As ThImgRecognitionConfig = Nothing
            Dim oFocusTemplate As ThImgRecognitionTemplate = Nothing
            Dim oRecLibrary As List(Of ThImgRecognitionConfig) = GetRecogitionLibrary(noExecuteThisConfigs)
            If RecognizePageWithLibrary(oRecLibrary, recogntionStage, oFocusConfig, oFocusTemplate, "", True, Nothing, errMsg) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "RecognizeStage", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThDocumentPage.vb")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records the recognized config and template names on the page, then applies the config's page
    ''' effects. The alert color, hidden flag and auto-switch are only ever set here, never cleared.
    ''' When extractData is set, data is extracted with the template, and a failure replaces errMsg
    ''' with the config and template names.
    ''' </summary>
    Public Function RecognizePageSetRecognizedTemplate(ByRef recognizedConfig As ThImgRecognitionConfig, ByRef recognizedTemplate As ThImgRecognitionTemplate, extractData As Boolean,
                                                        Optional ByRef oUseThisImage As Drawing.Bitmap = Nothing, Optional ByRef errMsg As String = "") As Boolean
        PageRecognizedConfig = recognizedConfig.ConfigName
        PageRecognizedTemplate = recognizedTemplate.TemplateName
        If recognizedConfig.OutputAlertColor <> "" Then
            PageBackColor = recognizedConfig.OutputAlertColor
        End If
        If recognizedConfig.PageHiddenSeparator Then
            PageHidden = True
        End If
        If recognizedConfig.UseAlternativeStream Then
            DualStreamPageAutoSwitch = True
        End If
        If extractData Then
            If Not ExtractDataWithTemplate(recognizedTemplate, oUseThisImage, errMsg) Then
                errMsg = "Unable to extract data from template " & PageRecognizedConfig & "-" & PageRecognizedTemplate
                Return False
            End If
        End If
        Return True
    End Function

#End Region

End Class
