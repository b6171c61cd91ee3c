/*
 * Runs a file-based job queue for document worksets and reports each job's progress to API
 * callers. A job is written as a file into JobsAPIQueue under the configured root. Its state is
 * then derived from which folder holds it: JobsAPIDone with a Ready.ok marker, JobsTemp,
 * JobsAPIQueue, or an .err file in JobsAPIError. JobStart is the one place that writes a job file;
 * CreateJob and the synchronous variants wrap it, while the status and result calls all go through
 * Resolve and, for finished jobs, ReadBatchDefinition. The caller context in _user gates the
 * workset-specific entry points, and most failures come back as a returned ckWorksetError rather
 * than an exception, so callers must type-test the returned object.
 */
using DraviVo;
using prireVia.Api.V1;
using prireVia.Common;
using prireVia.Worksets;
using Functions;
using System;
using System.Collections.Generic;
using System.IO;

namespace ckServices
{
    /// <summary>
    /// Instances are bound to one caller context and hold no other instance state; all job state
    /// lives on disk, so one instance per request is enough.
    /// </summary>
    public class WorksetServices
    {
        /// <summary>
        /// Caller identity consulted for workset authorization (CanUseWorkset, FilterWorksets), for
        /// the admin check on published settings, and for the user name written to denial logs.
        /// </summary>
        private readonly prireVia.Security.ckApiUserContext _user;

        /// <summary>
        /// Rejects a null context up front, so no later authorization check can run against a
        /// missing user.
        /// </summary>
        public WorksetServices(prireVia.Security.ckApiUserContext user)
        {
            _user = user ?? throw new ArgumentNullException(nameof(user), "WorksetServices requiere el contexto del usuario autenticado. Para los llamadores internos del proceso, usar ckApiUserContext.System().");
        }

        /// <summary>
        /// Delegates to the main constructor with ckApiUserContext.System(), so authorization
        /// follows that context rather than a request's user.
        /// </summary>
        [Obsolete("Pasar el ckApiUserContext del request. Este constructor da acceso total.")]
        public WorksetServices() : this(prireVia.Security.ckApiUserContext.System()) { }

