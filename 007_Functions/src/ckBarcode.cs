// Please, before make any changes you have to review the documentation of Barcode reader from SoftekNet.
//----------------------------------------------------
using System;
using System.Drawing;
using Functions;
using MelnoRo;
using System.IO;

/// <summary>
/// Wraps a dynamically created barcode reader object that is made once per instance and then
/// reused. Each public read method reconfigures it, scans, and publishes results through the public
/// _Result fields rather than through its return value.
/// </summary>
public class ckBarcode
{
    // Barcode reader result formats
    public dynamic oBarcode;
    /// <summary>
    /// Cleared by CreateNConfigure. Afterwards it holds either an error text or, after a read, one
    /// line per accepted barcode, each line starting with a line break.
    /// </summary>
    public string _ResultMsg;
    /// <summary>
    /// Counts only accepted barcodes, so it can be lower than the number the scan reported.
    /// </summary>
    public int _ResultNumBarcodes;
    /// <summary>
    /// The five _ResultBarcodes arrays are parallel: entry i of each describes the same barcode.
    /// All have length _ResultNumBarcodes, or are null when no barcode was accepted.
    /// </summary>
    public string[] _ResultBarcodes_Value;
    public string[] _ResultBarcodes_Type;
    public int[] _ResultBarcodes_Direction;
    public int[] _ResultBarcodes_Page;
    public Rectangle[] _ResultBarcodes_Location;

