Option Strict Off
Imports System.Xml.Serialization

''' <summary>
''' One template of a recognition configuration (ThImgRecognitionConfig.TemplateList): the matching methods
''' and their levels, the fingerprints, and the field extraction rules. Serialised with the configuration.
''' </summary>
<Serializable()>
Public Class ThImgRecognitionTemplate
    Public TemplateName As String = ""
    Public TemplateImagePath As String = ""
    Public TemplatePDFPath As String = ""
    ''' <summary>
    ''' The list starts empty, and the serializer adds one rule per element, in file order.
    ''' </summary>
    Public FieldExtractionRules As New List(Of ThImgRecognitionFieldExtractionRules)

    ' Fingerprints (text form, "|"-separated) and their parsed arrays (not serialised)
    Public TemplateFingerprints As String = ""
    Public TemplateFingerprintsZones As String = ""
    Public TemplateFingerprintsColorDistribution As String = ""
    Public TemplateFingerprintValidZones As Integer
    Public TemplateFingerprintIgnoredZones As Integer
    ''' <summary>
    ''' These Decimal values default to 0 when the file has no such element.
    ''' </summary>
    Public TemplateMedianValue As Decimal
    Public TemplateMedianValue1Q As Decimal
    Public TemplateMedianValue2Q As Decimal
    ''' <summary>
    ''' XmlIgnore keeps these Object fields out of the XML, so they are Nothing after a load or a
    ''' Clone until some code fills them from the text fields above.
    ''' </summary>
    <XmlIgnore()> Public oTemplateFingerprints As Object
    <XmlIgnore()> Public oTemplateFingerprintsZones As Object
    <XmlIgnore()> Public oTemplateFingerprintsColorDistribution As Object

    ' Matching methods
    Public FirstZonalMatchingLvl As Decimal
    Public SecondZonalMatchingLvl As Decimal
    Public GlobalZonalMatchingLvl As Decimal
    Public ColorDistributionToleranceLevel As Decimal
    Public GlobalBytesMatchingParameter As Decimal
    Public GlobalBytesMatchingLvl As Decimal
    ''' <summary>
    ''' Unlike the other matching parameters, this one is text.
    ''' </summary>
    Public GlobalSizeMatchingParameter As String = ""
    Public GlobalSizeMatchingLvl As Decimal
    Public GlobalOCRMatchingLvl As Decimal
    Public PageNumberMatching As Integer
    Public BarcodeMatchingFieldName As String = ""
    Public BarcodeMatchingFieldValues As String = ""
    Public FieldMatchingFieldName As String = ""
    Public FieldMatchingFieldValues As String = ""
    ''' <summary>
    ''' The list starts empty and grows by one entry per serialised item.
    ''' </summary>
    Public PatternMatching As New List(Of String)
    Public ScriptingMatchingEnabled As Boolean
    Public ScriptingMatchingCode As String = ""
    Public SimilarityMatchingLvl As Decimal
    Public SimilarityMatchingWords As String = ""
    Public SimilarityMatchingExtractMode As String = ""
    Public SimilarityMatchingExtractLanguage As String = ""
    Public BagsOfWordsMatchingLvl As Decimal
    Public BagsOfWordsMatchingExtractMode As String = ""
    Public BagsOfWordsMatchingExtractLanguage As String = ""
    ''' <summary>
    ''' There are three bags, each with its own words, value, error, criteria and criteria
    ''' parameter, all indexed 1 to 3 in the field names.
    ''' </summary>
    Public BagsOfWordsMatchingBag1 As String = ""
    Public BagsOfWordsMatchingBag2 As String = ""
    Public BagsOfWordsMatchingBag3 As String = ""
    Public BagsOfWordsMatchingBag1Value As Decimal
    Public BagsOfWordsMatchingBag2Value As Decimal
    Public BagsOfWordsMatchingBag3Value As Decimal
    Public BagsOfWordsMatchingBag1Error As Decimal
    Public BagsOfWordsMatchingBag2Error As Decimal
    Public BagsOfWordsMatchingBag3Error As Decimal
    Public BagsOfWordsMatchingBag1Criteria As String = ""
    Public BagsOfWordsMatchingBag2Criteria As String = ""
    Public BagsOfWordsMatchingBag3Criteria As String = ""
    Public BagsOfWordsMatchingBag1CriteriaParam As Decimal
    Public BagsOfWordsMatchingBag2CriteriaParam As Decimal
    Public BagsOfWordsMatchingBag3CriteriaParam As Decimal

    ''' <summary>
    ''' XmlSerializer writes only public members, so this private back reference never enters the
    ''' XML; NonSerialized keeps it out of binary serialisation of the Serializable class as well.
    ''' </summary>
    <NonSerialized()> Private _oParentConfig As ThImgRecognitionConfig

    ''' <summary>Sets the configuration this template belongs to.</summary>
    Public Sub ImgRecogConfigParentSet(oConfig As ThImgRecognitionConfig)
        ' No check is made, so a later call simply replaces the parent; Nothing is also accepted.
        _oParentConfig = oConfig
    End Sub
    ''' <summary>
    ''' This returns Nothing after deserialisation until the parent has been set.
    ''' </summary>
    Public Function ImgRecogConfigParentGet() As ThImgRecognitionConfig
        Return _oParentConfig
    End Function

    ''' <summary>Deep copy through XML serialisation (the parsed arrays and the parent are not copied).</summary>
    Public Function Clone() As ThImgRecognitionTemplate
        ' The copy is made through a round trip of the public fields to XML in memory, so nested
        ' rules and lists become new objects.
        Dim serializer As New XmlSerializer(GetType(ThImgRecognitionTemplate))
        Using ms As New System.IO.MemoryStream()
            serializer.Serialize(ms, Me)
            ' Without rewinding, Deserialize would start reading at the end of the stream and
            ' fail.
            ms.Position = 0
            ' The Object from Deserialize is assigned without a cast, which Option Strict Off
            ' allows.
            Dim oCopy As ThImgRecognitionTemplate = serializer.Deserialize(ms)
            ' The copy shares the same parent instance as the original; only the reference is
            ' assigned here.
            oCopy._oParentConfig = _oParentConfig
            ' Returning inside Using still disposes the stream once the copy has been taken.
            Return oCopy
        End Using
    End Function
End Class

''' <summary>How one field is extracted by a template: fixed value, zonal OCR (Tesseract), OMR, with clean-up rules.</summary>
<Serializable()>
Public Class ThImgRecognitionFieldExtractionRules
    Public FieldName As String = ""
    ''' <summary>
    ''' Type, zone and clean-up values are stored as free text, with no checks made in this class.
    ''' </summary>
    Public FieldExtractionType As String = ""
    Public FieldFixValue As String = ""
    Public FieldZoomImage As String = ""
    Public FieldZoomAutoAdjust As Boolean
    Public OCR_Zone As String = ""
    ''' <summary>
    ''' Both filter lists start empty, and the serializer appends one entry per element from the
    ''' file.
    ''' </summary>
    Public OCR_ZoneEnhaceFilter As New List(Of String)
    Public OCR_FieldCleanUp As New List(Of String)
    Public OCR_FieldCleanUpScripting As String = ""
    Public OCR_Tesseract_Language As String = ""
    Public OCR_Tesseract_PageMode As String = ""
    Public OCR_Tesseract_ConfigFiles As String = ""
    ''' <summary>
    ''' This is an Integer that defaults to 0 when missing from the file.
    ''' </summary>
    Public OCR_FieldPageRecognitionIncidence As Integer
    Public OCR_FieldPageRecognitionEvaluationOperator As String = ""
    Public OCR_FieldPageRecognitionEvaluationValue As String = ""
    Public OMRZone As String = ""
    Public OMRCriteria As String = ""
    Public OMRFieldName As String = ""
    Public OMRFieldValue As String = ""
End Class
