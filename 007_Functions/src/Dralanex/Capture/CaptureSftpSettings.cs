/*
 * Holds the SFTP capture options of a workset and fills them from its instruction sections through
 * the same name, path and dictionary chain as the other capture settings. After the key switch, a
 * source whose flag is not set has its connection fields blanked and its numbers zeroed. Parsing
 * still reports success in that case. Errors surface as a false return with text in LastErrMsg or
 * errMsg.
 */
using System;
using System.Collections.Generic;

using System.IO;


using App.ConcurrencyDemo;

namespace Dralanex.Capture
{
    public class CaptureSftpSettings : ICloneable
    {
        public bool Enabled;

        public string SecFile = "";
        public string SourcePath = "";

        /// <summary>
        /// These defaults hold only until a parse. If Enabled ends false they become 0, not these
        /// values.
        /// </summary>
        public int Timeout = 60;
        public int FileCountLimit = 5;

        public string LastErrMsg = "";
        public List<string> UnknownParams = new List<string>();

        // --------------------------------------------------------------------------------
        public CaptureSftpSettings()
        {

        }

        /// <summary>
        /// The load result is dropped here, so a failed load shows only through LastErrMsg.
        /// </summary>
        public CaptureSftpSettings(string worksetName)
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

            // Only UnknownParams is reset, so a key missing from a later parse leaves the earlier
            // value in place.
            UnknownParams.Clear();

            try
            {
                foreach (KeyValuePair<string, string> kvp in instructionsSections)
                {
                    string value = kvp.Value;
                    switch (kvp.Key)
                    {
                        case "chkFTPInput":
                            Enabled = ValueParser.ParseBool(value);
                            break;
                        case "cmbInputFtpSecFile":
                            SecFile = value;
                            break;
                        case "nupInputFTPTimeout":
                            // Parsed numbers are stored as they come, with no range check on the
                            // timeout or the file count.
                            Timeout = ValueParser.ParseInt(value);
                            break;
                        case "nupInputFTPFileCountLimit":
                            FileCountLimit = ValueParser.ParseInt(value);
                            break;
                        case "txtInputFTPSourcePath":
                            SourcePath = value;
                            break;
                        default:
                            UnknownParams.Add(kvp.Key);
                            break;
                    }
                }

                // Runs after the loop, so key order doesn't matter. For example, chkFTPInput false
                // with nupInputFTPTimeout 30 ends with Timeout 0, SecFile "" and a true return.
                if ( !Enabled )
                {
                    SecFile = "";
                    Timeout = 0;
                    FileCountLimit = 0;
                    SourcePath = "";
                }

                return true;
            }
            catch (Exception ex)
            {
                // The prefix names the class, and the same text is copied to LastErrMsg.
                errMsg = "CaptureSftpSettings: " + ex.Message;
                LastErrMsg = errMsg;
                return false;
            }
        }
        // ----------------------------------------------------------------------------
        public object Clone()
        {
            // Only UnknownParams needs a fresh copy; the other members are values or immutable
            // strings.
            CaptureSftpSettings newSettings = (CaptureSftpSettings)this.MemberwiseClone();

            newSettings.UnknownParams = new List<string>(this.UnknownParams);

            return newSettings;
        }
    }

}
