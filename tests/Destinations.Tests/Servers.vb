Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' ckConfig and ThGdip keep process-wide state (root folder, cached config): the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The servers the capture and release paths talk to, each started once on loopback: OpenSSH's sshd (SFTP/SCP, port 22,
''' a key made here), pyftpdlib (FTP, port 21), moto (S3, a free port, given to the AWS SDK by AWS_ENDPOINT_URL_S3) and
''' Dovecot (POP3, a free port: user in, password mailpw, a maildir in MailDir owned by the mail user). The session classes of the program take a host name only, hence 21/22 (run as root).
''' </summary>
Public Class Servers
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dest-servers-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly FtpHome As String = Dir & "/ftp"
    Public ReadOnly SshKey As String = Dir & "/userkey"
    Public ReadOnly S3Url As String
    Public ReadOnly MailDir As String = Dir & "/mail"
    Public ReadOnly Pop3Port As Integer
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
        For Each d In {"new", "cur", "tmp"}
            Directory.CreateDirectory(MailDir & "/" & d)
        Next
        Run("chown", "-R mail:mail " & MailDir)
        File.WriteAllText(Dir & "/passwd", "in:{PLAIN}mailpw" & vbLf)
        Pop3Port = FreePort()
        File.WriteAllText(Dir & "/dovecot.conf", String.Join(vbLf, {"base_dir = " & Dir & "/dovecot", "state_dir = " & Dir & "/dovecot-state",
            "log_path = " & Dir & "/dovecot.log", "listen = 127.0.0.1", "protocols = pop3", "ssl = no", "disable_plaintext_auth = no",
            "first_valid_uid = 1", "mail_location = maildir:" & MailDir, "passdb {", "driver = passwd-file", "args = " & Dir & "/passwd", "}",
            "userdb {", "driver = static", "args = uid=mail gid=mail home=" & MailDir, "}",
            "service pop3-login {", "inet_listener pop3 {", "port = " & Pop3Port, "}", "}"}) & vbLf)
        Start("/usr/sbin/dovecot", "-F -c " & Dir & "/dovecot.conf", Pop3Port)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Run(exe As String, args As String)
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
        Run("/usr/sbin/dovecot", "-c " & Dir & "/dovecot.conf stop")              ' a clean stop: the master ends its children
        For Each p In procs
            Try
                If Not p.HasExited Then p.Kill()
                p.WaitForExit(5000)
            Catch
            End Try
        Next
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class
