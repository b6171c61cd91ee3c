/*
 * Exercises the API job queue on the file system. Each test builds WorksetServices for a user
 * whose validated token grants only the Invoices workset, queues jobs, then lays out the robot's
 * folders (JobsAPIQueue, JobsTemp, JobsAPIError, JobsAPIDone) by hand and reads back the state,
 * documents or legacy codes each step produces. Root builds every path under the test root, Queue
 * and InvoicesUser set up the caller, and LayOutDoneJob writes a finished batch so the status and
 * document readers have something to find. Error results are unwrapped by Code, which fails the
 * test unless the result is a ckWorksetError.
 */
using System.IO;
using System.Security.Claims;
using DraviVo;
using prireVia.Api.V1;
using prireVia.Security;
using prireVia.Worksets;
using Xunit;

namespace Functions.Tests
{
    /// <summary>
    /// The API job queue as 003 drives it: a user from a validated token, WorksetServices on the folders under the root.
    /// The robot that moves the jobs is behind the licence check; its folders are laid out here as it leaves them.
    /// </summary>
    public class JobQueueTests
    {
        /// <summary>
        /// Base64 payload used for every queued file; tests compare its decoded bytes with what
        /// lands in the queue and done folders, and JobGet's Base64 output with this exact string.
        /// </summary>
        private const string Pdf = "JVBERi0xLjQKJeLjz9MK";   // "%PDF-1.4\n%âãÏÓ\n"

        /// <summary>
        /// xUnit builds a new instance per test, so every test starts with TestEnv initialised and
        /// the configured root set; err is passed as the assertion message so a failed RootPathSet
        /// reports why.
        /// </summary>
        public JobQueueTests()
        {
            TestEnv.Init();
            string err = "";
            Assert.True(ckConfig.RootPathSet(TestEnv.Root, ref err), err);
        }

        /// <summary>The services of a user whose token grants only the "Invoices" workset.</summary>
        private static ckServices.WorksetServices InvoicesUser()
        {
            // The token is issued for user ana with only Invoices in its workset list and then
            // validated back into a principal, so the context comes from a token that passed
            // ValidateToken rather than from a hand-built principal.
            var token = (ckTokenResponse)new ckServices.SecurityJwt().IssueToken("ana", false, new[] { "Invoices" });
            var principal = (ClaimsPrincipal)ckServices.SecurityJwt.ValidateToken(token.Token);
            return new ckServices.WorksetServices(ckApiUserContext.FromPrincipal(principal));
        }

        /// <summary>
        /// Joins TestEnv.Root with the given parts, e.g. Root("JobsAPIQueue", "x.PDF") gives
        /// &lt;root&gt;\JobsAPIQueue\x.PDF; with no parts it returns the root itself.
        /// </summary>
        private static string Root(params string[] parts) => Path.Combine(new[] { TestEnv.Root }.Concat(parts).ToArray());

        /// <summary>
        /// Queues the shared payload as a pdf job in Invoices and returns its id; the IsType
        /// assertion fails the calling test if CreateJob answers with an error instead of
        /// JobCreatedResponse.
        /// </summary>
        private static string Queue(ckServices.WorksetServices ws)
        {
            var created = Assert.IsType<JobCreatedResponse>(ws.CreateJob(new CreateJobRequest { Workset = "Invoices", Extension = "pdf", FileBase64 = Pdf }));
            return created.JobId;
        }

        /// <summary>
        /// Checks the queue file's name and bytes, then that a freshly queued job reads as queued
        /// on the v1 status, answers code 2 on legacy JobGet and 409 on the documents call.
        /// </summary>
        [Fact]
        public async Task CreateJob_writes_the_queue_file_and_the_job_reads_as_queued()
        {
            var ws = InvoicesUser();
            string id = Queue(ws);

            Assert.StartsWith("Invoices_", id);
            // The request sent extension pdf, yet the queue file is the job id with an upper-case
            // .PDF suffix.
            string file = Root("JobsAPIQueue", id + ".PDF");
            Assert.Equal(Convert.FromBase64String(Pdf), File.ReadAllBytes(file));

            var status = Assert.IsType<JobStatusResponse>(await ws.GetJobStatusAsync(id, 0, default));
            Assert.Equal("queued", status.State);
            Assert.Equal(2, Code(ws.JobGet(new ckJobGetRequest { JobID = id })));
            Assert.Equal(409, Code(ws.GetJobDocuments(id, false, false)));
        }

