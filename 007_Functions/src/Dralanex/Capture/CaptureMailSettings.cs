/*
 * Holds the mail-capture options of a workset and fills them from its instruction sections. It
 * follows the same path as the file-system settings: the workset name becomes an XML path,
 * WorksetSecrets loads the sections, and a key switch copies the values onto properties. The
 * initializers give usable defaults, including the field-mapping template, so a workset that omits
 * a key keeps them. Errors come back as a false return with text in LastErrMsg or the errMsg out
 * parameter.
 */
using System;
using System.Collections.Generic;

using System.IO;



using App.ConcurrencyDemo;

namespace Dralanex.Capture
{
    public class CaptureMailSettings : ICloneable
    {
        public bool Enabled;

        public string SecFile { get; set; } = "";
        public string MailboxName { get; set; } = "";
        public string FolderName { get; set; } = "";
        public string DownloadPath { get; set; } = "";

        /// <summary>
        /// Default mapping made of '|'-separated NAME=[TOKEN] pairs. rtEmailInputFields replaces
        /// the whole string; nothing is merged.
        /// </summary>
        public string Fields { get; set; } = "MAIL_ID=[MAIL_ID]|MAIL_FROM=[MAIL_FROM]|MAIL_FROM_EMAIL=[MAIL_FROM_EMAIL]|MAIL_TO=[MAIL_TO]|MAIL_DATE=[MAIL_DATE]|MAIL_SUBJECT=[MAIL_SUBJECT]|MAIL_PREVIEW=[MAIL_BODY_PREVIEW]|MAIL_BODY_TEXT=[MAIL_BODY_TEXT]|MAIL_BODY_HTML=[MAIL_BODY_HTML]|MAIL_ATTACH_TYPE=[MAIL_ATTACH_TYPE]|MAIL_ATTACH_NAME=[MAIL_ATTACH_NAME]";

        /// <summary>
        /// Kept as a single '|'-separated string here, not split into a list as the file-system
        /// settings do.
        /// </summary>
        public string AcceptedFiles { get; set; } = "EML|PDF|TIF";

        public string DownloadedMailAction { get; set; } = "";

        public string PDFRenderFormat { get; set; } = "ENVELOPE";

        /// <summary>
        /// NoItems and ValidateNPublish have no key in the switch below, so parsing never changes
        /// these initializers.
        /// </summary>
        public int NoItems = 10;

        public bool ValidateNPublish = true;


        public string LastErrMsg = "";
        public List<string> UnknownParams = new List<string>();

        // --------------------------------------------------------------------------------
        public CaptureMailSettings()
        {

        }

        /// <summary>
        /// Loads at construction when a name is given. The result is dropped, so read LastErrMsg
        /// afterwards.
        /// </summary>
        public CaptureMailSettings(string worksetName)
        {
            if (!string.IsNullOrEmpty(worksetName))
            {
                GetInstructions(worksetName);
            }
        }

        // --------------------------------------------------------------------------------
        public bool GetInstructions(string worksetName)
        {
            string error_msg = "";
            // Same layout as the other capture settings: root path, then the Batches folder, then
            // the workset name with .xml.
            string path = Functions.ckConfig.RootPathGet() + "Batches" + Path.DirectorySeparatorChar + worksetName + ".xml";
            if (!File.Exists(path))
            {
                LastErrMsg = "Workset XML Definition not found: " + path;
                return false;
            }

            if (!GetInstructions(path, worksetName, out _, out error_msg))
            {
                LastErrMsg = error_msg;
                return false;
            }

            LastErrMsg = "";
            return true;
        }

        // --------------------------------------------------------------------------------
        public bool GetInstructions(string worksetPath, string worksetName, out Dictionary<string, string> instructionsSections, out string errMsg)
        {
            if (!WorksetSecrets.TryLoadWorkset(worksetPath, worksetName, out instructionsSections, out errMsg))
            {
                return false;
            }

            if (!GetInstructions(instructionsSections, out errMsg))
            {
                return false;
            }

            return true;
        }

        // --------------------------------------------------------------------------------
        public bool GetInstructions(Dictionary<string, string> instructionsSections, out string errMsg)
        {
            errMsg = "";

            // Only UnknownParams is reset. Every other member, Enabled included, keeps its current
            // value when its key is absent.
            UnknownParams.Clear();

            try
            {
                foreach (KeyValuePair<string, string> kvp in instructionsSections)
                {
                    string value = kvp.Value;
                    switch (kvp.Key)
                    {
                        case "chkEmailInput":
                            Enabled = ValueParser.ParseBool(value);
                            break;
                        case "cmbEmailInputSecFile":
                            SecFile = value;
                            break;
                        case "txtEmailInputMailboxName":
                            MailboxName = value;
                            break;
                        case "cmbEmailInputFolderName":
                            FolderName = value;
                            break;
                        // Both key spellings set DownloadPath. If both are present, the one
                        // enumerated later wins.
                        case "txtEmailIInputDownloadPath":
                        case "txtEmailInputDownloadPath":
                            DownloadPath = value;
                            break;
                        case "rtEmailInputFields":
                            Fields = value;
                            break;
                        case "rtEmailInputAcceptedFormats":
                            AcceptedFiles = value;
                            break;
                        case "cmbEmailInputAction":
                            DownloadedMailAction = value;
                            break;
                        case "cmbInputPDFRenderizationFormat":
                            PDFRenderFormat = value;
                            break;
                        default:
                            UnknownParams.Add(kvp.Key);
                            break;
                    }
                }

                // Nothing is normalised after the loop, and a mail source whose flag is false
                // still returns true.
                return true;
            }
            catch (Exception ex)
            {
                errMsg = "CaptureMailSettings: " + ex.Message;
                LastErrMsg = errMsg;
                return false;
            }
        }

        // ----------------------------------------------------------------------------
        public object Clone()
        {
            // Strings are immutable, so sharing them is harmless; UnknownParams is the only
            // mutable reference member and gets its own copy.
            CaptureMailSettings newSettings = (CaptureMailSettings)this.MemberwiseClone();

            newSettings.UnknownParams = new List<string>(this.UnknownParams);

            return newSettings;
        }

    }

}
