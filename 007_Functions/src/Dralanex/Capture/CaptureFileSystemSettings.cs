/*
 * Holds the file-system capture options of a workset and fills them from the workset's instruction
 * sections. A name goes through GetInstructions(name), which builds the XML path under the
 * configured root. The path overload loads the name/value sections through WorksetSecrets. The
 * dictionary overload then maps each known key onto a field and collects the rest in
 * UnknownParams. Failures come back as a false return plus text in LastErrMsg or errMsg rather
 * than as exceptions, and Clone gives a copy whose lists can be changed without touching the
 * original.
 */
using System;
using System.Collections.Generic;


using System.IO;
using System.Windows.Forms;

using App.ConcurrencyDemo;

using Functions;

namespace Dralanex.Capture
{
    public class CaptureFileSystemSettings : ICloneable
    {
        public string sDirectory = "";

        /// <summary>
        /// Page count read from txt_SeparatePerPage. It is forced to 0 after parsing unless
        /// chk_SeparatePerPages was true, so 0 is what a disabled split looks like.
        /// </summary>
        public int iSeparateEachNPages;

        /// <summary>
        /// Threshold read from txt_DeleteBlankPagesCriteria. It is forced to 0 after parsing unless
        /// chk_DeleteBlankPages was true.
        /// </summary>
        public decimal dCheckBlankPage;

        /// <summary>
        /// One entry per '|'-separated item of clbInputAcceptedFiles, kept in the given order, with
        /// duplicates and empty items as they appear.
        /// </summary>
        public List<string> sInputAcceptedFiles = new List<string>();

        /// <summary>
        /// This default stays when the sections carry no cmbInputPDFRenderizationFormat key.
        /// </summary>
        public string sPDFRenderizationFormat = "PNG150";

        public string sSetFieldFromFileName = "";

        public string sSetFieldFromFilePath = "";

        public string sInputFieldNameSeparatorList = "";
        /// <summary>
        /// Holds the text inside each bracketed item of cmbInputFieldNameSeparatorOrder, in order
        /// of appearance.
        /// </summary>
        public List<string> sInputFieldNameSeparatorOrder = new List<string>();

        public bool bInputDeleteOnImport;

        public bool bInputCutEachDocument;

        public bool bInputEnableNested;

        public bool bInputFieldsFromIndexFile;

        /// <summary>
        /// Unlike the other string fields this one has no initializer, so it stays null until
        /// cmbInputFieldOwner is read.
        /// </summary>
        public string sSetFieldWithFileOwner;

        public int iInputFSCriteriaAging;

        public int iInputFSCriteriaSize;

        public string sInputFSCriteriaFlag = "";

        public bool bInputFSCriteriaAccess;

        public string LastErrMsg = "";
        /// <summary>
        /// Keys from the last dictionary parse that matched no case. It is cleared at the start of
        /// each parse.
        /// </summary>
        public List<string> UnknownParams = new List<string>();

        // --------------------------------------------------------------------------------
        public CaptureFileSystemSettings()
        {

        }

        /// <summary>
        /// Loads at construction when a name is given, but the bool result is dropped, so callers
        /// must read LastErrMsg to learn whether loading worked. A null or empty name leaves every
        /// field at its initializer.
        /// </summary>
        public CaptureFileSystemSettings(string worksetName)
        {
            if (!string.IsNullOrEmpty(worksetName))
            {
                GetInstructions(worksetName);
            }
        }