        /// <summary>
        /// Each invalid request gets its own code and, by counting the queue folder before and
        /// after, none of them writes a file: a workset outside the token (403), a disallowed
        /// extension, a workset name with a path separator, base64 combined with FilePath, a server
        /// path while path capture is off, and a body that is not base64 (all 400).
        /// </summary>
        [Fact]
        public void Requests_are_checked_before_anything_is_queued()
        {
            var ws = InvoicesUser();
            // In a fresh root the queue folder may not exist yet, so it counts as 0 files.
            int before = Directory.Exists(Root("JobsAPIQueue")) ? Directory.GetFiles(Root("JobsAPIQueue")).Length : 0;

            Assert.Equal(403, Code(ws.CreateJob(new CreateJobRequest { Workset = "Payroll", Extension = "pdf", FileBase64 = Pdf })));
            Assert.Equal(400, Code(ws.CreateJob(new CreateJobRequest { Workset = "Invoices", Extension = "exe", FileBase64 = Pdf })));
            Assert.Equal(400, Code(ws.CreateJob(new CreateJobRequest { Workset = "..\\x", Extension = "pdf", FileBase64 = Pdf })));
            Assert.Equal(400, Code(ws.CreateJob(new CreateJobRequest { Workset = "Invoices", Extension = "pdf", FileBase64 = Pdf, FilePath = "a.pdf" })));
            // A server path is refused while WebScanAPiCaptureFSPathAllow is off.
            Assert.Equal(400, Code(ws.JobStart(new ckJobStartRequest { Workset = "Invoices", Extension = "pdf", File = "C:\\scan\\a.pdf" })));
            Assert.Equal(400, Code(ws.JobStart(new ckJobStartRequest { Workset = "Invoices", Extension = "pdf", FileBase64 = "not base64!" })));

            int after = Directory.Exists(Root("JobsAPIQueue")) ? Directory.GetFiles(Root("JobsAPIQueue")).Length : 0;
            Assert.Equal(before, after);
        }

        [Fact]
        public void Server_path_jobs_copy_only_files_under_the_allowed_folder()
        {
            // The config object is shared process state, so the finally block switches path
            // capture back off and clears the folder; otherwise later tests that expect server
            // paths to be refused would see them allowed.
            var cfg = ckConfig.oDralanexConfig;
            string inbox = Root("Inbox");
            // One file sits inside the allowed folder under sub, and outside.pdf sits one level
            // above the allowed folder so a ..\ path can reach it.
            Directory.CreateDirectory(Path.Combine(inbox, "sub"));
            File.WriteAllBytes(Path.Combine(inbox, "sub", "a.pdf"), Convert.FromBase64String(Pdf));
            File.WriteAllText(Root("outside.pdf"), "x");
            var ws = InvoicesUser();
            try
            {
                cfg.WebScanAPiCaptureFSPathAllow = true;
                cfg.WebScanAPiCaptureFSPath = inbox;

                // The legacy File property holding a path is taken as one.
                var started = Assert.IsType<ckJobStartResponse>(ws.JobStart(new ckJobStartRequest { Workset = "Invoices", Extension = ".PDF", File = "sub\\a.pdf" }));
                // The queued copy has the source's bytes, and the extension given as .PDF with a
                // leading dot still yields a single .PDF suffix on the queue file.
                Assert.Equal(Convert.FromBase64String(Pdf), File.ReadAllBytes(Root("JobsAPIQueue", started.JobID + ".PDF")));
                Assert.True(File.Exists(Path.Combine(inbox, "sub", "a.pdf")));   // copied, not moved

                // Paths are refused with 400 when they climb out of the allowed folder, name a UNC
                // share, or point at a file that does not exist.
                Assert.Equal(400, Code(ws.CreateJob(new CreateJobRequest { Workset = "Invoices", Extension = "pdf", FilePath = "..\\outside.pdf" })));
                Assert.Equal(400, Code(ws.CreateJob(new CreateJobRequest { Workset = "Invoices", Extension = "pdf", FilePath = "\\\\server\\share\\a.pdf" })));
                Assert.Equal(400, Code(ws.CreateJob(new CreateJobRequest { Workset = "Invoices", Extension = "pdf", FilePath = "sub\\missing.pdf" })));
            }
            finally
            {
                cfg.WebScanAPiCaptureFSPathAllow = false;
                cfg.WebScanAPiCaptureFSPath = "";
            }
        }

