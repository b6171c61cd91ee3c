/*
 * Request and response shapes for the version 1 job API. A job is created for a workset from an
 * uploaded or referenced file, its status is polled, and its extracted documents are read back
 * with name/value fields at document and page level. Further shapes describe worksets and overall
 * service health with queue counts.
 */
using prireVia.Common;
using System;
using System.Collections.Generic;

namespace prireVia.Api.V1
{
    public class CreateJobRequest
    {
        public string Workset { get; set; }
        public string Extension { get; set; }

        /// <summary>
        /// There are two ways to supply the file: inline Base64 text or a path. The class itself
        /// does not check that exactly one is set.
        /// </summary>
        public string FileBase64 { get; set; }
        public string FilePath { get; set; }
    }

    public class JobCreatedResponse
    {
        public string JobId { get; set; }
        public string Workset { get; set; }
        /// <summary>
        /// JobStatusResponse repeats JobId and Workset, so a client can match status replies to
        /// this created job.
        /// </summary>
        public string StatusUrl { get; set; }
    }


    public class JobStatusResponse
    {
        public string JobId { get; set; }
        public string Workset { get; set; }
        public string State { get; set; }
        public string Message { get; set; }

        public string DocumentsUrl { get; set; }
    }


    public class JobDocumentsResponse
    {
        public string JobId { get; set; }
        public string Workset { get; set; }
        public List<JobDocument> Documents { get; set; }
    }


    public class JobDocument
    {
        public string Extension { get; set; }
        public string Content { get; set; }
        /// <summary>
        /// These fields apply to the whole document, while JobDocumentPage.Fields holds the values
        /// found on each page.
        /// </summary>
        public List<NameValue> Fields { get; set; }
        public List<JobDocumentPage> Pages { get; set; }
    }


    public class JobDocumentPage
    {
        public int PageNumber { get; set; }
        public string RecognizedTemplate { get; set; }
        public List<NameValue> Fields { get; set; }
    }


    public class NameValue
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }


    public class WorksetSummary
    {
        public string Name { get; set; }
    }


    public class WorksetDetail
    {
        public string Name { get; set; }
        public bool IsService { get; set; }
        public List<WorksetField> Fields { get; set; }
        public List<NameValue> Settings { get; set; }
    }


    public class WorksetField
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }


    public class ServiceStatusResponse
    {
        public string State { get; set; }
        public string Message { get; set; }
        public string Version { get; set; }
        public DateTime ServerTimeUtc { get; set; }
        public QueueStatus Queue { get; set; }
    }


    public class QueueStatus
    {
        /// <summary>
        /// Job counts per state at the time of the status call.
        /// </summary>
        public int Queued { get; set; }
        public int Processing { get; set; }
        public int Done { get; set; }
        public int Failed { get; set; }
    }
}
