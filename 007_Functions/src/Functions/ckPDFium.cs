namespace Functions;

using System.Linq;

public class ckPdfium
{
    // In a 64-bit process the resolver below maps this name onto pdfium.dll.
    private const string PdfiumDll = "pdfium_x86.dll";

    // UTF-8 without BOM that does not throw on invalid data.
    private static readonly System.Text.Encoding Utf8Safe = new System.Text.UTF8Encoding(false, false);
    private static string Utf8Sanitize(string text)
    {
        // Null and empty input are returned unchanged.
        if (string.IsNullOrEmpty(text)) return text;

        // Pre-scan: a valid pair is [high][low] adjacent; anything else is the artifact.
        // No artifact -> return the original reference (no allocation).
        bool dirty = false;
        for (int j = 0; j < text.Length; j++)
        {
            if (char.IsSurrogate(text[j]) || text[j] == '\0')
            {
                dirty = true;
                break;
            }
        }
        // When the text is clean, the same string instance is returned.
        if (!dirty) return text;

        var sb = new System.Text.StringBuilder(text.Length);
        for (int j = 0; j < text.Length; j++)
        {
            char c = text[j];
            // A high surrogate is kept only together with the low surrogate directly after it, and
            // both are consumed at once.
            if (char.IsHighSurrogate(c))
            {
                if (j + 1 < text.Length && char.IsLowSurrogate(text[j + 1]))
                {
                    sb.Append(c).Append(text[j + 1]);
                    j++;
                }
                // else: orphan high surrogate -> dropped
            }
            else if (!char.IsLowSurrogate(c) && c != '\0')
                sb.Append(c);
            // orphan low surrogate or embedded NUL: dropped
        }
        return sb.ToString();
    }

#pragma warning disable SYSLIB1054
    [System.Runtime.InteropServices.DllImport(PdfiumDll, EntryPoint = "FPDF_InitLibrary", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    private static extern bool FPDF_InitLibrary();

    [System.Runtime.InteropServices.DllImport(PdfiumDll, EntryPoint = "FPDF_DestroyLibrary", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    private static extern void FPDF_DestroyLibrary();

    [System.Runtime.InteropServices.DllImport(PdfiumDll, EntryPoint = "FPDF_LoadDocument", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    private static extern System.IntPtr FPDF_LoadDocument(string filePath, string password);

    [System.Runtime.InteropServices.DllImport(PdfiumDll, EntryPoint = "FPDF_GetSignatureCount", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    private static extern int FPDF_GetSignatureCount(System.IntPtr document);

    [System.Runtime.InteropServices.DllImport(PdfiumDll)]
    private static extern void FPDF_CloseDocument(System.IntPtr document);

    [System.Runtime.InteropServices.DllImport(PdfiumDll)]
    private static extern int FPDF_GetPageCount(System.IntPtr document);
#pragma warning restore SYSLIB1054
    private static readonly object _pdfiumInitLock = new object();
    private static bool _pdfiumInitialized = false;

    /// <summary>
    /// The resolver must be registered before any DllImport below is first called, hence the static
    /// constructor.
    /// </summary>
    static ckPdfium()
    {
        // net48 has no NativeLibrary.SetDllImportResolver: on Windows the library is loaded here by path; on Mono
        // Functions.dll.config maps the DllImport name to the pdfium library shipped beside the program.
        if (System.Environment.OSVersion.Platform == System.PlatformID.Win32NT)
            ResolvePdfiumDll(PdfiumDll, typeof(ckPdfium).Assembly, null);
    }

    // Loads pdfium.dll for a 64-bit process and pdfium_x86.dll otherwise;
    // other libraries fall through to the runtime's default search.
    private static System.IntPtr ResolvePdfiumDll(
        string libraryName, System.Reflection.Assembly assembly,
        System.Runtime.InteropServices.DllImportSearchPath? searchPath)
    {
        // Returning Zero hands every other library back to the default probing.
        if (libraryName != PdfiumDll)
            return System.IntPtr.Zero;

        var name = System.Environment.Is64BitProcess ? "pdfium.dll" : PdfiumDll;
        return LoadLibrary(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(assembly.Location) ?? "", name));
    }

    [System.Runtime.InteropServices.DllImport("kernel32", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
    private static extern System.IntPtr LoadLibrary(string path);

    // Paths handed to native code (pdfium, libgdiplus) need this system's separator: the program builds them with "\",
    // which Mono maps only for managed file calls.
    private static string NativePath(string p) => System.IO.Path.DirectorySeparatorChar == '/' && p != null ? p.Replace('\\', '/') : p;

    private static void EnsurePdfiumInitialized()
    {
        // Double-checked locking: the fast path skips the lock once initialisation has succeeded.
        // A failed FPDF_InitLibrary leaves the flag false, so the next call tries again.
        if (_pdfiumInitialized)
            return;

        lock (_pdfiumInitLock)
        {
            if (_pdfiumInitialized)
                return;

            if (!FPDF_InitLibrary())
            {
                ckConfig.TrackLog("ckPdfium", 1, "FPDF_InitLibrary failed.");
                return;
            }

            _pdfiumInitialized = true;
        }
    }
public bool extractAllPagesAndThumbsFromPDF(string FilePath, string exportToDirectory, string thumbsQuality, ref DraviVo.PDFExtractionResult PdfExtraction, ref string errMsg)
    {
        try {
            // exportToDirectory is concatenated as-is, so it must already end with a path
            // separator.
            string extractionFilePath = exportToDirectory + "Extract.pdf";
            // An existing Extract.pdf is reused as it stands, not overwritten.
            if (!System.IO.File.Exists(extractionFilePath)) System.IO.File.Copy(FilePath, extractionFilePath);

            if (!loadDocument(extractionFilePath, thumbsQuality, ref PdfExtraction, ref errMsg)) return false;
            return true;
        }
        catch (System.Exception ex) {
            ckConfig.TrackEx(ex, 1, "", "extractAllPagesAndThumbsFromPDF");
            errMsg = ex.Message;
            return false;
        }
    }

    // ---------- Page count WITHOUT rendering ----------
    // Returns the page count, or 0 when the document cannot be read.
    public static int PdfPageCountSafe(string path)
    {
        try
        {
            // Docnet's DocLib singleton is not thread-safe: share the pdfium lock.
            lock (ckConfig.lockPdfium)
            using (var reader = Docnet.Core.DocLib.Instance.GetDocReader(
                       NativePath(path), new Docnet.Core.Models.PageDimensions(2d)))
                return reader.GetPageCount();
        }
        catch { return 0; }
    }

    // ---------- Size-limited copy ----------
    // Writes to outputPath the first pages of sourcePath, at most maxPages pages and at most
    // maxBytes bytes, always ending on a complete page. With a byte cap, the largest fitting
    // page count is found by building real prefix splits and checking their exact size.
    // When even page 1 alone is over the cap, bCapacityFail is set and false is returned.
    public static bool documentBuildSizeLimitedCopy(
        string sourcePath, string outputPath, long maxBytes, int maxPages,
        ref int pagesIncluded, ref int totalPages, ref bool bTruncated, ref bool bCapacityFail,
        ref string errMsg)
    {
        pagesIncluded = 0;
        totalPages = 0;
        bTruncated = false;
        bCapacityFail = false;
        // The probe path is created before the try so the finally block can always clean it up.
        var probePath = ckConfig.RootPathTempFilePathGen("ApiCapProbe", ".pdf");
        try
        {
            if (string.IsNullOrEmpty(sourcePath) || !System.IO.File.Exists(sourcePath))
            {
                errMsg = "PDFium.sizeLimit: source not found"; return false;
            }
            if (string.IsNullOrEmpty(outputPath))
            {
                errMsg = "PDFium.sizeLimit: output path empty"; return false;
            }

            lock (ckConfig.lockPdfium)
            using (var reader = Docnet.Core.DocLib.Instance.GetDocReader(
                       NativePath(sourcePath), new Docnet.Core.Models.PageDimensions(2d)))
                totalPages = reader.GetPageCount();
            // A document with no pages cannot give a page-complete copy, so it is rejected.
            if (totalPages <= 0) { errMsg = "PDFium.sizeLimit: no pages"; return false; }

            // maxBytes <= 0 means no byte cap.
            bool bHasByteCap = (maxBytes > 0);
            // maxPages <= 0 means no page limit.
            int kAll = (maxPages > 0) ? System.Math.Min(maxPages, totalPages) : totalPages;
            if (!bHasByteCap)
            {
                // Max pages only (no byte cap): the first min(maxPages,total) pages, nothing else.
                if (kAll == totalPages)
                    System.IO.File.Copy(sourcePath, outputPath, true);
                else SafeSplit(sourcePath, kAll, outputPath);
                pagesIncluded = kAll;
                bTruncated = (pagesIncluded < totalPages);
                return true;
            }

            // Output the source as-is when all pages are wanted and it already fits.
            if (kAll == totalPages && new System.IO.FileInfo(sourcePath).Length <= maxBytes)
            {
                System.IO.File.Copy(sourcePath, outputPath, true);
                pagesIncluded = totalPages;
                return true;
            }

            // Grow the page count by doubling until a prefix no longer fits, then binary-search
            // between the last fit (lo) and the first miss (hi). Every fitting probe becomes the output.
            int lo = 0, hi = kAll + 1;
            // Probes 1, 2, 4, ... capped at kAll. With kAll = 10 that is 1, 2, 4, 8, 10. The cap
            // makes the last probe exactly kAll, and the break at kAll ends the loop, which would
            // otherwise repeat kAll forever.
            for (int midCap = 1; midCap <= kAll; midCap = System.Math.Min(midCap * 2, kAll))
            {
                if (TryProbeN(midCap))
                {
                    lo = midCap;
                    if (midCap == kAll) break;
                }
                else
                {
                    hi = midCap;
                    break;
                }
            }
            // Binary search between the last fit and the first miss. Each fitting mid is larger
            // than every earlier fit, so the file left on outputPath is always the lo-page prefix.
            while (lo + 1 < hi)
            {
                // Written as lo + (hi - lo) / 2 so the sum cannot overflow int.
                int mid = lo + (hi - lo) / 2;
                if (TryProbeN(mid))
                    lo = mid;
                else
                    hi = mid;
            }

            // lo stays 0 only when the very first probe (page 1) was over the cap. outputPath is
            // then not written by this call.
            if (lo == 0)
            {
                // Page 1 alone does not fit: report its size for diagnosis.
                SafeSplit(sourcePath, 1, probePath);
                long page1Size = new System.IO.FileInfo(probePath).Length;
                bCapacityFail = true;
                bTruncated = true;
                errMsg = "PDFium.sizeLimit: page 1 alone is " + page1Size
                    + " bytes (max " + maxBytes + ")";
                return false;
            }
            pagesIncluded = lo;
            bTruncated = (pagesIncluded < totalPages);
            return true;
        }
        catch (System.Exception ex)
        {
            errMsg = "PDFium.sizeLimit[" + ex.GetType().Name + "]: " + ex.Message;
            ckConfig.TrackEx(ex, 1, "", "documentBuildSizeLimitedCopy");
            return false;
        }
    finally
        {
            // The probe file is removed on every exit path. Cleanup errors are swallowed so they
            // cannot mask the result.
            try { if (System.IO.File.Exists(probePath)) System.IO.File.Delete(probePath); } catch { }
        }

        // Writes the first n pages to probePath and, when they fit, moves them onto outputPath.
        bool TryProbeN(int n)
        {
            SafeSplit(sourcePath, n, probePath);
            if (new System.IO.FileInfo(probePath).Length > maxBytes)
                return false;
            // Move with overwrite replaces the previous, smaller fitting prefix. The probe file is
            // gone afterwards, so the next probe starts fresh.
            System.IO.File.Move(probePath, outputPath, true);
            return true;
        }
    }
    // Writes the first pageCount pages of sourcePath to destPath, replacing an existing file.
    public static void SafeSplit(string sourcePath, int pageCount, string destPath)
    {
        // The old file is deleted first so a stale file cannot remain under destPath.
        if (System.IO.File.Exists(destPath)) System.IO.File.Delete(destPath);
        // Docnet's DocLib singleton is not thread-safe: share the pdfium lock.
        lock (ckConfig.lockPdfium)
            PageSplit(sourcePath, 0, pageCount - 1, destPath);
    }

    public bool loadDocument(string path, string captureConfiguration, ref DraviVo.PDFExtractionResult PdfExtraction, ref string errMsg)
    {
        try {
            PdfExtraction = new DraviVo.PDFExtractionResult();
            path = NativePath(path);
            var dimensions = new Docnet.Core.Models.PageDimensions(2d);

            // Serialise all Docnet operations on the shared pdfium lock.
            lock (ckConfig.lockPdfium) {
                using (var reader = Docnet.Core.DocLib.Instance.GetDocReader(path, dimensions)) {
                    var destDirectory = System.IO.Path.GetDirectoryName(path);
                    var noOfPages = 1;

                    // In 1STPAGE mode only page 0 is processed. The signature result is preset as
                    // one, checked, so the signature lookup below is skipped.
                    if (captureConfiguration.Contains("1STPAGE")) {
                        PdfExtraction.iSignatures = 1;
                        PdfExtraction.bSignaturesChecked = true;
                    } else {
                        noOfPages = reader.GetPageCount();
                    }
                    PdfExtraction.iNoPages = noOfPages;

                    for (int i = 0; i < noOfPages; i++) {
                        var newPdfPage = new DraviVo.PDFExtraction();
                        using (var page = reader.GetPageReader(i)) {
                            // File names use the 0-based page index, so the first page is PAGE_0.
                            var destFilepathPdf = System.IO.Path.Combine(destDirectory, "PAGE_" + i + ".pdf");
                            PageSplit(path, i, i, destFilepathPdf);
                            newPdfPage.PagePath = destFilepathPdf;

                            var destFilepathPng = System.IO.Path.Combine(destDirectory, "PAGE_" + i + ".png");
                            if (captureConfiguration.Contains("NORENDER")) {
                                // NORENDER replaces the page render with the file's associated
                                // shell icon, marked with origin ICON.
                                using (var iconBitmap = System.Drawing.Icon.ExtractAssociatedIcon(path).ToBitmap()) {
                                    iconBitmap.Save(destFilepathPng);
                                    newPdfPage.ImagePath = destFilepathPng;
                                    newPdfPage.ImageOrigin = "ICON";
                                }
                            } else {
                                PageRender(page, destFilepathPng, true);
                                newPdfPage.ImagePath = destFilepathPng;
                                newPdfPage.ImageOrigin = "PDFium";
                            }

                            if (!captureConfiguration.Contains("NOTEXT")) {
                                var destFilepathTextLayer = System.IO.Path.Combine(destDirectory, "PAGE_" + i + ".txt");
                                // A text-layer failure is logged and leaves TextLayerPath unset,
                                // but the page is still added and extraction goes on.
                                try {
                                    if (PageGetTextCk(page, destFilepathTextLayer)) {
                                        newPdfPage.TextLayerPath = destFilepathTextLayer;
                                    } else {
                                        ckConfig.TrackLog("ckPdfium", 1, "PageGetTextCk failed for page " + i + " of " + path);
                                    }
                                } catch (System.Exception ex) {
                                    errMsg = "PDFium.loadText:" + ex.Message;
                                    DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFium.LoadDoc", 1, 1, errMsg);
                                }
                            }
                            PdfExtraction.PDFPages.Add(newPdfPage);
                        }
                    }
                }

                // This lookup runs inside the pdfium lock, which the signature helpers also take,
                // so it depends on that lock being re-entrant (C# lock is).
                if (PdfExtraction.iSignatures == 0 && !captureConfiguration.Contains("NOSIGNATURE")) {
                    int SignaturesCount = 0;
                    if (documentGetSignaturesCount(path, ref SignaturesCount)) {
                        PdfExtraction.iSignatures = SignaturesCount;
                        PdfExtraction.bSignaturesChecked = true;
                    } else {
                        // 99 together with bSignaturesChecked = false marks the signature state as
                        // unknown.
                        PdfExtraction.iSignatures = 99;
                        PdfExtraction.bSignaturesChecked = false;
                    }
                }
            }
            return true;
        }
        catch (System.Exception ex) {
            errMsg = "PDFium.load:" + ex.Message;
            ckConfig.TrackEx(ex, 1, "", "loadDocument");
            return false;
        }
    }

    public bool PageRender(Docnet.Core.Readers.IPageReader page, string destFilepath, bool forceWhiteBackground)
    {
        var pageRawBytes = page.GetImage(Docnet.Core.Models.RenderFlags.OptimizeTextForLcd);
        var imageRawWidth = page.GetPageWidth();
        var imageRawHeight = page.GetPageHeight();
        // The bitmap is 32 bpp, so its rows have no padding. This lets the raw page buffer be
        // copied straight in as long as it holds width × height × 4 bytes.
        using (var bitmap = new System.Drawing.Bitmap(imageRawWidth, imageRawHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)) {
            CopyDataToBitmap(bitmap, pageRawBytes);
            if (forceWhiteBackground) {
                // Drawing onto a white-filled canvas flattens transparent areas to white in the
                // PNG.
                using (var bitmapWithWhiteBackground = ColorBitmap(bitmap, System.Drawing.Color.White)) {
                    bitmapWithWhiteBackground.Save(destFilepath, System.Drawing.Imaging.ImageFormat.Png);
                }
            } else
                bitmap.Save(destFilepath, System.Drawing.Imaging.ImageFormat.Png);
        }
        return true;
    }

    public bool PageGetTextCk(Docnet.Core.Readers.IPageReader pageReader, string destTxtFilepath)
    {
        try {
            var CkPage = new DraviVo.CkRecoPage();
            var CkLine = new DraviVo.CkRecoLine();
            var CkWord = new DraviVo.CkRecoWord();
            var pdfiumChars = pageReader.GetCharacters().ToList();
            bool bTrackStart = false;

            for (int i = 0; i < pdfiumChars.Count; i++)
            {
                try
                {
                    var pdfiumChar = pdfiumChars[i];
                    char glyphChar = pdfiumChar.Char;

                    // A surrogate pair arrives as two characters: keep only well-formed pairs,
                    // drop a stray half.
                    if (char.IsHighSurrogate(glyphChar))
                    {
                        // A high surrogate is skipped unless a low surrogate follows. When one
                        // does, the pair is appended over two iterations.
                        if (i + 1 >= pdfiumChars.Count || !char.IsLowSurrogate(pdfiumChars[i + 1].Char))
                            continue;
                    }
                    else if (char.IsLowSurrogate(glyphChar))
                    {
                        // A low surrogate is kept only when it directly follows a high surrogate,
                        // so the second half of a valid pair survives.
                        if (i <= 0 || !char.IsHighSurrogate(pdfiumChars[i - 1].Char))
                            continue;
                    }
                    else if (glyphChar == '\0')
                        continue; // pdfium marker char that carries no text

                    // Explicit line break: flush the in-flight word to the current line, then close the line.
                    if (glyphChar == '\n')
                    {
                        // A newline ends the current word and line. bTrackStart is reset so the
                        // next character starts a new word box.
                        if (!string.IsNullOrEmpty(CkWord.ReadString)) { CkLine.Words.Add(CkWord); CkWord = new DraviVo.CkRecoWord(); bTrackStart = false; }
                        CkPage.PageLines.Add(CkLine);
                        CkLine = new DraviVo.CkRecoLine();
                        continue;
                    }

                    if (char.IsWhiteSpace(glyphChar))
                    {
                        if (!string.IsNullOrEmpty(CkWord.ReadString)) { CkLine.Words.Add(CkWord); CkWord = new DraviVo.CkRecoWord(); bTrackStart = false; }
                        continue;
                    }

                    if (!bTrackStart)
                    {
                        // The word box starts from its first character's box.
                        CkWord.Left   = pdfiumChar.Box.Left;
                        CkWord.Top    = pdfiumChar.Box.Top;
                        CkWord.Width  = pdfiumChar.Box.Right - pdfiumChar.Box.Left;
                        CkWord.Height = pdfiumChar.Box.Bottom - pdfiumChar.Box.Top;
                        bTrackStart = true;
                    }
                    else
                    {
                        // Width is the sum of the character widths, so gaps between letters are
                        // not included. Height is the tallest character.
                        CkWord.Width += pdfiumChar.Box.Right - pdfiumChar.Box.Left;
                        if (CkWord.Height < (pdfiumChar.Box.Bottom - pdfiumChar.Box.Top))
                            CkWord.Height = pdfiumChar.Box.Bottom - pdfiumChar.Box.Top;
                    }
                    CkWord.ReadString = string.Concat(CkWord.ReadString, glyphChar);
                }
                catch (System.Exception exChar)
                {
                    // Per-character recovery must never abort the whole page.
                    ckConfig.TrackEx(exChar, 1, "", "PageGetTextCk");
                }
            }
            // Flush the trailing word/line.
            if (!string.IsNullOrEmpty(CkWord.ReadString)) CkLine.Words.Add(CkWord);
            // The last line is always added, even when empty. The merge step below drops empty
            // words anyway.
            CkPage.PageLines.Add(CkLine);
            PageGetTxtCkMergeLines(ref CkPage);
            var pageText = Utf8Sanitize(CkPage.GetLines2TXT());
            System.IO.File.WriteAllText(destTxtFilepath, pageText, Utf8Safe);
            return true;
        }
        catch (System.Exception ex) {
            ckConfig.TrackEx(ex, 1, "", "PageGetTextCk");
            return false;
        }
    }

    // Regroups the page's words into rows by vertical overlap, orders each row's words
    // left-to-right and rewrites the page's lines from the rows, top to bottom.
    public void PageGetTxtCkMergeLines(ref DraviVo.CkRecoPage page)
    {
        try {
            // Line structure from the character stream is discarded here. Only the words are kept,
            // and rows are rebuilt from geometry.
            var words = page.PageLines.SelectMany(l => l.Words).Where(w => !string.IsNullOrEmpty(w.ReadString)).ToList();
            page.PageLines.Clear();
            if (words.Count == 0) return;
            // Words are taken top first, so each row is seeded by its highest word.
            words = words.OrderBy(w => w.Top).ToList();

            // A word joins the first row whose extent overlaps it by more than half
            // of the thinner of the two; the row's extent then grows to cover the word.
            var rows = new System.Collections.Generic.List<DraviVo.CkRecoLine>();
            foreach (var word in words)
            {
                int wordTop = word.Top;
                int wordBottom = word.Top + word.Height;
                DraviVo.CkRecoLine row = null;
                foreach (var candidate in rows)
                {
                    int rowTop = candidate.Top;
                    int rowBottom = candidate.Top + candidate.Height;
                    int overlap = System.Math.Min(wordBottom, rowBottom) - System.Math.Max(wordTop, rowTop);
                    int thinner = System.Math.Min(word.Height, candidate.Height);
                    // Example: a word at Top 100 with Height 10 and a row at Top 104 with Height
                    // 12 overlap by min(110,116) - max(100,104) = 6, which is more than 10 × 0.5 =
                    // 5, so the word joins. A zero-height word or row never matches and always
                    // starts its own row.
                    if (thinner > 0 && overlap > thinner * 0.5)
                    {
                        row = candidate;
                        break;
                    }
                }
                if (row == null)
                {
                    row = new DraviVo.CkRecoLine { Top = wordTop, Height = word.Height, Left = word.Left };
                    rows.Add(row);
                }
                else
                {
                    // The row grows to the union of its old extent and the word's extent, so later
                    // words are compared against the widened band.
                    int newTop = System.Math.Min(row.Top, wordTop);
                    int newBottom = System.Math.Max(row.Top + row.Height, wordBottom);
                    row.Top = newTop;
                    row.Height = newBottom - newTop;
                }
                row.Words.Add(word);
            }

            foreach (var row in rows)
            {
                var orderedWords = row.Words.OrderBy(w => w.Left).ToList();
                row.Words.Clear();
                // Every row is created with one word, so orderedWords is never empty.
                row.Left = orderedWords[0].Left;
                row.Top = orderedWords.Min(w => w.Top);
                // Width is rebuilt as the sum of word widths, not the span from the first word to
                // the last.
                row.Width = 0;
                row.ReadString = string.Empty;
                foreach (var word in orderedWords)
                {
                    row.Words.Add(word);
                    row.Width += word.Width;
                    if (row.Height < word.Height) row.Height = word.Height;
                    row.ReadString = string.IsNullOrEmpty(row.ReadString) ? word.ReadString : row.ReadString + " " + word.ReadString;
                }
            }

            // Rows are output top to bottom by their final Top.
            foreach (var row in rows.OrderBy(l => l.Top))
                page.PageLines.Add(row);
        } catch (System.Exception ex) {
            ckConfig.TrackEx(ex, 1, "", "PageGetTxtCkMergeLines");
        }
    }

    // Sorts a line's words left-to-right and rebuilds its text and extent.
    public void PageGetTextCkOrderLine(ref DraviVo.CkRecoLine textLine)
    {
        try {
            var mergedWords = textLine.Words.OrderBy(w => w.Left).ToList();
            textLine.Words.Clear();
            textLine.Width = 0;
            textLine.ReadString = string.Empty;
            bool bStartReset = true;
            foreach (var word in mergedWords) {
                // Top and Left come from the leftmost word after sorting. Height only grows, so it
                // keeps any earlier value of the line.
                if (bStartReset) { textLine.Top = word.Top; textLine.Left = word.Left; bStartReset = false; }
                if (textLine.Height < word.Height) textLine.Height = word.Height;
                textLine.Width += word.Width;
                textLine.Words.Add(word);
                textLine.ReadString = string.IsNullOrEmpty(textLine.ReadString) ? word.ReadString : textLine.ReadString + " " + word.ReadString;
            }
        } catch (System.Exception ex) {
            ckConfig.TrackEx(ex, 1, "", "PageGetTextCkOrderLine");
        }
    }

    public bool PageGetTextBoxes(Docnet.Core.Readers.IPageReader page, int pageIndex)
    {
        var chars = page.GetCharacters();
        foreach (var ch in chars) {
            ch.Char.ToString();
        }
        return true;
    }

    /// <summary> Splits a PDF file and creates a new PDF file with the page range specified.
    /// Pdfium uses a 0-based page index, where the first page is page 0. </summary>
    /// <param name="filepath"> The filepath of the source PDF. </param>
    /// <param name="fromPage"> 0 based page start. </param>
    /// <param name="toPage"> 0 based page end. </param>
    /// <param name="destFilepath"> Filepath of the target PDF. </param>
    /// <returns> True on success. </returns>
    public static bool PageSplit(string filepath, int fromPage, int toPage, string destFilepath)
    {
        // fromPage and toPage are 0-based and both inclusive. This method takes no lock itself;
        // its callers here call it while holding ckConfig.lockPdfium.
        var splittedPdf = Docnet.Core.DocLib.Instance.Split(NativePath(filepath), fromPage, toPage);
        using (var fs = new System.IO.FileStream(destFilepath, System.IO.FileMode.Create, System.IO.FileAccess.Write)) {
            fs.Write(splittedPdf, 0, splittedPdf.Length);
        }
        return true;
    }

    private static void CopyDataToBitmap(System.Drawing.Bitmap bitmap, byte[] data)
    {
        var bitmapRect = new System.Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height);
        var bitmapData = bitmap.LockBits(bitmapRect, System.Drawing.Imaging.ImageLockMode.WriteOnly, bitmap.PixelFormat);
        var scanPointer = bitmapData.Scan0;
        // The copy length comes from data, so data must not be larger than the locked pixel
        // buffer.
        System.Runtime.InteropServices.Marshal.Copy(data, 0, scanPointer, data.Length);
        bitmap.UnlockBits(bitmapData);
    }

    private System.Drawing.Bitmap ColorBitmap(System.Drawing.Bitmap bitmap, System.Drawing.Color color)
    {
        var finalImage = new System.Drawing.Bitmap(bitmap.Width, bitmap.Height);
        var rect = new System.Drawing.Rectangle(System.Drawing.Point.Empty, bitmap.Size);
        using (var g = System.Drawing.Graphics.FromImage(finalImage)) {
            g.Clear(color);
            g.DrawImageUnscaledAndClipped(bitmap, rect);
        }
        return finalImage;
    }

    public bool documentGetSignaturesCount(string filePath, ref int signatureCount)
    {
        // The pdfium DLL count is used only when "|CheckSignaturesUsingPdfiumDll|" is configured;
        // otherwise the byte scan is used.
        if (ckConfig.ConfigGeneralSettingsExists("|CheckSignaturesUsingPdfiumDll|"))
            return documentGetSignaturesCountPdfium(filePath, ref signatureCount);

        return documentGetSignaturesCountByteScan(filePath, ref signatureCount);
    }

    // Pdfium-DLL form: calls FPDF_GetSignatureCount on a freshly loaded document.
    public bool documentGetSignaturesCountPdfium(string filePath, ref int signatureCount)
    {
        try {
            EnsurePdfiumInitialized();

            // Serialise all pdfium access on the shared lock.
            lock (ckConfig.lockPdfium) {
                // The document is opened without a password.
                var doc = FPDF_LoadDocument(NativePath(filePath), (string)null);
                if (doc == System.IntPtr.Zero) {
                    ckConfig.TrackLog("ckPdfium", 1, "documentGetSignaturesCount: Failed to load the PDF document.");
                    return false;
                }
                try {
                    signatureCount = FPDF_GetSignatureCount(doc);
                } finally {
                    // The native document is closed even when the count call throws.
                    FPDF_CloseDocument(doc);
                }
            }
            return true;
        } catch (System.Exception ex) {
            ckConfig.TrackEx(ex, 1, "", "documentGetSignaturesCountPdfium");
            return false;
        }
    }

    // Byte scan: looks for a "/ByteRange" entry in the raw file bytes, reading from the end
    // of the file backwards in chunks that overlap by the needle length minus one.
    private bool documentGetSignaturesCountByteScan(string filePath, ref int signatureCount)
    {
        // The count is reset first, so a failure part-way leaves 0 rather than a caller's old
        // value.
        signatureCount = 0;
        try {
            var needle = System.Text.Encoding.ASCII.GetBytes("/ByteRange");
            var needleLen = needle.Length;
            var overlap = needleLen - 1;

            using (var fs = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)) {
                long fileLen = fs.Length;
                // An empty file counts as unsigned and still returns success.
                if (fileLen == 0) return true;

                // The buffer holds one 64 KiB read plus overlap spare bytes, so the first bytes of
                // the chunk read before (the one just after this one in the file) can be appended
                // behind the new data. A needle split across the boundary is still found. With
                // "/ByteRange" (10 bytes), overlap is 9.
                var chunk = new byte[overlap + 65536];
                byte[] prevOverlap = null;
                long pos = fileLen;

                while (pos > 0) {
                    // Reads go backwards from the end. The last iteration reads whatever remains
                    // at the file start and may be shorter than 64 KiB.
                    int toRead = (int)System.Math.Min(65536L, pos);
                    pos -= toRead;
                    fs.Seek(pos, System.IO.SeekOrigin.Begin);
                    int read = ReadAllBytes(fs, chunk, 0, toRead);
                    int effLen = read;

                    if (prevOverlap != null) {
                        // Appending the kept bytes makes the buffer contiguous file content: this
                        // block followed by the start of the later block.
                        System.Array.Copy(prevOverlap, 0, chunk, read, prevOverlap.Length);
                        effLen = read + prevOverlap.Length;
                    }

                    // The upper bound stops a match from running past effLen into stale bytes from
                    // an earlier read.
                    for (int i = 0; i <= effLen - needleLen; i++) {
                        bool match = true;
                        for (int j = 0; j < needleLen; j++) {
                            if (chunk[i + j] != needle[j]) { match = false; break; }
                        }
                        if (match) {
                            signatureCount++;
                            // signatureCount is only ever 0 or 1 here. The scan answers whether
                            // any signature exists, not how many.
                            return true; // existence check only: stops at the first match.
                        }
                    }

                    // Keep the first bytes of this chunk. The next read is the block just before
                    // it in the file, so these bytes follow it directly. Min covers a final read
                    // shorter than the overlap.
                    int keepCount = System.Math.Min(overlap, read);
                    prevOverlap = new byte[keepCount];
                    System.Array.Copy(chunk, 0, prevOverlap, 0, keepCount);
                }
                return true;
            }
        } catch (System.Exception ex) {
            ckConfig.TrackEx(ex, 1, "", "documentGetSignaturesCountByteScan");
            return false;
        }
    }

    private static int ReadAllBytes(System.IO.Stream stream, byte[] buf, int offset, int count)
    {
        int totalRead = 0;
        while (totalRead < count) {
            int read = stream.Read(buf, offset + totalRead, count - totalRead);
            // A zero-byte read means end of stream, so the count returned can be less than
            // requested.
            if (read == 0) break;
            totalRead += read;
        }
        return totalRead;
    }
}
