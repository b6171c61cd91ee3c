using System.Drawing;
using System.Text;
using DraviVo;
using Functions;
using Xunit;

/// <summary>
/// The robot's jobs on .NET 10 only, where "\" is no folder separator (the program looks for PDFBox beside the running
/// program: here the test host, beside which the project puts the jar build.sh puts beside PrilaBex).
/// </summary>
public partial class RobotTests
{
    /// <summary>A job of a workset that releases its documents as PDF to the folder out (as FAC-3), processed to JobsAPIDone.</summary>
    private string ReleasedJob()
    {
        Directory.CreateDirectory(Dir("out"));
        Workset("", "<rb_SaveAsPDF>True</rb_SaveAsPDF><cb_ReleaseFileSystem>True</cb_ReleaseFileSystem>" +
                    "<txt_RealeasePath>" + Dir("out") + "</txt_RealeasePath><txt_ReleaseName>FAC-3</txt_ReleaseName>");
        string id = QueueJob();
        Assert.True(ProcessBehindThePageCheck(id, out string err), err);
        return id;
    }

    [Fact]
    public void DoneJobsDocuments_ComeWithTheirPdf_OnEveryRead()
    {
        string id = ReleasedJob();

        // api/v1/jobs/{id}/documents?content=true; the second read gets the batch the config cache keeps.
        var jobs = new ckServices.WorksetServices(prireVia.Security.ckApiUserContext.System());
        for (int read = 0; read < 2; read++)
        {
            var docs = Assert.IsType<prireVia.Api.V1.JobDocumentsResponse>(jobs.GetJobDocuments(id, true, false));
            Assert.StartsWith("%PDF", Encoding.ASCII.GetString(Convert.FromBase64String(Assert.Single(docs.Documents).Content)));
        }
    }

    [Fact]
    public void QueuedPdfJob_IsSplitIntoItsPagesByPDFBox_AndReachesJobsAPIDone()
    {
        Workset("");
        string id = "WS1_" + Guid.NewGuid(), pdf = Dir("JobsAPIQueue", id + ".PDF");
        File.Copy(Path.Combine(AppContext.BaseDirectory, "TwoPages.pdf"), pdf);
        ckConfig.oDralanexConfig.GeneralJavaPath = "/usr/bin/java";   // as Dralanex.cfg names it

        // The PDF import's first step (ThBatch.AddImagesFromPDF): PDFBox splits the PDF and renders each page.
        string err = "", dir = Dir("Temp", "ImportPFD1") + Path.DirectorySeparatorChar;
        Directory.CreateDirectory(dir);
        PDFExtractionResult pages = null;
        Assert.True(DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(pdf, dir, "PNG150", ref pages, ref err), err);
        Assert.True(ProcessBehindThePageCheck(id, out err, pages.PDFPages.Select(p => new Bitmap(p.ImagePath)).ToList()), err);

        Assert.True(File.Exists(Dir("JobsAPIDone", id, "Ready.ok")), Tree());
        Assert.Equal(2, Directory.GetFiles(Dir("JobsAPIDone", id), "*_ORIGINAL.TIF").Length);
    }

    [Fact]
    public void WorksetReleaseToTheFileSystem_LandsInItsFolder()
    {
        ReleasedJob();

        Assert.True(File.Exists(Dir("out", "FAC-3.PDF")), Tree());
    }

    [Fact]
    public void WorksetSettings_AreReadByTheWorksetsName()
    {
        Workset("", "<txtInputFolder>/srv/in</txtInputFolder><txt_RealeasePath>/srv/out</txt_RealeasePath>" +
                    "<chkThubanImport>True</chkThubanImport><cmbThubanInputMode>elvenix.sec</cmbThubanInputMode>");

        var settings = new ckWorksetConfig();
        Assert.True(settings.GetInstructions("WS1"), settings.LastErrMsg);
        Assert.Equal("/srv/out", settings.ExportToFileSystemPath);
        // As the robot reads a workset's input folder (WorksetProcessAsyncFileSystem): a batch of no workset asks by name.
        string folder = "", err = "";
        Assert.True(new ThBatch().BatchGetConfig("WS1", "txtInputFolder", ref folder, ref err), err);
        Assert.Equal("/srv/in", folder);
        // As the robot's Elvenix step reads its capture settings (WorksetProcessAsyncElvenixGetList).
        var elvenix = new Dralanex.Capture.CaptureThubanSettings();
        Assert.True(elvenix.GetInstructions("WS1"), elvenix.LastErrMsg);
        Assert.Equal("elvenix.sec", elvenix.SecFile);
    }

    [Fact]
    public void FileSystemServiceWorkset_ReleasesEachFileOfItsInputFolder()
    {
        Directory.CreateDirectory(Dir("in"));
        Directory.CreateDirectory(Dir("out"));
        Workset("    Function Batch_DocumentValidate(ByRef oDralanexDocument As ThDocument) As Object\n" +
                "        oDralanexDocument.FieldSetValue(\"Marker\", \"scripted\", 0, False, \"\", \"\")\n        Return True\n    End Function\n",
                "<txtInputFolder>" + Dir("in") + "</txtInputFolder><rb_SaveAsPDF>True</rb_SaveAsPDF><cb_ReleaseFileSystem>True</cb_ReleaseFileSystem>" +
                "<txt_RealeasePath>" + Dir("out") + "</txt_RealeasePath><txt_ReleaseName>[Marker]</txt_ReleaseName>");
        for (int i = 0; i < 2; i++) File.Move(Dir("JobsAPIQueue", QueueJob() + ".PNG"), Dir("in", i + ".PNG"));

        // WorksetProcess behind its gate: the workset's settings by name, its release checked, then each file of its input folder.
        Dictionary<string, string> config = null;
        Assert.True(ckConfig.ConfigWorksetGet("WS1", ref config), Tree());
        string err = "";
        Assert.True(new ThUserCredentials().WorksetCheckDestination("File", "WS1", ref err), err);
        foreach (string file in Directory.GetFiles(config["txtInputFolder"]))
            Assert.True(ProcessBehindThePageCheck("WS1_" + Guid.NewGuid(), out err, new List<Bitmap> { new Bitmap(file) }, false), err);

        Assert.Equal(new[] { "scripted.PDF", "scripted_0001.PDF" }, Directory.GetFiles(Dir("out")).Select(Path.GetFileName).Order(StringComparer.Ordinal));
    }
}