        /// <summary>
        /// Validates the request, checks workset access, writes the job file into JobsAPIQueue as
        /// {Workset}_{guid}{Extension}, and returns that base name as the JobID. The name and
        /// access checks run before any directory or file is created, so a rejected request leaves
        /// nothing on disk. Client errors return 400 or 403; unexpected exceptions are logged and
        /// returned as code 99 with the stage name.
        /// </summary>
        public object JobStart(ckJobStartRequest JobRequest)
        {
            // Stage label updated before each phase so the catch block can report where it failed;
            // for example, an IOException during File.Copy yields the message Err.QueueJobFile.
            string error_location = "Validate";
            try
            {
                if (JobRequest == null)
                {
                    return ErrorResponse(400, "Request body is required.");
                }

                if (!ckWorksetValidation.IsValidWorksetName(JobRequest.Workset))
                {
                    return ErrorResponse(400, "Invalid workset name.");
                }

                // Requesting a non-accessible workset must be rejected before a queue file is created.
                if (!_user.CanUseWorkset(JobRequest.Workset))
                {
                    Functions.ckConfig.TrackLog("ckServicesWorksets.JobStart", 1, "Acceso denegado. user=" + _user.UserName + " workset=" + JobRequest.Workset);
                    // Here a denial is a 403, whereas Resolve and WorksetGetDetail answer the same
                    // kind of denial with a 404.
                    return ErrorResponse(403, "Not allowed on this workset.");
                }

                // The normalized extension replaces the raw one and is appended directly to the
                // job id when naming the queue file.
                if (!ckWorksetValidation.TryNormalizeExtension(JobRequest.Extension, out string Extension, out string extensionError))
                {
                    return ErrorResponse(400, extensionError);
                }

                error_location = "ChkDir";
                string HelperErrorMessage = "";

                string rootPath = Functions.ckConfig.RootPathGet();
                string batchesPath = Path.Combine(rootPath, "JobsAPIQueue");

                // The queue folder is created on demand, so the first job does not fail when the
                // folder is missing.
                if (!Directory.Exists(batchesPath))
                {
                    Directory.CreateDirectory(batchesPath);
                }

                error_location = "CreateJobId";
                // A default-format Guid contains only hex digits and hyphens, so the last
                // underscore in the id is the one added here; BatchWorkset relies on this to
                // recover workset names that themselves contain underscores.
                string QueueFile = string.Concat(JobRequest.Workset, "_", Guid.NewGuid().ToString());

                // QueueFile is the job identifier handed back to the caller; the resolve is defence in
                // depth since it is composed of workset name + a Guid.
                if (!ckWorksetValidation.TryResolveUnder(batchesPath, QueueFile + Extension, out string destinationPath, out string jobFileError))
                {
                    return ErrorResponse(400, jobFileError);
                }

                // With a fresh Guid this is not expected to happen; the check keeps an existing
                // file from being replaced, and it answers with code 99 rather than 400.
                if (File.Exists(destinationPath))
                {
                    return ErrorResponse(99, "Job file already exists.");
                }

                error_location = "QueueJobFile";

                // Source precedence: an explicit FileBase64 or FilePath is used as given, and only
                // when both are blank is the legacy File property classified as either a server
                // path or base64 content.
                string fileContent = JobRequest.FileBase64;
                string sourcePath = JobRequest.FilePath;

                if (string.IsNullOrWhiteSpace(fileContent) && string.IsNullOrWhiteSpace(sourcePath))
                {
                    if (string.IsNullOrWhiteSpace(JobRequest.File))
                    {
                        return ErrorResponse(400, "FileBase64 or FilePath is required.");
                    }

                    // Example: "\\srv\in\a.pdf" or "C:\in\a.pdf" is taken as a path, while a
                    // base64 string, whose alphabet has no backslash or colon, is taken as
                    // content.
                    if (LooksLikeServerSourcePath(JobRequest.File))
                    {
                        sourcePath = JobRequest.File;
                    }
                    else
                    {
                        fileContent = JobRequest.File;
                    }
                }

                // When both a path and base64 are supplied, the path wins because it is tested
                // first; CreateJob rejects that combination before reaching here.
                if (!string.IsNullOrWhiteSpace(sourcePath))
                {
                    // The resolved allowedSource, not the raw input, is what gets copied; the
                    // rejection reason is both logged and returned to the caller.
                    if (!ckWorksetValidation.TryResolveServerSourcePath(sourcePath, out string allowedSource, out string sourceError))
                    {
                        Functions.ckConfig.TrackLog("ckServicesWorksets.JobStart", 1, "FilePath rechazado. user=" + _user.UserName + " motivo=" + sourceError);
                        return ErrorResponse(400, sourceError);
                    }

                    // File.Copy without the overwrite flag throws if the destination exists, and
                    // that exception lands in the catch with stage QueueJobFile.
                    File.Copy(allowedSource, destinationPath);
                }
                else if (!DraviVo.ThImgOps.ThGdip.ImgOpsBase64ToFileSystem(fileContent, destinationPath, ref HelperErrorMessage))
                {
                    Functions.ckConfig.TrackLog("ckServicesWorksets.JobStart", 1, "Base64 inválido. user=" + _user.UserName + " err=" + HelperErrorMessage);
                    return ErrorResponse(400, "Invalid base64 content.");
                }

                // The JobID is the queue file name without its extension, which is the form
                // Resolve expects when it looks for JobsAPIQueue/{JobID}.* and
                // JobsAPIDone/{JobID}.
                return new ckJobStartResponse
                {
                    JobID = QueueFile
                };
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.JobStart", 1, error_location + " " + ex.GetType().Name + ": " + ex.Message);
                return ErrorResponse(99, "Err." + error_location);
            }
        }

