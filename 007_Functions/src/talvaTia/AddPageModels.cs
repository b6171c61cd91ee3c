/*
 * Input and output for adding one page to a document. The request carries a Bitmap or a PDF
 * extraction plus workset, separation, blank-page, fingerprint and recognition options. The result
 * reports success, the document position used, the last page order, blank detection and the
 * created page.
 */
using System.Collections.Generic;
using System.Drawing;
using DraviVo;

namespace talvaTia
{
    public class AddPageRequest
    {
        public Bitmap Image { get; set; }
        public PDFExtraction PdfExtraction { get; set; }

        public bool CreateNewDoc { get; set; }
        public bool DontDisposeImage { get; set; }
        /// <summary>
        /// Both strings default to empty rather than null.
        /// </summary>
        public string WorkSet { get; set; } = "";
        public string ImageQuality { get; set; } = "";

        public int SeparateEachNPages { get; set; }
        public bool SeparateByBarcode { get; set; }
        public List<ThField> FieldsWorkSet { get; set; }
        public int InsertPageInDocument { get; set; }
        public decimal CheckBlankPagesByBytePerPixel { get; set; }
        public bool CalculateImageFingerprints { get; set; }
        public bool RecognizeImages { get; set; }
        public string PreSavedImagePath { get; set; }
    }

    public sealed class AddPageResult
    {
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }
        public int InsertPageInDocument { get; set; }
        public int LastPageOrderInDocument { get; set; }
        public bool IsBlankPage { get; set; }
        public ThDocumentPage DocumentPage { get; set; }
    }
}
