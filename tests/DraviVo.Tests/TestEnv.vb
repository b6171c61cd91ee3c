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
End Module
