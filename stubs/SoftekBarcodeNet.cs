// Stand-in for SoftekBarcodeNet (Softek barcode reader for .NET, a commercial DLL not served here): BarcodeReader
// with the members 007 Functions and 006 DraviVo use. Reading is handed on to ZXing.Net: images (every frame of a
// multi-page TIFF) and bitmaps are scanned for the symbologies switched on; results are read back 1-based with
// GetBarString*. PDF pages are rendered at pdfdpi with pdfium (Docnet.Core, served) and scanned, or, with ConvertPDFToTIF,
// written in TifSplitPath's folder (beside the PDF when it names none) as <TifSplitPath's name><page>.tif.
using System.Drawing;
using System.Drawing.Imaging;
using ZXing;

namespace SoftekBarcodeNet
{
    public enum PdfImageRasterOptions_e { Default = 0, Direct = 1, Render = 2 }

    public class BarcodeReader
    {
        public string LicenseKey { get; set; } = "";
        public bool PdfImageOnly { get; set; }
        public PdfImageRasterOptions_e PdfImageRasterOptions { get; set; }
        public int DatabarOptions { get; set; } = 255;
        public bool MultipleRead { get; set; } = true;
        /// <summary>
        /// NoiseReduction, QuietZoneSize, LineJump, ScanDirection, SkewTolerance,
        /// ColorProcessingLevel, ReadNumeric, MedianFilter and MinSpaceBarWidth are stored here and
        /// never read. So are PdfImageOnly, PdfImageRasterOptions, DatabarOptions,
        /// ReportUnreadBarcodes and pdfbpp. In Softek these settings change how images are read or
        /// how PDF pages are rasterised. In this stub, ZXing's AutoRotate and TryHarder search
        /// every image the same way whatever they hold.
        /// </summary>
        public int NoiseReduction { get; set; }
        public int QuietZoneSize { get; set; }
        public int LineJump { get; set; } = 1;
        public int ScanDirection { get; set; } = 15;
        public int SkewTolerance { get; set; }
        public int ColorProcessingLevel { get; set; } = 2;
        public int MinLength { get; set; } = 1;
        public int MaxLength { get; set; } = 999;
        public bool ExtendedCode39 { get; set; }
        public string Pattern { get; set; } = "";
        public bool ReadNumeric { get; set; }
        public bool MedianFilter { get; set; }
        public int MinSpaceBarWidth { get; set; }
        public bool ReadCode128 { get; set; } = true;
        public bool ReadCode25 { get; set; }
        public bool ReadCode39 { get; set; } = true;
        public bool ReadCodabar { get; set; }
        public bool ReadDatabar { get; set; }
        public bool ReadDataMatrix { get; set; }
        public bool ReadEAN13 { get; set; }
        public bool ReadEAN8 { get; set; }
        public bool ReadMicroPDF417 { get; set; }
        public bool ReadPDF417 { get; set; }
        public bool ReadUPCA { get; set; }
        public bool ReadUPCE { get; set; }
        public bool ReadQRCode { get; set; }
        /// <summary>
        /// ReadPatchCodes adds no format to the list that Scan builds, so patch codes are never
        /// reported here. Softek reads them when this is set.
        /// </summary>
        public bool ReadPatchCodes { get; set; }
        public int ReportUnreadBarcodes { get; set; }
        public bool ConvertPDFToTIF { get; set; }
        public string TifSplitPath { get; set; } = "";
        public int pdfdpi { get; set; } = 300;
        public int pdfbpp { get; set; } = 1;

        private readonly List<(string text, string type, int direction, int page, Rectangle rect)> _found = new List<(string, string, int, int, Rectangle)>();

        /// <summary>Scans an image or PDF file; the number of barcodes found (pages written with ConvertPDFToTIF), or -1 when the file cannot be read.</summary>
        public int ScanBarCode(string fileName)
        {
            _found.Clear();
            if (string.IsNullOrEmpty(fileName) || !File.Exists(fileName)) return -1;
            // pdfium and libgdiplus are native: they need this system's separator ("\\" is mapped by Mono for managed file calls only)
            if (Path.DirectorySeparatorChar == '/') fileName = fileName.Replace('\\', '/');
            try
            {
                if (Path.GetExtension(fileName).Equals(".pdf", StringComparison.OrdinalIgnoreCase)) return ScanPdf(fileName);
                if (ConvertPDFToTIF) return -1;
                using var img = Image.FromFile(fileName);
                int pages = 1;
                try { pages = img.GetFrameCount(FrameDimension.Page); } catch { }
                for (int p = 0; p < pages; p++)
                {
                    if (pages > 1) img.SelectActiveFrame(FrameDimension.Page, p);
                    using var bmp = new Bitmap(img);
                    Scan(bmp, p + 1);
                }
                return _found.Count;
            }
            catch { return -1; }
        }

        private static readonly object PdfiumLock = new object();

