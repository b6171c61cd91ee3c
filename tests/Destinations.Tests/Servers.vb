Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' ckConfig and ThGdip keep process-wide state (root folder, cached config): the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The servers the capture and release paths talk to, each started once on loopback: OpenSSH's sshd (SFTP/SCP, port 22,
''' a key made here), pyftpdlib (FTP, port 21), moto (S3, a free port, given to the AWS SDK by AWS_ENDPOINT_URL_S3) and a
''' small POP3 server in this process (a free port). The session classes of the program take a host name only, hence 21/22 (run as root).
''' </summary>
Public Class Servers
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dest-servers-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly FtpHome As String = Dir & "/ftp"
    Public ReadOnly SshKey As String = Dir & "/userkey"
    Public ReadOnly S3Url As String
    Public ReadOnly Pop3 As Pop3Server
    Private ReadOnly procs As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(FtpHome)
        Run("ssh-keygen", "-q -t ed25519 -N """" -f " & Dir & "/hostkey")
        Run("ssh-keygen", "-q -t ed25519 -N """" -f " & SshKey)
        File.Copy(SshKey & ".pub", Dir & "/authorized_keys")
        Directory.CreateDirectory("/run/sshd")
        File.WriteAllText(Dir & "/sshd_config", String.Join(vbLf, {"ListenAddress 127.0.0.1", "Port 22", "HostKey " & Dir & "/hostkey",
            "AuthorizedKeysFile " & Dir & "/authorized_keys", "PasswordAuthentication no", "KbdInteractiveAuthentication no",
            "PermitRootLogin prohibit-password", "StrictModes no", "UsePAM no", "PidFile " & Dir & "/sshd.pid", "Subsystem sftp internal-sftp"}) & vbLf)
        Start("/usr/sbin/sshd", "-D -e -f " & Dir & "/sshd_config", 22)
        Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -w -d " & FtpHome & " -u cap -P capw", 21)
        Dim s3Port = FreePort()
        Start("python3", "-m moto.server -H 127.0.0.1 -p " & s3Port, s3Port)
        S3Url = "http://127.0.0.1:" & s3Port
        Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", S3Url)
        Pop3 = New Pop3Server()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Sub Run(exe As String, args As String)
        Using p = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>Starts a server and waits until its port answers.</summary>
    Private Sub Start(exe As String, args As String, port As Integer)
        Dim p = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        procs.Add(p)
        For i = 1 To 150
            Try
                Using c As New TcpClient()
                    c.Connect(IPAddress.Loopback, port)
                    Return
                End Using
            Catch ex As SocketException
                If p.HasExited Then Exit For
                Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException(exe & " does not answer on port " & port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In procs
            Try
                If Not p.HasExited Then p.Kill()
                p.WaitForExit(5000)
            Catch
            End Try
        Next
        Pop3.Dispose()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>A POP3 mailbox (RFC 1939: USER/PASS, STAT, LIST, UIDL, RETR, TOP, DELE, RSET, NOOP, QUIT) with the messages put in Messages.</summary>
Public Class Pop3Server
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Port As Integer
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Using c = listener.AcceptTcpClient(), s = c.GetStream(), r As New StreamReader(s, Encoding.ASCII), w As New StreamWriter(s, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                    Session(r, w)
                End Using
            Loop
        Catch
        End Try
    End Sub

    Private Sub Session(r As StreamReader, w As StreamWriter)
        Dim deleted As New HashSet(Of Integer)
        w.WriteLine("+OK POP3 ready")
        Do
            Dim line = r.ReadLine()
            If line Is Nothing Then Return
            Dim a = line.Split(" "c)
            Dim n = If(a.Length > 1, Val(a(1)), 0)
            Select Case a(0).ToUpperInvariant()
                Case "CAPA" : w.WriteLine("+OK" & vbCrLf & "USER" & vbCrLf & "UIDL" & vbCrLf & "TOP" & vbCrLf & ".")
                Case "USER", "NOOP", "RSET" : w.WriteLine("+OK")
                Case "PASS" : w.WriteLine(If(a.Length > 1 AndAlso a(1) = "mailpw", "+OK", "-ERR login"))
                Case "STAT" : w.WriteLine("+OK " & Messages.Count & " " & Messages.Sum(Function(m) m.Length))
                Case "LIST", "UIDL"
                    w.WriteLine("+OK")
                    For i = 1 To Messages.Count
                        w.WriteLine(i & " " & If(a(0).ToUpperInvariant() = "LIST", Messages(i - 1).Length.ToString(), "m" & i))
                    Next
                    w.WriteLine(".")
                Case "RETR", "TOP"
                    Dim m = Messages(n - 1)
                    If a(0).ToUpperInvariant() = "TOP" Then m = m.Substring(0, m.IndexOf(vbCrLf & vbCrLf) + 2)
                    w.WriteLine("+OK")
                    w.Write(String.Join(vbCrLf, m.Split({vbCrLf}, StringSplitOptions.None).Select(Function(l) If(l.StartsWith("."), "." & l, l))))
                    w.WriteLine(vbCrLf & ".")
                Case "DELE" : deleted.Add(n) : w.WriteLine("+OK")
                Case "QUIT"
                    For Each d In deleted.OrderByDescending(Function(x) x)
                        Messages.RemoveAt(d - 1)
                    Next
                    w.WriteLine("+OK")
                    Return
                Case Else : w.WriteLine("-ERR")
            End Select
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
