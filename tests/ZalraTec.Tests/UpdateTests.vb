' ZalraTec.exe (out/bin) copied into a fake program folder whose Dralanex.cfg points at a temp root,
' started with mono as a user starts it (DISPLAY from .ci/run: Xvfb with a window manager).
Public Class UpdateTests
    Implements IDisposable

    ReadOnly tmp As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
    ReadOnly prog As String = Path.Combine(tmp, "prog")
    ReadOnly upd As String = Path.Combine(tmp, "root", "AppUpdate")
    ReadOnly bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin"))
    ReadOnly started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(prog)
        Directory.CreateDirectory(upd)
        File.Copy(Path.Combine(bin, "ZalraTec.exe"), Path.Combine(prog, "ZalraTec.exe"))
        File.WriteAllText(Path.Combine(prog, "Dralanex.cfg"), "<GeneralWorkingPath>" & Path.Combine(tmp, "root") & "</GeneralWorkingPath>")
        File.WriteAllText(Path.Combine(prog, "Dralanex.exe"), "old")
        ' The new program: a script that notes its start.
        File.WriteAllText(Path.Combine(upd, "Dralanex.exe"), "#!/bin/sh" & vbLf & "echo started > """ & Path.Combine(tmp, "started.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(upd, "Dralanex.exe") & """").WaitForExit()
        File.WriteAllText(Path.Combine(upd, "ZalraTec.exe"), "new updater")
    End Sub

    Private Function Mono(exe As String) As Process
        Dim si As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False}
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        si.EnvironmentVariables("MONO_PATH") = bin   ' ZalraTec's package assemblies
        Dim p = Process.Start(si)
        started.Add(p)
        Return p
    End Function

    <Fact>
    Public Sub MovesAppUpdateOverProgramAndStartsDralanex()
        Dim z = Mono(Path.Combine(prog, "ZalraTec.exe"))
        Assert.True(z.WaitForExit(30000), "ZalraTec did not end")
        Assert.StartsWith("#!/bin/sh", File.ReadAllText(Path.Combine(prog, "Dralanex.exe")))
        Assert.False(File.Exists(Path.Combine(upd, "Dralanex.exe")))
        Assert.Equal("new updater", File.ReadAllText(Path.Combine(upd, "ZalraTec.exe")))   ' the updater is not moved
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Path.Combine(tmp, "started.txt")), 10000), "Dralanex.exe not started")
    End Sub

    <Fact>
    Public Sub WaitsWhileMonoRunsDralanex()
        ' A running "mono Dralanex.exe" (a copy of ZalraTec, which waits on itself): its process name is mono's.
        Directory.CreateDirectory(Path.Combine(tmp, "other"))
        File.Copy(Path.Combine(bin, "ZalraTec.exe"), Path.Combine(tmp, "other", "Dralanex.exe"))
        Dim d = Mono(Path.Combine(tmp, "other", "Dralanex.exe"))
        Threading.Thread.Sleep(1000)
        Dim z = Mono(Path.Combine(prog, "ZalraTec.exe"))
        Assert.False(z.WaitForExit(4000))
        Assert.True(File.Exists(Path.Combine(upd, "Dralanex.exe")))
        d.Kill()
        Assert.True(z.WaitForExit(30000), "ZalraTec did not end")
        Assert.False(File.Exists(Path.Combine(upd, "Dralanex.exe")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In started
            If Not p.HasExited Then p.Kill()
        Next
        Directory.Delete(tmp, True)
    End Sub
End Class