        // --------------------------------------------------------------------------------
        public bool GetInstructions(string worksetName)
        {
            // The workset file is looked up as RootPathGet() + "Batches/" + name + ".xml", so the
            // root path is expected to end with a separator.
            string error_msg = "";
            string path = ckConfig.RootPathGet() + "Batches" + Path.DirectorySeparatorChar + worksetName + ".xml";
            // A missing file is reported without calling the loader, and the message carries the
            // full path that was tried.
            if (!File.Exists(path))
            {
                LastErrMsg = "Workset XML Definition not found: " + path;
                return false;
            }

            // The sections dictionary is discarded here; only the fields filled by the dictionary
            // overload are kept.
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
            // If the loader fails, the dictionary overload is skipped and errMsg is whatever the
            // loader set.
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
            // These two flags are locals, not fields, and only gate the cleanup after the loop.
            // That lets the flag keys come before or after their value keys.
            bool bDeleteBlanks = false;
            bool bCutter = false;

            // Only the three lists are reset. Scalar fields keep their value from the constructor
            // or an earlier parse when their key is absent, so reparsing the same instance can
            // carry old values forward.
            UnknownParams.Clear();
            sInputAcceptedFiles.Clear();
            sInputFieldNameSeparatorOrder.Clear();

            try
            {
                foreach (KeyValuePair<string, string> kvp in instructionsSections)
                {
                    string value = kvp.Value;
                    switch (kvp.Key)
                    {
                        case "chk_DeleteBlankPages":
                            bDeleteBlanks = ValueParser.ParseBool(value);
                            break;
                        case "txt_DeleteBlankPagesCriteria":
                            // The parser writes straight into the field and its bool result is not
                            // checked.
                            ValueParser.TryParseDecimal(value, out dCheckBlankPage);
                            break;
                        case "chk_SeparatePerPages":
                            bCutter = ValueParser.ParseBool(value);
                            break;
                        case "txt_SeparatePerPage":
                            iSeparateEachNPages = ValueParser.ParseInt(value);
                            break;
                        case "cmbInputPDFRenderizationFormat":
                            sPDFRenderizationFormat = value;
                            break;
                        case "txtInputFolder":
                            sDirectory = value;
                            break;
                        case "chkInputDeleteOnImport":
                            bInputDeleteOnImport = ValueParser.ParseBool(value);
                            break;
                        case "chkInputCutEachDocument":
                            bInputCutEachDocument = ValueParser.ParseBool(value);
                            break;
                        case "chkInputEnableNested":
                            bInputEnableNested = ValueParser.ParseBool(value);
                            break;
                        case "clbInputAcceptedFiles":
                            // For example, "PDF|TIF" adds PDF and TIF. An empty string still adds
                            // one empty entry, because Split returns the whole string when no
                            // separator is found.
                            string[] pAcceptedFiles = value.Split('|');
                            for (int h = 0; h < pAcceptedFiles.Length; h++)
                            {
                                string ext = pAcceptedFiles[h];
                                sInputAcceptedFiles.Add(ext);
                            }
                            break;
                        case "cmbInputFieldName":
                            sSetFieldFromFileName = value;
                            break;
                        case "cmbInputFieldPath":
                            sSetFieldFromFilePath = value;
                            break;
                        case "cmbInputFieldOwner":
                            sSetFieldWithFileOwner = value;
                            break;
                        case "cmbInputFieldNameSeparatorList":
                            sInputFieldNameSeparatorList = value;
                            break;
                        case "cmbInputFieldNameSeparatorOrder":
                            // An empty value adds nothing. Otherwise each '[' starts a piece, and
                            // the text before that piece's first ']' is kept: "[NAME][DATE]"
                            // splits into "", "NAME]" and "DATE]", giving NAME and DATE. A piece
                            // with no ']', such as the leading "", is skipped.
                            if (value != "")
                            {
                                string[] pSeparatorRelashionShip = value.Split('[');
                                for (int h = 0; h < pSeparatorRelashionShip.Length; h++)
                                {
                                    string sInputFieldSeparator = pSeparatorRelashionShip[h];
                                    int n = sInputFieldSeparator.IndexOf(']');
                                    if (n >= 0)
                                    {
                                        sInputFieldNameSeparatorOrder.Add(sInputFieldSeparator.Substring(0, n));
                                    }
                                }
                            }
                            break;
                        case "chkInputFieldsFromIndexFile":
                            bInputFieldsFromIndexFile = ValueParser.ParseBool(value);
                            break;
                        case "nupInputFSCriteriaAging":
                            iInputFSCriteriaAging = ValueParser.ParseInt(value);
                            break;
                        case "nupInputFSCriteriaSize":
                            iInputFSCriteriaSize = ValueParser.ParseInt(value);
                            break;
                        case "txtInputFSCriteriaFlag":
                            sInputFSCriteriaFlag = value;
                            break;
                        case "chkInputFSCriteriaAccess":
                            bInputFSCriteriaAccess = ValueParser.ParseBool(value);
                            break;
                        default:
                            UnknownParams.Add(kvp.Key);
                            break;
                    }
                }

                // Runs after the loop so the result doesn't depend on key order. For example,
                // txt_SeparatePerPage=5 with chk_SeparatePerPages false or absent ends with 0.
                if (!bCutter)
                {
                    iSeparateEachNPages = 0;
                }

                if ( !bDeleteBlanks )
                {
                    dCheckBlankPage = 0;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any exception, such as a null value reaching Split, ends the parse with the
                // fields partly updated. The message gets the class name as a prefix and is also
                // stored in LastErrMsg.
                errMsg = "CaptureFileSystemSettings: " + ex.Message;
                LastErrMsg = errMsg;
                return false;
            }
        }

        // ----------------------------------------------------------------------------
        public object Clone()
        {
            // MemberwiseClone shares reference fields, so the three lists are replaced by copies.
            // Strings can stay shared because they are immutable.
            CaptureFileSystemSettings newSettings = (CaptureFileSystemSettings)this.MemberwiseClone();

            newSettings.sInputAcceptedFiles = new List<string>(this.sInputAcceptedFiles);
            newSettings.sInputFieldNameSeparatorOrder = new List<string>(this.sInputFieldNameSeparatorOrder);
            newSettings.UnknownParams = new List<string>(this.UnknownParams);

            return newSettings;
        }
    }

}