        /// <summary>A robot stand-in: takes the next new queue file and leaves the done job.</summary>
        private static Task RobotTakesNextJob()
        {
            Directory.CreateDirectory(Root("JobsAPIQueue"));
            // The snapshot is taken on the caller's thread before the task starts, so a file
            // queued right after this method returns counts as new; callers start the robot before
            // queuing for that reason.
            var before = new HashSet<string>(Directory.GetFiles(Root("JobsAPIQueue")));
            return Task.Run(() =>
            {
                string queued = null;
                // Polls every 50 ms for up to 200 tries, about 10 seconds; the sleep sits in the
                // increment part, so it also runs once after the file is found. If nothing
                // appears, queued stays null and File.Delete throws, faulting the task the test
                // awaits.
                for (int i = 0; i < 200 && queued == null; i++, Thread.Sleep(50))
                    queued = Directory.GetFiles(Root("JobsAPIQueue")).FirstOrDefault(f => !before.Contains(f));
                File.Delete(queued);
                // The job id is the queue file's name without its extension, so the done folder is
                // laid out under the same id the API returned.
                LayOutDoneJob(Path.GetFileNameWithoutExtension(queued));
            });
        }

        /// <summary>
        /// Both waiting calls, legacy JobStartSync and the v1 status long poll, return the finished
        /// result once the robot lays out the done job, and with a timeout of 1 they return while
        /// the job is still queued.
        /// </summary>
        [Fact]
        public async Task Waiting_calls_return_once_the_robot_is_done_or_the_time_is_up()
        {
            var ws = InvoicesUser();

            // Legacy JobStartSync: queues and answers with the job's documents.
            var request = new ckJobStartRequest { Workset = "Invoices", Extension = "pdf", FileBase64 = Pdf, TimeOut = 20 };
            // Started before the call that queues, so the robot's snapshot excludes the file this
            // call is about to write.
            var robot = RobotTakesNextJob();
            var done = Assert.IsType<ckJobGetResponse>(await ws.JobStartSyncAsync(request, default));
            await robot;
            // The value comes from the document LayOutDoneJob builds, showing the answer was read
            // from the done batch.
            Assert.Equal("F-2024-001", done.Documents.Single().Fields.Single(f => f.FieldName == "InvoiceNo").FieldValue);

            // v1 long poll on the status.
            robot = RobotTakesNextJob();
            string id = Queue(ws);
            var status = Assert.IsType<JobStatusResponse>(await ws.GetJobStatusAsync(id, 20, default));
            await robot;
            Assert.Equal("completed", status.State);

            // With TimeOut 1 and no robot running, JobStartSync answers code 1 and the long poll
            // returns queued; each of these calls leaves another queued job behind.
            request.TimeOut = 1;
            Assert.Equal(1, Code(await ws.JobStartSyncAsync(request, default)));
            Assert.Equal("queued", Assert.IsType<JobStatusResponse>(await ws.GetJobStatusAsync(Queue(ws), 1, default)).State);
        }

        /// <summary>
        /// Moves one job through the folder states by hand and reads the state after each step.
        /// </summary>
        [Fact]
        public async Task Status_follows_the_robot_through_its_folders()
        {
            var ws = InvoicesUser();
            string id = Queue(ws);
            string State() => Assert.IsType<JobStatusResponse>(ws.GetJobStatus(id)).State;

            // The robot works the job in JobsTemp\<id>.
            Directory.CreateDirectory(Root("JobsTemp", id));
            // A JobsTemp folder named by the id makes the job read as processing even though its
            // queue file is still in place.
            Assert.Equal("processing", State());
            Directory.CreateDirectory(Root("JobsAPIError"));
            // With the file moved to JobsAPIError but no .err written yet, legacy JobGet answers
            // code 1.
            File.Move(Root("JobsAPIQueue", id + ".PDF"), Root("JobsAPIError", id + ".PDF"));
            Assert.Equal(1, Code(ws.JobGet(new ckJobGetRequest { JobID = id })));

            // It failed (WorksetProcessFileError): the file went to JobsAPIError beside an .err; while the job
            // folder is still in JobsTemp the job counts as processing.
            string why = "FilePath:" + Root("JobsAPIQueue", id + ".PDF") + " Error:Workset XML Definition not found";
            File.WriteAllText(Root("JobsAPIError", id + ".err"), why);
            // The JobsTemp folder takes precedence over the .err while it exists.
            Assert.Equal("processing", State());
            Directory.Delete(Root("JobsTemp", id));
            // Once the working folder is gone the error files decide the state, and the call comes
            // back with failed despite the wait of 30.
            var failed = Assert.IsType<JobStatusResponse>(await ws.GetJobStatusAsync(id, 30, default));   // not queued/processing: no wait
            Assert.Equal("failed", failed.State);
            Assert.Equal(why, failed.Message);
            // Legacy JobGet reports the failed job as code 98.
            Assert.Equal(98, Code(ws.JobGet(new ckJobGetRequest { JobID = id })));

            // A done folder counts only once Ready.ok is there.
            Directory.CreateDirectory(Root("JobsAPIDone", id));
            // An empty done folder leaves the state at failed; once Ready.ok is written, completed
            // wins over the .err files still in JobsAPIError.
            Assert.Equal("failed", State());
            File.WriteAllText(Root("JobsAPIDone", id, "Ready.ok"), "");
            Assert.Equal("completed", State());
        }