    //------------------------------------------------
    public bool CreateNConfigure(ref string errMsg, ckBarcodeConfig barcodeConfig = null)
    {
        // Returns false with errMsg set when the library is missing or creation fails. When an
        // exception is thrown it also returns false but leaves errMsg untouched, so callers may
        // copy an empty message into _ResultMsg.
        try
        {
            // Initializing some parameters
            _ResultMsg = "";
            // Results are cleared before any check, so even a failed call leaves no stale barcodes
            // from an earlier read.
            _ResultNumBarcodes = 0;
            _ResultBarcodes_Value = null;
            _ResultBarcodes_Type = null;
            _ResultBarcodes_Direction = null;
            _ResultBarcodes_Page = null;
            _ResultBarcodes_Location = null;

            // dll must exist.
            // check if it exists.
            String dllFilePath = Path.Combine(ckConfig.DralanexPathExeGet(), "SoftekBarcodeNet.dll");
            // The library file is checked on every call, including when oBarcode already exists.
            if (!File.Exists(dllFilePath))
            {
                errMsg = "Barcode dll not found " + dllFilePath;
                return false;
            }
            // Creation of Barcode reader obkject
            // Check if Barcode object has been assigned or it still has NULL value
            if (oBarcode == null)
            {
                // Dynamically create Softek BARCODE READER .Net COM-Visible instance
                oBarcode = DllBarcodeReader821.CreateBarcodeObj();

                // Barcode object could not be created       
                if (oBarcode == null)
                {
                    errMsg = "Barcode object could not be created!";
                    return false;
                }
            }
            // Configuration of Barcode object
            // Save barcode object with selected settings
            if (barcodeConfig == null)
                barcodeConfig = new ckBarcodeConfig();
            // Every option is copied on each call because oBarcode is reused across calls. With a
            // null config, a fresh ckBarcodeConfig supplies the values.
            oBarcode.DatabarOptions = barcodeConfig._DatabarOptions;
            oBarcode.MultipleRead = barcodeConfig._MultipleRead;
            oBarcode.NoiseReduction = barcodeConfig._NoiseReduction;
            oBarcode.QuietZoneSize = barcodeConfig._QuietZoneSize;
            oBarcode.LineJump = barcodeConfig._LineJump;
            oBarcode.ScanDirection = barcodeConfig._ScanDirection;
            oBarcode.SkewTolerance = barcodeConfig._SkewTolerance;
            oBarcode.ColorProcessingLevel = barcodeConfig._ColorProcessingLevel;
            oBarcode.MinLength = barcodeConfig._MinLength;
            oBarcode.MaxLength = barcodeConfig._MaxLength;
            oBarcode.ExtendedCode39 = barcodeConfig._ExtendedCode39;
            oBarcode.Pattern = barcodeConfig._CodePattern;
            oBarcode.ReadNumeric = barcodeConfig._ReadNumeric;
            oBarcode.MedianFilter = barcodeConfig._MedianFilter;
            oBarcode.MinSpaceBarWidth = barcodeConfig._MinSpaceBarWidth;
            // Enable BarCode Reader Settings
            // Must Enable if you want to read this Barcode
            oBarcode.ReadCode128 = barcodeConfig._Barcode128;
            oBarcode.ReadCode25 = barcodeConfig._Barcode25;
            oBarcode.ReadCode39 = barcodeConfig._Barcode39;
            oBarcode.ReadCodabar = barcodeConfig._BarcodeCodabar;
            oBarcode.ReadDatabar = barcodeConfig._BarcodeDatabar;
            oBarcode.ReadDataMatrix = barcodeConfig._BarcodeDataMatrix;
            oBarcode.ReadEAN13 = barcodeConfig._BarcodeEAN13;
            oBarcode.ReadEAN8 = barcodeConfig._BarcodeEAN8;
            oBarcode.ReadMicroPDF417 = barcodeConfig._BarcodeMicroPDF417;
            oBarcode.ReadPDF417 = barcodeConfig._BarcodePDF417e;
            oBarcode.ReadUPCA = barcodeConfig._BarcodeUPCA;
            oBarcode.ReadUPCE = barcodeConfig._BarcodeUPCE;
            oBarcode.ReadQRCode = barcodeConfig._BarcodeQR;
            oBarcode.ReadPatchCodes = barcodeConfig._PatchCodes;
            // Unlike the other read flags, this setting is passed as an integer, 1 or 0.
            oBarcode.ReportUnreadBarcodes = barcodeConfig._BarcodeUnread == true ? 1 : 0;

            // initialiting special features of barcode components
            oBarcode.ConvertPDFToTIF = false;
            // These three are reset on every configure because BarcodeSoftekReadFromFile,
            // BarcodeSoftekReadFromImageParams and BarcodeSoftekPdf2Tif switch them on. Without
            // the reset, the reused object would keep PDF to TIF conversion or image-only mode for
            // the next read.
            oBarcode.TifSplitPath = "";
            oBarcode.PdfImageOnly = false;
        }
        catch (Exception ex)
        {
            // Process the error message...
            Functions.ckConfig.TrackEx(ex);
            return false;
        }
        return true;
    }
    //------------------------------------     
    public bool BarcodeSoftekReadFromImageParams(String PDFFilePath, Bitmap image, String sBarcodeList = "",
        int iDatabarOptions = 255, bool bMultipleRead = true, int iNoiseReduction = 0, int iQuietZoneSize = 0, int iLineJump = 1,
        int iScanDirection = 0x01 + 0x02 + 0x04 + 0x08, int iSkewTolerance = 0, int iColorProcessingLevel = 2, int iMinLength = 1, int iMaxLength = 999,
        bool bExtendedCode39 = true, bool bReadNumeric = false, String sPattern = "", int iMinSpaceBarWidth = 0, bool bMedianFilter = false)
    {
        try
        {
            // Checking barcode object is created and configured
            String errMsg = "";
            // Wrapping in commas and upper-casing makes each test below a whole-token match. For
            // example "code128,qrcode" becomes ",CODE128,QRCODE,", which contains ",CODE128," and
            // ",QRCODE,". Spaces around commas break matching, since "CODE128, QRCODE" yields ",
            // QRCODE,". An empty list gives ",," and enables no symbology, and ",PDF417," is not
            // found inside ",PDF417E,".
            sBarcodeList = ("," + sBarcodeList + ",").ToUpper();
            ckBarcodeConfig barcodeConfig = new ckBarcodeConfig();
            barcodeConfig._Barcode128 = (sBarcodeList.Contains(",CODE128,"));
            barcodeConfig._Barcode25 = (sBarcodeList.Contains(",CODE25,"));
            barcodeConfig._Barcode39 = (sBarcodeList.Contains(",CODE39,"));
            barcodeConfig._BarcodeCodabar = (sBarcodeList.Contains(",CODABAR,"));
            barcodeConfig._BarcodeDatabar = (sBarcodeList.Contains(",DATABAR,"));
            barcodeConfig._BarcodeDataMatrix = (sBarcodeList.Contains(",DATAMATRIX,"));
            barcodeConfig._BarcodeEAN13 = (sBarcodeList.Contains(",EAN13,"));
            barcodeConfig._BarcodeEAN8 = (sBarcodeList.Contains(",EAN8,"));
            barcodeConfig._BarcodeMicroPDF417 = (sBarcodeList.Contains(",PDF417,"));
            barcodeConfig._BarcodePDF417e = (sBarcodeList.Contains(",PDF417E,"));
            barcodeConfig._BarcodeUPCA = (sBarcodeList.Contains(",UPCA,"));
            barcodeConfig._BarcodeUPCE = (sBarcodeList.Contains(",UPCE,"));
            barcodeConfig._BarcodeQR = (sBarcodeList.Contains(",QRCODE,"));
            barcodeConfig._PatchCodes = (sBarcodeList.Contains(",PATCHCODES,"));
            barcodeConfig._BarcodeUnread = (sBarcodeList.Contains(",UNREAD,"));
            // The remaining parameters are copied unchanged. The default iScanDirection of 0x01 +
            // 0x02 + 0x04 + 0x08 adds up to 15, combining four separate bits.
            barcodeConfig._DatabarOptions = iDatabarOptions;
            barcodeConfig._MultipleRead = bMultipleRead;
            barcodeConfig._NoiseReduction = iNoiseReduction;
            barcodeConfig._QuietZoneSize = iQuietZoneSize;
            barcodeConfig._LineJump = iLineJump;
            barcodeConfig._ScanDirection = iScanDirection;
            barcodeConfig._SkewTolerance = iSkewTolerance;
            barcodeConfig._ColorProcessingLevel = iColorProcessingLevel;
            barcodeConfig._MinLength = iMinLength;
            barcodeConfig._MaxLength = iMaxLength;
            barcodeConfig._ExtendedCode39 = bExtendedCode39;
            barcodeConfig._ReadNumeric = bReadNumeric;
            barcodeConfig._CodePattern = sPattern;
            barcodeConfig._MinSpaceBarWidth = iMinSpaceBarWidth;
            barcodeConfig._MedianFilter = bMedianFilter;
            // On failure the configure message is published in _ResultMsg. On success _ResultMsg
            // has just been cleared, so BarcodeSoftekAnalyzeResults starts from an empty message.
            if (!CreateNConfigure(ref errMsg, barcodeConfig))
            {
                _ResultMsg = errMsg;
                return false;
            }

            // ...and read barcodes from image
            int iBarFound;
            // The path is used only when that file exists and no bitmap is given. In every other
            // case the bitmap is scanned, so a supplied image takes precedence over a valid path.
            if (File.Exists(PDFFilePath) && (image == null))
            {
                // Set after CreateNConfigure because configuring resets it to false.
                oBarcode.PdfImageOnly = true;
                iBarFound = oBarcode.ScanBarCode(PDFFilePath);
            }
            else
            {
                iBarFound = oBarcode.ScanBarCodeFromBitmap(image);
            }

            // Read Barcodes and Save to Collection class
            return BarcodeSoftekAnalyzeResults(iBarFound);
        }
        catch (Exception exc)
        {
            // Exceptions from configuring, scanning or any of the dynamic calls land here. The
            // prefix shows which entry point failed.
            _ResultMsg = "BarcodeReadingParams: " + exc.Message;
            Functions.ckConfig.TrackEx(exc);
            return false;
        }
    }
    //---------------------------    
    public bool BarcodeSoftekReadFromImage(ref Bitmap image, ckBarcodeConfig oBarcodeConfig)
    {
        // Input parameter is image file
        try
        {
            // Checking barcode object is created and configured
            String errMsg = "";
            // A null oBarcodeConfig is allowed; CreateNConfigure then uses a default
            // ckBarcodeConfig.
            if (!CreateNConfigure(ref errMsg, oBarcodeConfig))
            {
                _ResultMsg = errMsg;
                return false;
            }

            // ...and read barcodes from image.
            int iBarFound = oBarcode.ScanBarCodeFromBitmap(image);

            // Read Barcodes and Save to collection
            return BarcodeSoftekAnalyzeResults(iBarFound);
        }
        catch (Exception exc)
        {
            _ResultMsg = "BarcodeReadingFromImage: " + exc.Message;
            Functions.ckConfig.TrackEx(exc);
            return false;
        }
    }
    //---------------------------    
    public bool BarcodeSoftekReadFromFile(ref String filePath, ckBarcodeConfig oBarcodeConfig)
    {
        try
        {
            String errMsg = "";
            // Same configure-then-scan sequence as BarcodeSoftekReadFromImage. Here PdfImageOnly
            // is switched on after configuring, and the path is passed to ScanBarCode instead of a
            // bitmap.
            if (!CreateNConfigure(ref errMsg, oBarcodeConfig))
            {
                _ResultMsg = errMsg;
                return false;
            }

            // Read barcodes from image
            oBarcode.PdfImageOnly = true;

            // Reading oBarcode from File
            int iBarFound = oBarcode.ScanBarCode(filePath);
            // Read Barcodes and Save to collection
            return BarcodeSoftekAnalyzeResults(iBarFound);
        }
        catch (Exception exc)
        {
            _ResultMsg = "BarcodeReadingFile: " + exc.Message;
            Functions.ckConfig.TrackEx(exc);
            return false;
        }
    }
    //---------------------------   
    public bool BarcodeSoftekAnalyzeResults(int nBarCodes)
    {
        // nBarCodes is the scan's return value: a negative number is a failure code, and zero or
        // more is the number of barcodes found, which are read back by one-based index.
        try
        {
            // Initializing some parameters
            _ResultNumBarcodes = 0;
            // Only the count and arrays are cleared here, not _ResultMsg, so the lines built below
            // append to whatever text it already holds. The read methods rely on CreateNConfigure
            // having emptied it first.
            _ResultBarcodes_Value = null;
            _ResultBarcodes_Type = null;
            _ResultBarcodes_Direction = null;
            _ResultBarcodes_Page = null;
            _ResultBarcodes_Location = null;
            // no valid license
            if (nBarCodes <= -6)
            {
                // Codes of -6 and below get the first localized text with no number. Codes -1 to
                // -5 fall to the next branch, which appends the code: -3 gives
                // ThBarcodeReaderText2 followed by "-3".
                _ResultMsg =
            MelnoRo.Localizations.ckLocalizations.ThBarcodeReaderText1;
                return false;
            }
            // return error code
            else if (nBarCodes < 0) // function failed.
            {
                _ResultMsg =
                    MelnoRo.Localizations.ckLocalizations.ThBarcodeReaderText2 + nBarCodes.ToString();
                return false;
            }
            // barcode successfully found.
            // read barcodes from all forms
            for (int iCountBar = 1; iCountBar <= nBarCodes; iCountBar++)
            {
                // Indexes run from 1 to nBarCodes inclusive. With nBarCodes of 0 the loop does not
                // run, the arrays stay null and the method returns false.
                String readBarCode = oBarcode.GetBarString(iCountBar);
                // Ignorar barras vacías
                if (string.IsNullOrWhiteSpace(readBarCode))
                {
                    // Blank values are logged at level 3 with their type and then skipped. For
                    // example, with 3 found and #2 blank, the arrays end up holding #1 and #3 at
                    // indexes 0 and 1.
                    ckConfig.TrackLog("ckBarcode", 3,
                        string.Format("BarcodeRead: Código #{0} descartado: tipo={1}, valor vacío", iCountBar, oBarcode.GetBarStringType(iCountBar)));
                    continue;
                }
                _ResultNumBarcodes++;
                // All five arrays grow by one together so they stay parallel. Array.Resize on a
                // null array creates a new array of the given length.
                Array.Resize(ref _ResultBarcodes_Value, _ResultNumBarcodes);
                Array.Resize(ref _ResultBarcodes_Type, _ResultNumBarcodes);
                Array.Resize(ref _ResultBarcodes_Direction, _ResultNumBarcodes);
                Array.Resize(ref _ResultBarcodes_Page, _ResultNumBarcodes);
                Array.Resize(ref _ResultBarcodes_Location, _ResultNumBarcodes);

                _ResultBarcodes_Value[_ResultNumBarcodes - 1] = readBarCode;
                // GS1-128 results are reported under the CODE128 type name.
                _ResultBarcodes_Type[_ResultNumBarcodes - 1] = oBarcode.GetBarStringType(iCountBar).ToString().Replace("GS1-128", "CODE128");
                _ResultBarcodes_Direction[_ResultNumBarcodes - 1] = oBarcode.GetBarStringDirection(iCountBar);
                _ResultBarcodes_Page[_ResultNumBarcodes - 1] = oBarcode.GetBarStringPage(iCountBar);
                _ResultBarcodes_Location[_ResultNumBarcodes - 1] = oBarcode.GetBarStringRect(iCountBar); // Left,Top,Width,Height 
                // Type CODE39 with value ABC appends a line break followed by "CODE39 :ABC".
                _ResultMsg = _ResultMsg + System.Environment.NewLine + _ResultBarcodes_Type[_ResultNumBarcodes - 1] + " :" + readBarCode;
            }
            // here we have a collection of readed barcodes.
            if (_ResultNumBarcodes > 0)
                return true;
            else
                return false;
        }
        catch (Exception exc)
        {
            // Any exception discards the accumulated message text, though arrays filled before the
            // failure stay as they are.
            _ResultMsg = "ExtractingResults: " + exc.Message;
            Functions.ckConfig.TrackEx(exc);
            return false;
        }
    }
    //---------------------------       
    public bool BarcodeSoftekPdf2Tif(String PDFPath, String TIFPath, String ThumbsQuality)
    {
        try
        {
            // Checking barcode object is created and configured
            String errMsg = "";
            // Uses the default configuration, since this call converts pages rather than reading
            // barcodes.
            ckBarcodeConfig barcodeConfig = new ckBarcodeConfig();
            if (!CreateNConfigure(ref errMsg, barcodeConfig))
            {
                _ResultMsg = errMsg;
                return false;
            }
            // asignar el path y deschabilitar lectura.
            oBarcode.TifSplitPath = TIFPath;
            oBarcode.ConvertPDFToTIF = true; // activar la conversion de pdf a tif. NO LEE BARCODES
            // PNG choices use 8 bits per pixel and TIF choices use 1, at the DPI in the name; for
            // example "TIF075" gives 75 DPI at 1 bit. Any unlisted text falls back to 300 DPI at 8
            // bits.
            switch (ThumbsQuality)
            {
                case "PNG600":
                    oBarcode.pdfdpi = 600;
                    oBarcode.pdfbpp = 8;
                    break;
                case "PNG300":
                    oBarcode.pdfdpi = 300;
                    oBarcode.pdfbpp = 8;
                    break;
                case "PNG200":
                    oBarcode.pdfdpi = 200;
                    oBarcode.pdfbpp = 8;
                    break;
                case "PNG150":
                    oBarcode.pdfdpi = 150;
                    oBarcode.pdfbpp = 8;
                    break;
                case "TIF600":
                    oBarcode.pdfdpi = 600;
                    oBarcode.pdfbpp = 1;
                    break;
                case "TIF300":
                    oBarcode.pdfdpi = 300;
                    oBarcode.pdfbpp = 1;
                    break;
                case "TIF200":
                    oBarcode.pdfdpi = 200;
                    oBarcode.pdfbpp = 1;
                    break;
                case "TIF150":
                    oBarcode.pdfdpi = 150;
                    oBarcode.pdfbpp = 1;
                    break;
                case "TIF075":
                    oBarcode.pdfdpi = 75;
                    oBarcode.pdfbpp = 1;
                    break;
                case "ONEIMAGE":
                    // This case sets neither pdfdpi nor pdfbpp, and CreateNConfigure never resets
                    // them. Values from an earlier call on this instance therefore stay in effect.
                    oBarcode.PdfImageOnly = true;
                    break;
                default:
                    {
                        oBarcode.pdfdpi = 300;
                        oBarcode.pdfbpp = 8;
                        break;
                    }
            }
            // The scan's return value is ignored here.
            oBarcode.ScanBarCode(PDFPath);
            // Success is judged only by a first page file named after TIFPath plus "1.tif" in
            // TIFPath's folder, or the PDF's folder when TIFPath has none; e.g. PDFPath
            // "C:\in\a.pdf" and TIFPath "out.tif" checks "C:\in\out1.tif". PNG output would not match this name.
            return File.Exists((string.IsNullOrEmpty(Path.GetDirectoryName(TIFPath)) ? Path.GetDirectoryName(PDFPath) : Path.GetDirectoryName(TIFPath)) + "\\" + Path.GetFileNameWithoutExtension(TIFPath) + "1.tif");
        }
        catch (Exception exc)
        {
            // On an exception the result is false even if some pages were already written.
            _ResultMsg = "BarcodeSoftekPDF2TIF: " + exc.Message;
            Functions.ckConfig.TrackEx(exc);
            return false;
        }
    }
}
