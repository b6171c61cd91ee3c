' ckConfig and ThGdip keep process-wide state (root folder, cached config): the tests run one at a time,
' each against a root folder of its own under the temp folder, set before any library call.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestEnv
    ''' <summary>A fresh root folder (ending with a separator) made the program's root, with its subfolders.</summary>
    Function NewRoot() As String
        Dim root = Path.Combine(Path.GetTempPath(), "dravivo-tests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        Dim err = ""
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg"}
        Assert.True(ckConfig.RootPathSet(root, err), err)
        Return root
    End Function

    ''' <summary>
    ''' The program looks for some files beside the running program (its exe's folder): the test runs again in a child
    ''' process started from a copy of xunit's runner in a program folder that holds these entries of out/bin (folders
    ''' linked, files copied). True in the parent, after the child passed; False in the child, which goes on with the test.
    ''' </summary>
    Function RanInProgramFolder(test As String, ParamArray entries As String()) As Boolean
        If Environment.GetEnvironmentVariable("DRAVIVO_TESTS_CHILD") <> "" Then Return False
        Dim bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin"))
        Dim prog = Path.Combine(Path.GetTempPath(), "dravivo-prog-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(prog)
        Try
            For Each f In Directory.GetFiles(Path.GetDirectoryName(Path.GetFullPath(Environment.GetCommandLineArgs()(0))), "xunit*")
                IO.File.Copy(f, Path.Combine(prog, Path.GetFileName(f)))
            Next
            For Each e In entries
                If Directory.Exists(Path.Combine(bin, e)) Then
                    Process.Start("ln", "-s """ & Path.Combine(bin, e) & """ """ & Path.Combine(prog, e) & """").WaitForExit()
                Else
                    IO.File.Copy(Path.Combine(bin, e), Path.Combine(prog, e))
                End If
            Next
            Dim si As New ProcessStartInfo("mono", """" & Path.Combine(prog, "xunit.console.exe") & """ """ & GetType(TestEnv).Assembly.Location &
                """ -noshadow -method " & test) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            si.EnvironmentVariables("DRAVIVO_TESTS_CHILD") = "1"
            si.EnvironmentVariables("MONO_IOMAP") = "all"
            Using child = Process.Start(si)
                Dim output = child.StandardOutput.ReadToEndAsync()
                Dim ended = child.WaitForExit(300000)
                If Not ended Then child.Kill()
                Assert.True(ended, "the child run did not end")
                Assert.True(child.ExitCode = 0 AndAlso output.Result.Contains("Total: 1, Errors: 0, Failed: 0"), output.Result)
            End Using
        Finally
            Directory.Delete(prog, True)
        End Try
        Return True
    End Function
End Module