        /// <summary>
        /// An id in another workset gets 404 even though its folder exists, an unknown id in the
        /// user's workset gets 404, and a path-like id gets 400.
        /// </summary>
        [Fact]
        public void Unknown_foreign_and_malformed_job_ids()
        {
            var ws = InvoicesUser();
            string foreign = "Payroll_" + Guid.NewGuid();
            Directory.CreateDirectory(Root("JobsTemp", foreign));   // exists, but not the user's workset

            Assert.Equal(404, Code(ws.GetJobStatus(foreign)));
            // The system context is not limited by workset, so the same foreign id reads as
            // processing from its JobsTemp folder; the user's 404 therefore comes from the workset
            // check, not from a missing job.
            Assert.Equal("processing", Assert.IsType<JobStatusResponse>(new ckServices.WorksetServices(ckApiUserContext.System()).GetJobStatus(foreign)).State);
            Assert.Equal(404, Code(ws.GetJobStatus("Invoices_" + Guid.NewGuid())));
            Assert.Equal(400, Code(ws.GetJobStatus("Invoices_..\\..\\x")));
            Assert.Equal(404, Code(ws.JobGet(new ckJobGetRequest { JobID = "Invoices_" + Guid.NewGuid() })));
        }

        /// <summary>
        /// The queue file is deleted first so only the done folder remains, then the job is read
        /// through v1 GetJobDocuments with both flags on and through legacy JobGet with and without
        /// pages and base64.
        /// </summary>
        [Fact]
        public void Documents_of_a_done_job_are_read_from_its_batch_definition()
        {
            var ws = InvoicesUser();
            string id = Queue(ws);
            File.Delete(Root("JobsAPIQueue", id + ".PDF"));
            LayOutDoneJob(id);

            var docs = Assert.IsType<JobDocumentsResponse>(ws.GetJobDocuments(id, true, true));
            Assert.Equal(id, docs.JobId);
            Assert.Equal("Invoices", docs.Workset);
            var doc = Assert.Single(docs.Documents);
            // The extension comes back as .pdf, matching the 00001.pdf file the batch was built
            // from.
            Assert.Equal(".pdf", doc.Extension);
            Assert.Equal(Convert.FromBase64String(Pdf), Convert.FromBase64String(doc.Content));
            // Batch fields come first in every document, then the document's own.
            Assert.Equal(new[] { "BatchRef=B-77", "InvoiceNo=F-2024-001" }, doc.Fields.Select(f => f.Name + "=" + f.Value));
            // PageOrder 1 and 2 become page numbers 1 and 2; on page 1 Total is 56.70 and Notes is
            // empty, so only Total is kept.
            Assert.Equal(new[] { 1, 2 }, doc.Pages.Select(p => p.PageNumber));
            Assert.Equal("InvoiceTemplate", doc.Pages[0].RecognizedTemplate);
            // Empty page values are dropped here.
            Assert.Equal(new[] { "Total" }, doc.Pages[0].Fields.Select(f => f.Name));

            // Legacy JobGet: without page info the first page's fields (empty ones too) follow the document's.
            var legacy = Assert.IsType<ckJobGetResponse>(ws.JobGet(new ckJobGetRequest { JobID = id }));
            var ldoc = Assert.Single(legacy.Documents);
            // Without BringBase64 or BringPagesInfo there is no content and no page list, and the
            // field list runs batch field, document field, then page 1's Total and Notes.
            Assert.Null(ldoc.Base64);
            Assert.Null(ldoc.Pages);
            Assert.Equal(new[] { "BatchRef", "InvoiceNo", "Total", "Notes" }, ldoc.Fields.Select(f => f.FieldName));
            var withPages = Assert.IsType<ckJobGetResponse>(ws.JobGet(new ckJobGetRequest { JobID = id, BringPagesInfo = true, BringBase64 = true }));
            // With pages requested both pages are listed, and the base64 content equals the
            // constant string exactly.
            Assert.Equal(2, withPages.Documents[0].Pages.Count);
            Assert.Equal(new[] { "Total", "Notes" }, withPages.Documents[0].Pages[0].Fields.Select(f => f.FieldName));   // empty ones too
            Assert.Equal(Pdf, withPages.Documents[0].Base64);
        }

