/*
 * Adapts a shared ckWorksetConfig object to the IThBatchReleaseInstructions property surface, so
 * callers can read and edit release settings without touching the config type directly. A single
 * wrapper class holds one config reference, and every public property simply reads or writes the
 * matching member on it. The wrapper stores no values of its own, so two wrappers built over the
 * same config, or code holding that config elsewhere, all see each other's changes immediately.
 * The wrapper is obtained by constructor or explicit cast, and Clone produces an independent
 * wrapper over a cloned config.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;

namespace MelnoRo
{
    /// <summary>
    /// Sealed wrapper whose only state is the config reference, which makes it cheap to create
    /// around an existing config and means equality of settings is entirely a matter of which
    /// config it points at.
    /// </summary>
    public sealed class ThBatchReleaseInstructions : IThBatchReleaseInstructions, ICloneable
    {
        /// <summary>
        /// Readonly, so the wrapper never switches to another config after construction; property
        /// setters change the contents of this object, not which object is held.
        /// </summary>
        readonly ckWorksetConfig oConfig;
        /// <summary>
        /// Hands internal callers the same config the properties write to, so changes through
        /// either path land in the same place.
        /// </summary>
        internal ckWorksetConfig Config => oConfig;

        /// <summary>
        /// Throwing on null keeps the rule that oConfig is always set, which lets every property
        /// below dereference it without its own null check.
        /// </summary>
        public ThBatchReleaseInstructions(ckWorksetConfig oWorksetConfig)
        {
            if (oWorksetConfig == null)
            {
                throw new ArgumentNullException(nameof(oWorksetConfig));
            }
            this.oConfig = oWorksetConfig;
        }

        /// <summary>
        /// Builds a fresh config using whatever defaults the ckWorksetConfig constructor gives, so
        /// a wrapper made this way shares settings with no one else.
        /// </summary>
        public ThBatchReleaseInstructions() : this(new ckWorksetConfig()) { }

        /// <summary>
        /// Unlike the constructor, a null config converts to a null wrapper instead of throwing, so
        /// a cast such as (ThBatchReleaseInstructions)someConfig on a null value yields null and
        /// any error appears only when the result is used.
        /// </summary>
        public static explicit operator ThBatchReleaseInstructions(ckWorksetConfig oWorksetConfig)
        {
            if (oWorksetConfig != null)
            {
                
                // Wraps the given instance rather than copying it, so edits through the cast
                // result change the caller's config.
                return new ThBatchReleaseInstructions(oWorksetConfig);
            }
            else return null;
        }

        /// <summary>
        /// Every property from here down is a straight pass-through; no validation, range check,
        /// trimming or conversion happens at this layer, so any value a caller assigns reaches the
        /// config as is.
        /// </summary>
        public bool ValidateDblBlankPage { get => oConfig.ValidateDblBlankPage; set => oConfig.ValidateDblBlankPage = value; }
        public bool OCRMultiThread { get => oConfig.OCRMultiThread; set => oConfig.OCRMultiThread = value; }
        public int RecognitionThreads { get => oConfig.RecognitionThreads; set => oConfig.RecognitionThreads = value; }
        public string ValidateQAStage { get => oConfig.ValidateQAStage; set => oConfig.ValidateQAStage = value; }
        public string ValidateVBScripting { get => oConfig.ValidateVBScripting; set => oConfig.ValidateVBScripting = value; }
        public string ValidateSQLSecFile { get => oConfig.ValidateSQLSecFile; set => oConfig.ValidateSQLSecFile = value; }
        public string ValidateSQLCommand { get => oConfig.ValidateSQLCommand; set => oConfig.ValidateSQLCommand = value; }
        public string ValidateSQLUserMsg { get => oConfig.ValidateSQLUserMsg; set => oConfig.ValidateSQLUserMsg = value; }
        public string ExportFormat { get => oConfig.ExportFormat; set => oConfig.ExportFormat = value; }
        /// <summary>
        /// The getter returns whatever list the config property returns and the setter stores the
        /// given list; no copy is made here, so adding items to a list obtained from this property
        /// affects the config only to the extent that the config property hands out its own list.
        /// </summary>
        public List<string> ExportMetaDataList { get => oConfig.ExportMetaDataList; set => oConfig.ExportMetaDataList = value; }
        /// <summary>
        /// Resolution, compression, thread and timeout numbers are plain ints with no lower or
        /// upper bound enforced here, so zero or negative values pass straight through to the
        /// config.
        /// </summary>
        public int ExportFormatResolutionX { get => oConfig.ExportFormatResolutionX; set => oConfig.ExportFormatResolutionX = value; }
        public int ExportFormatResolutionY { get => oConfig.ExportFormatResolutionY; set => oConfig.ExportFormatResolutionY = value; }
        public string ExportFormatCompressionType { get => oConfig.ExportFormatCompressionType; set => oConfig.ExportFormatCompressionType = value; }
        public int ExportFormatCompressionTolerance { get => oConfig.ExportFormatCompressionTolerance; set => oConfig.ExportFormatCompressionTolerance = value; }
        public int ExportPDFLayerTreads { get => oConfig.ExportPDFLayerTreads; set => oConfig.ExportPDFLayerTreads = value; }
        public int ExportPDFLayerTimeout { get => oConfig.ExportPDFLayerTimeout; set => oConfig.ExportPDFLayerTimeout = value; }
        public bool ExportPDFLayerTimeoutPublishAnyway { get => oConfig.ExportPDFLayerTimeoutPublishAnyway; set => oConfig.ExportPDFLayerTimeoutPublishAnyway = value; }
        public bool ExportPDFLayerFirst { get => oConfig.ExportPDFLayerFirst; set => oConfig.ExportPDFLayerFirst = value; }
        public string ExportPDFLayerLang { get => oConfig.ExportPDFLayerLang; set => oConfig.ExportPDFLayerLang = value; }
        public string ExportPDFRenderize { get => oConfig.ExportPDFRenderize; set => oConfig.ExportPDFRenderize = value; }
        public string ExportPDFEngines { get => oConfig.ExportPDFEngines; set => oConfig.ExportPDFEngines = value; }

        public string ExportReorderDocumentCriteria { get => oConfig.ExportReorderDocumentCriteria; set => oConfig.ExportReorderDocumentCriteria = value; }
        public string ExportReorderPagesCriteria { get => oConfig.ExportReorderPagesCriteria; set => oConfig.ExportReorderPagesCriteria = value; }
        public string ExportAsyncRelease { get => oConfig.ExportAsyncRelease; set => oConfig.ExportAsyncRelease = value; }
        public string ExportTempPath { get => oConfig.ExportTempPath; set => oConfig.ExportTempPath = value; }
        /// <summary>
        /// ExportCutEachNPages, ExportDiscard1stPage and ExportKbLimitPerFile accept any int,
        /// including zero or negative, without adjustment in this class.
        /// </summary>
        public int ExportCutEachNPages { get => oConfig.ExportCutEachNPages; set => oConfig.ExportCutEachNPages = value; }
        public int ExportDiscard1stPage { get => oConfig.ExportDiscard1stPage; set => oConfig.ExportDiscard1stPage = value; }
        public int ExportKbLimitPerFile { get => oConfig.ExportKbLimitPerFile; set => oConfig.ExportKbLimitPerFile = value; }
        /// <summary>
        /// Decimal is passed through unchanged; no rounding or scale adjustment is applied here.
        /// </summary>
        public decimal ExportDeleteBlankPagesByBytePerPixel { get => oConfig.ExportDeleteBlankPagesByBytePerPixel; set => oConfig.ExportDeleteBlankPagesByBytePerPixel = value; }
        public bool ExportAllowDocumentWithoutPages { get => oConfig.ExportAllowDocumentWithoutPages; set => oConfig.ExportAllowDocumentWithoutPages = value; }
        public bool ExportToFileSystem { get => oConfig.ExportToFileSystem; set => oConfig.ExportToFileSystem = value; }
        public string ExportToFileSystemPath { get => oConfig.ExportToFileSystemPath; set => oConfig.ExportToFileSystemPath = value; }
        public string ExportToFileSystemFileName { get => oConfig.ExportToFileSystemFileName; set => oConfig.ExportToFileSystemFileName = value; }
        public bool ExportToFileSystemAllowDuplicated { get => oConfig.ExportToFileSystemAllowDuplicated; set => oConfig.ExportToFileSystemAllowDuplicated = value; }
        public string ExportToFileSystemIndexFile { get => oConfig.ExportToFileSystemIndexFile; set => oConfig.ExportToFileSystemIndexFile = value; }
        public string ExportToFileSystemIndexFileFormat { get => oConfig.ExportToFileSystemIndexFileFormat; set => oConfig.ExportToFileSystemIndexFileFormat = value; }
        public string ExportToFileSystemIndexName { get => oConfig.ExportToFileSystemIndexName; set => oConfig.ExportToFileSystemIndexName = value; }
        public bool ExportToFileSystemReleaseBatchComplete { get => oConfig.ExportToFileSystemReleaseBatchComplete; set => oConfig.ExportToFileSystemReleaseBatchComplete = value; }
        public string ExportToFileSystemReleaseBatchCompletePath { get => oConfig.ExportToFileSystemReleaseBatchCompletePath; set => oConfig.ExportToFileSystemReleaseBatchCompletePath = value; }

        public string ExportToFileSystemReleaseBatchCompleteRename { get => oConfig.ExportToFileSystemReleaseBatchCompleteRename; set => oConfig.ExportToFileSystemReleaseBatchCompleteRename = value; }

        /// <summary>
        /// Each export target from here down follows the same pattern: a bool switch plus string
        /// settings, stored independently, so turning a target off leaves its other settings intact
        /// in the config.
        /// </summary>
        public bool ExportToFTP { get => oConfig.ExportToFTP; set => oConfig.ExportToFTP = value; }
        public string ExportToFTP_SecFile { get => oConfig.ExportToFTP_SecFile; set => oConfig.ExportToFTP_SecFile = value; }
        public string ExportToFTP_FileName { get => oConfig.ExportToFTP_FileName; set => oConfig.ExportToFTP_FileName = value; }
        public bool ExportToFTP_SerializeNames { get => oConfig.ExportToFTP_SerializeNames; set => oConfig.ExportToFTP_SerializeNames = value; }
        public string ExportToFTP_IndexFile { get => oConfig.ExportToFTP_IndexFile; set => oConfig.ExportToFTP_IndexFile = value; }
        public int ExportToFTP_Timeout { get => oConfig.ExportToFTP_Timeout; set => oConfig.ExportToFTP_Timeout = value; }
        /// <summary>
        /// The ExportToElvenix properties read and write the ExportToThuban members of the config,
        /// so the public name and the stored name differ; renaming either side means updating this
        /// mapping by hand.
        /// </summary>
        public bool ExportToElvenix { get => oConfig.ExportToThuban; set => oConfig.ExportToThuban = value; }
        public string ExportToElvenix_SecFile { get => oConfig.ExportToThuban_SecFile; set => oConfig.ExportToThuban_SecFile = value; }
        public string ExportToElvenix_Class { get => oConfig.ExportToThuban_Class; set => oConfig.ExportToThuban_Class = value; }
        public string ExportToElvenix_ItemName { get => oConfig.ExportToThuban_ItemName; set => oConfig.ExportToThuban_ItemName = value; }
        /// <summary>
        /// These keep the ExportTothuban spelling on both sides and therefore sit next to the
        /// ExportToElvenix properties while mapping by identical name.
        /// </summary>
        public string ExportTothuban_ItemFields { get => oConfig.ExportTothuban_ItemFields; set => oConfig.ExportTothuban_ItemFields = value; }
        public string ExportTothuban_UpdateCriteria { get => oConfig.ExportTothuban_UpdateCriteria; set => oConfig.ExportTothuban_UpdateCriteria = value; }
        public string ExportTothuban_UpdateCriteriaChangeFieldsOfPrevious { get => oConfig.ExportTothuban_UpdateCriteriaChangeFieldsOfPrevious; set => oConfig.ExportTothuban_UpdateCriteriaChangeFieldsOfPrevious = value; }
        public bool ExportTothuban_OnlyFields { get => oConfig.ExportTothuban_OnlyFields; set => oConfig.ExportTothuban_OnlyFields = value; }
        public bool ExportToSQL { get => oConfig.ExportToSQL; set => oConfig.ExportToSQL = value; }
        public string ExportToSQL_SecFile { get => oConfig.ExportToSQL_SecFile; set => oConfig.ExportToSQL_SecFile = value; }
        public string ExportToSQL_Command { get => oConfig.ExportToSQL_Command; set => oConfig.ExportToSQL_Command = value; }
        public bool ExportToSharepoint { get => oConfig.ExportToSharepoint; set => oConfig.ExportToSharepoint = value; }
        public string ExportToSharepoint_SecFile { get => oConfig.ExportToSharepoint_SecFile; set => oConfig.ExportToSharepoint_SecFile = value; }
        public string ExportToSharepoint_Library { get => oConfig.ExportToSharepoint_Library; set => oConfig.ExportToSharepoint_Library = value; }
        public string ExportToSharepoint_ItemName { get => oConfig.ExportToSharepoint_ItemName; set => oConfig.ExportToSharepoint_ItemName = value; }
        public string ExportToSharepoint_UploadStrategy { get => oConfig.ExportToSharepoint_UploadStrategy; set => oConfig.ExportToSharepoint_UploadStrategy = value; }
        public bool ExportToAmazon { get => oConfig.ExportToAmazon; set => oConfig.ExportToAmazon = value; }
        public string ExportToAmazon_SecFile { get => oConfig.ExportToAmazon_SecFile; set => oConfig.ExportToAmazon_SecFile = value; }
        public string ExportToAmazon_BucketName { get => oConfig.ExportToAmazon_BucketName; set => oConfig.ExportToAmazon_BucketName = value; }
        public string ExportToAmazon_DocumentKey { get => oConfig.ExportToAmazon_DocumentKey; set => oConfig.ExportToAmazon_DocumentKey = value; }
        public bool ExportToEmail { get => oConfig.ExportToEmail; set => oConfig.ExportToEmail = value; }
        public string ExportToEmail_SecFile { get => oConfig.ExportToEmail_SecFile; set => oConfig.ExportToEmail_SecFile = value; }
        public string ExportToEmail_Mailbox { get => oConfig.ExportToEmail_Mailbox; set => oConfig.ExportToEmail_Mailbox = value; }
        public string ExportToEmail_EmailTo { get => oConfig.ExportToEmail_EmailTo; set => oConfig.ExportToEmail_EmailTo = value; }
        public string ExportToEmail_EmailCc { get => oConfig.ExportToEmail_EmailCc; set => oConfig.ExportToEmail_EmailCc = value; }
        public string ExportToEmail_EmailBcc { get => oConfig.ExportToEmail_EmailBcc; set => oConfig.ExportToEmail_EmailBcc = value; }
        public string ExportToEmail_EmailSubject { get => oConfig.ExportToEmail_EmailSubject; set => oConfig.ExportToEmail_EmailSubject = value; }
        public string ExportToEmail_EmailBody { get => oConfig.ExportToEmail_EmailBody; set => oConfig.ExportToEmail_EmailBody = value; }
        public string ExportToEmail_EmailBodyType { get => oConfig.ExportToEmail_EmailBodyType; set => oConfig.ExportToEmail_EmailBodyType = value; }
        public bool ExportToEmail_EmailAddFile { get => oConfig.ExportToEmail_EmailAddFile; set => oConfig.ExportToEmail_EmailAddFile = value; }

        /// <summary>
        /// Casts the result of oConfig.Clone to ckWorksetConfig, so an InvalidCastException follows
        /// if that method ever returns another type; how independent the new wrapper's settings
        /// are, including shared lists, depends entirely on what ckWorksetConfig.Clone copies.
        /// </summary>
        public object Clone() => new ThBatchReleaseInstructions((ckWorksetConfig)oConfig.Clone());
        
    }
}