        /// <summary>
        /// <para>Synchronous variant of <see cref="JobStart"/>: queues the job and waits for the service
        /// thread to finish it (<see cref="ckJobStartRequest.TimeOut"/> seconds), so the response already
        /// carries the OCR results.</para>
        /// </summary>
        public async System.Threading.Tasks.Task<object> JobStartSyncAsync(ckJobStartRequest JobRequest, System.Threading.CancellationToken ct)
        {
            // Null is checked before TimeOut is read because this method has no try block, and
            // reading a property of null would throw.
            if (JobRequest == null)
            {
                return ErrorResponse(400, "Request body is required.");
            }

            int timeout = ckWorksetValidation.ClampSyncTimeout(JobRequest.TimeOut);

            // JobStart's errors, including 403 and validation failures, are returned unchanged;
            // only a successful start enters the polling loop.
            object result = JobStart(JobRequest);
            if (!(result is ckJobStartResponse created))
            {
                return result;
            }

            // JobGet is re-run once per second until it returns results, returns a non-transient
            // error, or the UTC deadline passes. With a clamped timeout of 30, the loop makes at
            // most about 30 polls before giving up.
            var deadline = DateTime.UtcNow.AddSeconds(timeout);
            var poll = new ckJobGetRequest
            {
                JobID = created.JobID,
                BringBase64 = JobRequest.BringBase64,
                BringPagesInfo = JobRequest.BringPagesInfo
            };

            while (DateTime.UtcNow < deadline)
            {
                // Cancelling throws OperationCanceledException; the queue file already written by
                // JobStart is left in place, and the JobID is not returned in that case.
                ct.ThrowIfCancellationRequested();

                object state = JobGet(poll);
                if (state is ckJobGetResponse)
                {
                    return state;
                }
                // Codes 1 (processing) and 2 (queued) are the only JobGet answers that keep the
                // loop waiting; 98, 404 and 99 end it at once.
                if (!(state is ckWorksetError conflict) || (conflict.Code != 1 && conflict.Code != 2))
                {
                    return state; // completed-with-error, not found, …
                }

                await System.Threading.Tasks.Task.Delay(TimeSpan.FromSeconds(1), ct).ConfigureAwait(false);
            }

            // A timeout reuses code 1, the same code JobGet uses for a job still processing, and
            // puts the JobID in the message so the caller can resume with JobGet.
            return new ckWorksetError
            {
                Code = 1,
                Message = "Timeout waiting for job " + created.JobID + ". Retry with JobGet."
            };
        }

        /// <summary>
        /// Blocks the calling thread on the async version; because the awaits inside use
        /// ConfigureAwait(false), their continuations do not need the caller's synchronization
        /// context to resume.
        /// </summary>
        [Obsolete("Usar JobStartSyncAsync. Esta versión bloquea el hilo llamador.")]
        public object JobStartSync(ckJobStartRequest JobRequest)
        {
            return JobStartSyncAsync(JobRequest, System.Threading.CancellationToken.None).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Legacy status-or-result call. A completed job yields the full result body; any other
        /// state yields a ckWorksetError whose code encodes it: 1 processing, 2 queued, 98 failed
        /// with the .err text, 404 unknown. JobStartSyncAsync depends on codes 1 and 2 meaning the
        /// job is still in progress.
        /// </summary>
        public object JobGet(ckJobGetRequest JobGetRequest)
        {
            try
            {
                if (JobGetRequest == null)
                {
                    return ErrorResponse(400, "Request body is required.");
                }

                // Resolve sets error for a malformed id or for a workset the caller may not use;
                // in the latter case the caller gets a 404 that cannot be told apart from a
                // missing job.
                JobLookup job = Resolve(JobGetRequest.JobID, out ckWorksetError error);
                if (error != null)
                {
                    return error;
                }

                switch (job.Location)
                {
                    case JobLocation.Completed:
                        return GetBatchResponseBody(job.BatchDefinitionPath, JobGetRequest);

                    case JobLocation.Processing:
                        return ErrorResponse(1, "Job procesandose");

                    case JobLocation.Queued:
                        return ErrorResponse(2, "Job en espera a ser procesado");

                    case JobLocation.Failed:
                        return ErrorResponse(98, job.Message);

                    default:
                        return ErrorResponse(404, "JobID no encontrado");
                }
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.JobGet", 1, ex.GetType().Name + ": " + ex.Message);
                return ErrorResponse(99, "Err.JobGet");
            }
        }

        /// <summary>
        /// Resolves a JobID to its location. Sets error when the id is malformed or the job belongs to a
        /// workset the caller cannot use.
        /// </summary>
        private JobLookup Resolve(string jobID, out ckWorksetError error)
        {
            error = null;
            var result = new JobLookup { Location = JobLocation.NotFound };

            if (!ckWorksetValidation.IsValidJobId(jobID))
            {
                error = ErrorResponse(400, "Invalid JobID.");
                return result;
            }

            // Example: "Sales_North_<guid>" yields the workset "Sales_North", because the split is
            // on the last underscore.
            result.Workset = BatchWorkset(jobID);

            if (!_user.CanUseWorkset(result.Workset))
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.ResolveJobState", 1, "Acceso denegado. user=" + _user.UserName + " job=" + jobID);
                error = ErrorResponse(404, "JobID not found.");
                return result;
            }

            string rootPath = Functions.ckConfig.RootPathGet();

