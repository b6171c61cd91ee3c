/*
 * One page of a document: its number, the recognized template name and its page-level fields.
 */
using System.Collections.Generic;

namespace prireVia.Common
{
    public class CkDocumentPage
    {
        public int PageNumber { get; set; }
        public string PageRecoTemplate { get; set; }
        public List<CkDocumentFields> Fields { get; set; }
    }
}
