/*
 * Loads a barcode reader assembly from the application's executable folder at run time and creates
 * its reader type through reflection, holding the instance as dynamic so no compile-time reference
 * is needed. Every path through both methods returns false.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using Functions;
using DraviVo.ThImgOps;

namespace MelnoRo.Extraction
{
    public class ckBarcodeDyna
    {
        public static bool ReadQRFromImage(Bitmap Image, List<string> sResult, ref string errMsg)
        {
            try
            {
                string sPath = Path.Combine(ckConfig.DralanexPathExeGet(), "Vintasoft.Barcode.dll");
                dynamic barcodeReader2;
                // A missing DLL sets errMsg and returns without logging; load or creation failures
                // go to the catch below, which logs but leaves errMsg unchanged.
                if (File.Exists(sPath))
                {
                    Type objSdkRoot2 = Assembly.LoadFrom(sPath).GetType("Dynamsoft.Barcode.BarcodeReader");
                    barcodeReader2 = Activator.CreateInstance(objSdkRoot2);
                }
                else
                {
                    errMsg = "Dll not found";
                    return false;
                }
                barcodeReader2.LicenseKeys = "YOUR_LICENSE_KEY";
                return false;
            }
            catch (Exception ex)
            {
                ThGdip.DralanexTrackLog("DRALANEX", "ckBarcodeDyna.ReadQRFromImage", 1, 1, ex.Message);
                return false;
            }
        }

        public static bool ReadQRFromFile(string docPath, List<string> sResult, ref string errMsg)
        {
            return false;
        }
    }
}
