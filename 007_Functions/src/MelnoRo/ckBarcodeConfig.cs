/*
 * Holds barcode-reading settings as public mutable fields with inline defaults, so a new instance
 * starts with multiple reads on, lengths 1 to 999, line jump 1 and every symbology flag off.
 * Nothing here reads or checks the fields; consumers read them directly.
 */
namespace MelnoRo
{
    public class ckBarcodeConfig
    {
        public int _NoiseReduction;

        public int _QuietZoneSize;

        public int _SkewTolerance;

        public int _MinSpaceBarWidth;

        public int _DatabarOptions = 255;

        public bool _MedianFilter;

        public bool _MultipleRead = true;

        public bool _ReadNumeric;

        public int _LineJump = 1;

        public int _ScanDirection = 15;

        public int _ColorProcessingLevel = 2;

        public int _MinLength = 1;

        public int _MaxLength = 999;

        public bool _Barcode128;

        public bool _Barcode25;

        public bool _Barcode39;

        public bool _BarcodeCodabar;

        public bool _BarcodeDatabar;

        public bool _BarcodeDataMatrix;

        public bool _BarcodeEAN13;

        public bool _BarcodeEAN8;

        public bool _BarcodeMicroPDF417;

        public bool _BarcodePDF417e;

        public bool _BarcodeUPCA;

        public bool _BarcodeUPCE;

        public bool _BarcodeQR;

        public bool _BarcodePDF417a;

        public bool _BarcodeUnread;

        public bool _PatchCodes;

        public bool bBarcodeNeeded;

        public bool _ExtendedCode39 = true;

        /// <summary>
        /// Starts as an empty string rather than null, so readers get a non-null value unless it is
        /// reassigned.
        /// </summary>
        public string _CodePattern = "";
    }
}
