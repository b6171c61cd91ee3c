/*
 * Carries one document as Base64 content, with its extension, document-level fields and per-page
 * details.
 */
using System.Collections.Generic;

namespace prireVia.Common
{
    public class CkDocumentBase64
    {
        public string Base64 { get; set; }
        public string Extension { get; set; }
        public List<CkDocumentFields> Fields { get; set; }
        public List<CkDocumentPage> Pages { get; set; }
    }
}
