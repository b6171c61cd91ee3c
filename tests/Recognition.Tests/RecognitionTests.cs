/*
 * Tests the recognition side against real engines on Linux. It covers Tesseract OCR by library and
 * by command line, the Softek barcode reader, and pdfium page extraction. It also covers
 * HTML-to-PDF conversion, merging, fingerprint templates, text similarity, blank-page detection,
 * OCR text layers and clean-up rules. TestEnv's static constructor builds one temp root per run,
 * points the master-key variable into it, assembles a Tesseract folder from the system binary and
 * tessdata, and installs a fresh ThDralanexConfig. Each test class calls the empty TestEnv.Init so
 * that this setup has run first.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using DraviVo;
using DraviVo.ThImgOps;
using Functions;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using Xunit;

// ckConfig and ThOCRLib keep process-wide state: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Recognition.Tests
{
    /// <summary>A root folder of the test's own, and a Tesseract folder as the program expects it (tesseract.exe + tessdata).</summary>
    internal static class TestEnv
    {
        public static readonly string Root;

        static TestEnv()
        {
            // One root per test process, made unique by a hyphen-free GUID, so concurrent runs
            // never share files.
            Root = Path.Combine(Path.GetTempPath(), "recognition-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(Root, "key"));
            // Set before the configuration is created below, so anything reading the master key
            // finds this path.
            Environment.SetEnvironmentVariable("DRALANEX_MASTERKEY_PATH", Path.Combine(Root, "key", "master.dpapi"));
            // The engine folder the configuration names (OCREngine): Debian's tesseract program and its language data.
            string tess = Path.Combine(Root, "tesseract-ocr");
            Directory.CreateDirectory(tess);
            // Takes the first versioned subfolder of /usr/share/tesseract-ocr that contains
            // tessdata; First throws when none does.
            string tessdata = Directory.GetDirectories("/usr/share/tesseract-ocr").Select(d => Path.Combine(d, "tessdata")).First(Directory.Exists);
            // The system binary is copied under the name tesseract.exe, the name the summary says
            // the program expects in its engine folder.
            File.Copy("/usr/bin/tesseract", Path.Combine(tess, "tesseract.exe"));
            // tessdata is symlinked rather than copied.
            Link(tessdata, Path.Combine(tess, "tessdata"));
            // GeneralWorkingPath needs the trailing "/" because paths are appended to it directly.
            ckConfig.oDralanexConfig = new ThDralanexConfig { GeneralWorkingPath = Root + "/", OCREngine = tess, OCRLibrary = "eng", GeneralLanguage = "en" };
        }

        static void Link(string target, string link)
            => System.Diagnostics.Process.Start("ln", $"-s \"{target}\" \"{link}\"").WaitForExit();

        /// <summary>
        /// Empty on purpose: calling it is enough to run the static constructor exactly once.
        /// </summary>
        public static void Init() { }

        public static string NewDir()
        {
            // Each call gives a new empty folder ending in "/", so tests append file names without
            // clashing.
            string d = Path.Combine(Root, Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(d);
            return d;
        }

        /// <summary>A white page with black text, 300 dpi-like size.</summary>
        public static Bitmap TextImage(string text, int w = 900, int h = 200, float size = 40)
        {
            var bmp = new Bitmap(w, h, PixelFormat.Format24bppRgb);
            using (var g = Graphics.FromImage(bmp))
            using (var font = new Font(FontFamily.GenericSansSerif, size, FontStyle.Regular, GraphicsUnit.Pixel))
            {
                g.Clear(Color.White);
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                // Text starts at x 30 and y h/2 - size; with the defaults that is 200/2 - 40 = 60.
                g.DrawString(text, font, Brushes.Black, 30, h / 2 - size);
            }
            return bmp;
        }

        /// <summary>A PDF made with PDFsharp, one page per text.</summary>
        public static string MakePdf(string path, params string[] pageTexts)
        {
            // as the program does (A/CkLibPDFSharp): no system fonts for PDFsharp here, its fail-safe font instead
            PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver ??= new PdfSharp.Snippets.Font.FailsafeFontResolver();
            // ??= installs the fail-safe resolver only the first time, so repeated calls keep one
            // resolver.
            using (var doc = new PdfDocument())
            {
                foreach (var t in pageTexts)
                {
                    var page = doc.AddPage();
                    using (var gfx = XGraphics.FromPdfPage(page))
                    {
                        gfx.DrawRectangle(XBrushes.Black, new XRect(50, 50, 200, 40));
                        gfx.DrawString(t, new XFont("Arial", 20), XBrushes.Black, new XPoint(50, 150));
                    }
                }
                doc.Save(path);
            }
            return path;
        }
    }

    public class OcrTests
    {
        public OcrTests() => TestEnv.Init();

        /// <summary>Through the engine library, and with |TesseractUseCmd| through the tesseract program of the engine folder.</summary>
        [Theory]
        [InlineData("")]
        [InlineData("|TesseractUseCmd|")]
        public void Zone_OCR_reads_the_text_of_a_page_image_through_tesseract(string settings)
        {
            // Every case of this theory sets the shared option itself, so an earlier case's value
            // never carries over.
            ckConfig.oDralanexConfig.GeneralStartupConfigs = settings;
            string img = TestEnv.NewDir() + "page.tif";
            using (var bmp = TestEnv.TextImage("INVOICE 4711")) bmp.Save(img, ImageFormat.Tiff);
            ThOCRResults result = null; long ms = 0;
            string err = "";
            var page = new ThDocumentPage();
            // KeepNumbers is the field's only clean-up rule, so the raw result keeps "INVOICE
            // 4711" while the cleaned result is "4711".
            bool ok = ThOCRLib.ReadZoneOcrFromFile(ref page, img, "Per,0,0,10000,10000", new List<string>(), ref result, "eng", "7", "",
                new List<string> { "KeepNumbers" }, "", "TXT", ref ms, ref err);
            Assert.True(ok, err);
            Assert.Contains("INVOICE 4711", result.OCRResultRawData);
            Assert.Equal("4711", result.OCRResultCleanedData.Trim());   // the field's clean-up rule ran on the OCR text
            Assert.True(File.Exists(img));                               // the page image itself is kept (a copy is read)
        }
    }
}

namespace Recognition.Tests
{
    public class BarcodeTests
    {
        public BarcodeTests() => TestEnv.Init();

        /// <summary>
        /// The reader is used only when SoftekBarcodeNet.dll sits beside the running program. The program here is xunit's
        /// console runner: the test runs again in a child process started from a copy of the runner in a program folder
        /// of its own that holds SoftekBarcodeNet.dll (RECOGNITION_CHILD set).
        /// </summary>
        [Fact]
        public void A_Code128_barcode_is_read_through_the_Softek_reader_path()
        {
            // Without RECOGNITION_CHILD this is the parent run: it builds a program folder, reruns
            // this one test in a child, checks the result and returns. The reading code below runs
            // only in the child.
            if (Environment.GetEnvironmentVariable("RECOGNITION_CHILD") == null)
            {
                string prog = TestEnv.NewDir() + "prog";
                // The runner's executable path points at xunit's console runner, whose whole
                // folder is copied so it can start from the new place.
                string tools = Path.GetDirectoryName(Application.ExecutablePath);
                Directory.CreateDirectory(prog);
                foreach (var f in Directory.GetFiles(tools)) File.Copy(f, Path.Combine(prog, Path.GetFileName(f)));
                string me = typeof(BarcodeTests).Assembly.Location;
                // The dll comes from the test assembly's folder and is put beside the copied
                // runner.
                File.Copy(Path.Combine(Path.GetDirectoryName(me), "SoftekBarcodeNet.dll"), Path.Combine(prog, "SoftekBarcodeNet.dll"));
                // -method limits the child to this test; -noshadow stops xunit from shadow-copying
                // the test assembly.
                var si = new System.Diagnostics.ProcessStartInfo("mono", $"\"{prog}/xunit.console.exe\" \"{me}\" -noshadow -method {GetType().FullName}.{nameof(A_Code128_barcode_is_read_through_the_Softek_reader_path)}")
                    { UseShellExecute = false, RedirectStandardOutput = true };
                si.EnvironmentVariables["RECOGNITION_CHILD"] = "1";
                using (var child = System.Diagnostics.Process.Start(si))
                {
                    // Output is read to the end before waiting, so a full pipe cannot stall the
                    // child.
                    string output = child.StandardOutput.ReadToEnd();
                    Assert.True(child.WaitForExit(120000), "the child run did not end");
                    // Requires a zero exit code and the runner's summary with exactly one test and
                    // no failures, so a run that executed nothing does not pass.
                    Assert.True(child.ExitCode == 0 && output.Contains("Total: 1, Errors: 0, Failed: 0"), output);
                }
                return;
            }
            // A 400×120 Code 128 image with a 20-pixel margin, which ZXing renders as a bitmap.
            var writer = new ZXing.BarcodeWriter { Format = ZXing.BarcodeFormat.CODE_128, Options = new ZXing.Common.EncodingOptions { Width = 400, Height = 120, Margin = 20 } };
            using (var bmp = writer.Write("DRV-12345"))
            {
                var reader = new ckBarcode();
                // The type list names CODE128 and QRCODE, and the single result is reported as
                // CODE128.
                bool ok = reader.BarcodeSoftekReadFromImageParams("", bmp, "CODE128,QRCODE");
                Assert.True(ok, reader._ResultMsg);
                Assert.Equal(1, reader._ResultNumBarcodes);
                Assert.Equal("DRV-12345", reader._ResultBarcodes_Value[0]);
                Assert.Equal("CODE128", reader._ResultBarcodes_Type[0]);

                // the same code on the second page of a PDF (as imported PDFs are read), and that PDF turned into TIF pages
                string dir = TestEnv.NewDir(), pdf = dir + "scan.pdf", png = dir + "code.png";
                bmp.Save(png, ImageFormat.Png);
                PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver ??= new PdfSharp.Snippets.Font.FailsafeFontResolver();
                using (var doc = new PdfDocument())
                {
                    // The first page is left empty, so the code sits on page 2, which the page
                    // assertion checks.
                    doc.AddPage();
                    using (var gfx = XGraphics.FromPdfPage(doc.AddPage()))
                    using (var img = XImage.FromFile(png))
                        gfx.DrawImage(img, 100, 100, 300, 90);
                    doc.Save(pdf);
                }
                // Only Code 128 is switched on for the file read.
                var config = new MelnoRo.ckBarcodeConfig { _Barcode128 = true };
                Assert.True(reader.BarcodeSoftekReadFromFile(ref pdf, config), reader._ResultMsg);
                Assert.Equal("DRV-12345", reader._ResultBarcodes_Value[0]);
                Assert.Equal(2, reader._ResultBarcodes_Page[0]);
                Assert.True(reader.BarcodeSoftekPdf2Tif(pdf, "pages.tif", "TIF150"), reader._ResultMsg);
                // For base name pages.tif the second page lands as pages2.tif in the PDF's folder.
                Assert.True(File.Exists(dir + "pages2.tif"));
            }
        }

        [Fact]
        public void Without_SoftekBarcodeNet_dll_beside_the_program_nothing_is_read()
        {
            // The child has the dll beside it, so this test runs only in the parent, where it is
            // absent.
            if (Environment.GetEnvironmentVariable("RECOGNITION_CHILD") != null) return;
            var reader = new ckBarcode();
            using (var bmp = new Bitmap(50, 50))
                Assert.False(reader.BarcodeSoftekReadFromImageParams("", bmp, "CODE128"));
            // The reader reports the missing dll through its message and leaves the barcode count
            // at zero.
            Assert.StartsWith("Barcode dll not found", reader._ResultMsg);
            Assert.Equal(0, reader._ResultNumBarcodes);
        }
    }
}

namespace Recognition.Tests
{
    public class PdfTests
    {
        public PdfTests() => TestEnv.Init();

        [Fact]
        public void PDF_pages_are_extracted_rendered_and_their_text_read_with_pdfium()
        {
            string dir = TestEnv.NewDir();
            string pdf = TestEnv.MakePdf(dir + "in.pdf", "First page", "Second page");
            string outDir = ckConfig.RootPathGet() + "Temp\\PdfExtract\\";   // built as the program builds its folders
            PDFExtractionResult result = null;
            string err = "";
            // "PDFIUM" selects the route the pages report as PDFium in their ImageOrigin.
            Assert.True(DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(pdf, outDir, "PDFIUM", ref result, ref err), err);
            Assert.Equal(2, result.iNoPages);
            Assert.Equal(2, result.PDFPages.Count);
            for (int i = 0; i < 2; i++)
            {
                var p = result.PDFPages[i];
                Assert.Equal("PDFium", p.ImageOrigin);
                Assert.True(File.Exists(p.PagePath), p.PagePath);
                // Each page is split into its own one-page PDF, beside a rendered image above 500
                // pixels each way and a text-layer file.
                Assert.Equal(1, ckPdfium.PdfPageCountSafe(p.PagePath));
                using (var img = Image.FromFile(p.ImagePath))
                    Assert.True(img.Width > 500 && img.Height > 500);
                // Page order is kept: the first text layer holds "First", the second "Second".
                Assert.Contains(i == 0 ? "First" : "Second", File.ReadAllText(p.TextLayerPath));
            }
        }

        [Fact]
        public void HTML_becomes_a_PDF_whose_text_layer_holds_the_text()
        {
            string dir = TestEnv.NewDir(), err = "";
            // The HTML is converted, then read back through the same pdfium extraction to check
            // the words landed in the text layer.
            Assert.True(ckConfig.ckDinkPdfServ.ConvertHtmlToPdf("<html><body><h1>Delivery note</h1><p>Item 42</p></body></html>", dir + "note.pdf", ref err), err);
            PDFExtractionResult result = null;
            Assert.True(DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(dir + "note.pdf", TestEnv.NewDir(), "PDFIUM", ref result, ref err), err);
            string text = File.ReadAllText(result.PDFPages[0].TextLayerPath);
            Assert.Contains("Delivery note", text);
            Assert.Contains("Item 42", text);
        }

        [Fact]
        public void Two_PDFs_are_merged_into_one()
        {
            string dir = TestEnv.NewDir();
            TestEnv.MakePdf(dir + "a.pdf", "A1", "A2");
            TestEnv.MakePdf(dir + "b.pdf", "B1");
            Assert.True(new PdfProcessor().mergePDF(dir + "a.pdf", dir + "b.pdf", dir + "ab.pdf"));
            // Two pages from a.pdf plus one from b.pdf give 3.
            Assert.Equal(3, ckPdfium.PdfPageCountSafe(dir + "ab.pdf"));
        }
    }
}

namespace Recognition.Tests
{
    public class TemplateTests
    {
        public TemplateTests() => TestEnv.Init();

        /// <summary>
        /// Draws on a white 400×560 canvas and saves it as PNG in a new folder, returning the path.
        /// </summary>
        static string Page(string name, Action<Graphics> draw)
        {
            string path = TestEnv.NewDir() + name + ".png";
            using (var bmp = new Bitmap(400, 560))
            {
                using (var g = Graphics.FromImage(bmp)) { g.Clear(Color.White); draw(g); }
                bmp.Save(path, ImageFormat.Png);
            }
            return path;
        }

        /// <summary>An invoice-like page: a dark header band and a block at the lower right; shifted by a few pixels.</summary>
        static string Invoice(string name, int shift) => Page(name, g =>
        {
            g.FillRectangle(Brushes.Black, 20 + shift, 20 + shift, 360, 70);
            g.FillRectangle(Brushes.DimGray, 220 + shift, 400 + shift, 150, 120);
        });

        static ThImgRecognitionTemplate Template(string imagePath)
        {
            // ColorDistributionToleranceLevel 10 and GlobalZonalMatchingLvl 80 are the limits the
            // matching below is held to.
            var t = new ThImgRecognitionTemplate { TemplateName = "Invoice", TemplateImagePath = imagePath, ColorDistributionToleranceLevel = 10, GlobalZonalMatchingLvl = 80 };
            using (var bmp = new Bitmap(imagePath))
                { ThDocumentPage noPage = null; Assert.True(ThGdip.ImgOpsFingerPrintSet(bmp, 20, 20, 2, ref t, ref noPage)); }
            return t;
        }

        [Fact]
        public void A_page_is_recognized_by_fingerprint_when_it_looks_like_the_template_and_not_otherwise()
        {
            var template = Template(Invoice("template", 0));
            var similar = new ThDocumentPage { PagePath = Invoice("similar", 3) };
            var other = new ThDocumentPage { PagePath = Page("other", g => g.FillRectangle(Brushes.Black, 20, 300, 150, 240)) };
            string detail = "";
            Bitmap none = null;
            // A copy shifted by 3 pixels still matches, while a page with a single dark block
            // elsewhere fails with FAILED in the detail.
            Assert.True(similar.RecognizePageWithTemplate(template, ref detail, ref none), detail);
            detail = ""; none = null;
            Assert.False(other.RecognizePageWithTemplate(template, ref detail, ref none), detail);
            Assert.Contains("FAILED", detail);
        }

        [Fact]
        public void A_template_bound_to_a_page_number_matches_only_that_page()
        {
            // No image at all: with PageNumberMatching set, only the page's PageOrder decides.
            var template = new ThImgRecognitionTemplate { TemplateName = "Last", PageNumberMatching = 2 };
            string detail = "";
            Bitmap none = null;
            Assert.True(new ThDocumentPage { PageOrder = 2 }.RecognizePageWithTemplate(template, ref detail, ref none), detail);
            detail = "";
            Assert.False(new ThDocumentPage { PageOrder = 1 }.RecognizePageWithTemplate(template, ref detail, ref none));
            // The failure detail states the required page number.
            Assert.Contains("Required Page No: 2", detail);
        }

        /// <summary>The zonal check on the zones the template has light: a page blank where the template is light grey does not match.</summary>
        [Fact]
        public void A_page_blank_where_the_template_is_light_grey_is_not_recognized_by_fingerprint()
        {
            Action<Graphics> band = g => g.FillRectangle(Brushes.Black, 20, 20, 360, 70);
            // The template has the black band plus a light-grey area of RGB 200 below it; the page
            // under test has only the band.
            var template = Template(Page("grey", g => { band(g); using (var grey = new SolidBrush(Color.FromArgb(200, 200, 200))) g.FillRectangle(grey, 20, 160, 360, 380); }));
            template.ColorDistributionToleranceLevel = 0;   // the zonal check alone
            string detail = "";
            Bitmap none = null;
            Assert.False(new ThDocumentPage { PagePath = Page("blank", band) }.RecognizePageWithTemplate(template, ref detail, ref none), detail);
            // The detail names the invalid-zone check as the cause.
            Assert.Contains("Invalid Zones FAILED", detail);
        }

        /// <summary>An image fingerprint (the recognition editor's) wider than tall: its right columns are filled too.</summary>
        [Fact]
        public void An_image_fingerprint_wider_than_tall_fills_its_right_columns()
        {
            object fingerprint = null;
            using (var bmp = new Bitmap(300, 100))
            {
                // An all-black 300×100 image, three times wider than tall, gives a 30×10
                // fingerprint.
                using (var g = Graphics.FromImage(bmp)) g.Clear(Color.Black);
                ThGdip.ImgOpsGetImageFingerPrint(bmp, 30, 10, ref fingerprint);
            }
            // The first index runs over the 30 columns, so [29, 5] is the last column at
            // mid-height; 255 there shows it was filled and not left at 0.
            Assert.Equal(255, ((int[,])fingerprint)[29, 5]);
        }

        [Fact]
        public void ckImageFingerprint_tells_a_similar_page_from_a_different_one()
        {
            var opt = new FingerprintOptions();
            // The bitmap is disposed once its fingerprint is extracted.
            ImageFingerprint Fp(string path) { using (var b = new Bitmap(path)) return FingerprintExtractor.Extract(b, opt); }
            var template = Fp(Invoice("t2", 0));
            var th = new MatchThresholds();
            // A copy shifted by 2 pixels should match; a page holding only a large ellipse should
            // not.
            var same = FingerprintComparer.Compare(template, Fp(Invoice("s2", 2)), th);
            var diff = FingerprintComparer.Compare(template, Fp(Page("o2", g => g.FillEllipse(Brushes.Black, 50, 250, 300, 280))), th);
            Assert.True(same.IsMatch, same.Detail);
            Assert.False(diff.IsMatch, diff.Detail);
            Assert.True(same.Similarity > diff.Similarity);
            // Serializing, deserializing and serializing again gives the same string, so no
            // fingerprint data is lost.
            Assert.Equal(template.Serialize(), ImageFingerprint.Deserialize(template.Serialize()).Serialize());
        }
    }
}

namespace Recognition.Tests
{
    public class PageTextTests
    {
        public PageTextTests() => TestEnv.Init();

        static ThDocumentPage TextPage(params string[] lines)
        {
            string path = TestEnv.NewDir() + "1_ORIGINAL.TIF";   // a batch page's file, as capture writes it
            using (var bmp = new Bitmap(1240, 400, PixelFormat.Format24bppRgb))
            {
                using (var g = Graphics.FromImage(bmp))
                using (var font = new Font(FontFamily.GenericSansSerif, 36, FontStyle.Regular, GraphicsUnit.Pixel))
                {
                    g.Clear(Color.White);
                    // Lines are drawn 90 pixels apart from y 60, so two lines sit at 60 and 150 on
                    // the 400-pixel-high page.
                    for (int i = 0; i < lines.Length; i++) g.DrawString(lines[i], font, Brushes.Black, 40, 60 + i * 90);
                }
                bmp.Save(path, ImageFormat.Tiff);
            }
            // The page's width and height match the 1240×400 bitmap written above.
            return new ThDocumentPage { PagePath = path, PagePhysicalID = "1", PageWidth = 1240, PageHeight = 400, PageOrder = 1 };
        }

        [Fact]
        public void Text_similarity_of_the_OCR_text_with_the_template_words()
        {
            var page = TextPage("Purchase order number 1234", "Delivery address Main Street");
            decimal lvl = 0; string detail = "", err = "";
            Bitmap none = null;
            Assert.True(page.RecognizePageWithTextSimilarity("3-OCR", "eng", "Purchase order number 1234 Delivery address Main Street", ref lvl, ref detail, ref none, ref err), err);
            decimal other = 0;
            none = null;
            Assert.True(page.RecognizePageWithTextSimilarity("3-OCR", "eng", "Medical report of the patient and blood test results", ref other, ref detail, ref none, ref err), err);
            // The matching text must score above 80 and beat the unrelated text by more than 30; a
            // score of 90 needs the other below 60.
            Assert.True(lvl > 80 && lvl > other + 30, $"{lvl} vs {other}");
        }

        [Fact]
        public void A_page_with_dark_text_on_white_is_not_blank_and_an_empty_white_page_is()
        {
            using var text = TestEnv.TextImage("Invoice 2024-117 Total 99.50");
            using var empty = new Bitmap(900, 200, PixelFormat.Format24bppRgb);
            using (var g = Graphics.FromImage(empty)) g.Clear(Color.White);
            // Both calls use the same threshold, 0.003; the text image is not blank and the plain
            // white one is.
            Assert.False(ckImageProcess.IsPageBlank(text, 0.003m));
            Assert.True(ckImageProcess.IsPageBlank(empty, 0.003m));
        }

        [Theory]
        [InlineData("")]
        [InlineData("|TesseractUseCmd|")]
        public void A_PDF_page_is_built_from_the_image_with_an_invisible_OCR_text_layer(string settings)
        {
            // Set per case for the same reason as the OCR theory above.
            ckConfig.oDralanexConfig.GeneralStartupConfigs = settings;
            var page = TextPage("Shipping label 998877");
            string pdf = Path.GetDirectoryName(page.PagePath) + "/layer.pdf", img = page.PagePath, err = "";
            // img is passed by ref, and the PDF goes to layer.pdf in the page's folder.
            Assert.True(page.PdfPageGenerateWithLayerPdfSharp(ref img, pdf, "11-OCR", "eng", true, ref err), err);
            // read back through the program's pdfium path: one page, its text layer holds the OCR words
            PDFExtractionResult result = null;
            Assert.True(DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(pdf, TestEnv.NewDir(), "PDFIUM", ref result, ref err), err);
            Assert.Equal(1, result.iNoPages);
            // The OCR'd number is read back from the invisible text layer of the single page.
            Assert.Contains("998877", File.ReadAllText(result.PDFPages[0].TextLayerPath));
        }
    }
}

namespace Recognition.Tests
{
    public class CleanUpRuleTests
    {
        public CleanUpRuleTests() => TestEnv.Init();

        [Fact]
        public void Clean_up_rules_run_in_order_on_the_extracted_text()
        {
            string text = "Invoice 12\r\nTotal: 1.250,00 EUR", err = "", cand = "";
            List<alreTra.ckRuleExecResult> execs = null;
            Assert.True(ThOCRLib.StringCleanUp(ref text, "", "", new List<string> { "KeepFrom(Total:)", "Replace(eur,)", "KeepNumbers" }, "", (ThDocumentPage)null, ref err, ref cand, ref execs), err);
            // The result holds only the total's digits and separators, with no trace of the 12
            // from the first line.
            Assert.Equal("1.250,00", text);
        }

        [Fact]
        public void A_rule_the_engine_does_not_hold_is_handed_to_the_custom_rule_box()
        {
            string text = "anything", err = "", cand = "";
            List<alreTra.ckRuleExecResult> execs = null;
            Assert.True(ThOCRLib.StringCleanUp(ref text, "", "", new List<string> { "TextStreamSet(ACME Ltd)", "Capitalize" }, "", (ThDocumentPage)null, ref err, ref cand, ref execs), err);
            // Both rules ran in order: the text became ACME Ltd and was then upper-cased to ACME
            // LTD.
            Assert.Equal("ACME LTD", text);
        }
    }
}