        /// <summary>
        /// Writes a workset definition by hand and reads it as the system context and as the
        /// Invoices user; settings appear only for the system context, and only two of the four
        /// Config entries are among them.
        /// </summary>
        [Fact]
        public void Workset_detail_shows_fields_and_only_publishable_settings_to_admins()
        {
            Directory.CreateDirectory(Root("Batches"));
            // nupBatchMaxImages and txtOutputSQLCommand are absent from the expected settings
            // list, so the admin view filters them out.
            File.WriteAllText(Root("Batches", "Invoices.xml"),
                "<Workset><Config><chkService>True</chkService><txtWorksetDescription>Supplier invoices</txtWorksetDescription>" +
                "<nupBatchMaxImages>|500</nupBatchMaxImages><txtOutputSQLCommand>EXEC x</txtOutputSQLCommand></Config>" +
                "<WorkSetFields><field txt_FieldName=\"InvoiceNo\" c6_FlHasValid=\"1\"/></WorkSetFields></Workset>");

            var admin = Assert.IsType<WorksetDetail>(new ckServices.WorksetServices(ckApiUserContext.System()).WorksetGetDetail("Invoices", true));
            Assert.True(admin.IsService);
            Assert.Equal("InvoiceNo", Assert.Single(admin.Fields).Name);
            // The field's attributes come back as JSON text in Value, so the test looks for the
            // c6_FlHasValid pair inside that string.
            Assert.Contains("\"c6_FlHasValid\":\"1\"", admin.Fields[0].Value);
            Assert.Equal(new[] { "chkService=True", "txtWorksetDescription=Supplier invoices" }, admin.Settings.Select(n => n.Name + "=" + n.Value));

            var ws = InvoicesUser();
            Assert.Null(Assert.IsType<WorksetDetail>(ws.WorksetGetDetail("Invoices", true)).Settings);   // not an admin
            // A workset outside the user's token and a workset with no definition file both answer
            // 404.
            Assert.Equal(404, Code(ws.WorksetGetDetail("Payroll", false)));
            Assert.Equal(404, Code(new ckServices.WorksetServices(ckApiUserContext.System()).WorksetGetDetail("Missing", false)));
        }

        /// <summary>
        /// What the robot leaves: a batch worked in JobsTemp\&lt;id&gt;\ and released with ThBatch's own copy to
        /// JobsAPIDone (BatchDefinition.xml saved, folder copied, Ready.ok written), then its working folder removed.
        /// </summary>
        private static void LayOutDoneJob(string id)
        {
            // The trailing backslash is needed because the paths below are built by string
            // concatenation onto work.
            string work = Root("JobsTemp", id) + "\\";
            Directory.CreateDirectory(work);
            File.WriteAllBytes(work + "00001.pdf", Convert.FromBase64String(Pdf));
            var batch = new ThBatch { WorksetName = "Invoices", BatchName = id, WorkingPath = work };
            batch.Fields.Add(new ThFieldValue { FieldName = "BatchRef", FieldValue = "B-77" });
            var doc = new ThDocument { DocumentClass = "Invoice", DocumentOrder = 1, DocumentFilePath = work + "00001.pdf" };
            doc.Fields.Add(new ThFieldValue { FieldName = "InvoiceNo", FieldValue = "F-2024-001" });
            for (int i = 1; i <= 2; i++)
            {
                // Pages point at .tif paths that are never written; only the document file
                // 00001.pdf exists on disk.
                var page = new ThDocumentPage { PageOrder = i, PagePath = work + i.ToString("00000") + ".tif", PageRecognizedTemplate = i == 1 ? "InvoiceTemplate" : "" };
                // Page 1 gets Total 56.70 and a template name, page 2 gets empty values, so the
                // readers' handling of empty values can be checked.
                page.Fields.Add(new ThFieldValue { FieldName = "Total", FieldValue = i == 1 ? "56.70" : "" });
                page.Fields.Add(new ThFieldValue { FieldName = "Notes", FieldValue = "" });
                doc.Pages.Add(page);
            }
            batch.Documents.Add(doc);

            Directory.CreateDirectory(Root("JobsAPIDone"));
            string err = "";
            Assert.True(batch.BatchCopyToFileSystem(ckConfig.RootPathGet() + "JobsAPIDone", "", ref err), err);
            // Deleting the working folder leaves JobsAPIDone as the only place the job exists,
            // which is the state the status reads as completed.
            Directory.Delete(work, true);
        }

        /// <summary>
        /// Unwraps an error result to its code, failing the test if the call returned anything
        /// other than ckWorksetError.
        /// </summary>
        private static int Code(object result) => Assert.IsType<ckWorksetError>(result).Code;
    }
}