        private int ScanPdf(string fileName)
        {
            int pages;
            lock (PdfiumLock)
                using (var doc = Docnet.Core.DocLib.Instance.GetDocReader(fileName, new Docnet.Core.Models.PageDimensions(pdfdpi / 72.0)))
                {
                    pages = doc.GetPageCount();
                    for (int i = 0; i < pages; i++)
                        using (var page = doc.GetPageReader(i))
                        using (var raw = new Bitmap(page.GetPageWidth(), page.GetPageHeight(), PixelFormat.Format32bppArgb))
                        using (var bmp = new Bitmap(raw.Width, raw.Height, PixelFormat.Format24bppRgb))
                        {
                            var data = raw.LockBits(new Rectangle(0, 0, raw.Width, raw.Height), ImageLockMode.WriteOnly, raw.PixelFormat);
                            var bytes = page.GetImage();
                            System.Runtime.InteropServices.Marshal.Copy(bytes, 0, data.Scan0, bytes.Length);
                            raw.UnlockBits(data);
                            using (var g = Graphics.FromImage(bmp)) { g.Clear(Color.White); g.DrawImageUnscaled(raw, 0, 0); }
                            if (ConvertPDFToTIF)
                                bmp.Save(Path.Combine(string.IsNullOrEmpty(Path.GetDirectoryName(TifSplitPath)) ? Path.GetDirectoryName(fileName) : Path.GetDirectoryName(TifSplitPath), Path.GetFileNameWithoutExtension(TifSplitPath) + (i + 1) + ".tif"), ImageFormat.Tiff);
                            else
                                Scan(bmp, i + 1);
                        }
                }
            return ConvertPDFToTIF ? pages : _found.Count;
        }

        public int ScanBarCodeFromBitmap(Bitmap bitmap)
        {
            _found.Clear();
            if (bitmap == null) return -1;
            Scan(bitmap, 1);
            return _found.Count;
        }

        public string GetBarString(int index) => Item(index).text;
        public string GetBarStringType(int index) => Item(index).type;
        public int GetBarStringDirection(int index) => Item(index).direction;
        public int GetBarStringPage(int index) => Item(index).page;
        public Rectangle GetBarStringRect(int index) => Item(index).rect;

        private (string text, string type, int direction, int page, Rectangle rect) Item(int index)
            => index >= 1 && index <= _found.Count ? _found[index - 1] : ("", "", 0, 0, Rectangle.Empty);

        private void Scan(Bitmap bmp, int page)
        {
            var formats = new List<BarcodeFormat>();
            if (ReadCode128) formats.Add(BarcodeFormat.CODE_128);
            if (ReadCode39) formats.Add(BarcodeFormat.CODE_39);
            if (ReadCode25) formats.Add(BarcodeFormat.ITF);
            if (ReadCodabar) formats.Add(BarcodeFormat.CODABAR);
            if (ReadDatabar) { formats.Add(BarcodeFormat.RSS_14); formats.Add(BarcodeFormat.RSS_EXPANDED); }
            if (ReadDataMatrix) formats.Add(BarcodeFormat.DATA_MATRIX);
            if (ReadEAN13) formats.Add(BarcodeFormat.EAN_13);
            if (ReadEAN8) formats.Add(BarcodeFormat.EAN_8);
            if (ReadPDF417 || ReadMicroPDF417) formats.Add(BarcodeFormat.PDF_417);
            if (ReadUPCA) formats.Add(BarcodeFormat.UPC_A);
            if (ReadUPCE) formats.Add(BarcodeFormat.UPC_E);
            if (ReadQRCode) formats.Add(BarcodeFormat.QR_CODE);
            if (formats.Count == 0) return;
            var reader = new ZXing.BarcodeReader { AutoRotate = true };
            reader.Options.PossibleFormats = formats;
            reader.Options.TryHarder = true;
            if (ExtendedCode39) reader.Options.UseCode39ExtendedMode = true;
            var results = MultipleRead ? reader.DecodeMultiple(bmp) : (reader.Decode(bmp) is Result r ? new[] { r } : null);
            foreach (var res in results ?? new Result[0])
            {
                string text = res.Text ?? "";
                if (text.Length < MinLength || text.Length > MaxLength) continue;
                if (!string.IsNullOrEmpty(Pattern) && !System.Text.RegularExpressions.Regex.IsMatch(text, Pattern)) continue;
                var pts = res.ResultPoints ?? new ResultPoint[0];
                Rectangle rect = Rectangle.Empty;
                if (pts.Length > 0)
                {
                    int l = (int)pts.Min(p => p.X), t = (int)pts.Min(p => p.Y), rr = (int)pts.Max(p => p.X), b = (int)pts.Max(p => p.Y);
                    rect = new Rectangle(l, t, Math.Max(1, rr - l), Math.Max(1, b - t));
                }
                // Softek directions: 1 left-to-right, 2 top-to-bottom, 4 right-to-left, 8 bottom-to-top.
                int direction = 1;
                if (pts.Length >= 2)
                {
                    float dx = pts[pts.Length - 1].X - pts[0].X, dy = pts[pts.Length - 1].Y - pts[0].Y;
                    direction = Math.Abs(dx) >= Math.Abs(dy) ? (dx >= 0 ? 1 : 4) : (dy >= 0 ? 2 : 8);
                }
                _found.Add((text, TypeName(res.BarcodeFormat), direction, page, rect));
            }
        }

        private static string TypeName(BarcodeFormat f)
        {
            switch (f)
            {
                case BarcodeFormat.CODE_128: return "CODE128";
                case BarcodeFormat.CODE_39: return "CODE39";
                case BarcodeFormat.ITF: return "CODE25";
                case BarcodeFormat.CODABAR: return "CODABAR";
                case BarcodeFormat.RSS_14: case BarcodeFormat.RSS_EXPANDED: return "DATABAR";
                case BarcodeFormat.DATA_MATRIX: return "DATAMATRIX";
                case BarcodeFormat.EAN_13: return "EAN13";
                case BarcodeFormat.EAN_8: return "EAN8";
                case BarcodeFormat.PDF_417: return "PDF417";
                case BarcodeFormat.UPC_A: return "UPCA";
                case BarcodeFormat.UPC_E: return "UPCE";
                case BarcodeFormat.QR_CODE: return "QRCODE";
                default: return f.ToString();
            }
        }
    }
}
