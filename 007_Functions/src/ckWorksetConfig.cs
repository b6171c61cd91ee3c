/*
 * Loads a workset's scanning, validation, export and capture parameters from an instruction
 * key/value section, and field definitions from a fields section, into the public fields of one
 * mutable object. The name overload builds the XML path. The path overload splits the file into
 * two dictionaries through ckConfig.ConfigXMLGet. The dictionary overload resolves secrets,
 * dispatches each key through a switch, lets the capture settings objects read the same
 * dictionary, then clears value groups whose enabling checkbox was not set. A bad value keeps the
 * previous value and goes into Warnings instead of failing the load. Clone returns a copy whose
 * lists and capture settings are not shared with the source.
 */
#nullable disable
using App.ConcurrencyDemo;
using DraviVo;
using Functions;
using Dralanex.Capture;
using MelnoRo;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json.Nodes;

/// <summary>
/// Every parameter is a public field rather than a property, which lets ReadParam write to it by
/// ref, including members of BarcodeConfig. A field keeps its initializer value until a load
/// overwrites it.
/// </summary>
public class ckWorksetConfig : ICloneable
{
    // Scanning Batch
    public bool ValidateDblBlankPage;
    public bool OCRMultiThread;
    // Batch Export
    public int ExportFormatResolutionX;
    public int ExportFormatResolutionY;
    public int ExportFormatCompressionTolerance;
    public int ExportPDFLayerTreads;
    public int ExportPDFLayerTimeout;
    public bool ExportPDFLayerTimeoutPublishAnyway;
    public bool ExportPDFLayerFirst;
    public int ExportCutEachNPages;
    /// <summary>
    /// Stored as 0 or 1 rather than a bool. The load writes 1 only when chk_OutputDiscard1stPage
    /// parses as true.
    /// </summary>
    public int ExportDiscard1stPage;
    public int ExportKbLimitPerFile;
    /// <summary>
    /// Zeroed after the key loop when chk_DeleteBlankPages was not read as true, so after a load it
    /// is non-zero only when that checkbox is active.
    /// </summary>
    public decimal ExportDeleteBlankPagesByBytePerPixel;
    public bool ExportAllowDocumentWithoutPages;
    public bool ExportToFileSystem;
    public bool ExportToFileSystemAllowDuplicated;
    public bool ExportToFileSystemReleaseBatchComplete;
    public bool ExportToFTP;
    public bool ExportToFTP_SerializeNames;
    public int ExportToFTP_Timeout;
    public bool ExportToThuban;
    public bool ExportTothuban_OnlyFields;
    public bool ExportToSQL;
    public bool ExportToSharepoint;
    public bool ExportToAmazon;
    public bool ExportToEmail;
    public bool ExportToEmail_EmailAddFile;
    // Batch Scanning
    public bool InputScanInterface;
    public bool InputReformat;
    public int InputResolutionX;
    public int InputResolutionY;
    /// <summary>
    /// Filled through the out parameter of WorksetSecrets.ResolveSecrets and reset to 0 at the
    /// start of each dictionary load.
    /// </summary>
    public int UnreadableSecrets;  // secretos del workset que no se pudieron leer

    /// <summary>
    /// FieldsGet replaces this list as a whole. A load with a null fields section leaves the
    /// current list in place.
    /// </summary>
    public List<ThField> FieldsList = new();

