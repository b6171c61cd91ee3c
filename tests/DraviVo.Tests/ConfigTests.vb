' Configuration read/write: ThGdip.DralanexConfigGet reads Dralanex.cfg (XML), ThDralanexConfig.SaveConfig writes it.
Public Class ConfigTests

    <Fact>
    Public Sub SaveConfig_then_ConfigGet_reads_the_same_settings()
        Dim root = NewRoot()
        Dim cfgPath = root & "Dralanex.cfg"
        Dim cfg As New ThDralanexConfig With {.ConfigFilePath = cfgPath, .GeneralWorkingPath = root,
            .ConfigurationEngine = ConfigurationEngine.FileSystem, .ConfigurationEngineFSMasterPath = root & "master",
            .GeneralLanguage = "es", .ServiceWorksetThreads = 3}
        cfg.ConfigurationEngineDralanexCloudNames.Add("ARG-FACT")
        Dim err = ""
        ' SaveConfig reports failure through its Boolean result and puts the reason in err, which
        ' the assertion then shows as its failure message.
        Assert.True(cfg.SaveConfig(err), err)

        Dim read As ThDralanexConfig = Nothing
        ' The last argument True forces a read of the file; the second test shows that False hands
        ' back the cached config instead.
        Assert.True(ThGdip.DralanexConfigGet(read, cfgPath, err, True), err)
        ' A distinct object shows that the values below came from parsing the file, not from the
        ' instance that was saved.
        Assert.NotSame(cfg, read)
        Assert.Equal(ConfigurationEngine.FileSystem, read.ConfigurationEngine)
        Assert.Equal(root & "master", read.ConfigurationEngineFSMasterPath)
        Assert.Equal("es", read.GeneralLanguage)
        Assert.Equal(3, read.ServiceWorksetThreads)
        Assert.Equal({"ARG-FACT"}, read.ConfigurationEngineDralanexCloudNames)
        ' A forced read also replaces the cached config with the one it just read.
        Assert.Same(read, ckConfig.oDralanexConfig)          ' the read config is the cached one
    End Sub

    <Fact>
    Public Sub ConfigGet_returns_the_cached_config_unless_forced()
        NewRoot()
        Dim cached = ckConfig.oDralanexConfig
        Dim other As ThDralanexConfig = Nothing
        ' Without forcing, the path is never opened, so even a nonexistent file succeeds.
        Assert.True(ThGdip.DralanexConfigGet(other, "/nonexistent/Dralanex.cfg", "", False))
        Assert.Same(cached, other)
    End Sub

    <Fact>
    Public Sub ConfigGet_of_a_broken_file_fails_with_the_file_named()
        Dim root = NewRoot()
        ' The root element is never closed and the thread count is not a number, so parsing must
        ' fail.
        File.WriteAllText(root & "bad.cfg", "<ThDralanexConfig><ServiceWorksetThreads>x</ServiceWorksetThreads>")
        Dim read As ThDralanexConfig = Nothing
        Dim err = ""
        Assert.False(ThGdip.DralanexConfigGet(read, root & "bad.cfg", err, True))
        Assert.Contains("bad.cfg", err)
    End Sub

    <Fact>
    Public Sub A_missing_working_path_defaults_and_is_saved()
        Dim root = NewRoot()
        Dim cfgPath = root & "empty.cfg"
        ' Only the language is set, so every other setting has to come from the defaults.
        File.WriteAllText(cfgPath, "<?xml version=""1.0""?><ThDralanexConfig><GeneralLanguage>en</GeneralLanguage></ThDralanexConfig>")
        Dim read As ThDralanexConfig = Nothing
        Dim err = ""
        Assert.True(ThGdip.DralanexConfigGet(read, cfgPath, err, True), err)
        Assert.Equal("C:\CaptikaBatches\", read.GeneralWorkingPath)
        ' The default is written back into the same file during the read.
        Assert.Contains("<GeneralWorkingPath>C:\CaptikaBatches\</GeneralWorkingPath>", File.ReadAllText(cfgPath))
    End Sub
End Class
