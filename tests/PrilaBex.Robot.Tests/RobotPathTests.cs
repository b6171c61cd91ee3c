using System.Drawing;
using System.Text;
using DraviVo;
using Functions;
using Xunit;

/// <summary>
/// The robot's jobs on .NET 10 only, where "\" is no folder separator.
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
}
