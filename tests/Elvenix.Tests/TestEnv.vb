Imports System.Net
Imports System.Net.Sockets

' ckConfig, ThGdip and the token cache of ThubanJsonServices are process-wide: the tests run one at a time, each with a
' root folder of its own and a stand-in server (stubs/ElvenixServer) of its own on a free loopback port.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The stand-in Elvenix server as a process (mono ElvenixServer.exe port dataDir), with its data folder.</summary>
Friend Class StandIn
    Implements IDisposable
    Public ReadOnly Data As String
    Public ReadOnly Port As Integer
    Private proc As Process

    ''' <summary>users.txt / classes.txt / trays.txt as the server's set-up; the server keeps its documents under Data/docs.</summary>
    Public Sub New(Optional users As String = "alice:s3cret:DRALANEX_ADM,WS1",
                   Optional classes As String = "INVOICES=Invoice:string,Amount:integer,STATUS:string,ERRMSG:string",
                   Optional trays As String = "PENDING=INVOICES|STATUS=NEW")
        Data = Path.Combine(Path.GetTempPath(), "elvenix-standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Data)
        File.WriteAllText(Path.Combine(Data, "users.txt"), users)
        File.WriteAllText(Path.Combine(Data, "classes.txt"), classes)
        File.WriteAllText(Path.Combine(Data, "trays.txt"), trays)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Start()
    End Sub

    Public Sub Start()
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../ElvenixServer/ElvenixServer.exe"))
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & Port & " """ & Data & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        proc = Process.Start(psi)
        Dim line = proc.StandardOutput.ReadLine()        ' "ElvenixServer listening on ..."
        If line Is Nothing OrElse Not line.Contains("listening") Then Assert.Fail("stand-in did not start: " & proc.StandardError.ReadToEnd())
    End Sub

    Public Sub [Stop]()
        If proc IsNot Nothing AndAlso Not proc.HasExited Then proc.Kill() : proc.WaitForExit()
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port & "/elvenix"
        End Get
    End Property

    ''' <summary>A document the server keeps (docs/id.json), as the server itself stores it.</summary>
    Public Function Doc(id As String) As Newtonsoft.Json.Linq.JObject
        Return Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(Data, "docs", id & ".json")))
    End Function

    Public Function DocIds() As String()
        Return Directory.GetFiles(Path.Combine(Data, "docs"), "*.json").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(x) CInt(x)).ToArray()
    End Function

    Public Function FieldOf(id As String, key As String) As String
        Return CStr(Doc(id)("fields").FirstOrDefault(Function(f) CStr(f("key")) = key)?("value"))
    End Function

    ''' <summary>A document put on the server beforehand (as another client of the server would), through its own JSON service.</summary>
    Public Function Seed(json As String) As String
        Using wc As New WebClient()
            Dim login = Newtonsoft.Json.Linq.JObject.Parse(wc.UploadString(Url & "/jsonServices/thubanLogin", "{user: ""alice"", password: """ & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("s3cret")) & """}"))
            Dim r = Newtonsoft.Json.Linq.JObject.Parse(wc.UploadString(Url & "/jsonServices/createDocument", json.Replace("[TOKEN]", CStr(login("msg")))))
            Return CStr(r("documentID"))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class

Friend Module TestEnv
    ''' <summary>A fresh root folder made the program's root; the application configuration uses Elvenix login at the stand-in.</summary>
    Function NewRoot(server As StandIn, Optional endPoint As String = "/jsonServices") As String
        Dim root = Path.Combine(Path.GetTempPath(), "elvenix-tests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        Dim err = ""
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg",
            .AuthenticationMode = AuthenticationMode.Elvenix, .AuthenticationElvenixEndPoint = server.Url & endPoint,
            .AuthenticationElvenixRememberLogin = True}
        Assert.True(ckConfig.RootPathSet(root, err), err)
        Return root
    End Function

    ''' <summary>The SecFile the worksets name (cmbThubanInputMode / cmbThubanPublishMode): the stand-in's endpoint and a user of it.</summary>
    Sub SaveSecFile(name As String, endPoint As String, Optional user As String = "alice", Optional pass As String = "s3cret")
        Dim sf As New Functions.Security.SecFileThuban()
        Assert.True(sf.saveConfig(name, "", "", endPoint, user, pass))
    End Sub
End Module
