' Keeps a named image-recognition configuration: a list of page templates plus shared settings,
' saved as one XML file per configuration in a shared folder. Each template's image and PDF are
' copied next to that XML under the name <ConfigName>_<TemplateName>. Callers edit templates in
' memory through the Template* and field-rule methods, then call ConfigSave. ConfigSave relinks
' the template files and writes the XML through ExportXml, which writes a temporary file first and
' swaps it in. Option Compare Text makes every = and <> string comparison here ignore case,
' including template names, field types, extensions and paths.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports DraviVo.ThImgOps

''' <summary>
''' Every public field is written and read by XmlSerializer, so a renamed or retyped field changes
''' the XML layout that existing configuration files must match.
''' </summary>
<Serializable>
Public Class ThImgRecognitionConfig
    ''' <summary>
    ''' Fingerprint grid size used when building fingerprints in TemplateAddFromImage2 and
    ''' TemplateChangeImage. With the defaults 20 x 20, the zone grid has 400 cells.
    ''' </summary>
    Public FingerDimensionX As Integer = 20
    Public FingerDimensionY As Integer = 20
    Public ConfigOrder As Integer
    Public ConfigSuccessRate As Integer
    Public ConfigTimeCalculation As Integer
    Public ConfigName As String
    Public ConfigEnabled As Boolean = True
    ''' <summary>
    ''' Folder prefix that is joined directly to ConfigName, so it must end with a path separator.
    ''' With "C:\Reco\" and ConfigName "Invoices", the file is "C:\Reco\Invoices.xml".
    ''' </summary>
    Public ConfigXMLPath As String
    Public ConfigType As String
    Public AutoGenarateTemplates As Boolean
    Public RecognitionTime As String = "OnPublish"
    Public AutoFields As New List(Of ThFieldValue)
    Public TemplateList As New List(Of ThImgRecognitionTemplate)
    Public OutputAlertColor As String
    Public PageHiddenSeparator As Boolean
    Public UseAlternativeStream As Boolean
    Public AlertIfNotFirstPage As Boolean

    ''' <summary>
    ''' Persists the configuration. It first moves each template's image and PDF to the
    ''' configuration folder, then serializes to ConfigXMLPath &amp; ConfigName &amp; ".xml". Any
    ''' exception, including one from file copying, gives False rather than propagating.
    ''' </summary>
    Public Function ConfigSave() As Boolean
        Try
            For Each oTemplate As ThImgRecognitionTemplate In TemplateList
                ConfigCheckTemplatesFilePaths(oTemplate)
                ' The three fingerprint object members are set to Nothing before serializing, so
                ' the XML carries no values for them. They also stay Nothing on this in-memory
                ' instance after the save.
                oTemplate.oTemplateFingerprints = Nothing
                oTemplate.oTemplateFingerprintsZones = Nothing
                oTemplate.oTemplateFingerprintsColorDistribution = Nothing
            Next
            If Not ExportXml(ConfigXMLPath & ConfigName & ".xml") Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a copy under a new name without touching disk. ConfigOrder is incremented by one, and
    ''' each template is copied through its own Clone. Returns Nothing if anything throws.
    ''' </summary>
    Public Function ConfigCloneObj(newNameConfig As String, ByRef errMsg As String) As ThImgRecognitionConfig
        Try
            Dim oConfig As New ThImgRecognitionConfig
            oConfig.ConfigOrder = ConfigOrder + 1
            oConfig.ConfigSuccessRate = ConfigSuccessRate
            oConfig.ConfigTimeCalculation = ConfigTimeCalculation
            oConfig.ConfigName = newNameConfig
            oConfig.ConfigEnabled = ConfigEnabled
            oConfig.ConfigXMLPath = ConfigXMLPath
            oConfig.ConfigType = ConfigType
            oConfig.AutoGenarateTemplates = AutoGenarateTemplates
            oConfig.RecognitionTime = RecognitionTime
            For Each oTemplate As ThImgRecognitionTemplate In TemplateList
                Dim oTemplateClone = oTemplate.Clone()
                oConfig.TemplateList.Add(oTemplateClone)
            Next
            oConfig.OutputAlertColor = OutputAlertColor
            oConfig.PageHiddenSeparator = PageHiddenSeparator
            oConfig.UseAlternativeStream = UseAlternativeStream
            oConfig.AlertIfNotFirstPage = AlertIfNotFirstPage
            Return oConfig
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validates the new name, refuses it if "&lt;ConfigXMLPath&gt;&lt;name&gt;.XML" already
    ''' exists, then clones and saves. The template files are copied under the new configuration's
    ''' prefix by the clone's ConfigSave.
    ''' </summary>
    Public Function ConfigClone(newNameConfig As String, ByRef errMsg As String) As Boolean
        Try
            ' Both refusals show a message box and return False without filling errMsg, so callers
            ' get no text for these cases.
            If Not ThGdip.DataValidateTextForFileSystem(newNameConfig) Then
                Functions.ckConfig.UiShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText09, MessageBoxButtons.OKCancel, "Dralanex Software", 0)
                Return False
            End If

            ' The differing ".XML" case still finds an existing ".xml" file on a case-insensitive
            ' file system such as the default Windows one.
            If File.Exists($"{Me.ConfigXMLPath}{newNameConfig}.XML") Then
                Functions.ckConfig.UiShowMsg(MelnoRo.Localizations.ckLocalizations.ImageRecognitionConfigAlreadyExists, MessageBoxButtons.OKCancel, "Dralanex Software", 0)
                Return False
            End If

            Dim oConfigClone = ConfigCloneObj(newNameConfig, errMsg)

            If oConfigClone Is Nothing Then
                Return False
            End If

            Return oConfigClone.ConfigSave()

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a template's image and PDF paths point into the configuration folder. When the current
    ''' file exists, it is copied there. A file already present at the target is kept, not
    ''' overwritten.
    ''' </summary>
    Public Function ConfigCheckTemplatesFilePaths(oTemplate As ThImgRecognitionTemplate) As Boolean
        Try
            '---------------------------------------
            'Check template.image file path
            '---------------------------------------
            Dim path1 As String = oTemplate.TemplateImagePath
            ' Worked example: with ConfigXMLPath "C:\Reco\", ConfigName "Invoices" and template
            ' "Page1", GetDirectoryName yields "C:\Reco", so the target is
            ' "C:\Reco\Invoices_Page1.tif".
            Dim path2 As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath), Me.ConfigName & "_" & oTemplate.TemplateName & ".tif")
            If path1 <> path2 Then
                If System.IO.File.Exists(path1) Then
                    If Not System.IO.File.Exists(path2) Then System.IO.File.Copy(path1, path2, True)
                End If
                ' The path is redirected even when the source file is missing, so afterwards the
                ' template may point at a file that does not exist.
                oTemplate.TemplateImagePath = path2
            End If

            '---------------------------------------
            'Check template.pdf file path
            '---------------------------------------
            If oTemplate.TemplatePDFPath IsNot Nothing AndAlso oTemplate.TemplatePDFPath <> "" Then
                ' The PDF gets the same treatment as the image, but only when a PDF path is set.
                ' An empty or Nothing PDF path is left as is.
                path1 = oTemplate.TemplatePDFPath
                path2 = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath), Me.ConfigName & "_" & oTemplate.TemplateName & ".pdf")
                If path1 <> path2 Then
                    If System.IO.File.Exists(path1) Then
                        If Not System.IO.File.Exists(path2) Then System.IO.File.Copy(path1, path2, True)
                    End If
                    oTemplate.TemplatePDFPath = path2
                End If
            End If
            Return True
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "ckTemplateRecoConfig.CheckTemplatePaths", 1, 1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies one OCR mode and language to both template-level text matchers and to every zonal
    ''' OCR field rule. It saves only if at least one value changed, so a configuration that already
    ''' matches is not rewritten.
    ''' </summary>
    Public Function ConfigOcrExtractionSet(sExtractionType As String, sExtractionLanguage As String, ByRef errMsg As String) As Boolean
        Try
            Dim hasChange As Boolean = False
            For Each oTemplate As ThImgRecognitionTemplate In Me.TemplateList
                ' BagsOfWordsMatchingExtractXXXX
                If oTemplate.BagsOfWordsMatchingExtractMode <> sExtractionType OrElse oTemplate.BagsOfWordsMatchingExtractLanguage <> sExtractionLanguage Then
                    oTemplate.BagsOfWordsMatchingExtractMode = sExtractionType
                    oTemplate.BagsOfWordsMatchingExtractLanguage = sExtractionLanguage
                    hasChange = True
                End If

                ' SimilarityMatchingExtractXXXX
                If oTemplate.SimilarityMatchingExtractMode <> sExtractionType OrElse oTemplate.SimilarityMatchingExtractLanguage <> sExtractionLanguage Then
                    oTemplate.SimilarityMatchingExtractMode = sExtractionType
                    oTemplate.SimilarityMatchingExtractLanguage = sExtractionLanguage
                    hasChange = True
                End If

                ' ZONAL OCR extraction rules
                For Each oField In oTemplate.FieldExtractionRules
                    ' Only rules whose type is "ZONALOCR" are updated, compared ignoring case.
                    ' Other extraction types keep their own Tesseract settings.
                    If oField.FieldExtractionType = "ZONALOCR" AndAlso (oField.OCR_Tesseract_PageMode <> sExtractionType OrElse oField.OCR_Tesseract_Language <> sExtractionLanguage) Then
                        oField.OCR_Tesseract_PageMode = sExtractionType
                        oField.OCR_Tesseract_Language = sExtractionLanguage
                        hasChange = True
                    End If
                Next
            Next
            If hasChange Then
                Return ConfigSave()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans every .xml configuration in the folder and collects each distinct "mode|language" pair
    ''' in use. Each pair maps to the first configuration and place that used it.
    ''' </summary>
    Public Function AllConfigsOcrExtractionsGet(sRecognitionPath As String, ByRef dictionaryOfExtractions As Dictionary(Of String, String), ByRef errMsg As String) As Boolean
        Try
            If Not IO.Directory.Exists(sRecognitionPath) Then
                errMsg = $"AllConfigsOCRExtractionsGet: Unreachable directory {sRecognitionPath}"
                Return False
            End If

            ' The dictionary is replaced, not appended to. If a later file fails to load, the
            ' caller gets False and a partly filled dictionary.
            dictionaryOfExtractions = New Dictionary(Of String, String)
            For Each foundFile In IO.Directory.GetFiles(sRecognitionPath)
                ' Only a final ".xml" extension qualifies. The temporary "<name>.xml.new" files
                ' written by ExportXml have the extension ".new" and are skipped.
                If UCase(IO.Path.GetExtension(foundFile.ToString)) <> ".XML" Then Continue For

                Dim oConfig = New ThImgRecognitionConfig
                If Not ThGdip.ImgOpsCreateObjectFromXml(foundFile, oConfig, errMsg) Then
                    Return False
                End If

                Dim sKey As String = ""
                For Each oTemplate As ThImgRecognitionTemplate In oConfig.TemplateList

                    ' Text-matching modes count only when their matching level is above zero.
                    ' Zonal OCR rules count whenever their type is "ZONALOCR".
                    If oTemplate.BagsOfWordsMatchingLvl > 0 Then
                        sKey = $"{oTemplate.BagsOfWordsMatchingExtractMode}|{oTemplate.BagsOfWordsMatchingExtractLanguage}"
                        ' The first writer of a key wins. For example, if configurations "A" and
                        ' "B" both use mode "3" with language "eng", only one "3|eng" entry is
                        ' kept, naming whichever file GetFiles returned first.
                        If Not dictionaryOfExtractions.ContainsKey(sKey) Then
                            dictionaryOfExtractions.Add(sKey, $"{oConfig.ConfigName}|BagsOfWordsMatch")
                        End If
                    End If

                    If oTemplate.SimilarityMatchingLvl > 0 Then
                        sKey = $"{oTemplate.SimilarityMatchingExtractMode}|{oTemplate.SimilarityMatchingExtractLanguage}"
                        If Not dictionaryOfExtractions.ContainsKey(sKey) Then
                            dictionaryOfExtractions.Add(sKey, $"{oConfig.ConfigName}|SimilarityMatch")
                        End If
                    End If

                    For Each oField In oTemplate.FieldExtractionRules
                        If oField.FieldExtractionType = "ZONALOCR" Then
                            sKey = $"{oField.OCR_Tesseract_PageMode}|{oField.OCR_Tesseract_Language}"
                            If Not dictionaryOfExtractions.ContainsKey(sKey) Then
                                dictionaryOfExtractions.Add(sKey, $"{oConfig.ConfigName}|Field: {oField.FieldName}")
                            End If
                        End If
                    Next
                Next
            Next
            Return True
        Catch ex As Exception
            errMsg = $"AllConfigsOCRExtractionsGet.Err: {ex.Message}"
            ThGdip.DralanexTrackLog("DRALANEX", "ckImgRecoConfig", 5, 5, errMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads each .xml configuration in the folder and applies ConfigOcrExtractionSet to it, which
    ''' saves only configurations that change. It stops at the first load or save failure; files
    ''' handled earlier stay rewritten.
    ''' </summary>
    Public Function AllConfigsOcrExtractionsSet(sRecognitionPath As String, sExtractionType As String, sExtractionLanguage As String, ByRef errMsg As String) As Boolean
        Try
            If Not IO.Directory.Exists(sRecognitionPath) Then
                errMsg = $"AllConfigsOCRExtractionsSet: Unreachable directory {sRecognitionPath}"
                Return False
            End If

            For Each foundFile In IO.Directory.GetFiles(sRecognitionPath)
                If UCase(IO.Path.GetExtension(foundFile.ToString)) <> ".XML" Then Continue For

                Dim oConfig = New ThImgRecognitionConfig
                If Not ThGdip.ImgOpsCreateObjectFromXml(foundFile, oConfig, errMsg) Then
                    Return False
                End If

                ' The save goes to the loaded object's ConfigXMLPath and ConfigName, as read from
                ' the XML, not to foundFile itself.
                If Not oConfig.ConfigOcrExtractionSet(sExtractionType, sExtractionLanguage, errMsg) Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            errMsg = $"AllConfigsOCRExtractionsSet.Err: {ex.Message}"
            ThGdip.DralanexTrackLog("DRALANEX", "ckImgRecoConfig", 5, 5, errMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renames by saving under the new name first and deleting the old XML only after that save
    ''' succeeds. A failed save therefore leaves the old file in place.
    ''' </summary>
    Public Function Rename(newName As String, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim oldName = ConfigName
            Dim oldFile = ConfigXMLPath & ConfigName & ".xml"
            If Not IO.File.Exists(oldFile) Then
                errMsg = "ConfigSet xml file not found: " & oldFile
                Return False
            End If

            If IO.File.Exists($"{ConfigXMLPath}{newName}.xml") Then
                errMsg = $"There is another config with the same name: " & newName
                Return False
            End If

            ' ConfigName is already changed in memory even if the save below fails. ConfigSave
            ' also copies the template files under the new name prefix; copies with the old prefix
            ' are not deleted here.
            ConfigName = newName
            If ConfigSave() Then
                System.IO.File.Delete(oldFile)
                Return True
            Else
                errMsg = "Configuration Save failed"
                Return False
            End If
        Catch ex As Exception
            ' After an exception the function ends without a Return, so it yields the Boolean
            ' default False.
            errMsg = "ThImgRecoConfig.Rename.ErrL " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Creates or updates a template by name, ignoring case, and overwrites every matching setting
    ''' with the given values, including defaults for omitted optionals. Nothing is written to disk
    ''' until ConfigSave.
    ''' </summary>
    Public Function TemplateAdd(templateName As String, templateImagePath As String, templateFingerprints As String, templateFingerprintsZones As String,
                                Optional firstZonalMatchingLvl As Decimal = 0,
                                Optional secondZonalMatchingLvl As Decimal = 0,
                                Optional globalZonalMatchingLvl As Decimal = 0,
                                Optional colorDistributionToleranceLevel As Decimal = 0,
                                Optional globalBytesMatchingParameter As Integer = 0,
                                Optional globalBytesMatchingLvl As Decimal = 0,
                                Optional globalSizeMatchingParameter As String = "",
                                Optional globalSizeMatchingLvl As Decimal = 0,
                                Optional globalOCRMatchingLvl As Decimal = 0,
                                Optional pageNumberMatching As Integer = 0,
                                Optional barcodeMatchingFieldName As String = "",
                                Optional barcodeMatchingFieldValues As String = "",
                                Optional fieldExtractionRules As List(Of ThImgRecognitionFieldExtractionRules) = Nothing) As Boolean

        Dim oTemplate As ThImgRecognitionTemplate = Nothing
        For Each Template In Me.TemplateList
            If Template.TemplateName = templateName Then
                oTemplate = Template
                Exit For
            End If
        Next
        If oTemplate Is Nothing Then
            oTemplate = New ThImgRecognitionTemplate
            Me.TemplateList.Add(oTemplate)
        End If

        oTemplate.TemplateName = templateName
        oTemplate.TemplateImagePath = templateImagePath
        oTemplate.TemplateFingerprints = templateFingerprints
        oTemplate.TemplateFingerprintsZones = templateFingerprintsZones
        oTemplate.FirstZonalMatchingLvl = firstZonalMatchingLvl
        oTemplate.SecondZonalMatchingLvl = secondZonalMatchingLvl
        oTemplate.GlobalZonalMatchingLvl = globalZonalMatchingLvl
        oTemplate.ColorDistributionToleranceLevel = colorDistributionToleranceLevel
        oTemplate.GlobalBytesMatchingParameter = globalBytesMatchingParameter
        oTemplate.GlobalBytesMatchingLvl = globalBytesMatchingLvl
        oTemplate.GlobalSizeMatchingParameter = globalSizeMatchingParameter
        oTemplate.GlobalSizeMatchingLvl = globalSizeMatchingLvl
        oTemplate.GlobalOCRMatchingLvl = globalOCRMatchingLvl
        oTemplate.PageNumberMatching = pageNumberMatching
        oTemplate.BarcodeMatchingFieldName = barcodeMatchingFieldName
        oTemplate.BarcodeMatchingFieldValues = barcodeMatchingFieldValues

        ' Passing Nothing keeps the template's existing field rules; a list, even an empty one,
        ' replaces them.
        If fieldExtractionRules IsNot Nothing Then
            oTemplate.FieldExtractionRules = fieldExtractionRules
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a new template from an image file, optionally starting from a model template's Clone.
    ''' It fills in the fingerprints, the file size and the pixel size, then appends it. A missing
    ''' image file returns True without adding anything.
    ''' </summary>
    Public Function TemplateAddFromImage2(ByRef templateName As String, allowDuplicatedTemplateNames As Boolean, filePath As String, pdfFilePath As String,
                                          Optional useThisTemplateModel As ThImgRecognitionTemplate = Nothing,
                                          Optional ByRef templateObject As ThImgRecognitionTemplate = Nothing,
                                          Optional ByRef errMsg As String = "") As Boolean
        Try
            If Not System.IO.File.Exists(filePath) Then Return True
            If templateName = "" Then
                templateName = System.IO.Path.GetFileName(filePath)
            End If

            Dim oTemplate1 = TemplateGetByName(templateName)
            ' With duplicates allowed, a taken name is changed through TemplateGetNextName, and
            ' the ByRef templateName returns the name actually used.
            If oTemplate1 IsNot Nothing Then
                If Not allowDuplicatedTemplateNames Then
                    errMsg = MelnoRo.Localizations.ckLocalizations.ImageRecognitionTemplateNameAlreadyUsed
                    Return False
                Else
                    If Not TemplateGetNextName(templateName) Then
                        Return False
                    End If
                End If
            End If

            Dim oTemplate2 As ThImgRecognitionTemplate
            If useThisTemplateModel IsNot Nothing Then
                oTemplate2 = useThisTemplateModel.Clone
            Else
                oTemplate2 = New ThImgRecognitionTemplate
            End If
            oTemplate2.TemplateName = templateName
            oTemplate2.TemplateImagePath = filePath
            If pdfFilePath <> "" AndAlso System.IO.File.Exists(pdfFilePath) Then
                oTemplate2.TemplatePDFPath = pdfFilePath
            End If

            ' The bitmap is disposed when the Using block ends, so every value read from it is
            ' taken inside the block.
            Using objBMP = ThGdip.ImgOpsGetReadOnlyBitmapFromFile(filePath)
                ' Construct template fingers and identification zones
                ThGdip.ImgOpsFingerPrintSet(objBMP, Me.FingerDimensionX, Me.FingerDimensionY, 2, oTemplate2, Nothing)

                Dim objGraph = ThGdip.ImgOpsStringToArray(oTemplate2.TemplateFingerprints)

                ' File size in kilobytes rounded to one decimal. A 153,600-byte image gives 150.
                oTemplate2.GlobalBytesMatchingParameter = Math.Round(IO.File.ReadAllBytes(filePath).Length / 1024, 1)
                ' Stored as "width,height" in pixels, for example "2480,3508".
                oTemplate2.GlobalSizeMatchingParameter = Math.Round(CDec(objBMP.Width)) & "," & Math.Round(CDec(objBMP.Height))
            End Using

            ' The template is added in memory only. Its file paths still point at filePath and
            ' pdfFilePath until ConfigSave moves them into the configuration folder.
            Me.TemplateAddFromObj(oTemplate2)
            templateObject = oTemplate2
            Return True
        Catch ex As Exception
            errMsg = $"TemplateAddImage: {ex.Message}"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Renames a template and copies its files under the new prefix. The caller must still call
    ''' ConfigSave to persist the new name in the XML.
    ''' </summary>
    Public Function TemplateRename(oldName As String, newName As String, Optional ByRef errMsg As String = "") As Boolean

        Dim oTemplate As ThImgRecognitionTemplate = Me.TemplateGetByName(oldName)
        If oTemplate Is Nothing Then
            errMsg = "No template found: " & oldName
            Return False
        End If

        If Me.TemplateGetByName(newName) IsNot Nothing Then
            errMsg = MelnoRo.Localizations.ckLocalizations.ImageRecognitionTemplateNameAlreadyUsed
            Return False
        End If

        ' Existing files with the target name are removed first, so ConfigCheckTemplatesFilePaths
        ' copies the current files instead of keeping stale ones.
        Dim newFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath), Me.ConfigName & "_" & newName & ".tif")
        Dim newPDF = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath), Me.ConfigName & "_" & newName & ".pdf")
        If System.IO.File.Exists(newFile) Then System.IO.File.Delete(newFile)
        If System.IO.File.Exists(newPDF) Then System.IO.File.Delete(newPDF)

        Dim pattern As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath), Me.ConfigName & "_" & newName)
        For Each foundFile In System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath))
            ' This removes every file named <ConfigName>_<newName>, whatever its extension.
            If System.IO.Path.Combine(System.IO.Path.GetDirectoryName(foundFile), System.IO.Path.GetFileNameWithoutExtension(foundFile)) = pattern Then
                ' Files under the old name prefix are not deleted; they remain beside the new
                ' copies.
                System.IO.File.Delete(foundFile)
            End If
        Next

        oTemplate.TemplateName = newName
        Me.ConfigCheckTemplatesFilePaths(oTemplate)
        Return True
    End Function

    ''' <summary>
    ''' Replaces a template's source files. It deletes the template's current image and PDF and
    ''' every file named &lt;ConfigName&gt;_&lt;TemplateName&gt;, then points the template at the
    ''' new files. ConfigCheckTemplatesFilePaths then copies those into the configuration folder.
    ''' </summary>
    Public Function TemplateUpdateImage(ByRef templateName As String, filePath As String, pdfFilePath As String, Optional ByRef errMsg As String = "") As Boolean
        Dim oTemplate As ThImgRecognitionTemplate = Me.TemplateGetByName(templateName)
        If oTemplate Is Nothing Then
            errMsg = "No template found: " & templateName
            Return False
        End If

        ' File.Exists returns False for Nothing or an empty path, so a template without a PDF
        ' skips the PDF delete.
        If System.IO.File.Exists(oTemplate.TemplateImagePath) Then System.IO.File.Delete(oTemplate.TemplateImagePath)
        If System.IO.File.Exists(oTemplate.TemplatePDFPath) Then System.IO.File.Delete(oTemplate.TemplatePDFPath)

        Dim pattern As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath), Me.ConfigName & "_" & oTemplate.TemplateName)
        For Each foundFile In System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(Me.ConfigXMLPath))
            If System.IO.Path.Combine(System.IO.Path.GetDirectoryName(foundFile), System.IO.Path.GetFileNameWithoutExtension(foundFile)) = pattern Then
                System.IO.File.Delete(foundFile)
            End If
        Next

        oTemplate.TemplateImagePath = filePath
        If pdfFilePath <> "" AndAlso System.IO.File.Exists(pdfFilePath) Then
            oTemplate.TemplatePDFPath = pdfFilePath
        Else
            ' Without a usable new PDF, the PDF path is cleared rather than left pointing at the
            ' deleted file.
            oTemplate.TemplatePDFPath = ""
        End If
        Return Me.ConfigCheckTemplatesFilePaths(oTemplate)
    End Function

    ''' <summary>
    ''' Appends the instance itself without checking its name. TemplateAddFromImage2 does the name
    ''' check before calling it.
    ''' </summary>
    Public Function TemplateAddFromObj(template As ThImgRecognitionTemplate)
        Me.TemplateList.Add(template)
    End Function

    ''' <summary>
    ''' Returns the first template whose name matches ignoring case, or Nothing.
    ''' </summary>
    Public Function TemplateGetByName(templateName As String) As ThImgRecognitionTemplate
        For Each oTemplate In Me.TemplateList
            If oTemplate.TemplateName = templateName Then Return oTemplate
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first free "&lt;name&gt;_&lt;n&gt;" for n from 2 to 50000 and writes it back
    ''' through templateName. For example, "Page" with "Page_2" taken becomes "Page_3". Returns
    ''' False, leaving the name unchanged, if every candidate is taken.
    ''' </summary>
    Public Function TemplateGetNextName(ByRef templateName As String) As Boolean
        Dim newSeq As Integer = 2

        Do
            If Me.TemplateGetByName(templateName & "_" & newSeq) Is Nothing Then
                templateName = templateName & "_" & newSeq
                Return True
            End If
            newSeq += 1
        Loop Until newSeq > 50000
        Return False
    End Function

    Public Sub TemplateDeleteByName(templateName As String)
        ' When no template matches, Remove receives Nothing and the list is left unchanged.
        Me.TemplateList.Remove(Me.TemplateGetByName(templateName))
    End Sub

    ''' <summary>
    ''' Appends a Clone of the named template under the new name, without checking that the new name
    ''' is free and without touching files.
    ''' </summary>
    Public Function TemplateClone(templateFromTemplateName As String, newTemplateName As String) As Boolean

        'Clone

        Dim oTemplate As ThImgRecognitionTemplate = Me.TemplateGetByName(templateFromTemplateName).Clone
        oTemplate.TemplateName = newTemplateName
        Me.TemplateAddFromObj(oTemplate)

    End Function

    ''' <summary>
    ''' Replaces a template's image and rebuilds its fingerprint string, an all-ones zone grid, and
    ''' the size values. If newImagePath does not exist, nothing changes and the function falls
    ''' through to the default False.
    ''' </summary>
    Public Function TemplateChangeImage(templateName As String, newImagePath As String, errMsg As String) As Boolean
        Dim oTemplate As ThImgRecognitionTemplate
        Dim objFingerprint = Nothing
        Dim intFingerprintsZones(,) As Integer
        Try
            If System.IO.File.Exists(newImagePath) Then

                If templateName = "" Then
                    errMsg = "No template name provided"
                    Return False
                End If

                oTemplate = Me.TemplateGetByName(templateName)
                If oTemplate Is Nothing Then
                    errMsg = "Template not found"
                    Return False
                End If

                'Set finger for template Images
                Using objBmp = ThGdip.ImgOpsGetReadOnlyBitmapFromFile(newImagePath, "FromStream")
                ' Fingerprint values are computed at the configuration's grid size and serialized
                ' to a string, the form TemplateFingerprints is stored in.
                ThGdip.ImgOpsGetImageFingerPrint(objBmp, Me.FingerDimensionX, Me.FingerDimensionY, objFingerprint)
                Dim strFingerprint As String = ThGdip.ImgOpsArrayToString(objFingerprint)

                'Set Finger Zones for Template Image
                ReDim Preserve intFingerprintsZones(Me.FingerDimensionX - 1, Me.FingerDimensionY - 1)
                ' Every zone is set to 1 so the whole grid takes part in matching. With the 20 x
                ' 20 default this fills 400 cells.
                For i = 0 To objFingerprint.GetUpperBound(0)
                    For j = 0 To objFingerprint.GetUpperBound(1)
                        intFingerprintsZones(i, j) = 1
                    Next
                Next
                Dim strFingerprintZone As String = ThGdip.ImgOpsArrayToString(intFingerprintsZones)


                ' The image path is set to newImagePath as given. The file is not copied here;
                ' ConfigCheckTemplatesFilePaths does that on the next ConfigSave.
                oTemplate.TemplateImagePath = newImagePath
                oTemplate.TemplateFingerprints = strFingerprint
                oTemplate.TemplateFingerprintsZones = strFingerprintZone
                ' Same kilobyte rounding as in TemplateAddFromImage2, here read from
                ' FileInfo.Length.
                oTemplate.GlobalBytesMatchingParameter = Math.Round(FileIO.FileSystem.GetFileInfo(newImagePath).Length / 1024, 1)
                oTemplate.GlobalSizeMatchingParameter = Math.Round(CDec(objBmp.Width)) & "," & Math.Round(CDec(objBmp.Height))
                End Using
                Return True

            End If
        Catch ex As Exception
            errMsg = "TemplateChangeImage: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates or updates a field rule on the named template. Every property is overwritten with
    ''' the given arguments; nothing is saved to disk.
    ''' </summary>
    Public Function AddFieldExtractionRules(templateName As String, fieldName As String,
                                           fieldExtractionType As String, fieldFixValue As String,
                                           ocrZone As String, ocrZoneEnhaceFilter As List(Of String),
                                           ocrCleanUp As List(Of String), ocrCleanUpScripting As String,
                                           tesseractLanguage As String, tesseractPageMode As String, tesseractConfigFiles As String,
                                           fieldZoomImage As String, fieldZoomAutoAdjust As Boolean,
                                           fieldPageRecognitionIncidence As Integer,
                                           fieldPageRecognitionEvaluationOperator As String, fieldPageRecognitionEvaluationValue As String,
                                           omrZone As String, omrCriteria As String, omrFieldName As String, omrFieldValue As String)
        Dim oTemplate = TemplateGetByName(templateName)
        Dim oField As ThImgRecognitionFieldExtractionRules = Nothing
        For Each Field In oTemplate.FieldExtractionRules
            ' The loop does not stop at a match, so with duplicate field names the last match is
            ' updated.
            If Field.FieldName = fieldName Then oField = Field
        Next
        If oField Is Nothing Then
            oField = New ThImgRecognitionFieldExtractionRules
            oTemplate.FieldExtractionRules.Add(oField)
        End If
        oField.FieldName = fieldName
        oField.FieldExtractionType = fieldExtractionType
        oField.FieldFixValue = fieldFixValue
        oField.OCR_Zone = ocrZone
        oField.OCR_ZoneEnhaceFilter = ocrZoneEnhaceFilter
        oField.OCR_FieldCleanUp = ocrCleanUp
        oField.OCR_FieldCleanUpScripting = ocrCleanUpScripting
        oField.OCR_Tesseract_Language = tesseractLanguage
        oField.OCR_Tesseract_PageMode = tesseractPageMode
        oField.OCR_Tesseract_ConfigFiles = tesseractConfigFiles
        oField.FieldZoomImage = fieldZoomImage
        oField.FieldZoomAutoAdjust = fieldZoomAutoAdjust
        oField.OCR_FieldPageRecognitionIncidence = fieldPageRecognitionIncidence
        oField.OCR_FieldPageRecognitionEvaluationOperator = fieldPageRecognitionEvaluationOperator
        oField.OCR_FieldPageRecognitionEvaluationValue = fieldPageRecognitionEvaluationValue
        oField.OMRZone = omrZone
        oField.OMRCriteria = omrCriteria
        oField.OMRFieldName = omrFieldName
        oField.OMRFieldValue = omrFieldValue
    End Function

    ''' <summary>
    ''' Copies a field rule's settings into the ByRef arguments and returns True when found. When
    ''' the template or field is missing it falls through to the default False.
    ''' </summary>
    Public Function GetFieldExtractionRules(templateName As String, fieldName As String,
                                           ByRef fieldExtractionType As String, ByRef fieldFixValue As String,
                                           ByRef fieldOCRZone As String, ByRef fieldOCRZoneEnhaceFilters As List(Of String),
                                           ByRef fieldOCRCleanUp As List(Of String), ByRef ocrCleanUpScripting As String,
                                           ByRef ocrTesseractLanguage As String, ByRef ocrTesseractPageMode As String, ByRef ocrTesseractConfigFiles As String,
                                           ByRef fieldZoomImage As String, ByRef fieldZoomAutoAdjust As String,
                                           ByRef fieldPageRecognitionIncidence As Integer,
                                           ByRef fieldPageRecognitionEvaluationOperator As String, ByRef fieldPageRecognitionEvaluationValue As String) As Boolean

        Dim oTemplate = TemplateGetByName(templateName)
        If oTemplate Is Nothing Then Exit Function
        ' Only these three outputs are reset before the search; the other outputs keep the
        ' caller's values when no field matches.
        fieldExtractionType = ""
        fieldFixValue = ""
        fieldOCRZone = ""
        For Each field In oTemplate.FieldExtractionRules
            If field.FieldName = fieldName Then
                fieldExtractionType = field.FieldExtractionType
                fieldFixValue = field.FieldFixValue
                fieldOCRZone = field.OCR_Zone
                fieldOCRZoneEnhaceFilters = field.OCR_ZoneEnhaceFilter
                fieldOCRCleanUp = field.OCR_FieldCleanUp
                ocrCleanUpScripting = field.OCR_FieldCleanUpScripting
                ocrTesseractLanguage = field.OCR_Tesseract_Language
                ocrTesseractPageMode = field.OCR_Tesseract_PageMode
                ocrTesseractConfigFiles = field.OCR_Tesseract_ConfigFiles
                fieldZoomImage = field.FieldZoomImage
                ' The Boolean is converted to text here, giving "True" or "False".
                fieldZoomAutoAdjust = field.FieldZoomAutoAdjust
                fieldPageRecognitionIncidence = field.OCR_FieldPageRecognitionIncidence
                fieldPageRecognitionEvaluationOperator = field.OCR_FieldPageRecognitionEvaluationOperator
                fieldPageRecognitionEvaluationValue = field.OCR_FieldPageRecognitionEvaluationValue
                Return True
            End If
        Next

    End Function

    ''' <summary>
    ''' Serializes this instance to the given full path.
    ''' </summary>
    Public Function ExportXml(pathFileName As String) As Boolean
        Return ExportXml(Me, pathFileName)
    End Function

    ''' <summary>
    ''' Writes the XML to "&lt;path&gt;.new" first and then swaps it in, so a failure during
    ''' serialization leaves any existing file intact. Errors are shown in a message box and yield
    ''' False.
    ''' </summary>
    Public Function ExportXml(oConfigSet As ThImgRecognitionConfig, pathFileName As String) As Boolean
        Try
            Dim tempFileName = pathFileName & ".new"

            Dim directory = System.IO.Path.GetDirectoryName(pathFileName)
            ' A bare file name has an empty directory part and skips this check, resolving against
            ' the current directory.
            If Not String.IsNullOrWhiteSpace(directory) AndAlso Not System.IO.Directory.Exists(directory) Then
                Functions.ckConfig.UiShowMsg($"Directorio inexistente {directory} !", MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            ' Crear XmlSerializer
            Dim serializer As New XmlSerializer(GetType(ThImgRecognitionConfig))
            ' Output is indented UTF-8 without a byte-order mark.
            Dim settings As New XmlWriterSettings With {
                .Indent = True,
                .Encoding = New System.Text.UTF8Encoding(False)
            }
            ' FileMode.Create overwrites a ".new" file left by an earlier failed run.
            Using fs As New FileStream(tempFileName, FileMode.Create, FileAccess.Write, FileShare.None)
                Using writer As XmlWriter = XmlWriter.Create(fs, settings)
                    serializer.Serialize(writer, oConfigSet)
                End Using
                fs.Close()
            End Using

            If System.IO.File.Exists(pathFileName) Then
                ' File.Replace swaps in the new content with no backup file. When no target exists
                ' yet, Move renames the temporary file instead, because Replace needs an existing
                ' target.
                System.IO.File.Replace(tempFileName, pathFileName, Nothing, True)
            Else
                IO.File.Move(tempFileName, pathFileName)
            End If
            Return True

        Catch ex As Exception
            Functions.ckConfig.UiShowMsg("Error intentando escribir archivo " & pathFileName & vbCrLf & "Error: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
            Return False
        End Try

    End Function

End Class
