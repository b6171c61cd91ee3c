using System.Drawing;
using System.Security;
using DraviVo;
using Functions;
using Xunit;

/// <summary>
/// The robot's job processing (006 ThUserCredentials.WorksetProcessAsyncFileSystem, "[JobAPI]" over JobsAPIQueue).
/// The licence gate at its top (IsServerModeEnabled) refuses here, so each test begins behind it: the per-file step
/// the gated code starts on its own thread for each queued file, with the batch set up as it sets it up.
/// </summary>
public partial class RobotTests : IDisposable
{
    private readonly string root;

    public RobotTests()
    {
        root = Path.Combine(Path.GetTempPath(), "robot-tests-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        Directory.CreateDirectory(Path.Combine(root, "Batches"));
        Directory.CreateDirectory(Path.Combine(root, "JobsAPIQueue"));
        ckConfig.oDralanexConfig = new ThDralanexConfig { GeneralWorkingPath = root, ConfigFilePath = root + "Dralanex.cfg" };
        string err = "";
        Assert.True(ckConfig.RootPathSet(root, ref err), err);
        // The session the program opens at start (the licence behind the gate is not checked again per page).
        DraviVo.ThImgOps.ThGdip.oUserCredential ??= new ThUserCredentials();
    }

    public void Dispose() { try { Directory.Delete(root, true); } catch (IOException) { } }

    private string Dir(params string[] parts) => Path.Combine(new[] { root }.Concat(parts).ToArray());

    /// <summary>Workset WS1 with a Marker field, the given settings and the given VB script in its code-script box (switched on).</summary>
    private void Workset(string hooks, string settings = "") =>
        File.WriteAllText(Dir("Batches", "WS1.xml"),
            "<WorkSet>" + settings + "<chkActivateCodeScript>True</chkActivateCodeScript><txtCodeScript>" + SecurityElement.Escape(
                "Imports DraviVo\nNamespace DralanexScripting\nPublic Class DralanexScript\n" +
                "    Public bHalt As Boolean\n    Public sHaltMsg As String\n    Public lHaltOnDoc As Long\n    Public lHaltOnPage As Long\n    Public sHaltOnField As String\n" +
                hooks + "End Class\nEnd Namespace\n") + "</txtCodeScript>" +
            "<WorkSetFields><Field txt_FieldName=\"Marker\" cmb_FieldScope=\"Document\" cmb_FieldType=\"Text\" cmb_FieldAccess=\"Optional\"" +
            " txt_FieldMask=\"\" txt_FieldMinSize=\"0\" txt_FieldMaxSize=\"0\" txt_FieldValueList=\"\" /></WorkSetFields></WorkSet>");

    /// <summary>A one-page job in the queue as the API leaves it (JobsAPIQueue/&lt;Workset&gt;_&lt;GUID&gt;.PNG); returns the job id.</summary>
    private string QueueJob()
    {
        string id = "WS1_" + Guid.NewGuid();
        using (var bmp = new Bitmap(40, 60))
        {
            using (var g = Graphics.FromImage(bmp)) { g.Clear(Color.White); g.FillRectangle(Brushes.Black, 5, 5, 30, 10); }
            bmp.Save(Dir("JobsAPIQueue", id + ".PNG"), System.Drawing.Imaging.ImageFormat.Png);
        }
        return id;
    }

    /// <summary>What WorksetProcessAsyncFileSystem does for each queued file of a job request once past the gate.</summary>
    private static void ProcessQueuedFile(string file)
    {
        string name = Path.GetFileName(file);
        var batch = new ThBatch
        {
            WorkingPath = file,
            WorksetName = name.Substring(0, name.IndexOf('_')),
            BatchName = Path.GetFileNameWithoutExtension(file),
            oJobRequest = new prireVia.Worksets.ckJobStartRequest(),
        };
        new ThUserCredentials().WorksetProcessAsyncFileSystemThread(batch);
    }

    private string Tree() => string.Join(", ", Directory.GetFileSystemEntries(root, "*", SearchOption.AllDirectories));

    [Fact]
    public void QueuedJob_WhosePagesTheLicenceRefuses_GoesToJobsAPIError()
    {
        Workset("");
        string id = QueueJob();

        ProcessQueuedFile(Dir("JobsAPIQueue", id + ".PNG"));

        // Adding pages checks the licence's page limit (ckBatch.AddPageCheckAvailability), which refuses here.
        Assert.True(File.Exists(Dir("JobsAPIError", id + ".err")), Tree());
        Assert.Contains(MelnoRo.Localizations.ckLocalizations.LProcessingLimitCrossed, File.ReadAllText(Dir("JobsAPIError", id + ".err")));
        Assert.True(File.Exists(Dir("JobsAPIError", id + ".PNG")), Tree());
        Assert.Empty(Directory.GetFiles(Dir("JobsAPIQueue")));
        Assert.True(SpinWait.SpinUntil(() => !Directory.Exists(Dir("JobsTemp", id)), 10000), Tree());   // BatchDelete removes the folder in the background (ckConfig.DirectoryDeleteAsync)
        Assert.False(Directory.Exists(Dir("JobsAPIDone", id)));
    }

    [Fact]
    public void WorksetFile_WhosePagesTheLicenceRefuses_GoesToTheErrorFolderOfItsBatch()
    {
        // A workset's own input file (the desktop's background processing and the robot's WorksetProcessAll): no job request.
        Workset("");
        string file = Dir("JobsAPIQueue", QueueJob() + ".PNG");
        var batch = new ThBatch { WorkingPath = file, WorksetName = "WS1" };

        new ThUserCredentials().WorksetProcessAsyncFileSystemThread(batch);

        string[] errors = Directory.GetFiles(Dir("Error"), "*.err", SearchOption.AllDirectories);
        Assert.True(errors.Length == 1, Tree());
        Assert.StartsWith("WS1_", Path.GetFileName(Path.GetDirectoryName(errors[0])));
        Assert.True(File.Exists(Path.ChangeExtension(errors[0], ".PNG")), Tree());
        Assert.False(File.Exists(file));
    }

    [Fact]
    public void DeepCleanAtRobotStart_EmptiesJobsTemp_AndKeepsRecentDoneJobs()
    {
        Directory.CreateDirectory(Dir("JobsTemp", "WS1_left-over"));
        Directory.CreateDirectory(Dir("JobsAPIDone", "WS1_done"));
        File.WriteAllText(Dir("JobsAPIDone", "WS1_done", "Ready.ok"), "");
        string err = "";

        Assert.True(new ThUserCredentials().WorksetCleanDirs(true, ref err), err);

        Assert.Empty(Directory.GetFileSystemEntries(Dir("JobsTemp")));
        Assert.True(File.Exists(Dir("JobsAPIDone", "WS1_done", "Ready.ok")));
    }

    /// <summary>
    /// The same job behind the page-limit check: the batch started in JobsTemp as the per-file step starts it, its page
    /// (or the given page images) inserted by the document (the step behind the check), then validated and published
    /// with the job's release as the per-file step does it (a workset's own file, job false: with the workset's release alone).
    /// </summary>
    private bool ProcessBehindThePageCheck(string id, out string err, List<Bitmap> images = null, bool job = true)
    {
        err = "";
        var batch = new ThBatch { oJobRequest = job ? new prireVia.Worksets.ckJobStartRequest() : null };
        Assert.True(batch.BatchStartup("WS1", "JobsTemp", id, ref err), err);
        ThDocument doc = null;
        Assert.True(batch.DocumentAdd(ref doc, ref err), err);
        images ??= new List<Bitmap> { new Bitmap(Dir("JobsAPIQueue", id + ".PNG")) };
        Assert.True(doc.PagesInsertFromImages(ref images, 1, ref err, true), err);
        images.ForEach(i => i.Dispose());
        int noPages = 0, noImages = 0;
        string validationMsg = "";
        if (!batch.BatchValidate(0, ref err, ref noPages, ref noImages, ref validationMsg)) return false;
        if (job)
        {
            batch.oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchComplete = true;
            batch.oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchCompletePath = ckConfig.RootPathGet() + "JobsAPIDone";
        }
        long docOrder = noPages, pageOrder = noImages;
        return batch.BatchPublish("", ref docOrder, ref pageOrder, ref validationMsg, ref err);
    }

    [Fact]
    public void WorksetScriptHooksRunInTheJobsProcessing_AndTheDoneJobShowsTheirMarks()
    {
        Workset("    Function Batch_DocumentValidate(ByRef oDralanexDocument As ThDocument) As Object\n" +
                "        oDralanexDocument.FieldSetValue(\"Marker\", \"set-by-Batch_DocumentValidate\", 0, False, \"\", \"\")\n        Return True\n    End Function\n" +
                "    Function Batch_Release(ByRef oDralanexBatch As ThBatch) As Object\n" +
                "        System.IO.File.WriteAllText(System.IO.Path.Combine(oDralanexBatch.WorkingPath, \"released-by-script.txt\"), oDralanexBatch.BatchName)\n        Return True\n    End Function\n");
        string id = QueueJob();

        Assert.True(ProcessBehindThePageCheck(id, out string err), err);

        Assert.True(File.Exists(Dir("JobsAPIDone", id, "Ready.ok")), Tree());
        Assert.Contains("set-by-Batch_DocumentValidate", File.ReadAllText(Dir("JobsAPIDone", id, "BatchDefinition.xml")));
        Assert.Equal(id, File.ReadAllText(Dir("JobsAPIDone", id, "released-by-script.txt")));
    }

    [Fact]
    public void ScriptThatHaltsTheRelease_StopsThePublish()
    {
        Workset("    Function Batch_Release(ByRef oDralanexBatch As ThBatch) As Object\n" +
                "        bHalt = True : sHaltMsg = \"refused by script\"\n        Return True\n    End Function\n");
        string id = QueueJob();

        Assert.False(ProcessBehindThePageCheck(id, out string err));
        Assert.Contains("refused by script", err);
        Assert.False(Directory.Exists(Dir("JobsAPIDone", id)), Tree());
    }
}
