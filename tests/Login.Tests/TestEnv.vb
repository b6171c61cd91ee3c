' ckConfig keeps process-wide state (root folder, loaded config): the tests run one at a time, each with a root folder of its own.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestEnv
    ''' <summary>A fresh root folder made the program's root; its configuration (Dralanex.cfg) uses the given login mode.</summary>
    Function NewConfig(mode As AuthenticationMode) As ThDralanexConfig
        Dim root = Path.Combine(Path.GetTempPath(), "login-tests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        Dim err = ""
        ckConfig.oDralanexConfig = New ThDralanexConfig With {.GeneralWorkingPath = root, .ConfigFilePath = root & "Dralanex.cfg",
            .AuthenticationMode = mode}
        Assert.True(ckConfig.RootPathSet(root, err), err)
        Return ckConfig.oDralanexConfig
    End Function
End Module
