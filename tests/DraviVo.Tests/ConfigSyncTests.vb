' Config synchronisation at start (ThGdip.DralanexConfigSyncronize) from a FileSystem master folder, and the
' update hand-off to ZalraTec.exe.
Public Class ConfigSyncTests
    Implements IDisposable

    ''' <summary>
    ''' xunit builds a new instance of the class for each test, so each test has its own tmp folder,
    ''' which Dispose removes.
    ''' </summary>
    ReadOnly tmp As String = Path.Combine(Path.GetTempPath(), "dravivo-sync-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The built program's folder, two levels above the test output; ZalraTec.exe is taken from
    ''' here, and ElvenixServer from the folder beside it.
    ''' </summary>
    ReadOnly bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin"))

    ''' <summary>
    ''' Creates the parent folders first, so any nested path can be written in one call.
    ''' </summary>
    Private Shared Sub Put(file As String, text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    <Fact>
    Public Sub FileSystem_master_folders_land_in_the_root()
        Dim root = NewRoot()
        Dim master = Path.Combine(tmp, "master")
        Put(Path.Combine(master, "Batches", "WS1.xml"), "<ws/>")
        Put(Path.Combine(master, "ImageTemplates", "WS1", "Invoice.xml"), "<t/>")
        ' Logs is outside the folders the sync copies, so this file must not reach the root.
        Put(Path.Combine(master, "Logs", "not-synced.txt"), "x")
        ' A workset that exists before the sync, which DelPreviousBatches has to remove.
        Put(root & "Batches/Old.xml", "<old/>")
        With ckConfig.oDralanexConfig
            .ConfigurationEngine = ConfigurationEngine.FileSystem
            .ConfigurationEngineFSMasterPath = master
            .ConfigurationEngineDelPreviousBatches = True
        End With
        Dim err = ""
        Assert.True(ThGdip.DralanexConfigSyncronize(err), err)   ' AppUpdate is empty: no update, no hand-off
        Assert.Equal("<ws/>", IO.File.ReadAllText(root & "Batches/WS1.xml"))
        Assert.Equal("<t/>", IO.File.ReadAllText(root & "ImageTemplates/WS1/Invoice.xml"))
        Assert.False(IO.File.Exists(root & "Batches/Old.xml"))           ' previous worksets cleared first
        Assert.False(IO.File.Exists(root & "Logs/not-synced.txt"))       ' only the configuration folders
    End Sub

    <Fact>
    Public Sub Newer_files_without_an_updater_fail_the_sync_without_CLOSE()
        Dim root = NewRoot()
        Dim master = Path.Combine(tmp, "master")
        ' A newer program file with no updater beside it or in the master.
        Put(Path.Combine(master, "AppUpdate", "Dralanex.exe"), "new program")     ' no ZalraTec.exe anywhere
        With ckConfig.oDralanexConfig
            .ConfigurationEngine = ConfigurationEngine.FileSystem
            .ConfigurationEngineFSMasterPath = master
        End With
        ' ckConfig is shared, so the flag is reset in Finally for the tests that follow.
        ckConfig.runningAsService = True                                          ' the service: logged, no message box
        Try
            Dim err = ""
            Assert.False(ThGdip.DralanexConfigSyncronize(err))
            Assert.NotEqual("CLOSE", err)
            Assert.True(IO.File.Exists(root & "AppUpdate/Dralanex.exe"))          ' left for a later run
        Finally
            ckConfig.runningAsService = False
        End Try
    End Sub

    ''' <summary>
    ''' The desktop's program folder is the folder of the running executable, so this test runs the sync in a child
    ''' process started from a fake program folder: a copy of xunit's console runner named Dralanex.exe, running
    ''' this same test (DRAVIVO_SYNC_CHILD set). The master's AppUpdate holds the real ZalraTec.exe and a newer
    ''' Dralanex.exe (a script that notes its start). The sync returns "CLOSE" and the child ends; ZalraTec waits
    ''' for it, moves AppUpdate over the fake program folder and starts the new Dralanex.exe.
    ''' </summary>
    <Fact>
    Public Sub Newer_AppUpdate_files_hand_off_to_ZalraTec_and_CLOSE()
        ' The same test runs twice. The outer run builds the folders and starts the child, and the
        ' child, marked by DRAVIVO_SYNC_CHILD, runs only this branch.
        If Environment.GetEnvironmentVariable("DRAVIVO_SYNC_CHILD") <> "" Then
            ' Child (the desktop): the message boxes before the hand-off are answered by closing them.
            Dim t As New Windows.Forms.Timer With {.Interval = 300}
            ' A Forms timer also ticks while a message box runs its modal loop, so every open form
            ' is closed every 300 ms and the sync is not left waiting for a click.
            AddHandler t.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList().ForEach(Sub(f) f.Close())
            t.Start()
            Dim err = ""
            Dim ok = ThGdip.DralanexConfigSyncronize(err)
            t.Stop()
            Assert.False(ok)
            Assert.Equal("CLOSE", err)
            Return
        End If
        Dim prog = Path.Combine(tmp, "prog"), root = Path.Combine(tmp, "root") & "/", master = Path.Combine(tmp, "master")
        ' Argument 0 is the runner's own executable, so its folder holds the xunit files to copy.
        Dim xunitTools = Path.GetDirectoryName(Path.GetFullPath(Environment.GetCommandLineArgs()(0)))   ' the runner running this test
        Directory.CreateDirectory(prog)
        Directory.CreateDirectory(root)
        ' Copies every xunit file and renames the console runner to Dralanex.exe, so the child's
        ' program folder is prog.
        For Each f In Directory.GetFiles(xunitTools, "xunit*")
            IO.File.Copy(f, Path.Combine(prog, Path.GetFileName(f).Replace("xunit.console.exe", "Dralanex.exe")))
        Next
        ' The program folder's config points the working path at root and the master at master;
        ' the sync reads both at start.
        Put(Path.Combine(prog, "Dralanex.cfg"), "<ThDralanexConfig><GeneralWorkingPath>" & root & "</GeneralWorkingPath>" &
            "<ConfigurationEngine>FileSystem</ConfigurationEngine><ConfigurationEngineFSMasterPath>" & master & "</ConfigurationEngineFSMasterPath></ThDralanexConfig>")
        Put(Path.Combine(master, "Batches", "WS1.xml"), "<ws/>")
        Put(Path.Combine(master, "AppUpdate", "Dralanex.cfg"), "<ThDralanexConfig><GeneralWorkingPath>" & root & "</GeneralWorkingPath></ThDralanexConfig>")
        ' The new program is a shell script that writes started.txt, which is how the outer test
        ' sees that it was launched.
        Put(Path.Combine(master, "AppUpdate", "Dralanex.exe"), "#!/bin/sh" & vbLf & "echo started > """ & Path.Combine(tmp, "started.txt") & """" & vbLf)
        ' Made executable, otherwise it could not be started after the move.
        Process.Start("chmod", "+x """ & Path.Combine(master, "AppUpdate", "Dralanex.exe") & """").WaitForExit()
        ' The real updater is taken from the built program folder.
        IO.File.Copy(Path.Combine(bin, "ZalraTec.exe"), Path.Combine(master, "AppUpdate", "ZalraTec.exe"))

        ' mono runs the renamed runner on this assembly; -method limits the child to this one
        ' test, and -noshadow runs the assemblies in place.
        Dim si As New ProcessStartInfo("mono", """" & Path.Combine(prog, "Dralanex.exe") & """ """ & GetType(ConfigSyncTests).Assembly.Location &
            """ -noshadow -method DraviVo.Tests.ConfigSyncTests.Newer_AppUpdate_files_hand_off_to_ZalraTec_and_CLOSE") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        si.EnvironmentVariables("DRAVIVO_SYNC_CHILD") = "1"
        ' MONO_IOMAP=all makes mono tolerate differences of case and separators in paths.
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        si.EnvironmentVariables("MONO_PATH") = bin   ' ZalraTec's package assemblies
        Dim child = Process.Start(si)
        ' Reading the output asynchronously before waiting keeps a full pipe from stalling the
        ' child.
        Dim output = child.StandardOutput.ReadToEndAsync()
        ' Waits up to 60 s; a child still running is killed so it does not outlive the test.
        Dim ended = child.WaitForExit(60000)
        If Not ended Then child.Kill()
        Assert.True(ended, "the desktop did not end")
        Assert.True(child.ExitCode = 0, output.Result)

        Assert.Equal("<ws/>", IO.File.ReadAllText(root & "Batches/WS1.xml"))          ' configuration synced
        Assert.True(IO.File.Exists(Path.Combine(prog, "ZalraTec.exe")))                 ' updater placed beside the program
        ' The updater works after the child has ended, so the test polls for up to 40 s until
        ' started.txt appears.
        Assert.True(Threading.SpinWait.SpinUntil(Function() IO.File.Exists(Path.Combine(tmp, "started.txt")), 40000), "the new Dralanex.exe was not started")
        Assert.StartsWith("#!/bin/sh", IO.File.ReadAllText(Path.Combine(prog, "Dralanex.exe")))   ' moved over the program
        ' The AppUpdate copy is gone from the root after the move.
        Assert.False(IO.File.Exists(root & "AppUpdate/Dralanex.exe"))
        Assert.Contains(root, IO.File.ReadAllText(Path.Combine(prog, "Dralanex.cfg")))
    End Sub

    ''' <summary>The configuration zip (as the program packs it) of a Batches folder, for the Elvenix and SharePoint engines.</summary>
    Private Sub ConfigZip(dir As String, name As String)
        ' The zip packs WS1.xml from tmp/src/Batches and is written to dir under the given name.
        Put(Path.Combine(tmp, "src", "Batches", "WS1.xml"), "<ws/>")
        Dim err = ""
        Assert.True(ThGdip.DralanexCompressFiles(dir & "/", name, New List(Of String) From {Path.Combine(tmp, "src", "Batches", "WS1.xml")}, err), err)
    End Sub

    <Fact>
    Public Sub Elvenix_item_zip_is_downloaded_and_uncompressed_into_the_root()
        Dim root = NewRoot()
        Dim data = Path.Combine(tmp, "elvenix")                                  ' the stand-in server's data: one CONFIGS item with the zip
        Put(Path.Combine(data, "users.txt"), "alice:s3cret")
        Put(Path.Combine(data, "classes.txt"), "CONFIGS=NAME:string")
        ConfigZip(Path.Combine(data, "docs"), "1.zip")
        Put(Path.Combine(data, "docs", "1.json"), "{id:'1',docClass:'CONFIGS',name:'cfg',fields:[{key:'NAME',value:'OFFICE',dataType:'string'}],extension:'zip'}")
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Binding port 0 picks a free port; the listener is stopped at once so the server process
        ' can bind that number.
        l.Start() : Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
        ' The server takes the port and its data folder as arguments.
        Dim srv = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(bin, "../ElvenixServer/ElvenixServer.exe") & """ " & port & " """ & data & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' Blocks until the server prints its first line, so the sync does not start before the
            ' server listens.
            srv.StandardOutput.ReadLine()                                        ' "listening"
            With ckConfig.oDralanexConfig
                .ConfigurationEngine = ConfigurationEngine.Elvenix
                .ConfigurationEngineElvenixEndPoint = "http://127.0.0.1:" & port & "/elvenix/jsonServices"
                .ConfigurationEngineElvenixUser = "alice"
                .ConfigurationEngineElvenixPass = "s3cret"
                .ConfigurationEngineElvenixItemClass = "CONFIGS"
                ' Matches the NAME field in 1.json, so that item's zip is the one downloaded.
                .ConfigurationEngineElvenixItemFields = "NAME=OFFICE"
            End With
            Dim err = ""
            Assert.True(ThGdip.DralanexConfigSyncronize(err), err)
            Assert.Equal("<ws/>", IO.File.ReadAllText(root & "Batches/WS1.xml"))
        Finally
            ' Placed in Finally so the server process is ended even when an assertion fails.
            srv.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SharePoint_library_zip_is_uncompressed_into_the_root()
        Dim root = NewRoot()
        ' The folder path mirrors the site URL's host and path followed by the library name, under
        ' the folder set in the environment variable below.
        Dim library = Path.Combine(tmp, "sp", "intranet.example", "sites", "it", "Configs")   ' site https://intranet.example/sites/it, library Configs
        Directory.CreateDirectory(library)
        ConfigZip(library, "office.zip")
        Environment.SetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT", Path.Combine(tmp, "sp"))
        With ckConfig.oDralanexConfig
            .ConfigurationEngine = ConfigurationEngine.SharePoint
            .ConfigurationEngineSharepointSiteURL = "https://intranet.example/sites/it"
            .ConfigurationEngineSharepointLoginSchema = "Network"
            .ConfigurationEngineSharepointLibrary = "Configs"
            ' The query on FileLeafRef selects office.zip by its file name.
            .ConfigurationEngineSharepointCriteria = "<View><Query><Where><Eq><FieldRef Name='FileLeafRef'/><Value Type='Text'>office.zip</Value></Eq></Where></Query></View>"
        End With
        Dim err = ""
        Assert.True(ThGdip.DralanexConfigSyncronize(err), err)
        Assert.Equal("<ws/>", IO.File.ReadAllText(root & "Batches/WS1.xml"))
    End Sub

    <Fact>
    Public Sub Dralanex_cloud_refuses_and_the_sync_fails_with_its_own_message()
        Dim root = NewRoot()
        ThGdip.oUserCredential = New ThUserCredentials()                         ' the session the desktop opens at start
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' The port is free again after Stop, so a request to it is refused.
        l.Start() : Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
        ThGdip.oUserCredential.oAddressBook.oElvenixLegacy.ElvenixEndPoint = "http://127.0.0.1:" & port & "/"   ' the vendor cloud: not rebuilt, refuses
        With ckConfig.oDralanexConfig
            ' Enables cloud configurations through the startup configs.
            .GeneralStartupConfigs = "|AllowCloudConfigurations|"
            .ConfigurationEngine = ConfigurationEngine.DralanexCloud
            .ConfigurationEngineDralanexCloudNames = New List(Of String) From {"OFFICE"}
        End With
        Dim err = ""
        Assert.False(ThGdip.DralanexConfigSyncronize(err))
        ' The error starts with the localized failure text, followed by the configuration name.
        Assert.StartsWith(MelnoRo.Localizations.ckLocalizations.CaptikaConfigSyncCloudFailed & "OFFICE", err)
        ' A refused cloud leaves no workset behind.
        Assert.Empty(Directory.GetFiles(root & "Batches"))
    End Sub

    <Fact>
    Public Sub Elvenix_config_download_that_fails_keeps_the_previous_configuration()
        Dim root = NewRoot()
        Put(root & "ImageTemplates/WS1/Invoice.xml", "<t/>")
        ' With this set, a completed sync would clear the old templates; the file surviving shows
        ' that nothing is deleted when the download fails.
        ckConfig.oDralanexConfig.ConfigurationEngineDelPreviousTemplates = True
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start() : Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
        Dim srv As New Net.HttpListener()                                       ' answers the configuration query, then is unavailable
        srv.Prefixes.Add("http://127.0.0.1:" & port & "/")
        srv.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Dim ctx = srv.GetContext()
                                     ' The first request, the configuration query, gets one item
                                     ' with a hash; every later request, the file download
                                     ' included, gets 503.
                                     Dim reply = Text.Encoding.UTF8.GetBytes("<searchResults><item id=""7"" class=""SD_CAPTIKA_CONFIGS"" name=""cfg""><field name=""C_HASH"" value=""abc""/></item></searchResults>")
                                     ctx.Response.KeepAlive = False
                                     ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                                     ctx.Response.Close()
                                     Do
                                         ctx = srv.GetContext()
                                         ctx.Response.StatusCode = 503
                                         ctx.Response.Close()
                                     Loop
                                 End Sub)
        Try
            ThGdip.oUserCredential = New ThUserCredentials() With {.ElvenixHttpEndPoint = "http://127.0.0.1:" & port & "/elvenix/http-services", .ElvenixHttpUser = "alice"}
            Dim err = ""
            Assert.False(ThGdip.DralanexConfigSyncronizeDralanexCloud("ElvenixIntegrated", "OFFICE", "", False, err))
            ' The failed download is reported with the "Failed getting file" text.
            Assert.True(err.StartsWith("Failed getting file"), err)
            Assert.Equal("<t/>", IO.File.ReadAllText(root & "ImageTemplates/WS1/Invoice.xml"))
        Finally
            srv.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The child shares tmp with its parent, so only the parent cleans up; a test that never
        ' created tmp has nothing to remove.
        If Environment.GetEnvironmentVariable("DRAVIVO_SYNC_CHILD") <> "" OrElse Not Directory.Exists(tmp) Then Return
        ' A process of this test still running (an updater that did not end): stopped by its own id.
        For Each d In Directory.GetDirectories("/proc")
            ' Folders under /proc that are not process ids, and processes that end meanwhile,
            ' throw inside the Try and are skipped.
            Try
                ' Any process whose command line mentions tmp, such as the updater or the new
                ' program, is killed using the id taken from its folder name.
                If IO.File.ReadAllText(d & "/cmdline").Contains(tmp) Then Process.GetProcessById(CInt(Path.GetFileName(d))).Kill()
            Catch
            End Try
        Next
        ' Half a second for the killed processes to let go of their files before the folder is
        ' deleted.
        Threading.Thread.Sleep(500)
        Directory.Delete(tmp, True)
    End Sub
End Class
