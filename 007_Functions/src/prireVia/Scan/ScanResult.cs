/*
 * Scan outcome with a string code, a message and the resulting Base64 documents.
 */
using prireVia.Common;
using System.Collections.Generic;

namespace prireVia.Scan
{
    public class ScanResult
    {
        public string Code { get; set; }
        public string Message { get; set; }
        public List<CkDocumentBase64> Documents { get; set; }
    }
}
