' Keeps per-user daily image counters and per-user preferences as JSON files in one folder, and
' shows the counters in a label that it adds to its own Controls. LoadStats must run first: it
' fixes the folder and user name, loads that day's record and the preference list, then calls
' ShowVariable. ShowVariable builds the label, shows the counts and saves through StatsSave
' whenever any counter is nonzero. UserPreferenceAdd changes the in-memory list and rewrites the
' files, while UserPreferenceGet only reads the list. Option Compare Text makes every = and <>
' string test here case-insensitive, so "WS1" and "ws1" name the same workset.
Option Compare Text
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json

<Serializable()> _
Public Class ThStats

    ''' <summary>
    ''' Created lazily by the first ShowVariable call when still Nothing.
    ''' </summary>
    Public oLabel As Label
    Public UserName As String
    ''' <summary>
    ''' Starts as an empty record and is replaced only when a stored file deserializes to a non-null
    ''' record.
    ''' </summary>
    Public oStatRecord As New ThStatRecord
    Public ThUserPreferences As New List(Of ThUserPreference)
    ''' <summary>
    ''' While True, UserPreferenceAdd returns True without changing or saving anything.
    ''' </summary>
    Public bUserPreferencesHaltUpdate As Boolean = False
    ''' <summary>
    ''' Empty until LoadStats runs with a non-empty path. While it is empty, StatsSave writes
    ''' nothing.
    ''' </summary>
    Dim WorkingPath As String


    Public Sub New()


        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' An empty statPath returns True without loading anything, so later saves stay no-ops. Any IO
    ''' or JSON exception is logged and gives False.
    ''' </summary>
    Public Function LoadStats(ByVal statPath As String, ByVal loginName As String, ByVal statDate As Date) As Boolean
        Try
            If statPath <> "" Then
                ' Safe to call Last because the path is known to be non-empty. For example,
                ' "C:\stats" becomes "C:\stats\", so the concatenations below form valid file
                ' paths.
                If statPath.Last() <> "\" Then statPath = statPath & "\" 'tests if the string following the path and file does not ends with separator and make sure it does end before saving the file path
                If Not Directory.Exists(statPath) Then
                    Directory.CreateDirectory(statPath)
                End If
                WorkingPath = statPath
                ' Turns a "DOM\ann" login into "DOM_ann", so the name cannot add a subfolder to
                ' the file path.
                UserName = Replace(loginName, "\", "_")
                oStatRecord.Day = statDate
                ' The name embeds the full file-time value of the Date, so the same calendar day
                ' passed with different times of day maps to different files.
                Dim FilePathAndName As String = WorkingPath & UserName & "_" & oStatRecord.Day.ToFileTimeUtc & ".json"
                If File.Exists(FilePathAndName) Then
                    Dim STR = File.ReadAllText(FilePathAndName)
                    Dim WS = JsonConvert.DeserializeObject(Of ThStatRecord)(STR)
                    ' A loaded record brings its own Day, which matches the one used to name the
                    ' file when StatsSave wrote it.
                    If WS IsNot Nothing Then oStatRecord = WS
                End If
                ' One preferences file per user, shared across all days.
                Dim FilePathAndNameUserPreferences As String = WorkingPath & UserName & "_" & "UserPreferences.json"
                If File.Exists(FilePathAndNameUserPreferences) Then
                    Dim tempStr = File.ReadAllText(FilePathAndNameUserPreferences)
                    Dim tempWS = JsonConvert.DeserializeObject(Of List(Of ThUserPreference))(tempStr)
                    If tempWS IsNot Nothing Then ThUserPreferences = tempWS
                End If
                ' Can write the day's file immediately when the loaded counters are nonzero.
                ShowVariable()
            End If
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    Public Function ShowVariable() As Boolean
        Try
            If oLabel Is Nothing Then
                oLabel = New Label()
                ' Sized once from Width and Height at creation; later resizes of the control do
                ' not reach the label.
                oLabel.AutoSize = False
                oLabel.Width = Width
                oLabel.Height = Height
                oLabel.Font = New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
                oLabel.TextAlign = ContentAlignment.MiddleCenter
                Controls.Add(oLabel)
                oLabel.Parent = Me
                oLabel.BackColor = Color.Transparent
                BackgroundImageLayout = ImageLayout.Stretch
                Refresh()
            End If

            ' Example: 12 scanned and 10 released shows "12/10 Imgs." and saves. When both
            ' counters are zero, the text is cleared and nothing is saved. The import, delete and
            ' document counters are never displayed.
            If oStatRecord.ImagesScanned <> 0 OrElse oStatRecord.ImagesReleased <> 0 Then
                oLabel.Text = oStatRecord.ImagesScanned.ToString & "/" & oStatRecord.ImagesReleased.ToString & " Imgs."
                Refresh()
                StatsSave()
            Else
                oLabel.Text = ""
            End If
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the whole day file on each call. The preferences file is written only when the list
    ''' holds at least one entry.
    ''' </summary>
    Public Function StatsSave(Optional saveUserPreferences As Boolean = False) As Boolean
        Try
            ' Nothing is saved until LoadStats has set a stats folder.
            If String.IsNullOrEmpty(WorkingPath) Then Return True
            Dim FilePathAndName As String = WorkingPath & UserName & "_" & oStatRecord.Day.ToFileTimeUtc & ".json"
            System.IO.File.WriteAllText(FilePathAndName, JsonConvert.SerializeObject(oStatRecord, Formatting.Indented))
            If ThUserPreferences.Count > 0 Then
                Dim FilePathAndNameThUserPreference As String = WorkingPath & UserName & "_" & "UserPreferences.json"
                System.IO.File.WriteAllText(FilePathAndNameThUserPreference, JsonConvert.SerializeObject(ThUserPreferences, Formatting.Indented))
            End If
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function


    Public Sub UserPreferenceAddDecimal(workset As String, configurationName As String, value As Decimal)
        ' Invariant culture keeps the stored text, such as "1.5", independent of the machine's
        ' locale, so UserPreferenceGetDecimal can read it back.
        UserPreferenceAdd(workset, configurationName, value.ToString(CultureInfo.InvariantCulture))
    End Sub
    Public Function UserPreferenceGetDecimal(workset As String, configurationName As String, defaultValue As Decimal) As Decimal
        Dim aux As Decimal
        ' A missing entry yields Nothing and an unparseable one fails TryParse; both return
        ' defaultValue.
        If Decimal.TryParse(UserPreferenceGet(workset, configurationName), NumberStyles.Any, CultureInfo.InvariantCulture, aux) Then
            Return aux
        End If
        Return defaultValue
    End Function
    ''' <summary>
    ''' Finds a matching entry by workset and name. If the value is unchanged, it returns True
    ''' without saving; otherwise it updates or appends the entry and rewrites the files. On an
    ''' exception, the function falls through and returns False.
    ''' </summary>
    Public Function UserPreferenceAdd(workset As String, configurationName As String, configurationValue As String) As Boolean
        Try
            Dim cup As New ThUserPreference
            If workset = "" OrElse configurationName = "" OrElse bUserPreferencesHaltUpdate Then Return True
            For Each itm In ThUserPreferences
                If itm.WorkSet = workset AndAlso itm.ConfigurationName = configurationName Then
                    cup = itm
                    If cup.ConfigurationValue <> configurationValue Then
                        Exit For
                    Else
                        Return True
                    End If
                End If
            Next
            ' A Nothing ConfigurationName is taken to mean the loop found no match, so the fresh
            ' instance is appended.
            If cup.ConfigurationName Is Nothing Then 'means that there is not a record and then will be created
                cup.ConfigurationName = configurationName
                cup.WorkSet = workset
                ThUserPreferences.Add(cup)
            End If
            cup.ConfigurationValue = configurationValue
            StatsSave(True)
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function
    ''' <summary>
    ''' Linear scan that returns the first match's value, or Nothing when no entry matches.
    ''' </summary>
    Public Function UserPreferenceGet(workset As String, configurationName As String) As String
        Try
            Dim cup As New ThUserPreference
            For Each itm In ThUserPreferences
                If itm.WorkSet = workset AndAlso itm.ConfigurationName = configurationName Then
                    Return itm.ConfigurationValue
                End If
            Next

        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try
    End Function
End Class
''' <summary>
''' Serialized to and from JSON by StatsSave and LoadStats, which include both the public fields and
''' the properties.
''' </summary>
<Serializable()> _
Public Class ThStatRecord
    ''' <summary>
    ''' Not filled by ThStats; file names use ThStats.UserName instead.
    ''' </summary>
    Public UserName As String
    Public Day As Date
    Public TimeWakeUp As Date
    Public TimeSleep As Date
    Private _ImagesScanned As Integer
    Public Property ImagesScanned() As Integer
        Get
            Return _ImagesScanned
        End Get
        Set(ByVal Value As Integer)
            ' Assigns only when the value differs; no other side effect follows.
            If _ImagesScanned <> Value Then
                _ImagesScanned = Value
            End If
        End Set
    End Property
    Private _ImagesImported As Integer
    Public Property ImagesImported() As Integer
        Get
            Return _ImagesImported
        End Get
        Set(ByVal Value As Integer)
            If _ImagesImported <> Value Then
                _ImagesImported = Value
            End If
        End Set
    End Property
    Public ImagesReleased As Integer
    Public ImagesDeleted As Integer
    Public DocsScanned As Integer
    Public DocsImported As Integer
    Public DocsReleased As Integer
    Public DocsDeleted As Integer
End Class