    /// <summary>
    /// Starts at 2. A load that contains nupRecognitionThreads sets it to 1 unless the startup
    /// configuration lists per-page multithreading. Without the key, the current value stays.
    /// </summary>
    public int RecognitionThreads = 2;
    // Batch Scanning
    public string ValidateQAStage = "";
    /// <summary>
    /// Holds txtCodeScript only when chkActivateCodeScript is read as true. Every successful pass
    /// through the dictionary load sets it, to empty otherwise.
    /// </summary>
    public string ValidateVBScripting = "";
    public string ValidateSQLSecFile = "";
    public string ValidateSQLCommand = "";
    public string ValidateSQLUserMsg = "";
    // Batch Export
    public string ExportFormat = "";
    /// <summary>
    /// Rebuilt from clb_SaveAsPDF_MetaDataFields by splitting on '|', keeping empty entries.
    /// </summary>
    public List<string> ExportMetaDataList = new();
    public string ExportFormatCompressionType = "";
    public string ExportPDFLayerLang = "";
    public string ExportPDFRenderize = "";
    public string ExportPDFEngines = "";
    public string ExportReorderDocumentCriteria = "";
    public string ExportReorderPagesCriteria = "";
    /// <summary>
    /// Holds the text "True" or "False" rather than a bool, written from chk_ExportAsync.
    /// </summary>
    public string ExportAsyncRelease = "";
    public string ExportTempPath = "";
    public string ExportToFileSystemPath = "";
    public string ExportToFileSystemFileName = "";
    public string ExportToFileSystemIndexFile = "";
    public string ExportToFileSystemIndexFileFormat = "";
    public string ExportToFileSystemIndexName = "";
    public string ExportToFileSystemReleaseBatchCompletePath = "";
    public string ExportToFileSystemReleaseBatchCompleteRename = "";
    public string ExportToFTP_SecFile = "";
    public string ExportToFTP_FileName = "";
    public string ExportToFTP_IndexFile = "";
    public string ExportToThuban_SecFile = "";
    public string ExportToThuban_Class = "";
    public string ExportToThuban_ItemName = "";
    public string ExportTothuban_ItemFields = "";
    public string ExportTothuban_UpdateCriteria = "";
    public string ExportTothuban_UpdateCriteriaChangeFieldsOfPrevious = "";
    public string ExportToSQL_SecFile = "";
    public string ExportToSQL_Command = "";
    public string ExportToSharepoint_SecFile = "";
    public string ExportToSharepoint_Library = "";
    public string ExportToSharepoint_ItemName = "";
    public string ExportToSharepoint_UploadStrategy = "";
    public string ExportToAmazon_SecFile = "";
    public string ExportToAmazon_BucketName = "";
    public string ExportToAmazon_DocumentKey = "";
    public string ExportToEmail_SecFile = "";
    public string ExportToEmail_Mailbox = "";
    public string ExportToEmail_EmailTo = "";
    public string ExportToEmail_EmailCc = "";
    public string ExportToEmail_EmailBcc = "";
    public string ExportToEmail_EmailSubject = "";
    public string ExportToEmail_EmailBody = "";
    public string ExportToEmail_EmailBodyType = "";
    // Capture configuration
    public CaptureFileSystemSettings CaptureFileSystem = new();
    public CaptureSftpSettings CaptureSftp = new();
    public CaptureMailSettings CaptureMail = new();
    public CaptureThubanSettings CaptureThuban = new();
    public CaptureSharepointSettings CaptureSharepoint = new();
    // Batch Advanced
    public ckBarcodeConfig BarcodeConfig = new();
    // Non-Serialize Params
    public string InputCompressionType = "CompressionNone";
    /// <summary>
    /// Set by the name overload before loading. It is used in secret resolution, the warning log
    /// and error messages. The dictionary and path overloads alone do not change it.
    /// </summary>
    public string WorksetName = "";
    // Manejo de errores
    public string LastErrMsg = "";
    public List<string> Warnings = new();          // Valor de parámetro inválido
    public List<string> UnknownParams = new();     // Parámetros que esta versión no conoce
    // Constructors
    public ckWorksetConfig() { }
    /// <summary>
    /// Loads immediately when a name is given, but the boolean result is dropped, so callers check
    /// LastErrMsg after construction. A null or empty name loads nothing.
    /// </summary>
    public ckWorksetConfig(string worksetName)
    {
        if (!string.IsNullOrEmpty(worksetName))
            GetInstructions(worksetName);
    }
    /// <summary>
    /// Sets WorksetName and checks that the file exists. It then goes through the path overload,
    /// which goes through the dictionary overload. On any failure it returns false with the reason
    /// in LastErrMsg.
    /// </summary>
    public bool GetInstructions(string worksetName)
    {
        string errMsg = "";
        this.WorksetName = worksetName ?? "";
        // The file name is the workset name plus ".xml" in the Batches folder under the configured
        // root. A null name gives "Batches/.xml".
        string worksetPath = ckConfig.RootPathGet() + "Batches" + Path.DirectorySeparatorChar + worksetName + ".xml";
        if (!File.Exists(worksetPath))
        {
            LastErrMsg = "Workset XML Definition not found: " + worksetPath;
            return false;
        }
        // The two section dictionaries come back as locals and are discarded. Only the fields
        // loaded into this object remain.
        if (!GetInstructions(worksetPath, out var instructionsSection, out var fieldsSection, out errMsg))
        {
            LastErrMsg = errMsg;
            return false;
        }
        // On success the dictionary load leaves errMsg empty, so this clears LastErrMsg.
        LastErrMsg = errMsg;
        return true;
    }
    /// <summary>
    /// Runs two steps in order: ConfigXMLGet splits the XML into the instruction and field
    /// dictionaries, then the dictionary overload loads them. The dictionaries reach the caller
    /// even when the second step fails. When the first step fails, LastErrMsg is not set here.
    /// </summary>
    public bool GetInstructions(string worksetPath, out Dictionary<string, string> instructionsSection, out Dictionary<string, string> fieldsSection, out string errMsg)
    {
        if (!ckConfig.ConfigXMLGet(worksetPath, out instructionsSection, out fieldsSection, out errMsg))
            return false;
        if (!GetInstructions(instructionsSection, fieldsSection, out errMsg))
            return false;
        return true;
    }
    /// <summary>
    /// Carga los parámetros del workset desde la sección de instrucciones y los campos desde la sección de campos.
    /// Los parámetros con valor inválido conservan el valor por defecto de la propiedad y se listan en Warnings.
    /// </summary>
    public bool GetInstructions(Dictionary<string, string> instructionsSection, Dictionary<string, string> fieldsSection, out string errMsg)
    {
        // Only per-load bookkeeping is reset: Warnings, UnknownParams and the unreadable-secret
        // count. A key that is missing or empty keeps whatever value the field already held,
        // except for the groups cleared after the loop.
        errMsg = "";
        Warnings.Clear();
        UnknownParams.Clear();   // una segunda carga sobre el mismo objeto no debe duplicar

        UnreadableSecrets = 0;

        // Local gate flags record whether an enabling checkbox parsed as true. After the loop they
        // decide whether dependent fields are kept or cleared. Deciding only after every key is
        // read makes the result independent of key order.
        bool hasDeleteBlankPages = false;         // activa ExportDeleteBlankPagesByBytePerPixel y ValidateDblBlankPage
        bool hasValidateSQL = false;              // activa ValidateSQLSecFile/Command/UserMsg
        bool hasReformat = false;                 // activa Export*Resolution*, ExportFormatCompressionType
        bool hasBreakByPages = false;             // activa ExportCutEachNPages
        bool hasBreakByKb = false;                // activa ExportKbLimitPerFile
        bool hasIndexFile = false;                // activa ExportToFileSystemIndexFile
        // Tells "key absent" apart from "key false". Because indexFileNameActive starts true, a
        // section without chk_ReleaseIndexFileName keeps the index name.
        bool IndexFileNameFound = false;
        bool indexFileNameActive = true;          // activa ExportToFileSystemIndexName
        bool hasFTPIndexFile = false;             // activa ExportToFTP_IndexFile
        bool hasBarcodeUseDefault = false;        // activa BarcodeConfig
        bool validateScriptActivated = false;     // chkActivateCodeScript, se resuelve después de leer txtCodeScript
        string scriptText = "";

        try
        {
            // A null section is rejected before secrets are resolved or any parameter field
            // changes. Only the resets above have happened by then.
            if (instructionsSection == null)
            {
                errMsg = "ckWorksetConfig.GetInstructions: instructionsSection es null.";
                LastErrMsg = errMsg;
                return false;
            }
            // Secrets are resolved before dispatch, so every case below and Capture see resolved
            // values. The number of secrets that could not be read comes back through the out
            // field.
            Dictionary<string, string> d = WorksetSecrets.ResolveSecrets(instructionsSection, WorksetName, out UnreadableSecrets);
            // Collects keys that no case matches. They become UnknownParams only if no capture
            // settings object recognizes them either.
            List<string> unknown = new();   // claves que esta versión no conoce

            foreach (var kv in d)
            {
                string key = kv.Key;
                // A null or empty value is skipped entirely. It never turns a flag off or clears a
                // string, and the field keeps its prior value.
                string val = kv.Value ?? "";
                if (val == "")
                    continue;
                // The match on key text is exact and case-sensitive. Each case either copies the
                // string as is or parses it through ReadParam, which warns and keeps the old value
                // when parsing fails.
                switch (key)
                {
                    // Scanning Batch
                    case "chk_DeleteBlankPages":
                        ReadParam(ref hasDeleteBlankPages, key, val);
                        break;
                    case "txt_DeleteBlankPagesCriteria":
                        ReadParam(ref ExportDeleteBlankPagesByBytePerPixel, key, val);
                        break;
                    case "chk_HaltIfTwoBlankPagesDetected":
                        ReadParam(ref ValidateDblBlankPage, key, val);
                        break;
                    // Scanning Threads
                    case "nupRecognitionThreads":
                        string multiThreadsPerPage = ckConfig.oDralanexConfig.GeneralStartupConfigs;
                        // GeneralStartupConfigs is treated as a '|'-separated list, and wrapping
                        // both sides in pipes matches whole entries only, ignoring case. For
                        // example, "A|EnableMultiThreadingRecoPerPage" becomes
                        // "|A|EnableMultiThreadingRecoPerPage|" and matches, while
                        // "EnableMultiThreadingRecoPerPageX" does not. Without the entry, the
                        // key's own value is ignored and RecognitionThreads becomes 1.
                        if (("|" + multiThreadsPerPage + "|").IndexOf("|EnableMultiThreadingRecoPerPage|", StringComparison.OrdinalIgnoreCase) < 0)
                            RecognitionThreads = 1;
                        else
                            ReadParam(ref RecognitionThreads, key, val);
                        break;
                    // Scanning Recognitions
                    case "cmbValidateQAStage":
                        ValidateQAStage = val;
                        break;
                    // Only recorded here. It is combined with txtCodeScript after the loop because
                    // the two keys can arrive in either order. A script without the checkbox, or
                    // the checkbox without a script, both leave ValidateVBScripting empty.
                    case "chkActivateCodeScript":
                        ReadParam(ref validateScriptActivated, key, val);
                        break;
                    case "txtCodeScript":
                        scriptText = val;
                        break;
                    case "chk_SQLValidate":
                        ReadParam(ref hasValidateSQL, key, val);
                        break;
                    case "txt_SQLSeverType":
                        ValidateSQLSecFile = val;
                        break;
                    case "txt_SQLDataValidation":
                        ValidateSQLCommand = val;
                        break;
                    case "txt_SQL_CustomMsg":
                        ValidateSQLUserMsg = val;
                        break;
                    // Export Options
                    case "rb_SaveAsPDF":
                        // Each rb_SaveAs* key sets ExportFormat only when its value parses as
                        // true. An inactive or unparsable value leaves ExportFormat unchanged and
                        // adds no warning. The continue moves to the next key, which matches break
                        // here. When several are true, the one enumerated last wins.
                        if (!ReadActive(val)) { continue; }
                        else { ExportFormat = "PDF"; }
                        break;
                    case "rb_SaveAsTIF":
                        if (!ReadActive(val)) { continue; }
                        else { ExportFormat = "TIF"; }
                        break;
                    case "rb_SaveAsPDFTextLayer":
                        if (!ReadActive(val)) { continue; }
                        else { ExportFormat = "PDFTextLayer"; }
                        break;
                    case "clb_SaveAsPDF_MetaDataFields":
                        // Replaces rather than appends: "Title||Author" gives Title, an empty
                        // entry, and Author.
                        ExportMetaDataList.Clear();
                        foreach(string v in val.Split('|'))
                            ExportMetaDataList.Add(v);
                        break;
                    case "chk_OutputReformat":
                        ReadParam(ref hasReformat, key, val);
                        break;
                    case "cmb_OutputCompressionType":
                        ExportFormatCompressionType = val;
                        break;
                    case "nup_OutputResolutionX":
                        ReadParam(ref ExportFormatResolutionX, key, val);
                        break;
                    case "nup_OutputResolutionY":
                        ReadParam(ref ExportFormatResolutionY, key, val);
                        break;
                    case "nupOutputCompressionTolerance":
                        ReadParam(ref ExportFormatCompressionTolerance, key, val);
                        break;
                    case "nupSaveAsPDFTextLayerThreads":
                        ReadParam(ref ExportPDFLayerTreads, key, val);
                        break;
                    case "nupSaveAsPDFTextLayerTimeout":
                        ReadParam(ref ExportPDFLayerTimeout, key, val);
                        break;
                    case "chkSaveAsPDFTextLayerTimeoutAction":
                        ReadParam(ref ExportPDFLayerTimeoutPublishAnyway, key, val);
                        break;
                    case "chkSaveAsPDFTextLayerCheckFirst":
                        ReadParam(ref ExportPDFLayerFirst, key, val);
                        break;
                    case "cmbSaveAsPDFTextLanguage":
                        ExportPDFLayerLang = val;
                        break;
                    case "cmbInputPDFRenderizationFormat":
                        ExportPDFRenderize = val;
                        break;
                    case "cmbSaveAsPDFEngines":
                        ExportPDFEngines = val;
                        break;
                    case "chk_OutputBreakEachNPages":
                        ReadParam(ref hasBreakByPages, key, val);
                        break;
                    case "txt_OutputBreakEachNPages":
                        ReadParam(ref ExportCutEachNPages, key, val);
                        break;
                    case "chk_OutputAllowDocsWithoutPages":
                        ReadParam(ref ExportAllowDocumentWithoutPages, key, val);
                        break;
                    case "chk_OutputDiscard1stPage":
                        // ReadActive never warns, so an unparsable value silently yields 0, unlike
                        // the ReadParam cases.
                        ExportDiscard1stPage = ReadActive(val) ? 1 : 0;
                        break;
                    case "chk_OutputKbLimitPerFile":
                        ReadParam(ref hasBreakByKb, key, val);
                        break;
                    case "txt_OutputKbLimitPerFile":
                        ReadParam(ref ExportKbLimitPerFile, key, val);
                        break;
                    case "chk_ExportAsync":
                        // Same silent rule: anything that does not parse as true becomes "False".
                        ExportAsyncRelease = ReadActive(val) ? "True" : "False";
                        break;
                    case "cmbExportReorderDocCriteria":
                        ExportReorderDocumentCriteria = val;
                        break;
                    case "cmbExportReorderPageCriteria":
                        ExportReorderPagesCriteria = val;
                        break;
                    // Scanning Options
                    case "chkInputScanInterface":
                        ReadParam(ref InputScanInterface, key, val);
                        break;
                    case "chkInputReformat":
                        ReadParam(ref InputReformat, key, val);
                        break;
                    case "cmbInputCompressionType":
                        InputCompressionType = val;
                        break;
                    case "nupInputResolutionX":
                        ReadParam(ref InputResolutionX, key, val);
                        break;
                    case "nupInputResolutionY":
                        ReadParam(ref InputResolutionY, key, val);
                        break;
                    // File System
                    case "cb_ReleaseFileSystem":
                        ReadParam(ref ExportToFileSystem, key, val);
                        break;
                    case "txt_RealeasePath":
                        ExportToFileSystemPath = val;
                        break;
                    case "txt_ReleaseName":
                        ExportToFileSystemFileName = val;
                        break;
                    case "chk_ReleaseSerializeNames":
                        ReadParam(ref ExportToFileSystemAllowDuplicated, key, val);
                        break;
                    case "chk_ReleaseBatchComplete":
                        ReadParam(ref ExportToFileSystemReleaseBatchComplete, key, val);
                        break;
                    case "txtReleaseBatchCompletePath":
                        ExportToFileSystemReleaseBatchCompletePath = val;
                        break;
                    case "txtReleaseBatchCompleteRename":
                        ExportToFileSystemReleaseBatchCompleteRename = val;
                        break;
                    case "chk_ReleaseIndexFile":
                        ReadParam(ref hasIndexFile, key, val);
                        break;
                    case "txt_ReleaseIndexFile":
                        ExportToFileSystemIndexFile = val;
                        break;
                    // File System Index
                    case "chk_ReleaseIndexFileName":
                        // Marked as found before parsing. An unparsable value therefore still
                        // counts as present, but leaves indexFileNameActive at true.
                        IndexFileNameFound = true;
                        ReadParam(ref indexFileNameActive, key, val);
                        break;
                    case "txt_ReleaseIndexFilePath":
                        ExportToFileSystemIndexName = val;
                        break;
                    case "cmbReleaseIndexFileFormat":
                    // Two key spellings feed the same field. If both have values, the one
                    // enumerated later wins.
                    case "txt_ReleaseIndexFileFormat":
                        ExportToFileSystemIndexFileFormat = val;
                        break;
                    // Email
                    case "cbReleaseEmail":
                        ReadParam(ref ExportToEmail, key, val);
                        break;
                    case "cmbOutputEmailSecFile":
                        ExportToEmail_SecFile = val;
                        break;
                    case "txtOutputEmailMailbox":
                        ExportToEmail_Mailbox = val;
                        break;
                    case "txtOutputEmailTo":
                        ExportToEmail_EmailTo = val;
                        break;
                    case "txtOutputEmailCc":
                        ExportToEmail_EmailCc = val;
                        break;
                    case "txtOutputEmailBcc":
                        ExportToEmail_EmailBcc = val;
                        break;
                    case "txtOutputEmailSubject":
                        ExportToEmail_EmailSubject = val;
                        break;
                    case "rtOutputEmailBody":
                        ExportToEmail_EmailBody = val;
                        break;
                    case "cmbOutputEmailHtmlFormat":
                        ExportToEmail_EmailBodyType = val;
                        break;
                    case "chkOutputEmailAddFile":
                        ReadParam(ref ExportToEmail_EmailAddFile, key, val);
                        break;
                    // FTP
                    case "cb_ReleaseFTPServer":
                        ReadParam(ref ExportToFTP, key, val);
                        break;
                    case "cmbExportToFTPSecFile":
                        ExportToFTP_SecFile = val;
                        break;
                    case "txt_FTPFileName":
                        ExportToFTP_FileName = val;
                        break;
                    case "chk_FTPSerializeNames":
                        ReadParam(ref ExportToFTP_SerializeNames, key, val);
                        break;
                    case "chk_FTPIndexFile":
                        ReadParam(ref hasFTPIndexFile, key, val);
                        break;
                    case "txt_FTPIndexFile":
                        ExportToFTP_IndexFile = val;
                        break;
                    case "nud_FtpTimeout":
                        ReadParam(ref ExportToFTP_Timeout, key, val);
                        break;
                    // Sharepoint
                    case "cb_ReleaseSharepoint":
                        ReadParam(ref ExportToSharepoint, key, val);
                        break;
                    case "cmbOutputSharepointSecFile":
                        ExportToSharepoint_SecFile = val;
                        break;
                    case "txtOutputSharepointLibraryName":
                        ExportToSharepoint_Library = val;
                        break;
                    case "txtOutputSharepointUploadName":
                        ExportToSharepoint_ItemName = val;
                        break;
                    case "cmbOutputSharepointUploadStragey":
                        ExportToSharepoint_UploadStrategy = val;
                        break;
                    // Thuban 
                    case "cb_ReleaseThuban":
                        ReadParam(ref ExportToThuban, key, val);
                        break;
                    case "cmbThubanPublishMode":
                        ExportToThuban_SecFile = val;
                        break;
                    case "txt_Thuban_Class":
                        ExportToThuban_Class = val;
                        break;
                    case "txtThubanHttpItemName":
                        ExportToThuban_ItemName = val;
                        break;
                    case "txtThubanHttpFields":
                        ExportTothuban_ItemFields = val;
                        break;
                    case "txtThubanHttpUpdateCriteria":
                        ExportTothuban_UpdateCriteria = val;
                        break;
                    case "chkThubanHttpOnlyFields":
                        ReadParam(ref ExportTothuban_OnlyFields, key, val);
                        break;
                    // SQL   
                    case "cb_ReleaseSQL":
                        ReadParam(ref ExportToSQL, key, val);
                        break;
                    case "cmbOutputSQLCommand":
                    // Both key spellings write the same field. The later one enumerated wins.
                    case "cmbOutputSQLCommandcmbOutputSQLCommand":
                        ExportToSQL_SecFile = val;
                        break;
                    case "txtOutputSQLCommand":
                        ExportToSQL_Command = val;
                        break;
                    // Amazon
                    case "cb_ReleaseAmazon":
                        ReadParam(ref ExportToAmazon, key, val);
                        break;
                    case "cmbOutputAmazonSecFile":
                        ExportToAmazon_SecFile = val;
                        break;
                    case "cmbOutputAmazonBucket":
                        ExportToAmazon_BucketName = val;
                        break;
                    case "txtOutputAmazonDocName":
                        ExportToAmazon_DocumentKey = val;
                        break;
                    // Barcode Params
                    case "chkBarcodeUseDefault":
                        ReadParam(ref hasBarcodeUseDefault, key, val);
                        break;
                    case "chkBarcodeMultipleRead":
                        // BarcodeConfig members are passed by ref and written in place on the
                        // current object. After the loop they are kept only if
                        // chkBarcodeUseDefault was read as true.
                        ReadParam(ref BarcodeConfig._MultipleRead, key, val);
                        break;
                    case "chkBarcodeMedianFilter":
                        ReadParam(ref BarcodeConfig._MedianFilter, key, val);
                        break;
                    case "txtBarcodeNoiseReduction":
                        ReadParam(ref BarcodeConfig._NoiseReduction, key, val);
                        break;
                    case "txtBarcodeQuietZoneSize":
                        ReadParam(ref BarcodeConfig._QuietZoneSize, key, val);
                        break;
                    case "txtBarcodeSkewTolerance":
                        ReadParam(ref BarcodeConfig._SkewTolerance, key, val);
                        break;
                    case "txtBarcodeMinSpaceBarWidth":
                        ReadParam(ref BarcodeConfig._MinSpaceBarWidth, key, val);
                        break;
                    // Unmatched keys are collected rather than warned about, since a capture
                    // settings object may still recognize them.
                    default:
                        unknown.Add(key);
                        break;
                }
            }

            // Las capas de captura cargan sus parámetros adentro de su propio objeto.
            Capture(d);
            // Capture has already run on the resolved dictionary, before the gating below, and its
            // failures went into Warnings rather than the return value. This replaces the list
            // cleared at the start with the keys that no object recognized.
            UnknownParams = ClassifyUnknown(unknown);

            // Escanear sin validar páginas en blanco
            if (!hasDeleteBlankPages)
            {
                // Gating runs after all keys are read. For example, txt_DeleteBlankPagesCriteria =
                // 0.5 without an active chk_DeleteBlankPages still ends with 0 here.
                ExportDeleteBlankPagesByBytePerPixel = 0;
                ValidateDblBlankPage = false;
            }
            // Escanear sin validaciones por SQL
            if (!hasValidateSQL)
            {
                ValidateSQLSecFile = "";
                ValidateSQLCommand = "";
                ValidateSQLUserMsg = "";
            }
            // Escanear sin scripting de validación
            ValidateVBScripting = validateScriptActivated ? scriptText : "";
            // Exportar sin reformatización
            if (!hasReformat)
            {
                // Only the export reformat values are gated. InputResolutionX/Y and
                // InputCompressionType are not touched by this check.
                ExportFormatCompressionType = "";
                ExportFormatResolutionX = 0;
                ExportFormatResolutionY = 0;
            }
            // Exportar sin particionar por páginas ni por tamaño de archivo
            if (!hasBreakByPages) { ExportCutEachNPages = 0; }
            // A limit read without its checkbox is zeroed. For example, txt_OutputBreakEachNPages
            // = 10 with chk_OutputBreakEachNPages false ends as 0.
            if (!hasBreakByKb) { ExportKbLimitPerFile = 0; }

            // Exportar sin archivo índice
            if (!hasIndexFile)
            {
                // Without chk_ReleaseIndexFile, all three index values clear. With it, the index
                // name clears only when chk_ReleaseIndexFileName was present and false; if that
                // key is absent, the name is kept.
                ExportToFileSystemIndexFile = "";
                ExportToFileSystemIndexFileFormat = "";
                ExportToFileSystemIndexName = "";
            }
            else if (IndexFileNameFound && !indexFileNameActive)
            {
                // Archivo índice sin nombre propio
                ExportToFileSystemIndexName = "";
            }
            // Exportar sin archivo índice por FTP
            if (!hasFTPIndexFile) { ExportToFTP_IndexFile = ""; }
            // Capa Thuban deshabilitada o ausente, la instrucción resuelta del workset previo no debe persistir
            if (!ExportToThuban)
            {
                // Unlike the gates above, the ExportToThuban, ExportToSharepoint and ExportToSQL
                // groups test the public enable field itself. That field also keeps its previous
                // value when its key is missing or empty.
                ExportToThuban_SecFile = "";
                ExportToThuban_Class = "";
                ExportToThuban_ItemName = "";
                ExportTothuban_ItemFields = "";
                ExportTothuban_UpdateCriteria = "";
                // No key in the switch writes this field, so the load only ever clears it here.
                ExportTothuban_UpdateCriteriaChangeFieldsOfPrevious = "";
                ExportTothuban_OnlyFields = false;
            }
            // Capa Sharepoint deshabilitada o ausente, la instrucción resuelta del workset previo no debe persistir
            if (!ExportToSharepoint)
            {
                ExportToSharepoint_SecFile = "";
                ExportToSharepoint_Library = "";
                ExportToSharepoint_ItemName = "";
            }
            // Capa SQL deshabilitada o ausente
            if (!ExportToSQL)
            {
                ExportToSQL_SecFile = "";
                ExportToSQL_Command = "";
            }
            // Sin "chkBarcodeUseDefault" activo, BarcodeConfig vuelve a sus valores por defecto
            if (!hasBarcodeUseDefault) { BarcodeConfig = new ckBarcodeConfig(); }

            // --- Campos ---
            if (fieldsSection != null && !FieldsGet(fieldsSection, out string fieldsErrMsg))
            {
                // Reached only when a fields section is given and FieldsGet fails. The instruction
                // fields are already written by then. A null fields section skips FieldsGet and
                // keeps the current FieldsList.
                errMsg = fieldsErrMsg;
                LastErrMsg = errMsg;
                return false;
            }

            // Warnings from ReadParam, Capture and FieldsGet are only logged, and the call still
            // succeeds.
            if (Warnings.Count > 0)
                ckConfig.TrackLog("DRALANEX", nameof(ckWorksetConfig), 1, 3,
                    $"GetInstructions: el workset '{WorksetName}' tiene {Warnings.Count} parámetro(s) con " +
                    $"valor inválido, se usó el valor por defecto: {string.Join(", ", Warnings)}");
            // Success always leaves LastErrMsg empty, even when warnings were logged.
            LastErrMsg = "";
            return true;
        }
        catch (Exception e)
        {
            // Any exception from secret resolution, a capture object, the gating or FieldsGet ends
            // here. It is logged through TrackEx, and the fields written so far stay as they are.
            errMsg = "ckWorksetConfig.GetInstructions(" + WorksetName + "): " + e.Message;
            LastErrMsg = errMsg;
            ckConfig.TrackEx(e, 1);
            return false;
        }
    }
    /// <summary>
    /// Every capture object reads the full dictionary. FileSystem, Sftp and Mail failures always
    /// become warnings. Thuban and Sharepoint failures warn only when Enabled is true. Because
    /// &amp;&amp; evaluates GetInstructions first, Enabled reflects the state just loaded.
    /// </summary>
    private void Capture(Dictionary<string, string> section)
    {
        if (!CaptureFileSystem.GetInstructions(section, out var capErrMsg))
            Warnings.Add("CaptureFileSystem: " + capErrMsg);
        if (!CaptureSftp.GetInstructions(section, out capErrMsg))
            Warnings.Add("CaptureSftp: " + capErrMsg);
        if (!CaptureMail.GetInstructions(section, out capErrMsg))
            Warnings.Add("CaptureMail: " + capErrMsg);
        if (!CaptureThuban.GetInstructions(section, out capErrMsg) && CaptureThuban.Enabled)
            Warnings.Add("CaptureThuban: " + capErrMsg);
        if (!CaptureSharepoint.GetInstructions(section, out capErrMsg) && CaptureSharepoint.Enabled)
            Warnings.Add("CaptureSharepoint: " + capErrMsg);
    }
    private List<string> ClassifyUnknown(List<string> unknown)
    {
        // Un parámetro queda como desconocido solo si ninguna de las capas de captura lo reconoce:
        // se intersectan los desconocidos de los objetos de cada capa.
        HashSet<string> stillUnknown = new(unknown, StringComparer.OrdinalIgnoreCase);
        // The set keeps its case-insensitive comparer through every intersection, and each step
        // can only shrink it. For example, unknown {"a","b"} with CaptureFileSystem {"a","b"} and
        // CaptureSftp {"A"} leaves {"a"}.
        stillUnknown.IntersectWith(CaptureFileSystem.UnknownParams);
        stillUnknown.IntersectWith(CaptureSftp.UnknownParams);
        stillUnknown.IntersectWith(CaptureMail.UnknownParams);
        stillUnknown.IntersectWith(CaptureThuban.UnknownParams);
        stillUnknown.IntersectWith(CaptureSharepoint.UnknownParams);
        // Keys that differ only in case collapse to one entry in the returned list.
        return new List<string>(stillUnknown);
    }
    /// <summary>
    /// Carga FieldsList desde la sección de campos, donde cada valor es un objeto JSON con los atributos del campo.
    /// </summary>
    public bool FieldsGet(Dictionary<string, string> fieldsSection, out string errMsg)
    {
        // Builds into a local list and assigns FieldsList only at the end. A field action with no
        // translation therefore leaves the previous FieldsList untouched. Warnings are appended
        // and not cleared here, so a standalone call adds to what an earlier load left.
        errMsg = "";
        List<ThField> ListFields = new();
        foreach (var field in fieldsSection)
        {
            JsonObject jsonObj;
            try
            {
                // A null value makes Parse throw, which is caught below. Valid JSON that is not an
                // object, such as an array or the literal null, yields null and is handled by the
                // next check.
                jsonObj = JsonNode.Parse(field.Value) as JsonObject;
            }
            catch (Exception ex)
            {
                // Un campo ilegible se omite sin detener los demás
                Warnings.Add($"Campo '{field.Key}' (atributos ilegibles: {ex.GetType().Name})");
                continue;
            }
            if (jsonObj == null)
            {
                Warnings.Add($"Campo '{field.Key}' (atributos vacíos)");
                continue;
            }
            // A control that is absent keeps ThField's own default through ??. A control present
            // with a JSON null becomes an empty string. A non-string JSON value makes GetValue
            // throw outside the try, which aborts the whole load.
            ThField ckField = new();
            // Si txt_FieldName falta o está en blanco, el nombre se toma de la clave sin el sufijo "#N"
            string fieldName = ReadControlValue(jsonObj, "txt_FieldName");
            // For example, key "Invoice#3" with no txt_FieldName gives "Invoice". A name made only
            // of spaces also falls back to the key.
            if (string.IsNullOrWhiteSpace(fieldName))
                fieldName = FieldNameFromKeyLegacy(field.Key);
            ckField.FieldName = fieldName?.Trim() ?? "";
            ckField.FieldScope = ReadControlValue(jsonObj, "cmb_FieldScope") ?? ckField.FieldScope;
            ckField.FieldDesc = ReadControlValue(jsonObj, "txt_FieldDesc") ?? ckField.FieldDesc;
            string access = ReadControlValue(jsonObj, "cmb_FieldAccess");
            // An absent control keeps the default, and an empty string counts as Mandatory.
            // Unrecognized text adds a warning and keeps the default, while the field is still
            // added.
            if (access != null)
            {
                // Valores en inglés o en español
                switch (access)
                {
                    case "Write":
                    case "Escritura": ckField.FieldAccess = "Write"; break;
                    case "Read":
                    case "Lectura": ckField.FieldAccess = "Read"; break;
                    case "No Access":
                    case "Sin Acceso": ckField.FieldAccess = "No Access"; break;
                    case "Mandatory":
                    case "Obligatorio":
                    case "": ckField.FieldAccess = "Mandatory"; break;
                    default: Warnings.Add($"Campo '{ckField.FieldName}' cmb_FieldAccess sin traducción"); break;
                }
            }
            ckField.FieldType = ReadControlValue(jsonObj, "cmb_FieldType") ?? ckField.FieldType;
            ckField.FieldMask = ReadControlValue(jsonObj, "txt_FieldMask") ?? ckField.FieldMask;
            ckField.FieldDefault = ReadControlValue(jsonObj, "cmb_FieldDefault") ?? ckField.FieldDefault;
            ckField.FieldConfig = ReadControlValue(jsonObj, "cmb_FieldConfig") ?? ckField.FieldConfig;
            ckField.FieldMinSize = ReadControlValue(jsonObj, "txt_FieldMinSize") ?? ckField.FieldMinSize;
            ckField.FieldMaxSize = ReadControlValue(jsonObj, "txt_FieldMaxSize") ?? ckField.FieldMaxSize;
            ckField.FieldValueList = ReadControlValue(jsonObj, "txt_FieldValueList") ?? ckField.FieldValueList;
            // clb_FieldBarcode: lista separada por '|' o por ','
            string barcodes = ReadControlValue(jsonObj, "clb_FieldBarcode");
            if (barcodes != null)
            {
                List<string> newBarcodes = new();
                // Commas become pipes first, so both separators work and empty pieces drop out:
                // "QR,EAN13||" gives QR and EAN13. Spaces are kept, so "QR, EAN13" yields "
                // EAN13".
                foreach (string bcd in barcodes.Replace(",", "|").Split('|'))
                    if (bcd != "")
                        newBarcodes.Add(bcd);
                ckField.FieldBarcodes = newBarcodes;
            }
            // cmb_FieldAction: texto del combo en español o en inglés, traducido a la acción de corte
            string action = ReadControlValue(jsonObj, "cmb_FieldAction");
            // Unlike access, an unrecognized action fails the whole FieldsGet through errMsg.
            // Matching is exact, including spacing and case. An empty value means CUT-CLEARFIELDS,
            // and the English and Spanish labels are paired case by case.
            if (action != null)
            {
                switch (action)
                {
                    case "None":
                    case "Ninguna": ckField.FieldAction = "DONT-CUT"; break;
                    case "If value detected: Cut and clear other fields":
                    case "Al detectar valor: Cortar y blanquear demás campos":
                    case "":
                        ckField.FieldAction = "CUT-CLEARFIELDS"; break;
                    case "If value detected: Cut and keep other fields":
                    case "Al detectar valor:  Cortar y conservar demás campos": ckField.FieldAction = "CUT-KEEPFIELDS"; break;
                    case "If value change: Cut on release batch":
                    case "Si cambia valor: Cortar y blanquear demás campos": ckField.FieldAction = "CUT-IFCHANGED-CLEARFIELDS"; break;
                    case "If value change: Cut and keep other fields":
                    case "Si cambia valor: Cortar y conservar demás campos": ckField.FieldAction = "CUT-IFCHANGED-KEEPFIELDS"; break;
                    default:
                        errMsg = "Falta traducción para FieldAction cuando vale : " + action;
                        return false;
                }
            }
            // Zona de lectura del barcode
            string barcodeZone = ReadControlValue(jsonObj, "txt_FieldBarcodeZone");
            // Only a present control changes the zone. When it is absent, the ThField default
            // stays.
            if (barcodeZone != null)
                ckField.FieldBarcodeZone = barcodeZone;
            ListFields.Add(ckField);
        }
        // Fields appear in the order the section dictionary enumerates them, with unreadable
        // entries left out.
        FieldsList = ListFields;
        return true;
    }
    /// <summary>Devuelve null si el control no está en el JSON y "" si su valor es null.</summary>
    private static string ReadControlValue(JsonObject jsonObj, string controlName)
    {
        // Property lookup uses JsonObject's default name matching, which is case-sensitive.
        if (!jsonObj.TryGetPropertyValue(controlName, out var node))
            return null;   // control ausente en el XML
        // GetValue<string> throws when the node holds a number, a boolean, an object or an array,
        // so only string or null values get through.
        return node?.GetValue<string>() ?? "";   // presente, con valor nulo en el JSON
    }
    /// <summary>
    /// Quita del nombre de la clave el sufijo "#número", si lo tiene.
    /// </summary>
    private static string FieldNameFromKeyLegacy(string rawName)
    {
        // Only the last '#' counts. For example, "Total#2" gives "Total" and "A#B#7" gives "A#B".
        // "#5", "Total#" and "Total#x" come back unchanged, as does any name without '#'.
        // int.TryParse accepts a sign, so "Total#-1" gives "Total".
        if (string.IsNullOrEmpty(rawName))
            return rawName;
        int hash = rawName.LastIndexOf('#');
        if (hash <= 0)
            return rawName;
        if (int.TryParse(rawName.Substring(hash + 1), out _))
            return rawName.Substring(0, hash);
        return rawName;
    }
    /// <summary>
    /// Unlike ReadParam, an unparsable value simply counts as inactive and adds no warning.
    /// </summary>
    private static bool ReadActive(string val)
    {
        // Activo si se convierte a booleano y es verdadero
        return ValueParser.TryParseBool(val, out var b) && b;
    }
    /// <summary>
    /// All three ReadParam overloads share one rule: the target changes only on a successful parse.
    /// Otherwise it keeps its current value and Warnings gets the key with the expected type. For
    /// example, "abc" for nup_OutputResolutionX adds "nup_OutputResolutionX (se esperaba Integer)".
    /// </summary>
    private void ReadParam(ref bool target, string key, string raw)
    {
        if (ValueParser.TryParseBool(raw, out bool value))
        {
            target = value;
            return;
        }
        Warnings.Add($"{key} (se esperaba Boolean)");
    }
    private void ReadParam(ref int target, string key, string raw)
    {
        if (ValueParser.TryParseInt(raw, out int value))
        {
            target = value;
            return;
        }
        Warnings.Add($"{key} (se esperaba Integer)");
    }
    private void ReadParam(ref decimal target, string key, string raw)
    {
        if (ValueParser.TryParseDecimal(raw, out decimal value))
        {
            target = value;
            return;
        }
        Warnings.Add($"{key} (se esperaba Decimal)");
    }
    /// <summary>
    /// MemberwiseClone copies value fields and string references. The lists are then copied into
    /// new lists and each capture settings object is cloned, so list edits on the clone do not
    /// reach the source. FieldsList is a new list holding the same ThField instances, so changing a
    /// field object shows in both copies.
    /// </summary>
    public object Clone()
    {
        ckWorksetConfig clone = (ckWorksetConfig)this.MemberwiseClone();
        // A null list stays null in the clone through the memberwise copy.
        if (ExportMetaDataList != null)
            clone.ExportMetaDataList = new List<string>(ExportMetaDataList);
        if (Warnings != null)
            clone.Warnings = new List<string>(Warnings);
        if (UnknownParams != null)
            clone.UnknownParams = new List<string>(UnknownParams);
        if (FieldsList != null)
            clone.FieldsList = new List<ThField>(FieldsList);
        if (CaptureFileSystem != null) { clone.CaptureFileSystem = (CaptureFileSystemSettings)CaptureFileSystem.Clone(); }
        if (CaptureSftp != null) { clone.CaptureSftp = (CaptureSftpSettings)CaptureSftp.Clone(); }
        if (CaptureMail != null) { clone.CaptureMail = (CaptureMailSettings)CaptureMail.Clone(); }
        if (CaptureThuban != null) { clone.CaptureThuban = (CaptureThubanSettings)CaptureThuban.Clone(); }
        if (CaptureSharepoint != null) { clone.CaptureSharepoint = (CaptureSharepointSettings)CaptureSharepoint.Clone(); }
        // BarcodeConfig is cloned only if its runtime type implements ICloneable. Otherwise both
        // copies share one instance until a load replaces it.
        if (BarcodeConfig is ICloneable cloneBarcode) { clone.BarcodeConfig = (ckBarcodeConfig)cloneBarcode.Clone(); }
        return clone;
    }
}
