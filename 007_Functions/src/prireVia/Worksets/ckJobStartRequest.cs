/*
 * A start request names the workset and file plus options, and its response returns a JobID. A get
 * request passes that JobID back with its own Base64 and page-info switches.
 */
namespace prireVia.Worksets
{
    public class ckJobStartRequest
    {
        //Either one below
        public string File { get; set; }
        public string FileBase64 { get; set; }
        public string FilePath { get; set; }

        /// <summary>
        /// Defaults to 60 when the caller omits it.
        /// </summary>
        public int TimeOut { get; set; } = 60;
        public string Extension { get; set; }

        public string Workset { get; set; }

        public bool BringBase64 { get; set; }

        public bool BringPagesInfo { get; set; }
    }


    public class ckJobStartResponse
    {
        public string JobID { get; set; }
    }


    public class ckJobGetRequest
    {
        public string JobID { get; set; }
        public bool BringBase64 { get; set; }

        public bool BringPagesInfo { get; set; }
    }
}