            // The JobID becomes a directory name under JobsAPIDone after passing through
            // TryResolveUnder, and a failure there is reported as 400.
            if (!ckWorksetValidation.TryResolveUnder(Path.Combine(rootPath, "JobsAPIDone"), jobID, out string donePath, out string doneError))
            {
                error = ErrorResponse(400, doneError);
                return result;
            }

            // The folder alone is not enough: a done folder without the Ready.ok marker falls
            // through to the later checks.
            string doneSentinel = Path.Combine(donePath, "Ready.ok");

            if (Directory.Exists(donePath) && File.Exists(doneSentinel))
            {
                result.Location = JobLocation.Completed;
                result.BatchDefinitionPath = Path.Combine(donePath, "BatchDefinition.xml");
                result.Message = "Job completed";
                return result;
            }

            // A job folder in JobsTemp takes precedence over a stale ERR marker.
            if (ckWorksetValidation.TryResolveUnder(Path.Combine(rootPath, "JobsTemp"), jobID, out string tempPath, out _) && Directory.Exists(tempPath))
            {
                result.Location = JobLocation.Processing;
                result.Message = "Job procesandose";
                return result;
            }

            // The wildcard matches any extension, since the queue file name is the JobID plus
            // whatever normalized extension was chosen at submission.
            string queuePath = Path.Combine(rootPath, "JobsAPIQueue");

            if (Directory.Exists(queuePath) && Directory.GetFiles(queuePath, jobID + ".*").Length > 0)
            {
                result.Location = JobLocation.Queued;
                result.Message = "Job en espera a ser procesado";
                return result;
            }

            // Failed is checked last, so a job that also has a temp folder or queue file is
            // reported as processing or queued instead. The full text of the .err file becomes the
            // message returned to the client.
            if (ckWorksetValidation.TryResolveUnder(Path.Combine(rootPath, "JobsAPIError"), jobID + ".err", out string errorPath, out _) && File.Exists(errorPath))
            {
                result.Location = JobLocation.Failed;
                result.Message = File.ReadAllText(errorPath, System.Text.Encoding.UTF8);
                return result;
            }

            result.Message = "JobID no encontrado";
            return result;
        }

        /// <summary>
        /// Mutable result of Resolve. Location starts as NotFound, and Workset is filled as soon as
        /// the id is valid, so even a NotFound lookup carries the workset.
        /// </summary>
        private sealed class JobLookup
        {
            public JobLocation Location;
            /// <summary>Workset encoded in the JobID, or "" when unknown.</summary>
            public string Workset;
            public string Message;
            /// <summary>
            /// Set only when Location is Completed.
            /// </summary>
            public string BatchDefinitionPath;
        }

        /// <summary>
        /// Builds the legacy result shape. It asks ReadBatchDefinition for pages and empty values
        /// regardless of BringPagesInfo, because the default payload needs page data to pick its
        /// primary page.
        /// </summary>
        private static object GetBatchResponseBody(string BatchDefinitionPath, ckJobGetRequest JobGetRequest)
        {
            JobDocumentsResponse batch = ReadBatchDefinition(BatchDefinitionPath, JobGetRequest.BringBase64, true, true);

            var response = new ckJobGetResponse
            {
                Documents = new List<CkDocumentBase64>()
            };

