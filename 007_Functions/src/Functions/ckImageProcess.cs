/*
 * Loads image files into in-memory bitmaps that no longer depend on the file, saves bitmaps with a
 * codec chosen from a compression name or from the source pixel format, prepares files for AI API
 * upload, and tests pages for blankness. Saving runs SaveEncodersFromBitmap →
 * SaveEncodersFindBestCompression (strategy names only) → GetEncoderParamsFromString → rotation
 * and TIFF DPI → SaveNoLock, which writes a ".temp" sibling and then moves it over the target.
 * Upload preparation runs from the settings overload of AiApiControlSizeNFormat to the budget
 * overload, which converts TIFF/BMP inputs through AiApiFileGetPath and SavePngFromFilePath and
 * rebuilds oversized PDFs through ckPdfium. The save path shares the TiffCodec and JpegCodec
 * encoders, which are looked up once when the type initializes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
namespace Functions
{
    public static class ckImageProcess
    {
       
        /// <summary>
        /// Convenience overload that drops the error text; callers can only test the result for
        /// null.
        /// </summary>
        public static Bitmap ImgOpsGetReadOnlyBitmapFromFile(string path) { string e; return ImgOpsGetReadOnlyBitmapFromFile(path, out e); }
        /// <summary>
        /// The file is opened with FileShare.ReadWrite so it can be read while another process
        /// still has it open for writing. GDI+ needs the source stream alive for as long as an
        /// image loaded from it exists, so the bitmap is cloned before the stream closes. A
        /// non-Bitmap image throws into the outer catch, and the result is null with the outer
        /// "RedrawTo32bpp" message. If cloning fails, a white-backed 32bpp redraw is returned and
        /// errMsg still holds the clone error, so callers must test for null rather than for an
        /// empty message.
        /// </summary>
        public static Bitmap ImgOpsGetReadOnlyBitmapFromFile(string path, out string errMsg) { errMsg = ""; try { using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 65536, FileOptions.SequentialScan)) using (var img = Image.FromStream(fs, false, false)) { Bitmap bmp = img as Bitmap; if (bmp == null) { errMsg = "GetReadOnlyBitmapFromFile:  " + path + " is not an image: is " + img.GetType().Name; ckConfig.TrackLog("ckImageProcess", 1, errMsg); throw new InvalidOperationException(errMsg); } try { return CloneBitmapSafe(bmp); } catch (Exception ec) { errMsg = $"GetReadOnlyBitmapFromFile: File {path} FileType: {img.GetType().Name} Err: {ec.Message}"; ckConfig.TrackLog("ckImageProcess", 1, errMsg); return RedrawToPng32bpp(bmp); } } } catch (Exception ezz) { errMsg = "RedrawTo32bpp: File " + path + " Err: " + ezz.Message; ckConfig.TrackLog("ckImageProcess", 1, errMsg); return null; } }
		/// <summary>
		/// Fills the canvas with white before drawing, so transparent source areas come out white.
		/// The result is 32bppArgb at the source DPI. If setup or drawing fails, the new bitmap is
		/// disposed and the exception is rethrown.
		/// </summary>
		private static Bitmap RedrawToPng32bpp(Image src) { var red = new Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb); try { red.SetResolution(src.HorizontalResolution, src.VerticalResolution); using (Graphics gg = Graphics.FromImage(red)) { gg.Clear(Color.White); gg.DrawImage(src, new Rectangle(0, 0, red.Width, red.Height)); return red; } } catch { red.Dispose(); throw; } }
        /// <summary>
        /// Unlike RedrawToPng32bpp, nothing is cleared first, so transparency is kept.
        /// Image.FromFile holds the file open until the using block disposes the source, which
        /// happens after the draw has finished.
        /// </summary>
        private static Bitmap RedrawTo32bpp(string path) { using (var src = Image.FromFile(path)) { var red = new Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb); red.SetResolution(src.HorizontalResolution, src.VerticalResolution); try { using (Graphics gg = Graphics.FromImage(red)) { gg.DrawImage(src, new Rectangle(0, 0, red.Width, red.Height)); return red; } } catch { red.Dispose(); throw; } } }
        // ============================= HELPERS ============================================================
        private static ImageCodecInfo GetEncoderInfo(ImageFormat format) { foreach (var enc in ImageCodecInfo.GetImageEncoders()) { if (enc.FormatID == format.Guid) return enc; } return null; }
        /// <summary>
        /// Turns a concrete compression name into the codec and the single encoder parameter it
        /// needs. The five TIFF names use TiffCodec, "CompressionJpeg" uses JpegCodec, and
        /// "CompressionLegacy" returns null for both so that SaveNoLock takes its codec-less
        /// Image.Save path. An unknown name also returns null for both but sets errMsg, which the
        /// caller reports.
        /// </summary>
        private static EncoderParameters GetEncoderParamsFromString(string sCompressionType, out ImageCodecInfo outCodec, ref string errMsg)
        {
            // Assigned before the switch so that the legacy and default branches both report no
            // codec.
            outCodec = null;
            switch (sCompressionType)
            {
                case "CompressionCCITT3":
                    outCodec = TiffCodec;
                    return OneParam(System.Drawing.Imaging.Encoder.Compression, (long)EncoderValue.CompressionCCITT3);
                case "CompressionCCITT4":
                    outCodec = TiffCodec;
                    return OneParam(System.Drawing.Imaging.Encoder.Compression, (long)EncoderValue.CompressionCCITT4);
                case "CompressionLZW":
                    outCodec = TiffCodec;
                    return OneParam(System.Drawing.Imaging.Encoder.Compression, (long)EncoderValue.CompressionLZW);
                case "CompressionRle":
                    outCodec = TiffCodec;
                    return OneParam(System.Drawing.Imaging.Encoder.Compression, (long)EncoderValue.CompressionRle);
                case "CompressionNone":
                    outCodec = TiffCodec;
                    return OneParam(System.Drawing.Imaging.Encoder.Compression, (long)EncoderValue.CompressionNone);
                case "CompressionJpeg":
                    outCodec = JpegCodec;
                    // JPEG quality is on a 0–100 scale. Every JPEG save through this path uses 85
                    // and has no caller override.
                    return OneParam(System.Drawing.Imaging.Encoder.Quality, 85L);
                case "CompressionLegacy":
                    // Null parameters here are not an error. SaveEncodersFromBitmap tells this
                    // case apart from failure by checking the name itself.
                    outCodec = null;
                    return null;
                default:
                    // This is the only branch that writes errMsg. The caller keeps this text
                    // instead of putting its generic message in its place.
                    errMsg = "Tipo de compresión no soportado: " + sCompressionType;
                    return null;
            }
        }
        /// <summary>
        /// Builds a one-entry parameter set. SaveEncodersFromBitmap owns the result and disposes it
        /// in its finally block.
        /// </summary>
        private static EncoderParameters OneParam(System.Drawing.Imaging.Encoder encoder, long value) { var p = new EncoderParameters(1); p.Param[0] = new EncoderParameter(encoder, value); return p; }
        /// <summary>
        /// Indexed formats are copied byte by byte because GDI+ cannot create a Graphics object on
        /// an indexed bitmap. Other formats are redrawn at the same pixel format and DPI, and a copy of
        /// the drawn bitmap is returned: libgdiplus keeps a drawing surface on a 24bpp or 32bpp RGB bitmap
        /// once a Graphics has drawn on it, and frees it twice when that bitmap is rotated (RotateFlip).
        /// </summary>
        public static Bitmap CloneBitmapSafe(Bitmap source) { if ((source.PixelFormat & PixelFormat.Indexed) == PixelFormat.Indexed) return CopyIndexedPreserve(source); var clone = new Bitmap(source.Width, source.Height, source.PixelFormat); if (source.HorizontalResolution > 0 && source.VerticalResolution > 0) clone.SetResolution(source.HorizontalResolution, source.VerticalResolution); using (Graphics gx = Graphics.FromImage(clone)) { gx.DrawImage(source, 0, 0, source.Width, source.Height); } using (clone) return (Bitmap)clone.Clone(); }
        /// <summary>
        /// Copies raw scan lines and the palette instead of drawing, because GDI+ cannot draw onto
        /// an indexed bitmap. Each row copies the smaller absolute stride, row padding included;
        /// for a 1bpp image 100 pixels wide that is 16 bytes, of which 13 carry pixels. Row
        /// addresses use Scan0 + y * Stride, which stays correct when the stride is negative. Both
        /// locks are released in finally even if copying throws.
        /// </summary>
        private static Bitmap CopyIndexedPreserve(Bitmap src) { var dst = new Bitmap(src.Width, src.Height, src.PixelFormat); dst.SetResolution(src.HorizontalResolution, src.VerticalResolution); dst.Palette = src.Palette; var rect = new Rectangle(0, 0, src.Width, src.Height); BitmapData srcData = null, dstData = null; try { srcData = src.LockBits(rect, ImageLockMode.ReadOnly, src.PixelFormat); dstData = dst.LockBits(rect, ImageLockMode.WriteOnly, dst.PixelFormat); int bytes = Math.Min(Math.Abs(srcData.Stride), Math.Abs(dstData.Stride)); var row = new byte[bytes]; for (int y = 0; y < src.Height; y++) { IntPtr from = IntPtr.Add(srcData.Scan0, y * srcData.Stride), to = IntPtr.Add(dstData.Scan0, y * dstData.Stride); Marshal.Copy(from, row, 0, bytes); Marshal.Copy(row, 0, to, bytes); } } finally { if (srcData != null) src.UnlockBits(srcData); if (dstData != null) dst.UnlockBits(dstData); } return dst; }
        /// <summary>
        /// Returns the enum name as it stands, for example "Format24bppRgb" or "Format1bppIndexed".
        /// </summary>
        public static string PixelFormatLabel(PixelFormat pf) { return pf.ToString(); }
        // ===================================================================
        // SaveEncodersFromBitmap — ImageFormat + EncoderParameters save.
        // rotateImage = 90/180/270 (any other value = 0) selects Rotate{90,180,270}FlipNone; resolution applied only for TIFF.
        // ===================================================================
        // Concrete on-disk codec names — pass-through, no selection logic.
        public static bool IsConcreteCompressionName(string name)
        {
            // Exact, case-sensitive match on seven names. "CompressionLegacy" is among them so
            // that it skips strategy resolution and reaches the codec-less save.
            switch (name)
            {
                case "CompressionCCITT3":
                case "CompressionCCITT4":
                case "CompressionLegacy":
                case "CompressionLZW":
                case "CompressionRle":
                case "CompressionJpeg":
                case "CompressionNone":
                    return true;
                default: return false;
            }
        }
        // Two auto strategies, both chosen ONLY by source pixel format.
        public static bool IsConcreteCompressionStrategyName(string name)
        {
            // Exact, case-sensitive match. These two are the only names
            // SaveEncodersFindBestCompression accepts.
            if (name == "CompressionBest" || name == "CompressionLossless") return true;
            return false;
        }
        /// <summary>
        /// Mutates the caller's bitmap in place: rotation, and for TIFF the DPI, are applied to
        /// oImage itself and stay applied even if the later save fails. On failure it returns false
        /// with errMsg set and logs any exception. Resolution values of 0 or below leave the DPI
        /// unchanged.
        /// </summary>
        public static bool SaveEncodersFromBitmap(ref Bitmap oImage, string sFilePath, int iResolutionX, int iResolutionY, string sCompressionType, int rotateImage, ref string errMsg)
        {
            EncoderParameters encPars = null;
            ImageCodecInfo encoderInfo;
            try
            {
                // ------------------------------------------------ A. BEST COMPRESSION — pick codec from PixelFormat ------------------------------------------------
                // Any non-codec name (strategy keywords resolve here) -> source-pixel-format strategy.
                if (!IsConcreteCompressionName(sCompressionType))
                {
                    // sCompressionType is passed twice. The by-value argument carries the strategy
                    // name as it was, and on success the ref argument overwrites it with the
                    // chosen concrete name, for example "CompressionLossless" becomes
                    // "CompressionLZW" for a 24bpp bitmap. Any other non-concrete name, such as
                    // "CompressionAuto", fails here.
                    if (!SaveEncodersFindBestCompression(sCompressionType, ref oImage, ref sCompressionType, ref errMsg))
                        return false; // errMsg already set by helper
                }

                // ------------------------------------------------ B. Resolve codec + params for the chosen format ------------------------------------------------
                encPars = GetEncoderParamsFromString(sCompressionType, out encoderInfo, ref errMsg);
                // Null parameters are expected only for "CompressionLegacy". Any other null means
                // the name could not be mapped.
                if (encPars == null && sCompressionType != "CompressionLegacy")
                {
                    if (string.IsNullOrEmpty(errMsg)) errMsg = "No se pudieron construir los parámetros del encoder.";
                    return false;
                }
                // TiffCodec and JpegCodec are null when the system has no encoder for that format,
                // so this check catches a missing codec before any file is touched.
                if (encoderInfo == null && sCompressionType != "CompressionLegacy")
                {
                    errMsg = "Required image codec not available on this system.";
                    return false;
                }
                // ------------------------------------------------ C. Rotate (explicit 90/180/270 only) ------------------------------------------------
                RotateFlipType flip;
                // Only the exact values 90, 180 and 270 rotate clockwise. Values such as -90, 360
                // or 45 fall to no rotation without any error.
                switch (rotateImage)
                {
                    case 90: flip = RotateFlipType.Rotate90FlipNone; break;
                    case 180: flip = RotateFlipType.Rotate180FlipNone; break;
                    case 270: flip = RotateFlipType.Rotate270FlipNone; break;
                    default: flip = RotateFlipType.RotateNoneFlipNone; break;
                }
                // RotateFlip works in place, so a 90 or 270 rotation swaps the bitmap's Width and
                // Height for everything that follows, including the caller.
                if (flip != RotateFlipType.RotateNoneFlipNone) oImage.RotateFlip(flip);
                // ------------------------------------------------ D. TIFF-only DPI set (JPEG keeps source DPI) ------------------------------------------------
                if (encoderInfo == TiffCodec && iResolutionX > 0 && iResolutionY > 0)
                {
                    // A failed SetResolution is logged at level 2 and the save goes ahead with the
                    // bitmap's existing DPI.
                    try { oImage.SetResolution(iResolutionX, iResolutionY); }
                    catch (Exception exRes) { ckConfig.TrackLog("ckImageProcess", 2, $"SetResolution({iResolutionX},{iResolutionY}) failed: {exRes.Message} — keeping source DPI"); }
                }
                // Exceptions that survive SaveNoLock's retries reach the catch below and become a
                // false result.
                SaveNoLock(oImage, sFilePath, encoderInfo, encPars);
                return true;
            }
            catch (Exception ex)
            {
                // The exception type name is included so that, for example, an ExternalException
                // from GDI+ can be told apart from an IOException in the log.
                errMsg = "SaveEncodersFromBitmap[" + ex.GetType().Name + "]: " + ex.Message;
                ckConfig.TrackLog("ckImageProcess", 1, errMsg);
                return false;
            }
            finally { encPars?.Dispose(); }
        }

        // ---------------------------------------------------------------
        // PIXEL FORMAT TO CODEC
        // Returns the concrete compression name chosen from the source pixel format and the strategy:
        //   • 'CompressionBest'     — ratio priority: bitonal→CCITT4  gray/color→JPEG
        //   • 'CompressionLossless' — lossless priority: bitonal→CCITT4  gray/color→LZW
        public static bool SaveEncodersFindBestCompression(string compressionStrategy, ref Bitmap oImage, ref string compressionChoosen, ref string errMsg)
        {
            // Clears the caller's errMsg even when resolution succeeds, so stale text from earlier
            // steps does not survive.
            errMsg = null;
            try
            {
                // Guards direct callers too, because SaveEncodersFromBitmap routes every
                // non-concrete name here.
                if (!IsConcreteCompressionStrategyName(compressionStrategy))
                {
                    errMsg = "Invalid compression strategy: " + compressionStrategy;
                    return false;
                }
                // Choose code based on source pixel format:
                //   Bitonal  (PixelFormat.Format1bppIndexed)  → CCITT4 for both strategies
                //   Indexed  (Format4bppIndexed / Format8bppIndexed) → LZW / JPEG per strategy
                //   Color    (Format24bppRgb / Format32bppRgb / Format32bppArgb / Format32bppPArgb) → LZW / JPEG per strategy
                switch (oImage.PixelFormat)
                {
                    // Bitonal input always maps to CCITT Group 4, whichever of the two strategies
                    // was asked for.
                    case PixelFormat.Format1bppIndexed:          // bitonal document
                        compressionChoosen = "CompressionCCITT4"; break;

                    // Indexed 4bpp and 8bpp images follow the strategy exactly as truecolor does.
                    // Only 1bpp gets special treatment.
                    case PixelFormat.Format8bppIndexed:          // 8-bit indexed gray or paletted
                    case PixelFormat.Format4bppIndexed:          // 4-bit indexed palette
                        compressionChoosen = compressionStrategy == "CompressionLossless"
                            ? "CompressionLZW" : "CompressionJpeg"; break;

                    case PixelFormat.Format24bppRgb:             // 24-bit truecolor
                    case PixelFormat.Format32bppArgb:            // 32-bit truecolor with alpha
                    case PixelFormat.Format32bppPArgb:           // 32-bit premultiplied alpha
                    case PixelFormat.Format32bppRgb:             // 32-bit truecolor, x channel
                        compressionChoosen = compressionStrategy == "CompressionLossless"
                            ? "CompressionLZW" : "CompressionJpeg"; break;

                    // Every other format fails, for example Format16bppGrayScale,
                    // Format16bppRgb565 or Format48bppRgb, and compressionChoosen keeps its
                    // previous value.
                    default:
                        errMsg = $"Unexpected pixel format {oImage.PixelFormat}"; return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = "SaveEncodersFindBestCompression: " + ex.Message;
                ckConfig.TrackLog("ckImageProcess", 1, errMsg);
                return false;
            }
        }
        /// <summary>
        /// Writes to "&lt;finalPath&gt;.temp" and then moves it over finalPath, so the target is
        /// replaced in one step and never holds a half-written image. There are up to three
        /// attempts. An IOException or UnauthorizedAccessException on attempts 1 and 2 deletes the
        /// temp file and waits 150 ms, then 300 ms. Any other exception, or any failure on attempt
        /// 3, deletes the temp file and rethrows.
        /// </summary>
        static void SaveNoLock(Image oImage, string finalPath, ImageCodecInfo codec, EncoderParameters encPars)
        {
            // The temp file sits in the same directory as the target, so the move is a rename on
            // the same volume.
            string tempPath = finalPath + ".temp";
            for (int attempt = 1; attempt <= 3; attempt++)
            {
                try
                {
                    // With no codec, Image.Save(string) picks the output format itself. This is
                    // the "CompressionLegacy" path.
                    if (codec == null) oImage.Save(tempPath);
                    else oImage.Save(tempPath, codec, encPars);
                    // Overwrite is true, so an existing target is replaced instead of raising an
                    // IOException.
                    File.Move(tempPath, finalPath, true);
                    break;
                }
                catch (IOException) when (attempt < 3)
                {
                    // Cleanup is best-effort. A failed delete is ignored so that the retry, not
                    // the cleanup, decides the outcome.
                    try { if (File.Exists(tempPath)) File.Delete(tempPath); } catch { }
                    System.Threading.Thread.Sleep(150 * attempt);
                }
                catch (UnauthorizedAccessException) when (attempt < 3)
                {
                    try { if (File.Exists(tempPath)) File.Delete(tempPath); } catch { }
                    System.Threading.Thread.Sleep(150 * attempt);
                }
                catch
                {
                    try { if (File.Exists(tempPath)) File.Delete(tempPath); } catch { }
                    throw;
                }
            }
        }
        // AiApiFileGetPath — converts TIFF/BMP sources (by extension or file signature) to a temporary PNG
        // that the AI APIs can read, and returns its path. Other files pass through unchanged.
        public static bool AiApiFileGetPath(string sourceFile, out string useThisFile, out string errMsg)
        {
            // The output starts as the source path, so both the pass-through case and early
            // failures hand back the original file.
            useThisFile = sourceFile;
            errMsg = "";
            try
            {
                if (string.IsNullOrWhiteSpace(sourceFile) || !File.Exists(sourceFile))
                { errMsg = "ApiFileGetPath: file not found: " + sourceFile; return false; }
                string ext = Path.GetExtension(sourceFile).ToLowerInvariant();
                bool isTiffOrBmp = ext == ".tif" || ext == ".tiff" || ext == ".bmp";
                // The signature is checked only when the extension does not already identify TIFF
                // or BMP. A file named "scan.jpg" whose bytes start with "II*" is therefore still
                // converted.
                bool hasBmpOrTiffSignature = isTiffOrBmp ? false : LooksLikeBmpOrTiffFile(sourceFile);
                // Returns true without creating any file, and the caller sends the source path as
                // it is.
                if (!isTiffOrBmp && !hasBmpOrTiffSignature) return true; // already API-native

                // Each conversion gets a new temporary path from ckConfig, so repeated calls do
                // not overwrite one another's output.
                string outPath = ckConfig.RootPathTempFilePathGen("ApiFile", ".png");
                bool written = SavePngFromFilePath(sourceFile, outPath, out errMsg);
                // SavePngFromFilePath's message is kept behind this method's prefix. useThisFile
                // still points at the source.
                if (!written) { errMsg = "ApiFileGetPath: SavePngFromFilePath " + errMsg; return false; }
                useThisFile = outPath;
                return true;
            }
            catch (Exception e) { errMsg = "ApiFileGetPath[" + e.GetType().Name + "]: " + e.Message; ckConfig.TrackLog("ckImageProcess", 1, "File:" + sourceFile + " " + errMsg); return false; }
        }

        // ------------------------- size + format + format-conversion control -------------------------
        // Limits come from the settings <settingName>MaxSizeFiles (MB), <settingName>MaxPageFiles (0 = no page cap)
        // and <settingName>CapPdfInsteadOfFail; without a size setting the vendor default applies.
        // Format conversion: AiApiFileGetPath (defined above) handles TIFF/BMP → PNG.
        public static bool AiApiControlSizeNFormat(List<string> sourceFiles, string settingName,
                                          out List<string> filesToSend, out int fileSizeMb, out bool bTruncated, out string payloadInfo, out string errMsg)
        {
            // Every out value is set before the try block so that the early returns and the catch
            // leave them all defined.
            filesToSend = new List<string>();
            fileSizeMb = 0;
            bTruncated = false;
            payloadInfo = "";
            errMsg = "";
            try
            {
                // settingName is the prefix for all three configuration keys, for example
                // "<name>MaxSizeFiles".
                if (string.IsNullOrWhiteSpace(settingName)) { errMsg = "AiApiControlSizeNFormat: settingName required"; return false; }

                // Names without a specific entry get 20 MB. See AiApiVendorOfficialLimitMb.
                int fallbackMb = AiApiVendorOfficialLimitMb(settingName);

                int maxSizeMb;
                ckConfig.ConfigGeneralSettingsGet(settingName + "MaxSizeFiles", out maxSizeMb, fallbackMb);
                // A configured size of 0 or below falls back to the default, so through this
                // overload the size budget is never unlimited, although the budget overload treats
                // 0 as unlimited.
                if (maxSizeMb <= 0) { ckConfig.TrackLog("ckImageProcess", 1, $"{settingName}MaxSizeFiles invalid ({maxSizeMb}), using default {fallbackMb}MB"); maxSizeMb = fallbackMb; }

                int maxPages;
                ckConfig.ConfigGeneralSettingsGet(settingName + "MaxPageFiles", out maxPages, 0);
                // A negative page cap is clamped to 0, which the budget overload reads as no page
                // limit.
                if (maxPages < 0) maxPages = 0;
                bool bCap;
                ckConfig.ConfigGeneralSettingsGet(settingName + "CapPdfInsteadOfFail", out bCap, false);
                // Sizes are in MB here. The budget overload converts them to bytes itself.
                return AiApiControlSizeNFormat(sourceFiles, maxSizeMb, maxPages, bCap, settingName,
                    out filesToSend, out fileSizeMb, out bTruncated, out payloadInfo, out errMsg);
            }
            catch (Exception exVal) { errMsg = "AiApiControlSizeNFormat.cfg[" + exVal.GetType().Name + "]: " + exVal.Message; ckConfig.TrackLog("ckImageProcess", 1, errMsg); return false; }
        }

        // Vendor-specific default payload caps (MB) when no settingName size key is configured.
        static int AiApiVendorOfficialLimitMb(string settingName)
        {
            // The match is exact and case-sensitive. An unrecognised or differently cased name
            // gets 20 MB.
            switch (settingName)
            {
                case "GoogleAi":    return 14;
                case "OpenAi":      return 20;
                case "AzureOpenAi": return 20;
                case "Bedrock":     return 4;
                default:            return 20;
            }
        }

        // Pure caller-supplied size + page budget:
        //   - aggregate budget = maxSizeMb (total BYTES across every selected file), NOT per-file; 0 = unlimited
        //   - page budget = maxPages; 0 = unlimited; a PDF with an unreadable page count trips the page cap
        //   - within budget -> whole files; over budget and bCapPdfInsteadOfFail -> PDFs that do not fit whole
        //     are rebuilt to fit the remaining budget; otherwise the call fails
        //   - payload info format "Files: n | Pages: n | Size(Kb): ~>ini~>fin~>cap | Truncated: True/False"
        public static bool AiApiControlSizeNFormat(List<string> sourceFiles, int maxSizeMb, int maxPages,
                                          bool bCapPdfInsteadOfFail, string settingName,
                                          out List<string> filesToSend, out int fileSizeMb, out bool bTruncated, out string payloadInfo, out string errMsg)
        {
            // All out values are set first so that every return path, including the catch, leaves
            // them defined.
            filesToSend = new List<string>();
            fileSizeMb = 0; bTruncated = false; payloadInfo = ""; errMsg = "";
            // iniBytes sums the original files as selected, before conversion. The payload sizes
            // measured later sum the converted files actually sent.
            long iniBytes = 0;
            int finalProcessed = 0;
            try
            {
                // An empty or null list succeeds with nothing to send and an empty payloadInfo.
                if (sourceFiles == null || sourceFiles.Count == 0) return true;

                // --- pass 1: resolve every path to an API-native format (TIFF/BMP -> PNG) ---
                var working = new List<string>();
                foreach (var src in sourceFiles)
                {
                    // The first file that cannot be resolved aborts the whole call, and errMsg
                    // comes from AiApiFileGetPath.
                    if (!AiApiFileGetPath(src, out string resolved, out errMsg)) return false;
                    // INITIAL size describes what was actually sent, not the converted PNG.
                    try { iniBytes += new FileInfo(src).Length; } catch { }
                    working.Add(resolved);
                }

                // For example, 20 MB gives 20 × 1,048,576 = 20,971,520 bytes. The 1024L factors
                // keep the product in long arithmetic.
                long maxBytes = maxSizeMb > 0 ? maxSizeMb * 1024L * 1024L : long.MaxValue; // unset/0 = unlimited
                int maxPg = maxPages > 0 ? maxPages : int.MaxValue;                        // unset/0 = unlimited

                // Each non-PDF file counts as one page.
                long imageBytes = 0, pdfBytes = 0;
                int imagePages = 0;
                var pdfIndexes = new List<int>();
                var pageCounts = new int[working.Count];
                // Files are classified by the extension of the resolved path, so a TIFF converted
                // to PNG counts as one image page.
                for (int i = 0; i < working.Count; i++)
                {
                    long fsize = new FileInfo(working[i]).Length;
                    bool isPdf = Path.GetExtension(working[i]).Equals(".pdf", StringComparison.OrdinalIgnoreCase);
                    if (isPdf) { pdfIndexes.Add(i); pdfBytes += fsize; }
                    else { imageBytes += fsize; imagePages++; }
                }
                long iniPayload = imageBytes + pdfBytes;
                // Rounded up to whole MB, so a payload of 20,971,521 bytes reports 21 MB.
                fileSizeMb = AiApiBytesToMb(iniPayload);

                int pdfPages = 0;
                bool pageCountUnknown = false;
                foreach (int i in pdfIndexes)
                {
                    // A count of 0 or below marks the total as unknown, and that PDF adds no pages
                    // to pdfPages.
                    pageCounts[i] = ckPdfium.PdfPageCountSafe(working[i]);
                    if (pageCounts[i] <= 0) pageCountUnknown = true; else pdfPages += pageCounts[i];
                }
                int iniProcessed = imagePages + pdfPages;

                bool bOverSize = iniPayload > maxBytes;
                // An unknown page count matters only when a page cap is set. Without one,
                // unreadable PDFs pass.
                bool bOverPages = maxPg != int.MaxValue && (pageCountUnknown || iniProcessed > maxPg);

                // This first summary uses the resolved payload as both base and final size. It
                // stays in place on the early-return paths and is replaced once PDFs are capped.
                payloadInfo = AiApiPayloadInfo(sourceFiles.Count, working.Count, iniBytes, iniPayload,
                    iniPayload, iniProcessed, iniProcessed, pageCountUnknown, false);

                // Within budget, the resolved list is returned as it is, converted PNGs included.
                if (!bOverSize && !bOverPages) { filesToSend = working; errMsg = ""; return true; }

                if (!bCapPdfInsteadOfFail)
                {
                    // When both limits are exceeded, the size message wins.
                    errMsg = bOverSize ? $"{settingName} exceeded: {fileSizeMb}MB > {maxSizeMb}MB"
                                       : $"{settingName} page cap exceeded: {(pageCountUnknown ? "unreadable page count" : $"{iniProcessed} pages")} > {maxPages}";
                    return false;
                }

                // From here the ONLY option is the PDF cap.
                if (imageBytes > maxBytes) { errMsg = $"{settingName}: {imagePages} image(s) alone are {AiApiBytesToMb(imageBytes)}MB > {maxSizeMb}MB, cannot be capped"; return false; }
                // Images are always sent whole, so images alone over the page cap cannot be
                // rescued by trimming PDFs.
                if (imagePages > maxPg) { errMsg = $"{settingName}: {imagePages} image(s) exceed page cap {maxPages}"; return false; }
                // Without any PDF there is nothing to trim, so going over the limits is final.
                if (pdfIndexes.Count == 0) { errMsg = $"{settingName}: no PDF to cap, {fileSizeMb}MB > {maxSizeMb}MB"; return false; }

                // PDFs that fit the remaining budget are sent whole; the others are rebuilt to fit it.
                long remBytes = maxBytes == long.MaxValue ? long.MaxValue : maxBytes - imageBytes;  // bytes PDFs may use
                // Images are charged first. For example, a 20 MB cap with 5 MB of images leaves 15
                // MB for PDFs, and a 10-page cap with 3 images leaves 7 pages.
                int remPages = maxPg == int.MaxValue ? int.MaxValue : maxPg - imagePages;           // pages PDFs may use
                // Starting from the resolved list keeps every file in its original position. Only
                // PDF entries are swapped for trimmed copies.
                var results = working.ToArray();
                // PDFs are handled in list order, so earlier PDFs consume the budget first and
                // later ones get whatever is left.
                foreach (int i in pdfIndexes)
                {
                    string src = working[i];
                    long fileSize = new FileInfo(src).Length;
                    int pageCount = pageCounts[i];

                    // A PDF fits whole when it passes both the byte limit and the page limit. An
                    // unreadable page count fails only an active page limit. For example, with 15
                    // MB and 7 pages remaining, a 6 MB, 4-page PDF fits and leaves 9 MB and 3
                    // pages.
                    bool fitsWhole = !(remBytes != long.MaxValue && fileSize > remBytes)
                                  && !(remPages != int.MaxValue && (pageCount <= 0 || pageCount > remPages));
                    if (fitsWhole)
                    {
                        if (remBytes != long.MaxValue) remBytes -= fileSize;
                        if (remPages != int.MaxValue) remPages -= pageCount;
                        // A PDF sent whole counts its full page count toward the final total.
                        finalProcessed += pageCount;
                        continue;
                    }

                    // A PDF that does not fit whole and meets an empty budget fails the whole call
                    // instead of being skipped. The list is cleared so that no partial set is
                    // sent.
                    if (remBytes <= 0 || remPages <= 0)
                    {
                        errMsg = $"{settingName}: budget exhausted before {Path.GetFileName(src)} " +
                                 $"({maxSizeMb}MB / {maxPages} pages)";
                        ckConfig.TrackLog("ckImageProcess", 1, errMsg);
                        filesToSend.Clear(); return false;
                    }

                    // Each trimmed PDF gets its own new temporary file.
                    string dest = ckConfig.RootPathTempFilePathGen("ApiCapPdf", ".pdf");
                    int copied = 0, total = 0; bool capped = false, noFit = false; string copyMsg = "";
                    // A limit of 0 passes an unlimited dimension to documentBuildSizeLimitedCopy.
                    // copied, total, capped, noFit and copyMsg come back by reference.
                    if (!ckPdfium.documentBuildSizeLimitedCopy(src, dest,
                            remBytes == long.MaxValue ? 0 : remBytes,
                            remPages == int.MaxValue ? 0 : remPages,
                            ref copied, ref total, ref capped, ref noFit, ref copyMsg))
                    {
                        // noFit separates a PDF that could not fit at all from a copy that failed
                        // for another reason.
                        errMsg = noFit
                            ? $"{settingName}: {Path.GetFileName(src)} does not fit at all. {copyMsg}"
                            : $"{settingName}: cap failed on {Path.GetFileName(src)}. {copyMsg}";
                        ckConfig.TrackLog("ckImageProcess", 1, errMsg);
                        filesToSend.Clear(); return false;
                    }

                    results[i] = dest;
                    finalProcessed += copied;
                    // The budget is charged with the actual size of the built copy, which may be
                    // smaller than what was allowed.
                    long fitBytes = new FileInfo(dest).Length;
                    if (remBytes != long.MaxValue) remBytes -= fitBytes;
                    if (remPages != int.MaxValue) remPages -= copied;
                    // Only a copy that dropped pages sets bTruncated. A rebuilt copy that kept
                    // every page does not.
                    if (capped)
                    {
                        bTruncated = true;
                        ckConfig.TrackLog("ckImageProcess", 1,
                            $"{settingName} capped {Path.GetFileName(src)}: {copied}/{total} pages, {fitBytes / 1024}KB");
                    }
                }

                // Rebuilds the output in the original order, with trimmed PDFs in place of their
                // sources.
                foreach (var r in results) if (r != null) filesToSend.Add(r);
                // Final sizes are measured again from disk, so the check below uses real bytes and
                // not budget arithmetic.
                long finalBytes = 0; foreach (var f in filesToSend) finalBytes += new FileInfo(f).Length;
                fileSizeMb = AiApiBytesToMb(finalBytes);

                // Image pages are added after the loop because the loop counts only PDF pages.
                finalProcessed += imagePages;
                payloadInfo = AiApiPayloadInfo(sourceFiles.Count, filesToSend.Count, iniBytes, iniPayload,
                    finalBytes, iniProcessed, finalProcessed, pageCountUnknown, bTruncated);

                // Each of these checks clears filesToSend so that a failure never returns a
                // partial payload.
                if (filesToSend.Count == 0) { errMsg = settingName + ": nothing to send after cap"; filesToSend.Clear(); return false; }
                // This catches a trimmed copy that still went over the budget.
                if (finalBytes > maxBytes) { errMsg = $"{settingName}: payload {finalBytes} bytes still over {maxSizeMb}MB after cap"; filesToSend.Clear(); return false; }
                // The page check runs only when a page cap is active.
                if (maxPg != int.MaxValue && finalProcessed > maxPg) { errMsg = $"{settingName}: payload {finalProcessed} pages still over {maxPages} after cap"; filesToSend.Clear(); return false; }
                errMsg = "";
                return true;
            }
            catch (Exception exVal) { errMsg = "AiApiControlSizeNFormat[" + exVal.GetType().Name + "]: " + exVal.Message; ckConfig.TrackLog("ckImageProcess", 1, errMsg); filesToSend = new List<string>(); bTruncated = false; return false; }
        }

        // Bytes to whole MB, rounded up.
        static int AiApiBytesToMb(long bytes)
        {
            // Ceiling division. For example, 1 byte gives 1, 1,048,576 gives 1, 1,048,577 gives 2,
            // and 0 or negative gives 0.
            return bytes <= 0 ? 0 : (int)((bytes + 1024L * 1024L - 1) / (1024L * 1024L));
        }

        // "Files: 3 | Pages: 12 | Size(Kb): 558~>235->208 | Truncated: False"  (sent~>selected->final; equal segments collapse).
        // Pages "n?" = page count unknown.
        static string AiApiPayloadInfo(int sentFiles, int selectedFiles, long iniBytes, long baseBytes,
                                       long finBytes, int iniPages, int finPages, bool pagesUnknown, bool truncated)
        {
            // With unknown counts both sides carry "?", for example "5?->3?", even when they are
            // equal.
            string pages = pagesUnknown ? $"{iniPages}?->{finPages}?" : (iniPages == finPages ? $"{iniPages}" : $"{iniPages}->{finPages}");
            // Shows "3" when no file was dropped, otherwise "sent->selected".
            string files = sentFiles == selectedFiles ? $"{sentFiles}" : $"{sentFiles}->{selectedFiles}";
            // Equality is tested on bytes but printed in whole KB rounded down, so 1000 and 1023
            // bytes show as "0->0". Three different sizes of 571,392, 240,640 and 212,992 bytes
            // print "558~>235->208".
            string sizes = iniBytes == baseBytes
                ? (baseBytes == finBytes ? $"{finBytes / 1024}" : $"{baseBytes / 1024}->{finBytes / 1024}")
                : (baseBytes == finBytes ? $"{iniBytes / 1024}~>{finBytes / 1024}" : $"{iniBytes / 1024}~>{baseBytes / 1024}->{finBytes / 1024}");
            return $"Files: {files} | Pages: {pages} | Size(Kb): {sizes} | Truncated: {truncated}";
        }

        // ------------------------- magic-byte signature detector -------------------------
        // Returns true iff the leading bytes are a BMP or TIFF signature; false on any read failure or mismatch.
        static bool LooksLikeBmpOrTiffFile(string path)
        {
            // Any open or read failure, such as a missing or locked file, returns false instead of
            // throwing.
            try
            {
                // Four bytes cover the BMP signature and both TIFF byte-order signatures.
                byte[] hdr = new byte[4];
                int n;
                using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    // A single Read may return fewer than four bytes. Each check tests n, so files
                    // that are too short do not match.
                    n = fs.Read(hdr, 0, hdr.Length);
                }
                if (n >= 2 && hdr[0] == 0x42 && hdr[1] == 0x4D) return true;                           // "BM"
                if (n >= 4 && hdr[0] == 0x49 && hdr[1] == 0x49 && hdr[2] == 0x2A && hdr[3] == 0x00) return true;  // II*
                if (n >= 4 && hdr[0] == 0x4D && hdr[1] == 0x4D && hdr[2] == 0x00 && hdr[3] == 0x2A) return true;  // MM*
                return false;
            }
            catch { return false; }
        }
        /// <summary>
        /// Loads a copy of the source that no longer depends on the file, encodes it to PNG in
        /// memory, and writes the bytes only once encoding has succeeded, so a failed encode leaves
        /// no partial target. Any exception becomes false with the exception type and message in
        /// errMsg.
        /// </summary>
        public static bool SavePngFromFilePath(string filePathSource, string filePathTarget, out string errMsg)
        {
            errMsg = "";
            try
            {
                // Create the target directory when it is missing.
                string fullTarget = Path.GetFullPath(filePathTarget);
                string targetDir = Path.GetDirectoryName(fullTarget);
                // The directory part is empty for a path at a drive root, and then nothing is
                // created.
                if (!string.IsNullOrEmpty(targetDir) && !Directory.Exists(targetDir)) Directory.CreateDirectory(targetDir);

                Bitmap bmp = ImgOpsGetReadOnlyBitmapFromFile(filePathSource, out errMsg);
                // errMsg already holds the loader's message.
                if (bmp == null) return false;
                using (bmp)
                {
                    using (var mem = new MemoryStream())
                    {
                        try
                        {
                            bmp.Save(mem, ImageFormat.Png);
                        }
                        catch (ExternalException)
                        {
                            // Reload the file and redraw it to 32bpp before encoding again.
                            ckConfig.TrackLog("SavePngFromFilePath", 1,
                                $"PNG encode failed PixelFormat={bmp.PixelFormat} Raw={bmp.RawFormat} " +
                                $"-> reload+redraw: {filePathSource}");
                            // Throws away whatever the failed first encode left in the buffer.
                            mem.SetLength(0);
                            // Decodes the file again and redraws it at 32bppArgb with transparency
                            // kept. If this second attempt fails, the outer catch turns it into
                            // false.
                            using (var fresh = RedrawTo32bpp(filePathSource)) fresh.Save(mem, ImageFormat.Png);
                        }
                        // Replaces any existing target file.
                        File.WriteAllBytes(fullTarget, mem.ToArray());
                    }
                }
                return true;
            }
            catch (Exception exMain)
            {
                errMsg = exMain.GetType().Name + ": " + exMain.Message;
                // Logs the full exception before reporting false.
                ckConfig.TrackEx(exMain, 1, "", "SavePngFromFilePath", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckImageProcess.cs");
                return false;
            }
        }
        /// <summary>
		/// Convert a file to Base64
		/// </summary>
		/// <param name="filePath">C:\\Logs_ErrorsFiles\\test.png</param>
		public static bool ConvertFileToBase64(string filePath, ref string encodedBase64, ref string errMsg)
        {
            // There is no try block, so read errors such as a locked file propagate to the caller.
            // When the file is missing, encodedBase64 is left unchanged.
            if (!File.Exists(filePath))
            {
                errMsg = "ConvertFileToBase64: File not found.";
                return false;
            }

            byte[] imageBytes = File.ReadAllBytes(filePath);
            // The encoded text is about 4/3 the size of the file. For example, 3 bytes become 4
            // characters.
            encodedBase64 = Convert.ToBase64String(imageBytes);
            return true;
        }
        /// <param name="contentCriteria">0.3% is empty</param> blancos vs entintados
        public static bool IsPageBlankFast(Bitmap bitmap, decimal contentCriteria)
        {
            // Counts pixels that are not exactly opaque white and calls the page blank when their
            // share is below contentCriteria. For example, with 0.003 (0.3 %), a 1000 × 1000 page
            // with 2,999 such pixels gives 0.002999 and counts as blank. A 0 × 0 bitmap makes the
            // divisor zero, which throws DivideByZeroException.
            int width = bitmap.Width;
            int height = bitmap.Height;
            var rect = new Rectangle(0, 0, width, height);

            // Locking as Format32bppArgb makes GDI+ convert any source format into 4 bytes per
            // pixel. Rows of 4-byte pixels need no padding, so stride × height covers exactly the
            // pixels.
            var data = bitmap.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);

            IntPtr ptr = data.Scan0;
            int stride = data.Stride;
            int bytesPerPixel = 4;
            int dataLength = stride * height;

            byte[] pixels = new byte[dataLength];
            Marshal.Copy(ptr, pixels, 0, dataLength);
            // The bits are released as soon as the copy is made, and the scan then works only on
            // the managed array.
            bitmap.UnlockBits(data);

            int iNotPureWhiteCounter = 0;
            int iPureWhiteCounter = 0;
            for (int i = 0; i < dataLength; i += bytesPerPixel)
            {
                // Bytes are in B, G, R, A order. Any channel below 0xFF, alpha included, counts as
                // content, so a near-white 0xFEFEFE pixel is content here.
                if (pixels[i] != 0xFF || pixels[i + 1] != 0xFF || pixels[i + 2] != 0xFF || pixels[i + 3] != 0xFF) iNotPureWhiteCounter++;
                else iPureWhiteCounter++;
            }
            if ((Convert.ToDecimal(iNotPureWhiteCounter) / Convert.ToDecimal(iPureWhiteCounter + iNotPureWhiteCounter)) < Convert.ToDecimal(contentCriteria))
                return true;
            return false;
        }

        /// <summary>
        /// The slow counterpart of IsPageBlankFast. It reads each pixel through GetPixel and uses a
        /// darkness threshold instead of exact white, and alpha is ignored.
        /// </summary>
        public static bool IsPageBlank(Bitmap bitmap, decimal contentCriteria)
        {
            int width = bitmap.Width;
            int height = bitmap.Height;
            // Pure black in grayscale is 0. Pure white is 255.
            // Pixels with any RGB component above the threshold count as light.

            int threshold = 50;

            int iNotPureWhiteCounter =0;
            int iPureWhiteCounter =0;
            for (int y=0; y<height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    // Get the color of the pixel at (x, y)
                    Color pixelColor = bitmap.GetPixel(x, y);

                    // Check if any RGB component is above the threshold
                    if (pixelColor.R > threshold || pixelColor.G > threshold || pixelColor.B > threshold)
                    {
                        // Any light channel makes the pixel background, so saturated colours such
                        // as (255, 0, 0) count as background. Only pixels with all three channels
                        // at or below 50 count as content.
                        iPureWhiteCounter++;
                    }
                    else
                        iNotPureWhiteCounter++;

                }
            }
            // In this method a pixel with every channel at or below 50 counts as content. As in
            // IsPageBlankFast, the page is blank when the content share is below contentCriteria.
            if ((Convert.ToDecimal(iNotPureWhiteCounter ) / Convert.ToDecimal(iPureWhiteCounter + iNotPureWhiteCounter)) < Convert.ToDecimal(contentCriteria))
                return true;
           return false;
        }
        public static bool IsGrayScale(Bitmap processedBitmap)
        {
            return true;
        }
        public static bool getHistogram (ref Bitmap processedBitmap,ref int[] histogram, ref string errMsg)
        {
            try
            {
                // Lock the bitmap's bits
                BitmapData bmpData = processedBitmap.LockBits(
                    new Rectangle(0, 0, processedBitmap.Width, processedBitmap.Height),
                    ImageLockMode.ReadWrite, processedBitmap.PixelFormat);

                int[] bmpBytes = new int[256]; // Histogram for 8-bit image

                processedBitmap.UnlockBits(bmpData);

                histogram = bmpBytes;
                return true;

            }
            catch (Exception exMai)

            { errMsg = "ckImgProcess.getHistogram: " + exMai.Message; return false; }
        }
        public static bool getHistogram (string filePath , ref int[] histogram, ref string errMsg)
        {
            
            try
            {
                return true;

            }
            catch (Exception exMai)
            { errMsg = "ckImgProcess.getHistogram: " + exMai.Message; return false; }


        }

        public static bool IsBitonalbytHistogram(ref Bitmap oBitmap)
        {
 string errMsg = "";
    
      
            // Obtener el histograma de la imagen
            int[] histogram = new int[256];
                 if (getHistogram(ref oBitmap, ref histogram, ref errMsg) == false)
                return false;
            // Contar los píxeles gris claro y negro
            int whitePixels = 0;
            int blackPixels = 0;

            for (int i = 0; i < histogram.Length; i++)
            {
                if (i < 16 || i > 239 ) // Valores para blanco y negro
                {
                    whitePixels += histogram[i];
                }
                else
                {                    
                    blackPixels += histogram[i];
                }
            }

            var ratio = ((double)whitePixels / (double)blackPixels);
            return ratio > 10; // Asumir que son bitonal 10 a 1 o mas
         
        }
        public static bool IsBitonalbytHistogram(string filepath )
        {
            string errMsg = "";
            // Obtener el histograma de la imagen
            int[] histogram = new int[256];
            if (getHistogram(filepath, ref histogram, ref errMsg) == false)
                return false;
            // Contar los píxeles gris claro y negro
            int whitePixels = 0;
            int blackPixels = 0;

            for (int i = 0; i < histogram.Length; i++)
            {
                if (i < (16 ) || i > 239) 
                {
                    whitePixels += histogram[i];
                }
                else
                {
                    blackPixels += histogram[i];
                }
            }

            var ratio = ((double)whitePixels / (double)blackPixels);
            return ratio > 10; // Asumir que son bitonal 10 a 1 o mas
        }
        /// <summary>
        /// Looked up once when the type initializes. A null value means no TIFF encoder is
        /// installed, which SaveEncodersFromBitmap reports as an unavailable codec. The reference
        /// comparison with encoderInfo works because both come from this one field.
        /// </summary>
        static readonly ImageCodecInfo TiffCodec = GetEncoderInfo(ImageFormat.Tiff);
        /// <summary>
        /// Null when there is no JPEG encoder. It is used only by "CompressionJpeg" and by the
        /// CompressionBest choice for non-bitonal images.
        /// </summary>
        static readonly ImageCodecInfo JpegCodec = GetEncoderInfo(ImageFormat.Jpeg);
        /// <summary>
        /// Reads a multi-page TIFF next to the given file and writes every page as a JPEG beside
        /// it. For "dir\a.pdf" it reads "dir\a1.tif" and writes "dir\a1.jpg", "dir\a2.jpg", one
        /// file per frame. It returns true only when every frame has been saved, and logs and
        /// returns false on any error.
        /// </summary>
        public static bool ExtractPagesThumbs(string ThumbsQuality, string PdfFilePath, ref string errMsg)
        {
            Image gif = null;
            FrameDimension oFrameDimension = null;
            // Generate a FrameDimension, which is required to access individual frames
            // in the multi-frame image

            try
            {

                // Read the Source MultiTif File and save each frame as a page thumbnail.

                string path = Path.GetDirectoryName(PdfFilePath) + "\\";
                // Only the file name part is used. Its extension is replaced with ".tif", and the
                // next line strips it again to append "1.tif".
                string singleTiff = path + Path.GetFileNameWithoutExtension(PdfFilePath) + ".tif";
                string sourceTif = path + Path.GetFileNameWithoutExtension(singleTiff) + "1.tif";

                int iFrame;
                int frame = 0;
                try
                {
                    // Image.FromFile keeps the TIFF open until the finally block disposes it.
                    gif = Image.FromFile(sourceTif);
                    // Frames are addressed through the image's first frame dimension, which for a
                    // TIFF holds the pages.
                    oFrameDimension = new FrameDimension(gif.FrameDimensionsList[0]);

                    iFrame = gif.GetFrameCount(oFrameDimension);
                    // iPos names the output file and frame selects the page. Both advance together
                    // from 0, so page k goes to "<name>(k+1).jpg".
                    for (int iPos = 0; iPos <= iFrame - 1; iPos++)
                    {
                        // Each page is saved as JPEG "<name><n>.jpg" with n starting at 1.
                        gif.SelectActiveFrame(oFrameDimension, frame);
                        // Saves with the default JPEG encoder settings and overwrites existing
                        // thumbnails of the same name.
                        gif.Save(path + Path.GetFileNameWithoutExtension(PdfFilePath) + (iPos + 1).ToString() + ".jpg", ImageFormat.Jpeg);
                        frame += 1;
                    }

                    return true;
                }
                catch (Exception oEx)
                {
                    // Load and save errors land here and return false before the outer catch is
                    // ever reached.
                    errMsg = "PageAddFromMultiTif: " + oEx.Message;
                    ckConfig.TrackEx(oEx, 1, "", "ExtractPagesThumbs", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckImageProcess.cs");
                    return false;
                }
                finally { if (gif != null) gif.Dispose(); oFrameDimension = null; }





            }
            catch (Exception exMain)
            {
                errMsg = exMain.Message;
                ckConfig.TrackEx(exMain, 1, "", "ExtractPagesThumbs", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckImageProcess.cs");


            }
            // Reached only after the outer catch has handled an exception from building the paths.
            return false;

        }

      
    }
}
