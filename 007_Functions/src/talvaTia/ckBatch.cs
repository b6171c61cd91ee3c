/*
 * Holds one capture batch (its documents and pages, workset settings, export flags and halt state)
 * and adds scanned or PDF-extracted page images to it. AddPageFromBitmap is the main path. It
 * checks credential and page limits, stores the page file under a name supplied by the batch,
 * builds a page record and picks or creates the target document. It then fires the Batch_PageAdd,
 * Batch_PageAdded and Batch_DocumentAdded scripts around attaching the page, runs barcode and
 * recognition steps, and times each phase in a per-batch PhaseProfiler. Image encoding settings
 * are loaded the first time a bitmap is saved, and workset values come through BatchGetConfig,
 * which caches the workset dictionary and decrypts each value on read.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.Text;
using Amazon.BedrockRuntime;
using talvaTia;
using ckServices;
using MelnoRo.Localizations;
using DraviVo;
using DraviVo.ThImgOps;
using Functions;
using Functions.Security;
using Microsoft.SqlServer.Server;
using Newtonsoft.Json;
using System.Data.Common;
using System.Diagnostics;
using System.IO;
using prireVia.Worksets;
using System.Drawing.Drawing2D;
using System.Reflection.Metadata;

namespace talvaTia
{
    /// <summary>
    /// Both constructors cast the instance to ThBatch, so it can only be created as a ThBatch; for
    /// any other runtime type the cast throws InvalidCastException.
    /// </summary>
    public class ckBatch
    {
        #region Properties

        /// <summary>
        /// Proxies the release instructions' field list, so replacing oThBatchReleaseInstructions
        /// also changes what this property returns.
        /// </summary>
        public List<DraviVo.ThField> FieldsDefinition
        {
            get { return oThBatchReleaseInstructions.FieldsList; }
            set { oThBatchReleaseInstructions.FieldsList = value; }
        }

        public string WorksetName { get; set; }
        public string BatchName { get; set; }

        /// <summary>
        /// Starts as "AVAILABLE"; nothing in this class changes it apart from the setter.
        /// </summary>
        private string _batchState = "AVAILABLE";
        public string BatchState { get { return _batchState; } set { _batchState = value; } }

        /// <summary>
        /// Incremented once per AddPageFromBitmap call that passes the availability and page-limit
        /// checks, just before a file name is reserved.
        /// </summary>
        public int PageCounter { get; set; }
        public List<ThDocument> Documents { get; set; } = new();
        public List<ThFieldValue> Fields { get; set; } = new();
        public ckBarcode oThBarcodereader { get; set; } = new ckBarcode();
        /// <summary>
        /// Recognition configs used by RecognizePageWithLibrary during capture;
        /// AddPageCheckAvailability also compares their count with the credential's template
        /// maximum.
        /// </summary>
        public List<DraviVo.ThImgRecognitionConfig> oImageRecognitionLibrary { get; set; } = new();
        /// <summary>
        /// Release instructions: export targets, barcode config, the field list and the blank-page
        /// threshold used whenever pages are counted.
        /// </summary>
        public ckWorksetConfig oThBatchReleaseInstructions { get; set; } = new ckWorksetConfig();
        /// <summary>
        /// In the bitmap path this folder is concatenated directly with file names, so it must end
        /// with its own separator.
        /// </summary>
        public string WorkingPath { get; set; }
        public prireVia.Worksets.ckJobStartRequest oJobRequest { get; set; }
        public bool bCaptureHalt { get; set; }
        public bool bPreventSaving { get; set; }  //Used to mark for batches that came from thuban

        public bool RecoHalt { get; set; }
        public bool RecoHaltProtection { get; set; } = true;
        public string RecoHaltMsg { get; set; } = string.Empty;

        #endregion

        #region Fields

        /// <summary>
        /// Cache of the current workset's settings. An empty dictionary counts as not loaded and
        /// triggers WorksetConfigLoad in BatchGetConfig; values are decrypted on every read.
        /// </summary>
        Dictionary<string, string> WorksetConfig = new();
        private DateTime worksetConfigDateTime;

        // for imageOps
        private string InputImageReformat = "";
        private int InputImageReformatDpiX;
        private int InputImageReformatDpiY;
        /// <summary>
        /// Built by SetOriginName as "source:item", followed by "+source" for each further distinct
        /// source.
        /// </summary>
        public string batchOriginName = "";
        public bool OcrAutoRotate;
        /// <summary>
        /// Extra page ceiling checked in AddPageFromBitmap; 0 disables that check.
        /// </summary>
        private int PageLimit = 0;

        /// <summary>
        /// This same object viewed as ThBatch, set in the constructors and used for document,
        /// page-count and scripting calls.
        /// </summary>
        private ThBatch thBatch;

        #endregion

        #region Constructors

        public ckBatch()
        {
            if (this.thBatch == null)
            { this.thBatch = (ThBatch)this; }
        }

        /// <summary>
        /// Loads a saved batch. A backslash is appended when missing, so "C:\b" and "C:\b\" both
        /// look for "C:\b\BatchDefinition.xml"; without that file the batch stays empty.
        /// </summary>
        public ckBatch(string batchPath)
        {
            if (this.thBatch == null)
            { this.thBatch = (ThBatch)this; }

            if (!batchPath.EndsWith("\\"))
            {
                batchPath += "\\";
            }
            if (File.Exists(batchPath + "BatchDefinition.xml"))
            {
                this.thBatch.BatchXmlImport(batchPath + "BatchDefinition.xml");
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Adds one page and returns an AddPageResult instead of throwing; every failure goes
        /// through AP_Fail or the catch block, with Success false and a message tagged with a phase
        /// name. Files copied or moved into WorkingPath are tracked so AP_Cleanup can delete them
        /// when a step fails before the page is attached.
        /// </summary>
        public AddPageResult AddPageFromBitmap(AddPageRequest request)
        {
            var result = new AddPageResult();
            string? copiedPdfPath = null, copiedPdfLayerPath = null, savedImagePath = null;
            string _phase = "init";
            // The stopwatch and _last feed AP_Phase, which charges the ticks since the previous
            // switch to the phase that is ending.
            Stopwatch _sw = Stopwatch.StartNew();
            long _last = 0;

            try
            {
                string errMsg = "";

                // Checked before result is rebuilt, so this failure returns the initial empty
                // result.
                if (request == null)
                    return AP_Fail("init", "request is null");

                // Carries the caller's target document order; 0 means a new document is started
                // further down.
                result = new AddPageResult { InsertPageInDocument = request.InsertPageInDocument };

                if (request.Image == null)
                    return AP_Fail("init", "request.Image is null");

                Bitmap incomingImg = request.Image;
                int docCountAtStart = Documents.Count;
                
                //Availability
                AP_Phase("availabilityCheck");
                // The blank threshold is copied into the release instructions first, so
                // AddPageCheckAvailability counts pages with the same threshold as this request.
                this.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel = request.CheckBlankPagesByBytePerPixel;
                if (!AddPageCheckAvailability(ref errMsg))
                {
                    return AP_Fail(_phase, errMsg);
                }

                AP_Phase("pageLimitCheck");
                // Counts existing pages with the request's blank threshold. With PageLimit 10, a
                // batch holding 10 pages still accepts an 11th, and the next call fails because 11
                // > 10.
                if (PageLimit > 0 && this.thBatch.BatchPagesCount(request.CheckBlankPagesByBytePerPixel) > PageLimit)
                {
                    return AP_Fail(_phase, ckLocalizations.LProcessingLimitCrossed);
                }

                PageCounter++;
                AP_Phase("getNextFileName");
                string sNextFilename = "";
                // The batch supplies the base name for the new page's files; false means no
                // further name is available.
                if (!thBatch.PageGetNextFileName(ref sNextFilename))
                {
                    return AP_Fail(_phase, $"Limit of pages reached on Batch {this.BatchName} ({request.WorkSet})");
                }
                //End BatchPages Availability

                AP_Phase("buildFilenames");
                string newFilePath, newFilePDFPath = "";
                string tempFileCompression = "";
                long nFileSizeMem;
                ThDocument? oCurrentDoc;
                bool bBCAborted;
                int recoHaltCode, bBCRejected;
                string appStateLastOpMessage;

                // ---------------- PATH A: Bitmap ----------------
                if (request.PdfExtraction == null)
                {
                    AP_Phase("saveBitmap");
                    // Bitmap path: the stored file is named with _ORIGINAL.TIF, whether it is
                    // moved in or encoded here.
                    newFilePath = WorkingPath + sNextFilename + "_ORIGINAL.TIF";

                    //Pre-saved mode
                    if (!string.IsNullOrEmpty(request.PreSavedImagePath))
                    {
                        if (!File.Exists(request.PreSavedImagePath))
                        {
                            AP_Cleanup();
                            return AP_Fail(_phase, $"PreSavedImagePath no existe: {request.PreSavedImagePath}");
                        }

                        try
                        {
                            // The pre-saved file is moved, not copied, and replaces any file at
                            // the target; savedImagePath then lets cleanup delete the moved file.
                            File.Move(request.PreSavedImagePath, newFilePath, overwrite: true);
                            savedImagePath = newFilePath;
                        }
                        catch (Exception ex)
                        {
                            AP_Cleanup();
                            return AP_Fail(_phase, $"Move de imagen pre-guardada falló: {ex.Message}");
                        }
                    }
                    else
                    {
                        // Encodes the bitmap with the workset's compression and DPI. incomingImg
                        // is passed by ref, so the callee can hand back a different bitmap, and
                        // the later barcode and recognition steps use that one.
                        if (!SaveEncodersFromBitmap(ref incomingImg, newFilePath, ref errMsg))
                        {
                            AP_Cleanup(); 
                            return AP_Fail(_phase, errMsg);
                        }
                    }
                    //End Pre-Saved Mode
                        
                    tempFileCompression = this.InputImageReformat;
                }
                
                else // ---------------- PATH B: PDF Texto Vectorial / imagen raster ----------------
                {
                    AP_Phase("pdfExtractionPrecheck");
                    // PDF path: the image was already extracted to ImagePath. Nothing has been
                    // copied yet, so this failure needs no cleanup.
                    if (!File.Exists(request.PdfExtraction.ImagePath))
                    {
                        return AP_Fail(_phase, $"PdfExtraction.ImagePath unreachable: {request.PdfExtraction.ImagePath}");
                    }

                    // A 32x32 image is treated as an icon and named _ICON.TIF. Otherwise a
                    // non-empty ImageQuality names the file with pipes turned into underscores, so
                    // "RENDER|300" gives "<name>_RENDER_300.TIF"; the default name ends in
                    // _RENDER_150.TIF.
                    if (incomingImg.Width == 32 && incomingImg.Height == 32)
                    {
                        newFilePath = string.Concat(WorkingPath, sNextFilename, "_ICON.TIF");
                    }
                    else if (!(string.IsNullOrEmpty(request.ImageQuality)))
                    {
                        newFilePath = WorkingPath + sNextFilename + "_" + request.ImageQuality.Replace("|", "_") + ".TIF";
                    }
                    else
                    {
                        newFilePath = WorkingPath + sNextFilename + "_RENDER_150.TIF";
                    }

                    AP_Phase("copyPdfFiles");
                    // Copies overwrite existing targets and each copied path is remembered for
                    // cleanup; the page PDF and the text layer are only copied when their source
                    // files exist.
                    File.Copy(request.PdfExtraction.ImagePath, newFilePath, true);
                    savedImagePath = newFilePath;

                    if (File.Exists(request.PdfExtraction.PagePath))
                    {
                        newFilePDFPath = Path.Combine(WorkingPath, sNextFilename + "_ORIGINAL.pdf");
                        File.Copy(request.PdfExtraction.PagePath, newFilePDFPath, true);
                        copiedPdfPath = newFilePDFPath;
                    }

                    if (!string.IsNullOrEmpty(request.PdfExtraction.TextLayerPath) &&
                        File.Exists(request.PdfExtraction.TextLayerPath))
                    {
                        string textDest = Path.Combine(WorkingPath, sNextFilename + "_ORIGINAL_PDFSmartLayerSorted_.txt");
                        File.Copy(request.PdfExtraction.TextLayerPath, textDest, true);
                        copiedPdfLayerPath = textDest;
                    }

                    tempFileCompression = request.PdfExtraction.ImageOrigin; // => ejemplo "RENDER_150" o "RENDER_300" o "RENDER_600"
                }

                // The size is read from the stored file, not from the bitmap in memory, and
                // ClampFileSizeToInt fits the long into the page's int field.
                nFileSizeMem = new FileInfo(newFilePath).Length;

                //-------------Process mediaData
                ThDocumentPage nPageAdd = new()
                {
                    PagePhysicalID = sNextFilename,
                    PagePath = newFilePath,
                    PagePDFPath = newFilePDFPath,
                    PageType = request.Image.PixelFormat.ToString(),
                    PageRawFormat = request.Image.RawFormat!.ToString(),
                    PageCompression = tempFileCompression,
                    PageResolutionX = request.Image.HorizontalResolution.ToString(),
                    PageResolutionY = request.Image.VerticalResolution.ToString(),
                    PageHeight = (int)request.Image.PhysicalDimension.Height,
                    PageWidth = (int)request.Image.PhysicalDimension.Width,
                    PageSize = Functions.ckConfig.ClampFileSizeToInt(nFileSizeMem, newFilePath)
                };
                // Format, resolution and dimensions in the record come from request.Image, not
                // incomingImg, so a bitmap swapped in by the encoder does not change them; the
                // result references the record even if a later step fails.
                result.DocumentPage = nPageAdd;

                AP_Phase("blankCheck");
                // A page that is blank under the threshold clears the new-document flag, though a
                // new document is still made when the target order is 0 or the batch has none.
                // Otherwise, with SeparateEachNPages N, a new document starts when the target
                // order is past the last document or the target already holds N counted pages; for
                // example, N = 3 and a target with 3 pages sets CreateNewDoc.
                if (request.CheckBlankPagesByBytePerPixel > 0 && !nPageAdd.PageisVisible(request.CheckBlankPagesByBytePerPixel))
                {
                    result.IsBlankPage = true;
                    request.CreateNewDoc = false;
                }
                else if (request.SeparateEachNPages > 0 && Documents.Count > 0)
                {
                    if (result.InsertPageInDocument > this.thBatch.DocumentsCount())
                    {
                        request.CreateNewDoc = true;
                    }
                    else if (result.InsertPageInDocument != 0)
                    {
                        var doc = DocumentGet(result.InsertPageInDocument);
                        if (doc.PagesCount(request.CheckBlankPagesByBytePerPixel) >= request.SeparateEachNPages)
                            request.CreateNewDoc = true;
                    }
                }

                //we should attach the page to a document
                AP_Phase("documentAttach");
                // A new document is created when no target order is given, the batch has no
                // documents, or the steps above asked for one; the result then points at the new
                // document's initial order.
                oCurrentDoc = null;
                //New Page
                if (result.InsertPageInDocument == 0 ||
                    Documents.Count == 0 ||
                    request.CreateNewDoc)
                {
                    if(!thBatch.DocumentAdd(ref oCurrentDoc, ref errMsg))
                    {
                        AP_Cleanup(); 
                        return AP_Fail(_phase, errMsg);
                    }

                    result.InsertPageInDocument = oCurrentDoc.DocumentInitialOrder;
                }

                else 
                {
                    // Insert before document
                    oCurrentDoc = DocumentGet(result.InsertPageInDocument);
                    // Protected documents refuse pages; the stored page files are deleted before
                    // returning.
                    if(oCurrentDoc.DocumentProtected)
                    {
                        AP_Cleanup(); 
                        return AP_Fail(_phase, $"Document {oCurrentDoc.DocumentOrder} is protected. And cannot receive new pages!");
                    }

                    if(!oCurrentDoc.DocumentChanged && !String.IsNullOrEmpty(oCurrentDoc.DocumentOriginalFilePath))
                    {
                        //When a document is the source, it must be marked as changed, as we cannot control the DocumentOriginalFilePath
                        oCurrentDoc.DocumentChanged = true;
                    }
                }

                AP_Phase("pageAttach");
                // Covers a DocumentAdd call that reports success without returning a document.
                if(oCurrentDoc == null)
                {
                    AP_Cleanup();
                    return AP_Fail(_phase, "No document where insert the page!");
                }
                // The order comes from the document before the page is added and is also recorded
                // as the page's initial order.
                nPageAdd.PageOrder = oCurrentDoc.PageGetNextOrder();
                nPageAdd.PageInitialOrder = nPageAdd.PageOrder;

                AP_Phase("scripting_PageAdd");
                //Script will run, but page was not yet setted to antip
                bBCAborted = false;
                recoHaltCode = 0;
                bBCRejected = 0;
                appStateLastOpMessage = "";
                // Scripts receive the document and page by ref, so a script can replace either. A
                // false return here still rolls back the stored files, because the page is not yet
                // in the document.
                if(!thBatch.ScriptingFire("Batch_PageAdd", ref oCurrentDoc,
                    ref nPageAdd, ref bBCAborted, ref errMsg, ref recoHaltCode,
                    ref bBCRejected, ref appStateLastOpMessage))
                {
                    AP_Cleanup(); 
                    return AP_Fail(_phase, errMsg);                    
                }

                //Only after everything is complete page can be attached
                oCurrentDoc.Pages.Add(nPageAdd);
                // The page is linked both ways: it is in the document's list and knows its parent,
                // which the result reads below.
                nPageAdd.DocumentParentSet(oCurrentDoc);

                //Only find barcodes on non Blank Pages
                if(result.IsBlankPage == false)
                {
                    //barcode
                    AP_Phase("barcode");
                    // Barcodes are read only when both the request and the workset barcode config
                    // ask for it. An icon page with a copied PDF is read from that PDF file, any
                    // other page from the in-memory image, and fields are extracted only after a
                    // successful read.
                    if (request.SeparateByBarcode && oThBatchReleaseInstructions.BarcodeConfig.bBarcodeNeeded)
                    {
                        if (!string.IsNullOrEmpty(copiedPdfPath) && incomingImg.Width == 32 && incomingImg.Height == 32) // icono
                        {
                            string iconPdfPath = copiedPdfPath;
                            if (this.oThBarcodereader.BarcodeSoftekReadFromFile(ref iconPdfPath, this.oThBatchReleaseInstructions.BarcodeConfig))
                                thBatch.BarcodeExtractFields(oCurrentDoc, ref nPageAdd, request.FieldsWorkSet);
                        }
                        else
                        {
                            if (this.oThBarcodereader.BarcodeSoftekReadFromImage(ref incomingImg, this.oThBatchReleaseInstructions.BarcodeConfig))
                                thBatch.BarcodeExtractFields(oCurrentDoc, ref nPageAdd, request.FieldsWorkSet);
                        }
                    }

                    //recognition
                    AP_Phase("recognition");

                    // This logic is to use the recognition template while capturing
                    if (request.RecognizeImages)
                    {
                        DraviVo.ThImgRecognitionConfig? recognizedImageUsed = null;
                        DraviVo.ThImgRecognitionTemplate? recognizedTemplateUsed = null;
                        string recognizedTemplateError = "";
                        string recognitionErrMsg = "";
                        // Matches the page against the capture-time library under the "OnCapture"
                        // label, passing the same possibly replaced bitmap.
                        nPageAdd.RecognizePageWithLibrary(this.oImageRecognitionLibrary, "OnCapture", ref recognizedImageUsed, ref recognizedTemplateUsed, ref recognizedTemplateError, true, ref incomingImg, ref recognitionErrMsg);
                    }
                }

                AP_Phase("scripting_PageAdded");
                //Script were page is setted
                if(!thBatch.ScriptingFire("Batch_PageAdded", ref oCurrentDoc,
                    ref nPageAdd, ref bBCAborted, ref errMsg, ref recoHaltCode,
                    ref bBCRejected, ref appStateLastOpMessage))
                {
                    // Failures from here on do not clean up, since the page is already attached
                    // and its files are referenced by the document.
                    return AP_Fail(_phase, errMsg);
                }

                AP_Phase("scripting_DocumentAdded");
                // Batch_DocumentAdded fires only when the document count changed during this call,
                // that is, when a new document was created above.
                if (docCountAtStart != Documents.Count &&
                    !thBatch.ScriptingFire("Batch_DocumentAdded", ref oCurrentDoc,
                    ref nPageAdd, ref bBCAborted, ref errMsg, ref recoHaltCode,
                    ref bBCRejected, ref appStateLastOpMessage))
                {
                    return AP_Fail(_phase, errMsg);
                }

                result.LastPageOrderInDocument = nPageAdd.PageOrder;
                // Reports the current DocumentOrder of the page's parent, which can differ from
                // the initial order used earlier.
                result.InsertPageInDocument = nPageAdd.DocumentParentGet().DocumentOrder;

                AP_Phase("raisePageAdded");
                // Event handlers receive the bitmap before it is disposed below.
                this.thBatch.AddPageFromBitmapRaiseEvent(request.Image, result.InsertPageInDocument, result.LastPageOrderInDocument, nPageAdd);

                // request.DontDisposeImage == true => Content Manager (Thuban) should manage the disposal.
                if (!request.DontDisposeImage)
                {
                    request.Image.Dispose();
                }

                result.Success = true;
                return result;
            }
            catch (Exception ex)
            {
                // Any exception lands here. It is logged with its stack, cleanup deletes the
                // tracked files, and a failed result is returned; the log and cleanup calls
                // swallow their own exceptions, so this handler always returns.
                AP_Phase("ErrorHandling");
                string msg = $"AddPageFromBitmap[{_phase}][{ex.GetType().Name}]: {ex.Message}";
                
                try 
                {
                    Functions.ckConfig.TrackLog("ckBatch", 1, msg + Environment.NewLine + ex);
                }
                catch 
                { 
                }
                
                try 
                {
                    AP_Cleanup();
                }
                catch 
                { 
                }

                result.Success = false;
                result.ErrorMessage = msg;
                return result;
            }
            finally
            {
                // Closes the timing of the last phase and counts the call, whether it succeeded or
                // failed.
                AP_Phase("done");
                _phaseProfiler.CountPage();
            }

            // Records the elapsed ticks against the outgoing phase name and switches to the next
            // one; for example, 4000 ticks spent in "barcode" add 4000 to its total and one hit.
            void AP_Phase(string next)
            {
                long now = _sw.ElapsedTicks;
                _phaseProfiler.RecordTiming(_phase, now - _last);
                _last = now;
                _phase = next;
            }

            // Deletes whichever tracked files were set; paths that are still null are passed to
            // TryDeleteFile as they are.
            void AP_Cleanup()
            {
                Functions.ckConfig.TryDeleteFile(copiedPdfPath);
                Functions.ckConfig.TryDeleteFile(copiedPdfLayerPath);
                Functions.ckConfig.TryDeleteFile(savedImagePath);
            }

            // Marks the shared result as failed and prefixes the message with the phase, as in
            // "AddPageFromBitmap[pageLimitCheck]: ..."; other result fields keep whatever was set
            // before.
            AddPageResult AP_Fail(string phase, string msg)
            {
                result.Success = false;
                result.ErrorMessage = $"AddPageFromBitmap[{phase}]: {msg}";
                return result;
            }
        }

        /// <summary>
        /// Accumulates ticks and call counts per phase name across every AddPageFromBitmap call on
        /// this batch, plus a page count, and formats them as a text report.
        /// </summary>
        internal sealed class PhaseProfiler
        {
            readonly Dictionary<string, long> _ticks = new();
            readonly Dictionary<string, int> _hits = new();
            long _pages;

            public void RecordTiming(string phase, long ticks)
            {
                if (string.IsNullOrEmpty(phase)) return;
                // Empty phase names are ignored; missing keys start at 0 through TryGetValue, so
                // the first record for a phase creates both entries.
                _ticks.TryGetValue(phase, out long t); _ticks[phase] = t + ticks;
                _hits.TryGetValue(phase, out int h); _hits[phase] = h + 1;
            }
            public void CountPage() => _pages++;

            public string BuildReport()
            {
                // Converts ticks to milliseconds: at 10,000,000 ticks per second, ms is 0.0001, so
                // 25,000,000 ticks print as 2500 ms.
                double ms = 1000.0 / Stopwatch.Frequency;
                long totalT = _ticks.Values.Sum();
                if (totalT == 0) return "PhaseProfiler: no samples.";
                var sb = new StringBuilder();
                sb.AppendLine($"PhaseProfiler — {_pages} pages, {totalT * ms:F0} ms total");
                // Phases are listed slowest first, each with total time, share of all time and
                // mean per call; for example, 2500 ms over 50 hits shows 50.00 ms/call.
                foreach (var x in _ticks.OrderByDescending(k => k.Value))
                {
                    double t = x.Value * ms, pct = 100.0 * x.Value / totalT;
                    int n = _hits[x.Key];
                    sb.AppendLine($"  {x.Key,-22}{t,9:F1} ms {pct,5:F1}%  ({t / Math.Max(n, 1):F2} ms/call, n={n})");
                }
                return sb.ToString();
            }
            public void Reset() { _ticks.Clear(); _hits.Clear(); _pages = 0; }
        }

        readonly PhaseProfiler _phaseProfiler = new();

        /// <summary>
        /// Returns the per-phase report accumulated since this batch was created.
        /// </summary>
        public string LogPerformance() => _phaseProfiler.BuildReport();

        /// <summary>
        /// Gets compression config, if not set, loads WorksetConfig data
        /// </summary>
        public bool PageCompressionFormatGet(ref string errMsg)
        {
            // Always leaves a format set: any failure falls back to CompressionBest at 0 by 0 DPI
            // and returns false.
            try
            {
                string sInputCompressionType = "";
                string inputFormatX = "";
                string inputFormatY = "";
                int inputDpiX = 0;
                int inputDpiY = 0;

                // Failure to read the compression key is logged and ends with the fallback format.
                if (!this.BatchGetConfig(this.WorksetName, "cmb_InputCompressionType", ref sInputCompressionType, ref errMsg))
                {
                    this.PageSetImagesFormat("CompressionBest", 0, 0);
                    TrackLog("DRALANEX", "ckBatch", 5, 5, "SaveEncodersFromBitmap.GetConfig: " + errMsg);
                    return false;
                }

                // A name that is neither a concrete compression nor a strategy name is replaced by
                // CompressionBest rather than rejected.
                if (!ckImageProcess.IsConcreteCompressionName(sInputCompressionType)
                    && !ckImageProcess.IsConcreteCompressionStrategyName(sInputCompressionType))
                {
                    sInputCompressionType = "CompressionBest";
                }

                //not all workSets allow change of input image
                if (!ckConfig.ConfigGeneralSettingsExists("|AllowInputResolutionChanges|") ||
                    !BatchGetConfig(this.WorksetName, "nup_InputResolutionX", ref inputFormatX, ref errMsg) ||
                    !BatchGetConfig(this.WorksetName, "nup_InputResolutionY", ref inputFormatY, ref errMsg) ||
                    string.IsNullOrEmpty(inputFormatX) || inputFormatX == "0" ||
                    string.IsNullOrEmpty(inputFormatY) || inputFormatY == "0")
                {
                    // DPI stays 0 unless the general setting "|AllowInputResolutionChanges|"
                    // exists and both workset resolutions are set and non-zero. The conditions
                    // short-circuit, so the resolution keys are not read when the setting is
                    // absent.
                    inputDpiX = 0;
                    inputDpiY = 0;
                }
                else
                {
                    // int.Parse throws on non-numeric text, which the catch turns into the
                    // fallback; "300" and "200" give 300 by 200 DPI.
                    inputDpiX = int.Parse(inputFormatX);
                    inputDpiY = int.Parse(inputFormatY);
                }

                this.PageSetImagesFormat(sInputCompressionType, inputDpiX, inputDpiY);
                return true;
            }
            catch (Exception)
            {
                this.PageSetImagesFormat("CompressionBest", 0, 0);
                TrackLog("DRALANEX", "ckBatch", 1, 1, "SaveEncodersFromBitmap.GetConfig: " + errMsg);
                return false;
            }
        }

        /// <summary>
        /// Sets the name and both DPI values together inside one lock and returns true.
        /// </summary>
        public bool PageSetImagesFormat(string inputFormat, int inputDpiX, int inputDpiY)
        {
            lock (this.InputImageReformat)
            {
                this.InputImageReformat = inputFormat;
                this.InputImageReformatDpiX = inputDpiX;
                this.InputImageReformatDpiY = inputDpiY;
                return true;
            }
        }

        /// <summary>
        /// Saves through ckImageProcess with this batch's format. The first call with no format
        /// loads it via PageCompressionFormatGet, whose false result is not checked because a
        /// fallback format is set either way.
        /// </summary>
        public bool SaveEncodersFromBitmap(ref System.Drawing.Bitmap oImage, string sFilePath, ref string errMsg)
        {
            //When PageGetConfig is called the first time, if the InputImageReformat is not set, it loads all configs from workset
            if (string.IsNullOrEmpty(this.InputImageReformat))
            { this.PageCompressionFormatGet(ref errMsg); }
            
            return ckImageProcess.SaveEncodersFromBitmap(ref oImage, sFilePath, this.InputImageReformatDpiX, this.InputImageReformatDpiY, this.InputImageReformat, 0, ref errMsg);
        }

        /// <summary>
        /// Checks credential limits before a page is added or a batch is published. A false return
        /// comes with errMsg set by the credential check or the limit message; any exception is
        /// logged and also gives false.
        /// </summary>
        public bool AddPageCheckAvailability(ref string errMsg, bool onPublish = false)
        {
            try
            {
                DraviVo.ThUserCredentials thUserCredential;

                thUserCredential = DraviVo.ThImgOps.ThGdip.oUserCredential;

                // The credential is a shared static on ThGdip. It is created when null, and
                // IsAvailable is checked only at that creation.
                if (thUserCredential == null)
                {
                    DraviVo.ThImgOps.ThGdip.oUserCredential = new DraviVo.ThUserCredentials();
                    thUserCredential = DraviVo.ThImgOps.ThGdip.oUserCredential;

                    if (thUserCredential.IsAvailable(ref errMsg) == false)
                    {
                        return false;
                    }
                }

                int maxPagesPerBatch = thUserCredential.GetMaxImagesPerBatch();
                // A maximum of 0 means no page limit, and the template limit below is then not
                // checked either.
                if (maxPagesPerBatch == 0)
                {
                    return true;
                }

                if (onPublish)
                {
                    // Publishing allows one more page: with a maximum of 100 and 100 pages
                    // counted, adding fails (100 >= 100) but publishing passes (100 >= 101 is
                    // false).
                    maxPagesPerBatch = maxPagesPerBatch + 1;
                }

                if (thBatch.BatchPagesCount(this.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel) >= maxPagesPerBatch)
                {
                    thUserCredential.RaiseRestriction(ckLocalizations.LProcessingLimitCrossed);
                    errMsg = ckLocalizations.LProcessingLimitCrossed;
                    return false;
                }

                var recognitionTemplatesMaximum = thUserCredential.GetMaxRecognitionTemplates();
                // The template limit applies only when positive and fails only when the library
                // holds more configs than allowed, so equal counts pass.
                if (recognitionTemplatesMaximum > 0)
                {
                    if (this.oImageRecognitionLibrary.Count > recognitionTemplatesMaximum)
                    {
                        thUserCredential.RaiseRestriction(ckLocalizations.LProcessingLimitCrossed_RecogTemplates);
                        errMsg = ckLocalizations.LProcessingLimitCrossed;
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                TrackLog("DRALANEX", "ckBatch.FileChkRestrictions", 1, 1, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Loads a document identified by thubanIdu and iduField into this batch through ThGdip. An
        /// insertOrder of 0 appends after the last document (4 documents give 5), and secFile gets
        /// a "[SecFile]:" prefix when it lacks one.
        /// </summary>
        public bool AddDocumentFromThubanByIduSecFile(string thubanIdu, string iduField, string secFile, int insertOrder, ref string errMsg)
        {
            if (insertOrder == 0)
            {
                insertOrder = Documents.Count + 1;
            }

            if (!secFile.StartsWith("[SecFile]:"))
            {
                secFile = "[SecFile]:" + secFile;
            }

            return DraviVo.ThImgOps.ThGdip.ElvenixHttpWebItemsGetIDUToBatch("", "", secFile, "", "", thubanIdu, iduField, ref this.thBatch, insertOrder, 3, ref errMsg);
        }

        /// <summary>
        /// Appends an empty document at order Count + 1 with the same initial order, so with two
        /// documents it becomes "Doc 3"; the parent is set first and the class is the workset name.
        /// Always returns true.
        /// </summary>
        public bool AddDocumentBlank(out ThDocument oDocument)
        {
            oDocument = new ThDocument();
            oDocument.BatchParentSet(thBatch); // here for changedate
            oDocument.DocumentClass = this.WorksetName;
            oDocument.DocumentOrder = Documents.Count + 1;
            oDocument.DocumentInitialOrder = oDocument.DocumentOrder;
            oDocument.DocumentName = "Doc " + oDocument.DocumentOrder.ToString();
            this.Documents.Add(oDocument);
            return true;
        }

        /// <summary>
        /// Finds the first document with the given current order, or returns null. On a hit it also
        /// overwrites DocumentClass with the workset name, so this lookup has a side effect.
        /// </summary>
        public ThDocument DocumentGet(int documentOrder)
        {
            var iDocToReturn = Documents.FirstOrDefault(d => d.DocumentOrder == documentOrder);

            if (iDocToReturn != null)
            {
                iDocToReturn.DocumentClass = this.WorksetName;
            }

            return iDocToReturn;
        }

        /// <summary>
        /// Fills WorksetConfig by ref from the config store; a false return sets errMsg and logs
        /// it.
        /// </summary>
        public bool WorksetConfigLoad(ref string errMsg)
        {
            if (!ckConfig.ConfigWorksetGet(this.WorksetName, ref this.WorksetConfig))
            {
                // First DralanexConfigGet was not able to load from Db and not able to load from file
                // Probably SQL connection is off or database owner Id not corrected on the application file

                errMsg = "Unable to get config dictionary for workset";
                TrackLog("DRALANEX", "DralanexConfigGet", 1, 1, "Error: " + errMsg);

                return false;
            }

            return true;
               
        }   

      
        /// <summary>
        /// Merges one entry. An existing key is overwritten only by a non-empty value, while a new
        /// key is added even when empty; adding ("k", "") leaves an existing "k" unchanged.
        /// </summary>
        public void BatchGetConfigAddItem(string configKey, ref string configValue)
        {
            if (WorksetConfig.ContainsKey(configKey))
            {
                if (configValue != "")
                {
                    WorksetConfig[configKey] = configValue;
                }
            }
            else
            {
                WorksetConfig.TryAdd(configKey, configValue);
            }
        }

        /// <summary>
        /// Reads one workset value. An empty name means this workset, whose dictionary is loaded on
        /// first use and whose values are decrypted with a context string naming workset and key. A
        /// key missing from this dictionary, or any other workset, is looked up through the shared
        /// credential instead.
        /// </summary>
        public bool BatchGetConfig(string worksetName, string configKey, ref string configValue, ref string errMsg)
        {
            if (string.IsNullOrEmpty(worksetName))
            {
                worksetName = this.WorksetName;
            }

            if (worksetName == this.WorksetName)
            {
                if (this.WorksetConfig.Count == 0) //batch.WorksetConfig is not initiated
                {
                    if (!this.WorksetConfigLoad(ref errMsg))
                    {
                        return false;
                    }
                }

                if (this.WorksetConfig.TryGetValue(configKey, out var value))
                {
                    try
                    {
                        configValue = Secrets.Decrypt(value, SecretOrigin.ThubanEcb, $"workset:{worksetName}.{configKey}");
                        return true;
                    }
                    catch (Exception ex)
                    {
                        // A decryption error is reported and tracked, and the credential lookup is
                        // not tried.
                        errMsg = $"BatchGetConfig: no se pudo descifrar '{configKey}' del workset '{worksetName}' ({ex.GetType().Name})";
                        ckConfig.TrackEx(ex);
                        return false;
                    }
                }
            }

            return DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetGetConfig(worksetName, configKey, ref configValue, ref errMsg);
        }

        /// <summary>
        /// Runs the call through ServiceManager with an empty post file and null for the argument
        /// after method; exceptions become errMsg and false.
        /// </summary>
        public bool CaptureFromRestApi(string apiSecName, string url, string controller, string token, string method, string jSonString, int timeOut, ref string restResponse, ref string errMsg)
        {
            try
            {
                string postFile = "";
                if (!ServiceManager.RestEngineExecuteSecFileAPI(apiSecName, url, controller, token, method, null, jSonString, postFile, timeOut, ref restResponse, ref errMsg))
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }
        
        /// <summary>
        /// Fails with BatchReleaseNoOutput when none of the export targets is enabled; one enabled
        /// target is enough.
        /// </summary>
        public bool BatchPublishPreValidation(ref string errMsg)
        {
            if (!this.oThBatchReleaseInstructions.ExportToAmazon
                && !this.oThBatchReleaseInstructions.ExportToEmail
                && !this.oThBatchReleaseInstructions.ExportToFileSystem
                && !this.oThBatchReleaseInstructions.ExportToFileSystemReleaseBatchComplete
                && !this.oThBatchReleaseInstructions.ExportToFTP
                && !this.oThBatchReleaseInstructions.ExportToSQL
                && !this.oThBatchReleaseInstructions.ExportToThuban
                && !this.oThBatchReleaseInstructions.ExportToSharepoint
                && !this.oThBatchReleaseInstructions.ExportToAmazon)
            {
                errMsg = ckLocalizations.BatchReleaseNoOutput;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Passes the rules to StringCleanUp together with this batch and returns its success.
        /// </summary>
        public bool ExecuteRules(List<string> rulesList, int documentOrder, int pageOrder, ref string errMsg)
        {
            string sRulVal = "";
            string workSet = "";

            var cAutRules = new List<alreTra.ckRuleExecResult>();

            if (!DraviVo.ThOCRLib.StringCleanUp(ref sRulVal, "", "", rulesList, "", this.thBatch, ref errMsg, ref workSet, ref cAutRules))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Clears halt flags and messages on the batch, every document and every page; always
        /// returns true.
        /// </summary>
        public bool ResetHalt()
        {
            this.RecoHalt = false;
            this.RecoHaltMsg = "";
            foreach (var cdoc in this.Documents)
            {
                cdoc.RecoHalt = false;
                cdoc.RecoHaltMsg = "";
                foreach (var p in cdoc.Pages)
                {
                    p.RecoHalt = false;
                    p.RecoHaltMsg = "";
                }
            }
            return true;
        }

        /// <summary>
        /// Collects file paths for the scope named in addCriteria: ThisPage, ThisDoc,
        /// ThisDocOriginal, ThisDocPages or ThisBatch. filePathList is replaced only on success,
        /// and an unknown scope gives an empty list with true.
        /// </summary>
        public bool FilterPagesPath(string addCriteria, string filters, ThDocument currentDoc, ThDocumentPage currentPage, ref List<string> filePathList, ref string errMsg)
        {
            try
            {
                filters = string.Concat("|", filters, "|");
                List<string> tempPathList = new List<string>();

                // A preference named in addCriteria replaces filters entirely and is stripped, so
                // "ThisDoc PreferPDF" becomes scope "ThisDoc" with filter "PreferPDF"; when both
                // appear, PreferImage wins because it is applied last.
                if (addCriteria.Contains("PreferPDF"))
                {
                    filters = "PreferPDF";
                    addCriteria = addCriteria.Replace("PreferPDF", "");
                    
                }

                if (addCriteria.Contains("PreferImage"))
                {
                    filters = "PreferImage";
                    addCriteria = addCriteria.Replace("PreferImage", "");
                }

                addCriteria = addCriteria.Trim();

                if (addCriteria == "ThisPage")
                {
                    // Returns one path for the page: the preferred kind if its file exists, else
                    // the PDF, else the image; a page with neither file fails.
                    if (filters.Contains("PreferPDF") && File.Exists(currentPage.PagePDFPath))
                    {
                        tempPathList.Add(currentPage.PagePDFPath);
                    }
                    else if (filters.Contains("PreferImage") && File.Exists(currentPage.PagePath))
                    {
                        tempPathList.Add(currentPage.PagePath);
                    }
                    else if (File.Exists(currentPage.PagePDFPath))
                    {
                        tempPathList.Add(currentPage.PagePDFPath);
                    }
                    else if (File.Exists(currentPage.PagePath))
                    {
                        tempPathList.Add(currentPage.PagePath);
                    }
                    else
                    {
                        errMsg = "Page cannot be selected";
                        return false;
                    }
                }
                else if (addCriteria == "ThisDocOriginal" || (addCriteria == "ThisDoc" && !currentDoc.DocumentChanged && File.Exists(currentDoc.DocumentOriginalFilePath)))
                {
                    // Reached for ThisDocOriginal, or for ThisDoc when the document is unchanged
                    // and its original file exists, so an unedited source is returned without
                    // assembling.
                    if (File.Exists(currentDoc.DocumentOriginalFilePath))
                    {
                        // The extension check ignores case; for any other extension the list
                        // stays empty and true is still returned.
                        if (string.Equals(Path.GetExtension(currentDoc.DocumentOriginalFilePath), ".PDF", StringComparison.OrdinalIgnoreCase) && filters.Contains("PreferPDF"))
                        {
                            tempPathList.Add(currentDoc.DocumentOriginalFilePath);
                        }
                        else if (string.Equals(Path.GetExtension(currentDoc.DocumentOriginalFilePath), ".PDF", StringComparison.OrdinalIgnoreCase) && filters.Contains("PreferImage"))
                        {
                            foreach (ThDocumentPage p in currentDoc.Pages)
                            {
                                if (File.Exists(p.PagePath))
                                {
                                    tempPathList.Add(p.PagePath);
                                }
                            }
                        }
                    }
                    else
                    {
                        errMsg = "Document don't have original document";
                        return false;
                    }
                }
                else if (addCriteria == "ThisDoc")
                {
                    // Assembles the document when needed, then uses DocumentFilePath; the
                    // assembler's errMsg is replaced by a fixed message.
                    if (!currentDoc.DocumentPublishCheckAssemblyNeeded(ref errMsg))
                    {
                        errMsg = "Document assembly failed";
                        return false;
                    }

                    string sAssembledDocPath = currentDoc.DocumentFilePath;

                    if (File.Exists(sAssembledDocPath))
                    {
                        // Only a PDF result is used: PreferPDF returns it and PreferImage returns
                        // the page images; other extensions leave the list empty.
                        if (string.Equals(Path.GetExtension(sAssembledDocPath), ".PDF", StringComparison.OrdinalIgnoreCase) && filters.Contains("PreferPDF"))
                        {
                            tempPathList.Add(sAssembledDocPath);
                        }
                        else if (string.Equals(Path.GetExtension(sAssembledDocPath), ".PDF", StringComparison.OrdinalIgnoreCase) && filters.Contains("PreferImage"))
                        {
                            foreach (ThDocumentPage p in currentDoc.Pages)
                            {
                                if (File.Exists(p.PagePath))
                                {
                                    tempPathList.Add(p.PagePath);
                                }
                            }

                        }
                    }
                    else
                    {
                        errMsg = "Document pdf could not be assembled";
                        return false;
                    }
                }
                else if (addCriteria == "ThisDocPages")
                {
                    // Only pages whose image file exists are considered, and when filters holds no
                    // preference nothing is added.
                    foreach (ThDocumentPage p in currentDoc.Pages)
                    {
                        if (File.Exists(p.PagePath))
                        {
                            if (filters.Contains("PreferPDF") && File.Exists(p.PagePDFPath))
                            {
                                tempPathList.Add(p.PagePDFPath);
                            }
                            else if (filters.Contains("PreferImage") && File.Exists(p.PagePath))
                            {
                                tempPathList.Add(p.PagePath);
                            }
                        }
                    }
                }
                else if (addCriteria == "ThisBatch")
                {
                    // Applies the same per-page rule to every page of every document in the batch.
                    foreach (ThDocument doc in Documents)
                    {
                        foreach (ThDocumentPage p in doc.Pages)
                        {
                            if (File.Exists(p.PagePath))
                            {
                                if (filters.Contains("PreferPDF") && File.Exists(p.PagePDFPath))
                                {
                                    tempPathList.Add(p.PagePDFPath);
                                }
                                else if (filters.Contains("PreferImage") && File.Exists(p.PagePath))
                                {
                                    tempPathList.Add(p.PagePath);
                                }
                            }
                        }
                    }
                }
                
                filePathList = tempPathList;
                return true;
            }
            catch (Exception ex)
            {
                // The exception message is appended directly to the method name with no separator.
                errMsg = "ckBatch.FilterPagesPath" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Records where the batch came from: ("scan1", "Scanner") first sets "Scanner:scan1", and
        /// a later ("x", "Email") appends "+Email" once; the item name of later calls is not kept.
        /// Errors are swallowed.
        /// </summary>
        public void SetOriginName(string originNameItem, string originSource)
        {
            try
            {
                if (this.batchOriginName == "")
                {
                    this.batchOriginName = originSource + ":" +  originNameItem;
                }
                else
                {
                    if (!this.batchOriginName.Contains("+" + (originSource)))
                    { this.batchOriginName += "+" +  originSource; }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Prefixes every log entry with the workset and batch names before passing it to ThGdip.
        /// </summary>
        public bool TrackLog(string dralanexApp, string sModule, int sLogLvl, int sLogState, string sLogDescription)
        {
            sLogDescription = "Workset: " + WorksetName + " Batch: " + BatchName + " " + sLogDescription;
            return DraviVo.ThImgOps.ThGdip.DralanexTrackLog(dralanexApp, sModule, sLogLvl, sLogState, sLogDescription);
        }

        #endregion
    }
}