            foreach (var batchDocument in batch.Documents)
            {
                var ckDocumentBase64 = new CkDocumentBase64
                {
                    Fields = new List<CkDocumentFields>()
                };

                // When BringBase64 is false, ReadBatchDefinition did not read the file at all, and
                // the extension is dropped here as well.
                if (JobGetRequest.BringBase64)
                {
                    ckDocumentBase64.Base64 = batchDocument.Content;
                    ckDocumentBase64.Extension = batchDocument.Extension;
                }

                // The document-level list from ReadBatchDefinition already holds the batch-level
                // fields followed by the document's own fields.
                foreach (var field in batchDocument.Fields)
                {
                    ckDocumentBase64.Fields.Add(new CkDocumentFields
                    {
                        FieldName = field.Name,
                        FieldValue = field.Value
                    });
                }

                if (JobGetRequest.BringPagesInfo)
                {
                    // One CkDocumentPage per returned page.
                    ckDocumentBase64.Pages = new List<CkDocumentPage>();

                    // Page fields in this path include empty values, since the batch was read with
                    // PreserveEmptyFieldValues set to true.
                    foreach (var page in batchDocument.Pages)
                    {
                        var ckPage = new CkDocumentPage
                        {
                            PageRecoTemplate = page.RecognizedTemplate,
                            PageNumber = page.PageNumber,
                            Fields = new List<CkDocumentFields>()
                        };

                        foreach (var fld in page.Fields)
                        {
                            ckPage.Fields.Add(new CkDocumentFields
                            {
                                FieldName = fld.Name,
                                FieldValue = fld.Value
                            });
                        }

                        ckDocumentBase64.Pages.Add(ckPage);
                    }
                }
                else
                {
                    // Default payload: only the first page's fields are relevant. Prefer page 1; fall back to
                    // the first page when pagination did not yield a page 1.
                    JobDocumentPage primaryPage = batchDocument.Pages?.Find(page => page.PageNumber == 1);

                    if (primaryPage == null && batchDocument.Pages != null && batchDocument.Pages.Count > 0)
                    {
                        primaryPage = batchDocument.Pages[0];
                    }

                    // The primary page's fields are appended after the document-level fields, so a
                    // field named both on the document and on that page appears twice in Fields.
                    if (primaryPage?.Fields != null)
                    {
                        foreach (var fld in primaryPage.Fields)
                        {
                            ckDocumentBase64.Fields.Add(new CkDocumentFields
                            {
                                FieldName = fld.Name,
                                FieldValue = fld.Value
                            });
                        }
                    }
                }

                response.Documents.Add(ckDocumentBase64);
            }

            return response;
        }

        /// <summary>
        /// Reads all configured workset names, treats a null list as empty, and returns only those
        /// FilterWorksets keeps for this caller; exceptions are logged and turned into code 99.
        /// </summary>
        public object WorksetGetList()
        {
            try
            {
                ThUserCredentials processWorker = new ThUserCredentials();

                List<string> AllWorksets = processWorker.WorksetsGetList(false, false) ?? new List<string>();

                return _user.FilterWorksets(AllWorksets);
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.WorksetGetList", 1, ex.GetType().Name + ": " + ex.Message);
                return ErrorResponse(99, "Err.WorksetGetList");
            }
        }

        [Obsolete("Sin llamadores conocidos. Candidato a borrar; no exponer por la API.")]
        public object WorksetProcessManager()
        {
            var jobs = Directory.GetDirectories(Functions.ckConfig.RootPathGet() + "JobsAPI\\");

            foreach (var subDir in jobs)
            {
                var folders = Directory.GetDirectories(subDir);
                foreach (var folder in folders)
                {
                    if (File.Exists(Path.Combine(folder, "BatchDefinition.xml")))
                    {
                        ThBatch importer = new ThBatch();
                        importer.BatchXmlImport(Path.Combine(folder, "BatchDefinition.xml"));
                    }
                }
            }

            return ErrorResponse(99, "Hey there!");
        }

        /// <summary>
        /// Single builder for error payloads; codes include HTTP-like values (400, 403, 404, 409)
        /// and the service codes 1, 2, 98 and 99 that callers test for.
        /// </summary>
        private static ckWorksetError ErrorResponse(int code, string message)
        {
            return new ckWorksetError
            {
                Code = code,
                Message = message
            };
        }

        /// <summary>
        /// Workset name encoded in a JobID ("{Workset}_{guid}"), or "" when it has no usable prefix.
        /// Not authorized by itself: the result must go through CanUseWorkset.
        /// </summary>
        private static string BatchWorkset(string jobID)
        {
            if (string.IsNullOrWhiteSpace(jobID))
            {
                return "";
            }

            // Requiring separator > 0 rejects a leading underscore: both "_abc" and "abc" yield
            // "".
            int separator = jobID.LastIndexOf('_');

            return separator > 0 ? jobID.Substring(0, separator) : "";
        }

        /// <summary>
        /// Heuristic used only for the legacy File property: a UNC prefix, any backslash, or a
        /// colon as the second character marks a server path, and everything else is treated as
        /// base64. Example: "D:report.pdf" returns true through the colon test, while a plain
        /// base64 string returns false.
        /// </summary>
        private static bool LooksLikeServerSourcePath(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return false;
            }

            // Surrounding whitespace is ignored, so an indented path still passes the UNC and
            // drive-letter tests.
            string trimmed = value.Trim();

            if (trimmed.StartsWith(@"\\", System.StringComparison.Ordinal))
            {
                return true;
            }

