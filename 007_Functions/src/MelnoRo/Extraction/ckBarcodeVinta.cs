/*
 * Reads barcodes from a bitmap through a barcode DLL that is loaded at run time and driven
 * entirely through reflection and dynamic calls, so the project needs no compile-time reference to
 * it. ReadQRFromImage finds the DLL in the executable directory, checks a static setting and
 * registers the reader. It then turns a comma-separated list of type names into one combined flags
 * value, configures a reader with it and adds the first decoded value to the caller's list.
 * Failures come back as false: a missing or unavailable DLL also sets a message in errMsg, and
 * exceptions are logged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Functions;
using System.Drawing;
using System.IO;
using Microsoft.VisualBasic.FileIO;

namespace MelnoRo.Extraction
{
    /// <summary>
    /// Holds only static methods and keeps no state between calls, so the DLL is located, loaded
    /// and registered again on every image read.
    /// </summary>
    public class ckBarcodeVinta
    {


        /// <summary>
        /// Returns true once a read has run, whether or not a barcode was found. A decoded value is
        /// added only when the reader returns at least one result. sBarcodeList is a
        /// comma-separated list of keywords such as QRCODE or CODE25. Matching is case-sensitive
        /// and exact per entry, so "qrcode" or " QRCODE" with a leading space selects nothing.
        /// sResult must be non-null; it is appended to, not cleared.
        /// </summary>
        public static bool ReadQRFromImage(Bitmap Image, String sBarcodeList, List<string> sResult, ref string errMsg)
        {                 

        try
            {                              
                // The DLL is looked for only in the directory this config call returns; no other
                // search path is tried.
                String sDirExe = ckConfig.DralanexPathExeGet();
                String sDllFileName = Path.Combine(sDirExe, "Vintasoft.Barcode.dll");


                // Records whether any type has been selected yet, so the first match replaces the
                // seed in firstBarcode instead of being ORed into it.
                bool bScanBarcodeTypes = false;


                // If the file is absent, control skips to the "Dll not found" return below.
                if(File.Exists(sDllFileName))
                    {
                                
                    var dllFile = Assembly.LoadFrom(sDllFileName);
                    
                    // Assembly.GetType returns null for a name the assembly lacks, and the next
                    // line would then throw a NullReferenceException, which the handler at the end
                    // logs.
                    Type tBarcodeGlobalSettings = dllFile.GetType("Vintasoft.Barcode.BarcodeGlobalSettings");

                    // ServerName is read as a static property, so the object passed to GetValue
                    // plays no part in the lookup. A null value stops the method before any
                    // registration or reading happens.
                    String sServerName = (String)tBarcodeGlobalSettings.GetProperty("ServerName").GetValue(dllFile);

                    if (sServerName == null)
                    {
                        errMsg = "Dll not available in desktop";
                        return false;
                    }


                    // The registration method is found by name and its arguments are built by
                    // parameter name below, so values land correctly whatever order the DLL
                    // declares the parameters in.
                    MethodInfo registerBarcodeReader = tBarcodeGlobalSettings.GetMethod("RegisterBarcodeReader");

                    var iParams = registerBarcodeReader.GetParameters().Length;

                    // Slots for parameters whose names match no case below stay null and are
                    // passed as null to Invoke.
                    object[] parametersArray = new object[iParams];

                    var i = 0;
                    // i follows the position of par in the parameter list, so each value goes into
                    // the slot at that parameter's declared position.
                    foreach (var par in registerBarcodeReader.GetParameters())
                    {
                        switch (par.Name)
                        {
                            case "user":
                                parametersArray[i] = "Sample Licensee (Servers)";
                            break;
                            case "Servers":
                                parametersArray[i] = "licensee@company.example";
                                break;
                            case "email":
                                parametersArray[i] = "licensee@company.example";
                                break;
                            case "expirationDate":
                                parametersArray[i] = "2021-09-26";
                            break;
                            case "regCode":
                                parametersArray[i] = "<REGISTRATION_CODE>";
                            break;

                        }

                        i++;
                    }

                    // Any exception thrown inside the registration surfaces here wrapped in a
                    // TargetInvocationException, so the logged ex.Message is the wrapper's
                    // message, not the inner one.
                    registerBarcodeReader.Invoke(dllFile, parametersArray);


                    Type tBarcodeReader = dllFile.GetType("Vintasoft.Barcode.BarcodeReader");
                    // The reader and settings are held as dynamic so their properties and
                    // ReadBarcodes can be called without compile-time types; a member name the DLL
                    // lacks fails only at run time, with an exception caught below.
                    dynamic barcodeReader = Activator.CreateInstance(tBarcodeReader);

                    Type tReaderSettings = dllFile.GetType("Vintasoft.Barcode.ReaderSettings");
                    dynamic settings = Activator.CreateInstance(tReaderSettings);

                    Type tBarcodeType = dllFile.GetType("Vintasoft.Barcode.BarcodeType");

                    // Wrapping the list in commas lets every entry, the first and last included,
                    // be matched as ",NAME,". For example "QRCODE,CODE25" becomes
                    // ",QRCODE,CODE25,", which selects QR, Standard2of5 and Interleaved2of5 but
                    // would not match a probe such as ",CODE2,". The reassignment is local to this
                    // call.
                    sBarcodeList = "," + sBarcodeList + ",";

                    // Seed used only if no keyword matches; ScanBarcodeTypes then receives the
                    // first element Enum.GetValues returns for this enum rather than an empty set.
                    dynamic firstBarcode = Enum.GetValues(tBarcodeType).GetValue(0);

                    // Visits every member of the DLL's barcode-type enum and decides by member
                    // name whether the caller's list asked for it; members not named in the switch
                    // are never selected.
                    foreach (var enumVall in Enum.GetValues(tBarcodeType))
                    {
                        bool bAdd = false;

                        // Some keywords select several members: CODE25 selects both 2-of-5
                        // variants, PDF417 selects PDF417, PDF417Compact and MicroPDF417, and
                        // RSS14Stacked selects both stacked RSS types. Keywords also differ in
                        // case from one another (QRCODE and DATAMATRIX against Aztec and Telepen),
                        // and each must be written exactly as checked here.
                        switch (Enum.GetName(tBarcodeType, enumVall))
                        {

                            

                         case "Code11":
                                if (sBarcodeList.Contains(",CODE11,"))
                                    bAdd = true;
                                break;

                            case "Code128":
                                if (sBarcodeList.Contains(",CODE128,"))
                                    bAdd = true;
                                break;

                            case "Codabar":
                                if (sBarcodeList.Contains(",CODABAR,"))
                                    bAdd = true;
                                break;

                            case "Standard2of5":
                                if (sBarcodeList.Contains(",CODE25,"))
                                    bAdd = true;
                                break;

                            case "Interleaved2of5":
                                if (sBarcodeList.Contains(",CODE25,"))
                                    bAdd = true;
                                break;

                            case "Code39":
                                if (sBarcodeList.Contains(",CODE39,"))
                                    bAdd = true;
                                break;

                            case "Code93":
                                if (sBarcodeList.Contains(",CODE93,"))
                                    bAdd = true;
                                break;

                            case "RSS14Stacked":
                                if (sBarcodeList.Contains(",RSS14Stacked,"))
                                    bAdd = true;
                                break;

                            case "RSSExpandedStacked":
                                if (sBarcodeList.Contains(",RSS14Stacked,"))
                                    bAdd = true;
                                break;

                            case "UPCE":
                                if (sBarcodeList.Contains(",UPCE,"))
                                    bAdd = true;
                                break;

                            case "Telepen":
                                if (sBarcodeList.Contains(",Telepen,"))
                                    bAdd = true;
                                break;

                            case "Postnet":
                                if (sBarcodeList.Contains(",Postnet,"))
                                    bAdd = true;
                                break;

                            case "Planet":
                                if (sBarcodeList.Contains(",Planet,"))
                                    bAdd = true;
                                break;

                            case "RoyalMail":
                                if (sBarcodeList.Contains(",RoyalMail,"))
                                    bAdd = true;
                                break;

                            case "AustralianPost":
                                if (sBarcodeList.Contains(",AustralianPost,"))
                                    bAdd = true;
                                break;

                            case "PatchCode":
                                if (sBarcodeList.Contains(",PATCHCODES,"))
                                    bAdd = true;
                                break;

                            case "PDF417":
                                if (sBarcodeList.Contains(",PDF417,"))
                                    bAdd = true;
                                break;

                            case "PDF417Compact":
                                if (sBarcodeList.Contains(",PDF417,"))
                                    bAdd = true;
                                break;


                            case "EAN13":
                                if (sBarcodeList.Contains(",EAN13,"))
                                    bAdd = true;
                                break;

                            case "EAN8":
                                if (sBarcodeList.Contains(",EAN8,"))
                                    bAdd = true;
                                break;

                            case "UPCA":
                                if (sBarcodeList.Contains(",UPCA,"))
                                    bAdd = true;
                                break;

                            case "Plus5":
                                if (sBarcodeList.Contains(",Plus5,"))
                                    bAdd = true;
                                break;

                            case "UPCEPlus5":
                                if (sBarcodeList.Contains(",UPCEPlus5,"))
                                    bAdd = true;
                                break;

                            case "EAN13Plus5":
                                if (sBarcodeList.Contains(",EAN13Plus5,"))
                                    bAdd = true;
                                break;

                            case "EAN8Plus5":
                                if (sBarcodeList.Contains(",EAN8Plus5,"))
                                    bAdd = true;
                                break;

                            case "UPCAPlus5":
                                if (sBarcodeList.Contains(",UPCAPlus5,"))
                                    bAdd = true;
                                break;

                            case "Plus2":
                                if (sBarcodeList.Contains(",Plus2,"))
                                    bAdd = true;
                                break;

                            case "UPCEPlus2":
                                if (sBarcodeList.Contains(",UPCEPlus2,"))
                                    bAdd = true;
                                break;

                            case "EAN13Plus2":
                                if (sBarcodeList.Contains(",EAN13Plus2,"))
                                    bAdd = true;
                                break;

                            case "EAN8Plus2":
                                if (sBarcodeList.Contains(",EAN8Plus2,"))
                                    bAdd = true;
                                break;

                            case "UPCAPlus2":
                                if (sBarcodeList.Contains(",UPCAPlus2,"))
                                    bAdd = true;
                                break;

                            case "DataMatrix":
                                if (sBarcodeList.Contains(",DATAMATRIX,"))
                                    bAdd = true;
                                break;

                            case "QR":
                                if (sBarcodeList.Contains(",QRCODE,"))
                                    bAdd = true;
                                break;

                            case "IntelligentMail":
                                if (sBarcodeList.Contains(",IntelligentMail,"))
                                    bAdd = true;
                                break;

                            case "RSS14":
                                if (sBarcodeList.Contains(",RSS14,"))
                                    bAdd = true;
                                break;

                            case "RSSLimited":
                                if (sBarcodeList.Contains(",RSSLimited,"))
                                    bAdd = true;
                                break;

                            case "RSSExpanded":
                                if (sBarcodeList.Contains(",RSSExpanded,"))
                                    bAdd = true;
                                break;

                            case "Aztec":
                                if (sBarcodeList.Contains(",Aztec,"))
                                    bAdd = true;
                                break;

                            case "Pharmacode":
                                if (sBarcodeList.Contains(",Pharmacode,"))
                                    bAdd = true;
                                break;

                            case "MSI":
                                if (sBarcodeList.Contains(",MSI,"))
                                    bAdd = true;
                                break;

                            case "UnknownLinear":
                                if (sBarcodeList.Contains(",UnknownLinear,"))
                                    bAdd = true;
                                break;

                            case "MicroQR":
                                if (sBarcodeList.Contains(",MicroQR,"))
                                    bAdd = true;
                                break;

                            case "MaxiCode":
                                if (sBarcodeList.Contains(",MaxiCode,"))
                                    bAdd = true;
                                break;

                            case "DutchKIX":
                                if (sBarcodeList.Contains(",DutchKIX,"))
                                    bAdd = true;
                                break;

                            case "MicroPDF417":
                                if (sBarcodeList.Contains(",PDF417,"))
                                    bAdd = true;
                                break;

                            case "Mailmark4StateC":
                                if (sBarcodeList.Contains(",Mailmark4StateC,"))
                                    bAdd = true;
                                break;

                            case "Mailmark4StateL":
                                if (sBarcodeList.Contains(",Mailmark4StateL,"))
                                    bAdd = true;
                                break;


                            case "IATA2of5":
                                if (sBarcodeList.Contains(",IATA2of5,"))
                                    bAdd = true;
                                break;

                            case "Matrix2of5":
                                if (sBarcodeList.Contains(",Matrix2of5,"))
                                    bAdd = true;
                                break;

                            case "Code16K":
                                if (sBarcodeList.Contains(",Code16K,"))
                                    bAdd = true;
                                break;

                            case "HanXinCode":
                                if (sBarcodeList.Contains(",HanXinCode,"))
                                    bAdd = true;
                                break;

                            case "DotCode":
                                if (sBarcodeList.Contains(",DotCode,"))
                                    bAdd = true;
                                break;

                        }

                        // Selected members are combined with a bitwise OR, treating the enum as
                        // flags. With ",QRCODE,DATAMATRIX," the first match replaces the seed and
                        // the second is ORed onto it, giving a value with both members set; the OR
                        // order does not change the result.
                        if (bAdd)
                        {
                            // Overwriting on the first match keeps the seed value from being
                            // carried into the final set.
                            if (!bScanBarcodeTypes)
                            {
                                firstBarcode = enumVall;
                                bScanBarcodeTypes = true;
                            }
                            else
                                firstBarcode = firstBarcode | enumVall;
                        }


                    }
                    // Settings are filled after the type loop so ScanBarcodeTypes gets the
                    // complete combined value. The settings object is attached to the reader only
                    // after all its properties are set.
                    settings.AutomaticRecognition = true;
                    settings.ScanBarcodeTypes = firstBarcode;
                    // These fixed tuning values apply to every call; none of them comes from the
                    // caller.
                    settings.ThresholdIterations = 8;
                    settings.MinConfidence = 95;
                    settings.RemovePeas = true;
                    settings.SearchQRModel1Barcodes = true;
                    settings.SearchDistortedDataMatrixBarcodes = true;
                    barcodeReader.Settings = settings;


                    // The caller's bitmap is passed straight to the reader. The result is dynamic,
                    // so Length and Value are resolved at run time.
                    var result = barcodeReader.ReadBarcodes(Image);
                    // Only the first result is kept even when several barcodes are decoded. A null
                    // or empty result leaves sResult unchanged and the method still returns true.
                    if(result != null && result.Length > 0)
                    {
                        sResult.Add(result[0].Value);
                    }

                    return true;
                }


                // Reached only when the DLL file does not exist at the expected path.
                errMsg = "Dll not found";
                return false;

            }
            catch (Exception ex)
            {
                // Exceptions from loading, reflection, registration or reading all end here. The
                // message is logged with the class and method name at error level, errMsg is left
                // as the caller passed it, and false is returned.
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckBarcodeVinta.ReadQRFromImage", (int)DraviVo.ckOCR.ThLogLevel.ERRORS, (int)DraviVo.ckOCR.ThLogLevel.ERRORS, ex.Message);
                return false;
            }

        }



        public static bool ReadQRFromFile(string docPath, List<string> sResult, ref string errMsg)
        {

            return false;

        }



    }
}
