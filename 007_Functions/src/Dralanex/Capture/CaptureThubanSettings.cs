/*
 * Holds the options of a document-repository capture source and fills them from a workset's
 * instruction sections through the same name, path and dictionary chain as the other capture
 * settings. The key switch covers query criteria, workflow tray selection and desktop auto-open
 * tuning. Each boolean flag is stored separately from its matching value, and no rule links them
 * during parsing. As with CaptureSharepointSettings, a source whose flag is false ends the parse
 * with false and a disabled message, after every value has already been read.
 */
using System;
using System.Collections.Generic;

using System.IO;
using static System.Net.Mime.MediaTypeNames;


using App.ConcurrencyDemo;

namespace Dralanex.Capture
{
    public class CaptureThubanSettings : ICloneable
    {
        public bool Enabled;

        /// <summary>
        /// Filled from the cmbThubanInputMode key, since the switch has no key named after the
        /// field.
        /// </summary>
        public string SecFile = "";
        public string UpdateErrorFieldsUpdate = "";

        /// <summary>
        /// Each b-prefixed flag sits beside the value it pairs with. Parsing stores both
        /// independently, so a value may be set while its flag is false.
        /// </summary>
        public bool bSQLCriteria;
        public string SQLCriteria = "";

        public bool bFieldsCriteria;
        public string FieldsCriteriaClass = "";
        public string FieldsCriteria = "";
        public string FieldsBringThis = "";

        public string FieldIDU = "";

        /// <summary>
        /// The flag and the tray name are filled from separate keys and are never checked against
        /// each other.
        /// </summary>
        public bool bWorkflowTray = false;
        public string WorkflowTray = "";

        public bool DesktopAutoOpen;

        /// <summary>
        /// One thread and zero cache items apply when the workset has no matching key. A parsed
        /// value replaces them with no range check.
        /// </summary>
        public int DesktopAutoOpenThreads = 1;
        public int DesktopAutoOpenCacheItems = 0;

        /// <summary>
        /// Replaced by nupThubanInputNoItems when present; otherwise 10 remains.
        /// </summary>
        public int NoItems = 10;

        public string LastErrMsg = "";
        public List<string> UnknownParams = new List<string>();

        // --------------------------------------------------------------------------------
        public CaptureThubanSettings()
        {

        }

        /// <summary>
        /// The result is dropped, so a disabled or missing workset shows only through LastErrMsg.
        /// </summary>
        public CaptureThubanSettings(string worksetName)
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

            // Only UnknownParams is reset, so the other members keep values from earlier parses or
            // initializers when a key is absent.
            UnknownParams.Clear();

            try
            {
                foreach (KeyValuePair<string, string> kvp in instructionsSections)
                {
                    string value = kvp.Value;
                    switch (kvp.Key)
                    {
                        case "chkThubanImport":
                            Enabled = ValueParser.ParseBool(value);
                            break;
                        case "cmbThubanInputMode":
                            SecFile = value;
                            break;
                        case "txtThubanInputUpdateError":
                            UpdateErrorFieldsUpdate = value;
                            break;

                        case "chkThubanInputSQLCriteria":
                            bSQLCriteria = ValueParser.ParseBool(value);
                            break;
                        case "txtThubanInputSQLCriteria":
                            SQLCriteria = value;
                            break;
                        case "chkThubanInputFieldsCriteria":
                            bFieldsCriteria = ValueParser.ParseBool(value);
                            break;
                        case "cmbThubanInputFieldsCriteriaClass":
                            FieldsCriteriaClass = value;
                            break;
                        case "txtThubanInputFieldsCriteria":
                            FieldsCriteria = value;
                            break;
                        case "txtThubanInputFieldsBringThis":
                            FieldsBringThis = value;
                            break;

                        case "chkThubanInputWorkflowTray":
                            bWorkflowTray = ValueParser.ParseBool(value);
                            break;
                        case "txtThubanInputWorkflowTray":
                            WorkflowTray = value;
                            break;

                        case "chkThubanInputAutoOpen":
                            DesktopAutoOpen = ValueParser.ParseBool(value);
                            break;
                        case "nupThubanInputAutoOpenCacheItems":
                            DesktopAutoOpenCacheItems = ValueParser.ParseInt(value);
                            break;
                        case "nupThubanInputAutoOpenThreads":
                            DesktopAutoOpenThreads = ValueParser.ParseInt(value);
                            break;

                        case "cmbThubanInputFieldIDU":
                            FieldIDU = value;
                            break;

                        case "nupThubanInputNoItems":
                            NoItems = ValueParser.ParseInt(value);
                            break;

                        default:
                            UnknownParams.Add(kvp.Key);
                            break;
                   }
                }

                // Runs after the loop, so chkThubanImport can appear anywhere in the sections.
                // When it is false the other fields stay filled, but false is returned and only
                // errMsg is set here.
                if (!Enabled)
                {
                    errMsg = "Import from thuban disabled";
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any exception leaves the fields partly updated. The prefixed message goes to
                // both errMsg and LastErrMsg.
                errMsg = "CaptureThubanSettings: " + ex.Message;
                LastErrMsg = errMsg;
                return false;
            }
        }

        // ----------------------------------------------------------------------------
        public object Clone()
        {
            // Copying UnknownParams is enough for an independent clone, because every other member
            // is a value or an immutable string.
            CaptureThubanSettings newSettings = (CaptureThubanSettings)this.MemberwiseClone();

            newSettings.UnknownParams = new List<string>(this.UnknownParams);

            return newSettings;
        }

    }

}