            if (trimmed.Contains(@"\"))
            {
                return true;
            }

            if (trimmed.Length > 1 && trimmed[1] == ':')
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// v1 REST API: queues a job from a JSON body and returns only the jobId and the workset.
        /// </summary>
        public object CreateJob(CreateJobRequest request)
        {
            if (request == null)
            {
                return ErrorResponse(400, "Request body is required.");
            }

            bool hasBase64 = !string.IsNullOrWhiteSpace(request.FileBase64);
            bool hasPath = !string.IsNullOrWhiteSpace(request.FilePath);

            if (hasBase64 && hasPath)
            {
                return ErrorResponse(400, "Send either fileBase64 or filePath, not both.");
            }

            if (!hasBase64 && !hasPath)
            {
                return ErrorResponse(400, "fileBase64 or filePath is required.");
            }

            // Only these four properties carry over; TimeOut and the Bring flags keep their
            // defaults because this call does not wait.
            var legacyRequest = new ckJobStartRequest
            {
                Workset = request.Workset,
                Extension = request.Extension,
                FileBase64 = request.FileBase64,
                FilePath = request.FilePath
            };

            object result = JobStart(legacyRequest);

            if (result is ckJobStartResponse created)
            {
                // Workset echoes the name as sent, which JobStart has already validated and
                // authorized.
                return new JobCreatedResponse
                {
                    JobId = created.JobID,
                    Workset = request.Workset
                };
            }

            return result;
        }

        /// <summary>
        /// v1 REST API: non-blocking job status with an explicit state value.
        /// </summary>
        public object GetJobStatus(string jobId)
        {
            try
            {
                JobLookup job = Resolve(jobId, out ckWorksetError error);

                if (error != null)
                {
                    return error;
                }

                if (job.Location == JobLocation.NotFound)
                {
                    return ErrorResponse(404, "Job not found.");
                }

                return new JobStatusResponse
                {
                    JobId = jobId,
                    Workset = job.Workset,
                    State = LocationToState(job.Location),
                    Message = job.Message
                };
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.GetJobStatus", 1, ex.GetType().Name + ": " + ex.Message);
                return ErrorResponse(99, "Err.GetJobStatus");
            }
        }

        /// <summary>
        /// v1 REST API: status with optional server-side long-poll. Every poll re-resolves the job; the wait
        /// ends as soon as the job leaves the queued/processing states or the wait time is over.
        /// </summary>
        public async System.Threading.Tasks.Task<object> GetJobStatusAsync(string jobId, int waitSeconds, System.Threading.CancellationToken ct)
        {
            if (waitSeconds <= 0)
            {
                return GetJobStatus(jobId);
            }

            int wait = ckWorksetValidation.ClampSyncTimeout(waitSeconds);
            var deadline = DateTime.UtcNow.AddSeconds(wait);

            while (true)
            {
                object current = GetJobStatus(jobId);

                if (!(current is JobStatusResponse status))
                {
                    return current; // error response
                }

                if (status.State != JobStates.Queued && status.State != JobStates.Processing)
                {
                    return status; // completed | failed
                }

                if (DateTime.UtcNow >= deadline)
                {
                    return status;
                }

                // Cancellation is checked before waiting, and the delay also observes ct, so a
                // cancelled request ends in an OperationCanceledException rather than a status.
                ct.ThrowIfCancellationRequested();

                await System.Threading.Tasks.Task.Delay(TimeSpan.FromSeconds(1), ct).ConfigureAwait(false);
            }
        }

        /// <summary>v1 REST API: the documents of a finished job.</summary>
        public object GetJobDocuments(string jobId, bool includeContent, bool includePages)
        {
            try
            {
                JobLookup job = Resolve(jobId, out ckWorksetError error);

                if (error != null)
                {
                    return error;
                }

                switch (job.Location)
                {
                    case JobLocation.Completed:
                        JobDocumentsResponse documents = ReadBatchDefinition(job.BatchDefinitionPath, includeContent, includePages, false);
                        // JobId and Workset are not part of the batch definition, so they are
                        // stamped on after reading.
                        documents.JobId = jobId;
                        documents.Workset = job.Workset;
                        return documents;

                    case JobLocation.Queued:
                    case JobLocation.Processing:
                        return ErrorResponse(409, "Job is not finished yet (" + LocationToState(job.Location) + ").");

                    case JobLocation.Failed:
                        return ErrorResponse(98, job.Message);

                    default:
                        return ErrorResponse(404, "Job not found.");
                }
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.GetJobDocuments", 1, ex.GetType().Name + ": " + ex.Message);
                return ErrorResponse(99, "Err.GetJobDocuments");
            }
        }

        /// <summary>
        /// Translates the internal location into the public JobStates strings used by the v1
        /// responses.
        /// </summary>
        private static string LocationToState(JobLocation location)
        {
            switch (location)
            {
                case JobLocation.Queued:
                    return JobStates.Queued;

                case JobLocation.Processing:
                    return JobStates.Processing;

                case JobLocation.Completed:
                    return JobStates.Completed;

                case JobLocation.Failed:
                    return JobStates.Failed;

                default:
                    return "unknown";
            }
        }

        /// <summary>v1 REST API: the set of worksets (name only) the caller can use.</summary>
        public object WorksetList()
        {
            object result = WorksetGetList();

            if (result is ckWorksetError error)
            {
                return error;
            }

            List<string> names = result as List<string> ?? new List<string>();

            var worksets = new List<WorksetSummary>(names.Count);
            foreach (string name in names)
            {
                worksets.Add(new WorksetSummary { Name = name });
            }

            return worksets;
        }

        /// <summary>
        /// v1 REST API: one workset in detail.
        /// <para>
        /// Capture fields and whether the workset is a service are always returned. Selected configuration
        /// values come back only with <paramref name="includeSettings"/> and only for administrators.
        /// </para>
        /// </summary>
        public object WorksetGetDetail(string worksetName, bool includeSettings)
        {
            try
            {
                if (!ckWorksetValidation.IsValidWorksetName(worksetName))
                {
                    return ErrorResponse(400, "Invalid workset name.");
                }

                // 404 rather than 403: never confirm that a workset outside the caller's scope exists.
                if (!_user.CanUseWorkset(worksetName))
                {
                    Functions.ckConfig.TrackLog("ckServicesWorksets.WorksetGetDetail", 1, "Acceso denegado. user=" + _user.UserName + " workset=" + worksetName);
                    return ErrorResponse(404, "Workset not found.");
                }

                if (!ckWorksetValidation.TryResolveUnder(Path.Combine(Functions.ckConfig.RootPathGet(), "Batches"), worksetName + ".xml", out string worksetFilePath, out string pathError))
                {
                    return ErrorResponse(400, pathError);
                }

                if (!File.Exists(worksetFilePath))
                {
                    return ErrorResponse(404, "Workset not found.");
                }

                // ConfigXMLGet yields two dictionaries: general configuration, used for chkService
                // and the published settings, and capture fields, which are returned as name/value
                // pairs.
                if (!Functions.ckConfig.ConfigXMLGet(worksetFilePath, out Dictionary<string, string> config, out Dictionary<string, string> captureFields, out string xmlError))
                {
                    Functions.ckConfig.TrackLog("ckServicesWorksets.WorksetGetDetail", 1, "ConfigXMLGet: " + xmlError);
                    return ErrorResponse(99, "Err.WorksetGetDetail");
                }

                var detail = new WorksetDetail
                {
                    Name = worksetName,
                    IsService = ConfigFlag(config, "chkService"),
                    Fields = new List<WorksetField>()
                };

                if (captureFields != null)
                {
                    foreach (KeyValuePair<string, string> entry in captureFields)
                    {
                        detail.Fields.Add(new WorksetField { Name = entry.Key, Value = entry.Value });
                    }
                }

                // Settings need all three conditions: the flag, an admin caller and a parsed
                // configuration; each key must also be in PublishableSettings and pass
                // IsSensitiveSetting.
                if (includeSettings && _user.IsAdmin && config != null)
                {
                    detail.Settings = new List<NameValue>();

                    foreach (string key in PublishableSettings)
                    {
                        if (config.TryGetValue(key, out string value) && !IsSensitiveSetting(key, value))
                        {
                            detail.Settings.Add(new NameValue { Name = key, Value = value });
                        }
                    }
                }

                return detail;
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckServicesWorksets.WorksetGetDetail", 1, ex.GetType().Name + ": " + ex.Message);
                return ErrorResponse(99, "Err.WorksetGetDetail");
            }
        }

        /// <summary>
        /// Belt and suspenders on top of the allow-list below: anything that looks like credentials, a
        /// path, an endpoint or a connection setting is withheld. Values starting with "|" are never published.
        /// </summary>
        private static bool IsSensitiveSetting(string key, string value)
        {
            if (!string.IsNullOrEmpty(value) && value.StartsWith("|", StringComparison.Ordinal))
            {
                return true;
            }

            if (string.IsNullOrEmpty(key))
            {
                return true;
            }

            string lowered = key.ToLowerInvariant();

            return lowered.Contains("pass") || lowered.Contains("pwd") || lowered.Contains("secfile")
                || lowered.Contains("connection") || lowered.Contains("sql") || lowered.Contains("user")
                || lowered.Contains("key") || lowered.Contains("token") || lowered.Contains("secret")
                || lowered.Contains("path") || lowered.Contains("url");
        }

        /// <summary>
        /// Only the text True, in any letter case, counts as set; a null dictionary, a missing key,
        /// or values such as 1 or yes read as false.
        /// </summary>
        private static bool ConfigFlag(Dictionary<string, string> config, string key)
        {
            if (config == null)
            {
                return false;
            }

            if (!config.TryGetValue(key, out string value))
            {
                return false;
            }

            return string.Equals(value, "True", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Reads a finished job. Page field entries with empty values are skipped unless
        /// <paramref name="PreserveEmptyFieldValues"/> is true.
        /// </summary>
        private static JobDocumentsResponse ReadBatchDefinition(string BatchDefinitionPath, bool IncludeContent, bool IncludePages, bool PreserveEmptyFieldValues = false)
        {
            ThBatch pParsedBatchDef = new ThBatch();
            pParsedBatchDef.BatchXmlImport(BatchDefinitionPath);

            var response = new JobDocumentsResponse
            {
                Documents = new List<JobDocument>()
            };

            foreach (ThDocument pOCRedDoc in pParsedBatchDef.Documents)
            {
                var jobDocument = new JobDocument
                {
                    Fields = new List<NameValue>()
                };

                if (IncludeContent)
                {
                    jobDocument.Content = Convert.ToBase64String(File.ReadAllBytes(pOCRedDoc.DocumentFilePath));
                    jobDocument.Extension = Path.GetExtension(pOCRedDoc.DocumentFilePath);
                }
                else
                {
                    jobDocument.Extension = Path.GetExtension(pOCRedDoc.DocumentFilePath);
                }

                // Batch-level fields are repeated on every document: a batch with three documents
                // and two batch fields adds those two entries to each of the three.
                foreach (ThFieldValue fld in pParsedBatchDef.Fields)
                {
                    jobDocument.Fields.Add(new NameValue
                    {
                        Name = fld.FieldName,
                        Value = fld.FieldValue
                    });
                }

                foreach (ThFieldValue fld in pOCRedDoc.Fields)
                {
                    jobDocument.Fields.Add(new NameValue
                    {
                        Name = fld.FieldName,
                        Value = fld.FieldValue
                    });
                }

                if (IncludePages)
                {
                    jobDocument.Pages = new List<JobDocumentPage>();

                    // PageNumber comes from PageOrder, and the legacy body searches it for the
                    // value 1 when choosing the primary page.
                    foreach (ThDocumentPage page in pOCRedDoc.Pages)
                    {
                        var jobPage = new JobDocumentPage
                        {
                            PageNumber = page.PageOrder,
                            RecognizedTemplate = page.PageRecognizedTemplate,
                            Fields = new List<NameValue>()
                        };

                        foreach (ThFieldValue pageField in page.Fields)
                        {
                            bool hasValue = !string.IsNullOrEmpty(pageField.FieldValue);

                            if (PreserveEmptyFieldValues || hasValue)
                            {
                                jobPage.Fields.Add(new NameValue
                                {
                                    Name = pageField.FieldName,
                                    Value = pageField.FieldValue
                                });
                            }
                        }

                        jobDocument.Pages.Add(jobPage);
                    }
                }

                response.Documents.Add(jobDocument);
            }

            return response;
        }

        /// <summary>
        /// Allow-list of configuration keys an admin may see; IsSensitiveSetting can still drop an
        /// entry because of a key substring or a value starting with |.
        /// </summary>
        private static readonly string[] PublishableSettings = new string[]
        {
            "chkService",
            "txtWorksetDescription",
            "cmbInputPDFRenderizationFormat",
            "rtEmailInputAcceptedFormats",
            "nupBatchMaxImages",
            "chkAgendaEnabled"
        };

        /// <summary>
        /// NotFound is zero, so a default-initialized value means not found; the other values are
        /// set only by Resolve.
        /// </summary>
        private enum JobLocation
        {
            NotFound = 0,
            Queued = 1,
            Processing = 2,
            Completed = 3,
            Failed = 4
        }
    }
}
