Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' The domain of the Windows login mode: Debian's slapd on a free loopback port, with a test directory made at test time
''' (base dc=test,dc=local; users under ou=Users with Active Directory's attributes sAMAccountName and memberOf; groups under
''' ou=Groups). Active Directory also takes a bare account name in a simple bind (Mono's DirectoryEntry binds simply); slapd
''' takes only a DN, so the domain is reached through a small loopback relay that turns a bind name without "=" into the
''' user's DN (cn=name,ou=Users,base) and passes everything else on unchanged.
''' </summary>
Public Class LdapDirectory
    Implements IDisposable
    ''' <summary>
    ''' Base DN of the test tree; the LDIF entries, the suffix in slapd.conf and the DN the relay
    ''' builds for a bare name all sit under it.
    ''' </summary>
    Public Const Base = "dc=test,dc=local"
    ''' <summary>
    ''' A fresh GUID-named folder per instance holds slapd.conf, the LDIF and the database; Dispose
    ''' deletes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "login-ldap-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Only the relay connects to this port; clients are given the relay's port through Domain.
    ''' </summary>
    Private ReadOnly slapdPort As Integer = FreePort()
    ''' <summary>
    ''' Port 0 lets the OS pick the port; Domain reads it from LocalEndpoint once the listener has
    ''' been started at the end of New.
    ''' </summary>
    Private ReadOnly relay As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly slapd As Process

    ''' <summary>The domain as the login form takes it (AuthenticationDomainDefault): host:port/base DN.</summary>
    Public ReadOnly Property Domain As String
        Get
            Return "127.0.0.1:" & CType(relay.LocalEndpoint, IPEndPoint).Port & "/" & Base
        End Get
    End Property

    Public Sub New()
        ' The db subfolder must exist before slapadd writes the database into it.
        Directory.CreateDirectory(Path.Combine(dir, "db"))
        File.WriteAllText(Path.Combine(dir, "slapd.conf"), String.Join(vbLf,
            "include /etc/ldap/schema/core.schema", "include /etc/ldap/schema/cosine.schema",
            "include /etc/ldap/schema/inetorgperson.schema",
            "attributetype ( 1.2.840.113556.1.4.221 NAME 'sAMAccountName' EQUALITY caseIgnoreMatch SYNTAX 1.3.6.1.4.1.1466.115.121.1.15 SINGLE-VALUE )",
            "attributetype ( 1.2.840.113556.1.2.102 NAME 'memberOf' EQUALITY distinguishedNameMatch SYNTAX 1.3.6.1.4.1.1466.115.121.1.12 )",
            "modulepath /usr/lib/ldap", "moduleload back_mdb",
            "access to attrs=userPassword by anonymous auth by * none",
            "access to * by users read", "database mdb", "suffix """ & Base & """", "directory " & dir & "/db", ""))
        ' LDIF entries are separated by blank lines; the base entry comes first and the two ous
        ' next, so each entry's parent precedes it in the file.
        Dim ldif As New StringBuilder($"dn: {Base}{vbLf}objectClass: dcObject{vbLf}objectClass: organization{vbLf}o: test{vbLf}dc: test{vbLf}{vbLf}")
        For Each ou In {"Users", "Groups"}
            ldif.Append($"dn: ou={ou},{Base}{vbLf}objectClass: organizationalUnit{vbLf}ou: {ou}{vbLf}{vbLf}")
        Next
        ' user, password, groups
        For Each u In {({"alice", "alice-pw", "Scanners"}), ({"root", "root-pw", "Scanners|DralanexAdmins"}), ({"carol", "carol-pw", "Sales"})}
            ' extensibleObject admits the two attribute types declared in slapd.conf on an
            ' inetOrgPerson entry; sn is set because inetOrgPerson requires it.
            ldif.Append($"dn: cn={u(0)},ou=Users,{Base}{vbLf}objectClass: inetOrgPerson{vbLf}objectClass: extensibleObject{vbLf}sn: {u(0)}{vbLf}sAMAccountName: {u(0)}{vbLf}userPassword: {u(1)}{vbLf}")
            ' The groups field splits on "|", so root gets two memberOf values and the others get
            ' one; memberOf is stored as written here, not computed from the group entries.
            For Each g In u(2).Split("|"c) : ldif.Append($"memberOf: cn={g},ou=Groups,{Base}{vbLf}") : Next
            ldif.Append(vbLf)
        Next
        For Each g In {"Scanners", "DralanexAdmins", "Sales"}
            ' groupOfNames requires at least one member, so each group gets a placeholder member.
            ldif.Append($"dn: cn={g},ou=Groups,{Base}{vbLf}objectClass: groupOfNames{vbLf}member: cn=nobody{vbLf}{vbLf}")
        Next
        File.WriteAllText(Path.Combine(dir, "data.ldif"), ldif.ToString())
        ' slapadd loads the LDIF into the database before slapd starts; Run throws with slapadd's
        ' error output on a nonzero exit code.
        Run("/usr/sbin/slapadd", $"-f {dir}/slapd.conf -l {dir}/data.ldif")
        ' -d 0 keeps slapd in the foreground as a child process that Dispose can kill; -h makes it
        ' listen only on the loopback port.
        slapd = Process.Start(New ProcessStartInfo("/usr/sbin/slapd", $"-d 0 -f {dir}/slapd.conf -h ldap://127.0.0.1:{slapdPort}/") With {.UseShellExecute = False})
        ' Waits up to about 5 seconds (50 tries, 100 ms apart) for slapd to accept a connection;
        ' if it never does, the constructor goes on and the tests fail later.
        For i = 1 To 50
            Try
                Using c As New TcpClient("127.0.0.1", slapdPort) : End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        ' The relay listens only after the wait for slapd; Accept then runs on a background thread
        ' for the fixture's lifetime.
        relay.Start()
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True} : t.Start()
    End Sub

    Private Shared Sub Run(exe As String, args As String)
        ' Standard error is read to the end before WaitForExit, so a child that writes a lot of
        ' error output cannot block on a full pipe.
        Using p = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True})
            Dim err = p.StandardError.ReadToEnd() : p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(exe & " failed: " & err)
        End Using
    End Sub

    ''' <summary>
    ''' Binds port 0 to learn a free port, then releases it for slapd to take.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Dim p = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Each accepted client gets its own slapd connection and two threads: Pump copies replies back
    ''' unchanged, and Forward parses requests and may rewrite them. AcceptTcpClient throws once
    ''' Dispose stops the listener, which ends the loop.
    ''' </summary>
    Private Sub Accept()
        Try
            Do
                Dim client = relay.AcceptTcpClient()
                Dim server As New TcpClient("127.0.0.1", slapdPort)
                Dim down As New Thread(Sub() Pump(server.GetStream(), client.GetStream())) With {.IsBackground = True} : down.Start()
                Dim up As New Thread(Sub() Forward(client.GetStream(), server.GetStream())) With {.IsBackground = True} : up.Start()
            Loop
        Catch ex As Exception   ' the listener was stopped
        End Try
    End Sub

    ''' <summary>
    ''' Closing dst when the source ends or fails passes the close on to the other side of the pair.
    ''' </summary>
    Private Shared Sub Pump(src As Stream, dst As Stream)
        Try
            src.CopyTo(dst)
        Catch ex As Exception
        Finally
            dst.Close()
        End Try
    End Sub

    ''' <summary>Client to slapd, one LDAP message at a time; a BindRequest (0x60) by a bare account name gets the user's DN.</summary>
    Private Shared Sub Forward(src As Stream, dst As Stream)
        Try
            Do
                ' Each LDAP message is one BER element; tag is its outer tag, and msg holds the
                ' message ID followed by the operation.
                Dim tag As Integer, msg = ReadTlv(src, tag)
                If msg Is Nothing Then Exit Do
                Dim parts = Split(msg)
                ' parts(0) is the message ID and parts(1) the operation; every other message is
                ' re-encoded from the same elements.
                If parts.Count > 1 AndAlso parts(1).Key = &H60 Then
                    ' A BindRequest holds version, name and authentication, so bind(1) is the bind
                    ' name.
                    Dim bind = Split(parts(1).Value)
                    Dim name = Encoding.UTF8.GetString(bind(1).Value)
                    ' A name containing "=" is treated as a DN and left alone, and so is the empty
                    ' name of an anonymous bind.
                    If name <> "" AndAlso Not name.Contains("=") Then
                        ' Example: "alice" becomes "cn=alice,ou=Users,dc=test,dc=local" under
                        ' BER's universal OCTET STRING tag 4.
                        bind(1) = New KeyValuePair(Of Integer, Byte())(4, Encoding.UTF8.GetBytes($"cn={name},ou=Users,{Base}"))
                        parts(1) = New KeyValuePair(Of Integer, Byte())(&H60, Join(bind))
                    End If
                    ' The message is rebuilt from its parts, so its length reflects any rewritten
                    ' name.
                    msg = Join(parts)
                End If
                Dim bytes = Tlv(tag, msg)
                dst.Write(bytes, 0, bytes.Length)
            Loop
        Catch ex As Exception
        Finally
            dst.Close()
        End Try
    End Sub

    ''' <summary>One BER element from the stream: its tag and content; Nothing at the end of the stream.</summary>
    Private Shared Function ReadTlv(s As Stream, ByRef tag As Integer) As Byte()
        ' ReadByte returns -1 at the end of the stream, which becomes Nothing and ends the
        ' caller's loop.
        tag = s.ReadByte()
        If tag < 0 Then Return Nothing
        Dim len = s.ReadByte()
        ' Long form: the low seven bits give the count of length bytes that follow, most
        ' significant first. Example: 0x82 0x01 0x2C gives 300.
        If len > &H7F Then
            Dim n = len And &H7F : len = 0
            For i = 1 To n : len = (len << 8) Or s.ReadByte() : Next
        End If
        ' A zero length gives an empty array; a read that stops early returns Nothing, just as the
        ' end of the stream does.
        Dim buf(len - 1) As Byte, got = 0
        While got < len
            Dim r = s.Read(buf, got, len - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    Private Shared Function Tlv(tag As Integer, content As Byte()) As Byte()
        Dim len As New List(Of Byte)
        ' Short form for lengths up to 127, otherwise long form. Example: on a little-endian
        ' machine, 300 gives {2C,01,00,00}, which reversed and stripped of leading zeros becomes
        ' 01 2C, so the length is written as 82 01 2C.
        If content.Length < &H80 Then
            len.Add(CByte(content.Length))
        Else
            Dim b = BitConverter.GetBytes(content.Length).Reverse().SkipWhile(Function(x) x = 0).ToArray()
            len.Add(CByte(&H80 Or b.Length)) : len.AddRange(b)
        End If
        Return {CByte(tag)}.Concat(len).Concat(content).ToArray()
    End Function

    ''' <summary>
    ''' Reads consecutive elements from the buffer, keeping each one's tag and content, until the
    ''' buffer runs out.
    ''' </summary>
    Private Shared Function Split(content As Byte()) As List(Of KeyValuePair(Of Integer, Byte()))
        Dim list As New List(Of KeyValuePair(Of Integer, Byte()))
        Using ms As New MemoryStream(content)
            Do
                Dim tag As Integer, c = ReadTlv(ms, tag)
                If c Is Nothing Then Exit Do
                list.Add(New KeyValuePair(Of Integer, Byte())(tag, c))
            Loop
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Reverses Split: it re-encodes each element and concatenates them.
    ''' </summary>
    Private Shared Function Join(parts As List(Of KeyValuePair(Of Integer, Byte()))) As Byte()
        Return parts.SelectMany(Function(p) Tlv(p.Key, p.Value)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener ends Accept; slapd is killed and awaited before its folder,
        ' database included, is deleted.
        relay.Stop()
        slapd.Kill() : slapd.WaitForExit()
        Directory.Delete(dir, True)
    End Sub
End Class
