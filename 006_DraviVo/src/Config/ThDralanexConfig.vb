Option Strict Off
Imports System.Xml.Serialization

''' <summary>
''' Application configuration (Dralanex.cfg, XML). Read by ThGdip.DralanexConfigGet and written by SaveConfig.
''' The Captika/Thuban names are the same settings under their other name (XmlIgnore views of one field).
''' </summary>
<Serializable()>
Public Class ThDralanexConfig

    Public Enum eConfigurationSettingsName
        E_AUTO_UPDATE
    End Enum
    ''' <summary>
    ''' With no explicit values, ACTIVE is 0 and INACTIVE is 1, so a variable of this type that was
    ''' never assigned reads as ACTIVE.
    ''' </summary>
    Public Enum eConfigurationSettingsValue
        ACTIVE
        INACTIVE
    End Enum
    ''' <summary>
    ''' The members take 0, 1 and 2 in the order listed, so N_VERSION is the zero value of the type.
    ''' </summary>
    Public Enum eApplicationVersionFields
        N_VERSION
        D_DOWNLOAD_FTP
        D_WHATS_NEW
    End Enum

    ' General
    Public GeneralWorkingPath As String = ""
    ''' <summary>
    ''' XmlSerializer builds the object with its field initialisers before reading, so any element
    ''' missing from the file keeps the value given here: "" for strings, False or 0 for the unset
    ''' Boolean and numeric fields.
    ''' </summary>
    Public GeneralLanguage As String = ""
    Public GeneralBatchName As String = ""
    Public GeneralJavaPath As String = ""
    Public GeneralPDFEnginePriorizeList As String = ""
    Public GeneralStartupConfigs As String = ""
    Public GeneralLog2Elvenix As String = ""
    Public bGeneralAppAutoUpgrade As Boolean
    Public OCREngine As String = ""
    Public OCRLibrary As String = ""
    Public CloudReportsActivate As Boolean
    ''' <summary>
    ''' Both clean-up settings start at 7 and 30, and those values survive a load whenever the file
    ''' has no element for them.
    ''' </summary>
    Public CleanAgeTempDir As Integer = 7
    Public CleanJobsDone As Integer = 30

    ' Authentication
    Public AuthenticationMode As AuthenticationMode = AuthenticationMode.None
    Public AuthenticationDomainDefault As String = ""
    Public AuthenticationDomainAdminGroups As String = ""
    Public AuthenticationDomainUserGroups As String = ""
    Public AuthenticationElvenixProxy As String = ""
    Public AuthenticationElvenixPreviousURL As String = ""
    Public AuthenticationElvenixEndPoint As String = ""
    ''' <summary>
    ''' Each list starts empty, and the serializer adds the file's items to that instance; an absent
    ''' element leaves an empty list, never Nothing.
    ''' </summary>
    Public AuthenticationElvenixAdminUsers As New List(Of String)
    Public AuthenticationElvenixRememberLogin As Boolean
    Public AuthenticationDralanexUsers As New List(Of ThDralanexUser)
    Public APIClients As New List(Of ThApiClient)

    ' Configuration engine
    Public ConfigurationEngine As ConfigurationEngine = ConfigurationEngine.None
    Public ConfigurationEngineFSMasterPath As String = ""
    Public ConfigurationEngineElvenixProxyURL As String = ""
    Public ConfigurationEngineElvenixPreviousURL As String = ""
    Public ConfigurationEngineElvenixEndPoint As String = ""
    Public ConfigurationEngineElvenixUser As String = ""
    Public ConfigurationEngineElvenixPass As String = ""
    Public ConfigurationEngineElvenixItemClass As String = ""
    Public ConfigurationEngineElvenixItemName As String = ""
    Public ConfigurationEngineElvenixItemFields As String = ""
    Public ConfigurationEngineElvenixItemFieldsUpdatePrevious As String = ""
    Public ConfigurationEngineSharepointSiteURL As String = ""
    Public ConfigurationEngineSharepointLoginSchema As String = ""
    Public ConfigurationEngineSharepointLoginUser As String = ""
    Public ConfigurationEngineSharepointLoginPassword As String = ""
    Public ConfigurationEngineSharepointLibrary As String = ""
    Public ConfigurationEngineSharepointCriteria As String = ""
    Public ConfigurationEngineSharepointItemName As String = ""
    Public ConfigurationEngineDralanexCloudNames As New List(Of String)
    Public ConfigurationEngineDralanexCloudServer As String = ""
    Public ConfigurationEngineDelPreviousBatches As Boolean
    Public ConfigurationEngineDelPreviousTemplates As Boolean
    Public ConfigurationEngineDelPreviousWorkbenches As Boolean
    Public ConfigurationFilesToSyncronize As New List(Of String)

    ' Service and time-outs
    Public ServiceWorksetThreads As Integer = 1
    Public ServiceCPULimit As Integer = 50
    Public ServiceHealthMemRestart As Long
    Public ServiceRestartInterval As Integer
    ''' <summary>
    ''' Page and image extraction default to 60 and layer extraction to 30; the unit is not set
    ''' here.
    ''' </summary>
    Public TimeOutPDFExtractPages As Integer = 60
    Public TimeOutPDFExtractImages As Integer = 60
    Public TimeOutPDFExtractLayer As Integer = 30

    ' Visual
    Public VisualCustomizationTemplate As String = ""
    Public VisualCustomizationAllwaysOnTop As Boolean
    Public VisualCustomizationFullScreen As Boolean
    Public VisualCustomizationHideTitle As Boolean
    Public VisualCustomizationWellcomeWorkbench As String = ""

    ' Web API (PrilaBex)
    Public APIPortHttp As Integer
    Public APIPortHttps As Integer
    Public APIsCertifName As String = ""
    Public APIsCertifPass As String = ""
    Public APIAcceptedOrigins As String = ""
    Public APIDBConnectionStr As String = ""
    Public APIDocsMode As String = ""
    Public APILoginRateLimitPerMinute As Integer
    Public APIMaxRequestBodyMB As Integer
    Public APISyncMaxWaitSeconds As Integer
    Public APITokenLifetime As Integer
    Public APITokenSigningKey As String = ""
    Public APITokenValidateIssuer As Boolean
    Public APITokenValidateAudience As Boolean
    ''' <summary>
    ''' This flag is the only token check that starts as True, so a file without these elements
    ''' validates lifetime but not issuer or audience.
    ''' </summary>
    Public APITokenValidateLifetime As Boolean = True
    Public APITokenValidIssuer As String = ""
    Public APITokenValidAudience As String = ""

    ' Cloud AI
    Public AmazonDefaultSecFile As String = ""
    Public AmazonLimit As Integer
    Public AmazonCache As Integer
    Public OpenAiDefaultSecFile As String = ""
    Public OpenAiLimit As Integer
    Public OpenAiCache As Integer

    ' Web scan
    Public WebScanAPiCaptureFSPath As String = ""
    Public WebScanAPiCaptureFSPathAllow As Boolean
    Public WebScanAPiCaptureUseNTwain As Boolean

    ''' <summary>File this configuration was read from (set by ThGdip.DralanexConfigGet); SaveConfig writes it back there.</summary>
    <XmlIgnore()> Public ConfigFilePath As String = ""

    ''' <summary>
    ''' Writes the configuration as XML to Dralanex.cfg and points ckConfig's root folder at GeneralWorkingPath.
    ''' </summary>
    Public Function SaveConfig(Optional ByRef errMsg As String = "") As Boolean
        ' Any exception in serialising, deleting, moving or setting the root ends in the Catch,
        ' which returns False.
        Try
            Dim path As String = ConfigFilePath
            ' If no file was loaded, the default is Dralanex.cfg in the folder from
            ' DralanexPathConfigGet.
            If path = "" Then path = System.IO.Path.Combine(Functions.ckConfig.DralanexPathConfigGet(), "Dralanex.cfg")
            Dim serializer As New XmlSerializer(GetType(ThDralanexConfig))
            ' The XML is written in full to "<path>.new" first, so an exception during
            ' serialisation leaves the existing configuration file untouched; FileMode.Create also
            ' truncates any leftover .new file.
            Dim tempFile As String = path & ".new"
            Using fs As New System.IO.FileStream(tempFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                serializer.Serialize(fs, Me)
            End Using
            ' File.Move throws when the target exists, so the old file is deleted just before the
            ' completed temporary file is renamed into its place.
            If System.IO.File.Exists(path) Then System.IO.File.Delete(path)
            System.IO.File.Move(tempFile, path)
            ' Remembering the path makes later saves of this instance go to the same file, even
            ' when it started out empty.
            ConfigFilePath = path
            ' This runs with the final path, not the temporary one, and only after the move has
            ' succeeded.
            Functions.ckConfig.ConfigFileSerializationInvalidate(path)
            ' An empty working path, or a folder that does not exist, leaves ckConfig's root
            ' unchanged.
            If GeneralWorkingPath <> "" AndAlso System.IO.Directory.Exists(GeneralWorkingPath) Then
                ' errMsg is passed on ByRef, so a message set by RootPathSet reaches the caller
                ' even though SaveConfig still returns True.
                Functions.ckConfig.RootPathSet(GeneralWorkingPath, errMsg)
            End If
            Return True
        Catch ex As Exception
            ' A failure after the move still leaves the new file written, so False does not always
            ' mean the disk is unchanged.
            errMsg = "SaveConfig: " & ex.Message
            Return False
        End Try
    End Function
End Class

''' <summary>An internal user (AuthenticationDralanexUsers). UserPass holds the stored hash.</summary>
<Serializable()>
Public Class ThDralanexUser
    Public UserID As String = ""
    Public UserPass As String = ""
    Public UserName As String = ""
    ''' <summary>
    ''' This is a plain Boolean, so a user element without it loads as False.
    ''' </summary>
    Public UserTokenAdmin As Boolean
    ''' <summary>Worksets the user may use, separated by "|".</summary>
    Public UserWorksets As String = ""
End Class

''' <summary>A client of the web API (APIClients). ClientSecret holds the hashed key.</summary>
<Serializable()>
Public Class ThApiClient
    Public ClientId As String = ""
    Public ClientSecret As String = ""
    Public Description As String = ""
    ''' <summary>Worksets the client may use, separated by "|" (empty: all).</summary>
    Public Worksets As String = ""
    ''' <summary>
    ''' Dates are kept as strings, so an empty value is simply stored as "" and no date parsing
    ''' happens here.
    ''' </summary>
    Public ExpiresUtc As String = ""
    ''' <summary>
    ''' A client element without Enabled loads as enabled, because the initialiser runs before
    ''' deserialisation.
    ''' </summary>
    Public Enabled As Boolean = True
    Public CreatedUtc As String = ""
End Class

Public Enum AuthenticationMode
    ''' <summary>
    ''' Each pair of names shares one value, so they compare equal; for example,
    ''' AuthenticationMode.Thuban = AuthenticationMode.Elvenix is True.
    ''' </summary>
    None = 0
    NoAuthentication = 0
    Internal = 1
    CaptikaLogin = 1
    Windows = 2
    LocalAD = 2
    Elvenix = 3
    Thuban = 3
    ElvenixCloud = 4
    ThubanCloud = 4
    ''' <summary>
    ''' Only this member has no second name, and 0 (None) is the default of the configuration field.
    ''' </summary>
    ActiveDirectoryIntegrated = 5
End Enum

Public Enum ConfigurationEngine
    ''' <summary>
    ''' As in AuthenticationMode, paired names share a value; for example, CaptikaCloud and
    ''' DralanexCloud are both 4.
    ''' </summary>
    None = 0
    NoEngine = 0
    FileSystem = 1
    Elvenix = 2
    Thuban = 2
    SharePoint = 3
    DralanexCloud = 4
    CaptikaCloud = 4
    Ftp = 5
End Enum
