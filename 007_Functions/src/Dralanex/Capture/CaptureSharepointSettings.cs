/*
 * Holds the options of a document-library capture source and fills them from a workset's
 * instruction sections through the same name, path and dictionary chain as the other capture
 * settings. Unlike the SFTP settings, a source that is not enabled is reported as a failed parse.
 * This means constructing or loading a disabled workset leaves a message in LastErrMsg, while the
 * values read for it stay set.
 */
using System;
using System.Collections.Generic;

using System.IO;
using static System.Net.Mime.MediaTypeNames;


using App.ConcurrencyDemo;

namespace Dralanex.Capture
{
    public class CaptureSharepointSettings : ICloneable
    {
        public bool Enabled;
        
        public string sSharepointInputSecFile = "";
        public string sSharepointInputLibrary = "";
        public string sSharepointInputCriteria = "";
        /// <summary>
        /// Read from nupSharepointInputMaxDocs; it stays 0 until a value is parsed.
        /// </summary>
        public int iSharepointInputMaxDoc;

        public string LastErrMsg = "";
        public List<string> UnknownParams = new List<string>();

        // --------------------------------------------------------------------------------
        public CaptureSharepointSettings()
        {

        }

        /// <summary>
        /// The result is dropped. A disabled source also counts as a failure, so LastErrMsg will
        /// hold the disabled message after construction.
        /// </summary>
        public CaptureSharepointSettings(string worksetName)
        {
            if ( !string.IsNullOrEmpty(worksetName) )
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

            // The dictionary overload's disabled message arrives here as an ordinary error and is
            // stored in LastErrMsg.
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

            // Only UnknownParams is reset; the other members keep earlier values when their key is
            // absent.
            UnknownParams.Clear();

            try
            {
                foreach (KeyValuePair<string, string> kvp in instructionsSections)
                {
                    string value = kvp.Value;
                    switch (kvp.Key)
                    {
                        case "chkSharepointInput":
                            Enabled = ValueParser.ParseBool(value);
                            break;
                        case "cmbSharepointInputSecFile":
                            sSharepointInputSecFile = value;
                            break;
                        case "txtSharepointInputLibrary":
                            sSharepointInputLibrary = value;
                            break;
                        case "rtSharepointInputCriteria":
                            sSharepointInputCriteria = value;
                            break;
                        case "nupSharepointInputMaxDocs":
                            iSharepointInputMaxDoc = ValueParser.ParseInt(value);
                            break;
                        default:
                            UnknownParams.Add(kvp.Key);
                            break;
                   }
                }

                // Checked after the loop, so the fields read above stay populated even though
                // false is returned. This branch sets only errMsg; LastErrMsg is filled by the
                // name-only overload.
                if (!Enabled)
                {
                    errMsg = "Import from Sharepoint disabled";
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                // The exception path sets both errMsg and LastErrMsg, unlike the disabled branch.
                errMsg = "CaptureSharepointSettings: " + ex.Message;
                LastErrMsg = errMsg;
                return false;
            }
        }

        // ----------------------------------------------------------------------------
        public object Clone()
        {
            // UnknownParams is copied so the clone's list can change without affecting the
            // original.
            CaptureSharepointSettings newSettings = (CaptureSharepointSettings)this.MemberwiseClone();

            newSettings.UnknownParams = new List<string>(this.UnknownParams);

            return newSettings;
        }
    }
}
