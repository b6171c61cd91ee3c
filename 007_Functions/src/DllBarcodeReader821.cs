/*
 * Creates and configures a SoftekBarcodeNet BarcodeReader with a license key and PDF image
 * options; any exception is logged and yields null.
 */
using System;

public class DllBarcodeReader821
{
    public static Object CreateBarcodeObj()
    {
        try
        {
            SoftekBarcodeNet.BarcodeReader BarcodeObj = new SoftekBarcodeNet.BarcodeReader();
            BarcodeObj.LicenseKey = "YOUR_SOFTEK_LICENSE_KEY";
            BarcodeObj.PdfImageOnly = false;
            BarcodeObj.PdfImageRasterOptions = SoftekBarcodeNet.PdfImageRasterOptions_e.Direct;
            return BarcodeObj;
        }
        catch (Exception ex)
        {
            Functions.ckConfig.TrackEx(ex);
            return null;
        }
    }
}
