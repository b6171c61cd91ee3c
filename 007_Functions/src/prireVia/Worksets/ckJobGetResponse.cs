/*
 * Documents returned when a job's results are fetched.
 */
using prireVia.Common;
using System.Collections.Generic;

namespace prireVia.Worksets
{
    public class ckJobGetResponse
    {
        public List<CkDocumentBase64> Documents { get; set; }
    }
}
