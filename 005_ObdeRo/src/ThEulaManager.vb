' Loads a license agreement bundled as embedded RTF resources, checks whether the current
' agreement was already accepted, and records acceptance. Load reads a JSON manifest for version,
' effective date and supported languages, picks the RTF text and computes a hash, filling the
' public properties. IsAccepted and RecordAcceptance read those properties, so Load must succeed
' first. Acceptance is kept in one JSON file under the configured folder, next to a folder of RTF
' snapshots, and a copy is also sent as a cloud event.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports DraviVo.ThImgOps
Imports Functions.ckConfig
Imports Newtonsoft.Json.Linq

Public Class ThEulaManager
    Private Const MANIFEST_RESOURCE As String = "ObdeRo.eula_manifest.json"
    Private Const EULA_RESOURCE_PREFIX As String = "ObdeRo.eula_"
    Private Const EULA_RESOURCE_EXTENSION As String = ".rtf"
    Private Const LOCAL_ACCEPTANCE_FILE As String = "eula_acceptance.json"
    Private Const LOCAL_SNAPSHOTS_FOLDER As String = "eula_snapshots"

    ''' <summary>
    ''' Set by Load; an empty or unloaded value makes IsAccepted compare against Nothing.
    ''' </summary>
    Public Property Version As String
    Public Property EffectiveDate As String
    Public Property Hash As String
    Public Property RtfContent As String
    Public Property LanguageCode As String

    ''' <summary>
    ''' Returns False with errMsg set instead of throwing; a manifest missing any read key throws
    ''' inside the Try and is reported the same way.
    ''' </summary>
    Public Function Load(langCode As String, ByRef errMsg As String) As Boolean
        Try
            Dim manifestJson As String = GetResourceString(MANIFEST_RESOURCE)
            If String.IsNullOrEmpty(manifestJson) Then
                errMsg = "EULA manifest not found in resources"
                Return False
            End If

            Dim manifest As JObject = JObject.Parse(manifestJson)
            Version = manifest("version").ToString()
            EffectiveDate = manifest("effective_date").ToString()

            Dim supportedLanguages As List(Of String) = manifest("supported_languages").Select(Function(x) x.ToString()).ToList()
            Dim defaultLanguage As String = manifest("default_language").ToString()

            ' A requested code such as "xx" that is not listed in supported_languages is replaced
            ' by the manifest default before any resource is looked up.
            If String.IsNullOrEmpty(langCode) OrElse Not supportedLanguages.Contains(langCode) Then
                langCode = defaultLanguage
            End If

            LanguageCode = langCode

            Dim resourceName As String = EULA_RESOURCE_PREFIX & langCode & EULA_RESOURCE_EXTENSION
            RtfContent = GetResourceString(resourceName)

            ' A listed language whose RTF resource is absent still falls back to the default text,
            ' and LanguageCode is reset so the recorded languageShown matches what was loaded.
            If String.IsNullOrEmpty(RtfContent) Then
                RtfContent = GetResourceString(EULA_RESOURCE_PREFIX & defaultLanguage & EULA_RESOURCE_EXTENSION)
                LanguageCode = defaultLanguage
            End If

            If String.IsNullOrEmpty(RtfContent) Then
                ' langCode here is the language requested after the manifest check, not
                ' necessarily the default that was also tried.
                errMsg = "EULA content not found for language: " & langCode
                Return False
            End If

            ' Hash always comes from the default-language text, so an acceptance stays valid when
            ' the user later views a different language of the same version.
            Dim defaultRtf As String = GetResourceString(EULA_RESOURCE_PREFIX & defaultLanguage & EULA_RESOURCE_EXTENSION)
            Hash = ComputeSha256(defaultRtf)

            Return True
        Catch ex As Exception
            errMsg = "Error loading EULA: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any read or parse failure, or a missing file, counts as not accepted.
    ''' </summary>
    Public Function IsAccepted(licenseNode As String) As Boolean
        Try
            Dim acceptancePath As String = GetLocalAcceptancePath()
            If Not File.Exists(acceptancePath) Then
                Return False
            End If

            Dim content As String = File.ReadAllText(acceptancePath)
            Dim acceptance As JObject = JObject.Parse(content)

            Dim acceptedVersion As String = acceptance.Value(Of String)("version")
            Dim acceptedHash As String = acceptance.Value(Of String)("hash")
            Dim acceptedNode As String = acceptance.Value(Of String)("licenseNode")

            ' Option Compare Text makes these string comparisons case-insensitive, so a license
            ' node differing only in letter case still matches.
            Return acceptedVersion = Version AndAlso
                   acceptedHash = Hash AndAlso
                   acceptedNode = licenseNode
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the snapshot, then the local acceptance file, then tries the cloud call; only local
    ''' failures make this return False.
    ''' </summary>
    Public Function RecordAcceptance(licenseNode As String, clientEmail As String, captikaVersion As String, ByRef errMsg As String) As Boolean
        Try
            Dim windowsUser As String = Environment.UserName
            Dim machineName As String = Environment.MachineName
            Dim localIp As String = GetMachineIpAddress()
            Dim acceptanceDateUtc As DateTime = DateTime.UtcNow
            ' contentHash covers the text actually shown, unlike Hash, which covers the default
            ' language.
            Dim contentHash As String = ComputeSha256(RtfContent)
            Dim snapshotPath As String = SaveRtfSnapshot(acceptanceDateUtc)

            Dim acceptance As New JObject From {
                {"version", Version},
                {"hash", Hash},
                {"contentHash", contentHash},
                {"contentFormat", "rtf"},
                {"licenseNode", licenseNode},
                {"clientEmail", clientEmail},
                {"windowsUser", windowsUser},
                {"machineName", machineName},
                {"captikaVersion", captikaVersion},
                {"languageShown", LanguageCode},
                {"acceptanceDateUtc", acceptanceDateUtc.ToString("o")},
                {"effectiveDate", EffectiveDate},
                {"snapshotPath", snapshotPath}
            }

            Dim acceptancePath As String = GetLocalAcceptancePath()
            Dim acceptanceDir As String = Path.GetDirectoryName(acceptancePath)
            If Not Directory.Exists(acceptanceDir) Then
                Directory.CreateDirectory(acceptanceDir)
            End If
            File.WriteAllText(acceptancePath, acceptance.ToString())

            ' A failed cloud send is only logged, so the local record stands and the method still
            ' returns True.
            Try
                RecordAcceptanceOnCloud(acceptance.ToString())
            Catch ex As Exception
                LogEulaEvent("Failed to send EULA acceptance to Elvenix: " & ex.Message)
            End Try

            Return True
        Catch ex As Exception
            errMsg = "Error recording acceptance: " & ex.Message
            Return False
        End Try
    End Function

    Private Function SaveRtfSnapshot(acceptanceDateUtc As DateTime) As String
        Dim snapshotsDir As String = Path.Combine(DralanexPathConfigGet(), LOCAL_SNAPSHOTS_FOLDER)
        If Not Directory.Exists(snapshotsDir) Then
            Directory.CreateDirectory(snapshotsDir)
        End If

        ' The name combines version, language and the UTC time to the second, e.g. version "2" and
        ' language "en" give eula_v2_en_ followed by the yyyyMMdd_HHmmss stamp.
        Dim snapshotFileName As String = String.Format("eula_v{0}_{1}_{2}.rtf", Version, LanguageCode, acceptanceDateUtc.ToString("yyyyMMdd_HHmmss"))
        Dim snapshotPath As String = Path.Combine(snapshotsDir, snapshotFileName)

        ' Two acceptances in the same second reuse the existing file rather than overwriting it.
        If Not File.Exists(snapshotPath) Then
            File.WriteAllText(snapshotPath, RtfContent, Encoding.UTF8)
        End If

        Return snapshotPath
    End Function

    Private Sub RecordAcceptanceOnCloud(acceptanceJson As String)
        Dim response As String = String.Empty
        ' The response text returned by the call is not examined here.
        ThGdip.oUserCredential.AddEventOnCloud("EulaAccepted", 0, acceptanceJson, "EULA", response)
    End Sub

    Private Sub LogEulaEvent(message As String)
        Try
            ' Swallows any logging error so a logging failure cannot turn a recorded acceptance
            ' into an error.
            ThGdip.DralanexTrackLog("CAPTIKA", "ThEulaManager", enmLogType.Err, enmLogItemType.Trace, message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" both for a missing resource and for any read error, which callers treat as "not
    ''' found".
    ''' </summary>
    Private Function GetResourceString(resourceName As String) As String
        Try
            Dim asm As Assembly = Assembly.GetExecutingAssembly()
            Using resStream As Stream = asm.GetManifestResourceStream(resourceName)
                If resStream Is Nothing Then
                    Return ""
                End If
                Using reader As New StreamReader(resStream, Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Produces 64 lowercase hex characters from the UTF-8 bytes; null or empty input gives ""
    ''' rather than the hash of empty data.
    ''' </summary>
    Private Function ComputeSha256(content As String) As String
        If String.IsNullOrEmpty(content) Then Return ""

        Using hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim bytes As Byte() = hasher.ComputeHash(Encoding.UTF8.GetBytes(content))
            Dim sb As New StringBuilder(bytes.Length * 2)
            For Each b As Byte In bytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    Private Function GetLocalAcceptancePath() As String
        Return Path.Combine(DralanexPathConfigGet(), LOCAL_ACCEPTANCE_FILE)
    End Function

    ''' <summary>
    ''' Returns the first IPv4 address the host name resolves to, or "" when none exists or
    ''' resolution fails.
    ''' </summary>
    Private Function GetMachineIpAddress() As String
        Try
            For Each ip As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
                If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    Return ip.ToString()
                End If
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function
End Class
