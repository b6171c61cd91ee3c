/*
 * Holds the state shared while rules run over a batch, document and page, and records the result
 * of one rule. rulesContext keeps the current batch, document and page, candidate field values,
 * prompt and completion token counters, and the strings used to split and wrap rule parameters.
 * checkRunning walks from page to document to batch and reports a halt, while resetHalt clears
 * those halts. ckRuleExecResult stores a rule's text, number, status string and the stream text
 * before and after it ran.
 */
#nullable enable
using DraviVo;
using talvaTia;
using System.Collections.Generic;
using System.Numerics;
using static System.Net.Mime.MediaTypeNames;

namespace alreTra {
    public class rulesContext {
        public ThBatch? ckBatch;
        public ThDocument? ckDocument;
        public ThDocumentPage? ckPage;
        public CkRecoPage? ckRecoPage;
        public List<ThFieldValue> candidates = new List<ThFieldValue>();

        public string OpenAiThread = "";

        public BigInteger tokenPrompt = 0;
        public BigInteger tokenCompletion = 0;

        public string ruleParamSeparator = ",";
        public string ruleParamTxtStart = "<<%Text%>>";
        public string ruleParamTxtEnd = "";


        /// <summary>
        /// Clears RecoHalt on whichever of page, document and batch are set; it returns true in
        /// every case and leaves errMsg unchanged.
        /// </summary>
        public bool resetHalt(ref string errMsg) {

            if (this.ckPage?.RecoHalt == true) { this.ckPage.RecoHalt = false; }
            if (this.ckDocument?.RecoHalt == true) { this.ckDocument.RecoHalt = false; }
            if (this.ckBatch?.RecoHalt == true) { this.ckBatch.RecoHalt = false; }
            return true;
        }

        /// <summary>
        /// Checks page, then document, then batch, and the first level found halted sets errMsg and
        /// returns false; true means no set level is halted.
        /// </summary>
        public bool checkRunning(ref string errMsg) {
            if (this.ckPage != null) {
                // Re-reads the parent each time so that the document, and below it the batch,
                // follow the current page before their halt flags are checked.
                if (this.ckDocument != this.ckPage.DocumentParentGet()) {
                    this.ckDocument = this.ckPage.DocumentParentGet();
                }
                if (this.ckPage.RecoHalt == true) {
                    // When the level gives no halt message, a fixed default text is used.
                    errMsg = string.IsNullOrWhiteSpace(this.ckPage?.RecoHaltMsg) ? "Rules halted at ckPageLvl!" : $"{this.ckPage?.RecoHaltMsg}";
                    return false;
                }
            }
            if (this.ckDocument != null) {
                if (this.ckBatch != this.ckDocument.BatchParentGet()) {
                    this.ckBatch = this.ckDocument.BatchParentGet();
                }
                if (this.ckDocument?.RecoHalt == true) {
                    errMsg = string.IsNullOrWhiteSpace(this.ckDocument?.RecoHaltMsg) ? "Rules halted at ckPageLvl!" : $"{this.ckDocument?.RecoHaltMsg}";
                    return false;
                }
            }
            if (this.ckBatch != null) { 
                if (this.ckBatch?.RecoHalt == true) {
                    errMsg = string.IsNullOrWhiteSpace(this.ckBatch?.RecoHaltMsg) ? "Rules halted at ckPageLvl!" : $"{this.ckBatch?.RecoHaltMsg}";
                    return false;
                }
            }
            return true;
        }
    }

    public class ckRuleExecResult {

        public string Rule = "";
        public string Statement = "";

        public int RuleNo = 0;


        /// <summary>
        /// Status is "Ok", "Err" or "NoExec"; these properties test it, so any other value makes
        /// all three false.
        /// </summary>
        public bool IsOk {
            get 
            {
                return this.Status == "Ok";
            }
        }

        public bool IsError {
            get 
            {
                return this.Status == "Err";
            }
        }

        public string Status = "Ok";
        public string ErrMsg = "";

        public bool NotExecuted {
            get 
            {
                return this.Status == "NoExec";
            }
        }

        public string StreamBefore = "";
        public string StreamAfter = "";

        public bool Finalized = false;

        /// <summary>
        /// An error yields " Err:" followed by ErrMsg; any other status is returned as it is.
        /// </summary>
        public override string ToString() {
            return IsError ? " Err:" + ErrMsg : this.Status;
        }
    }
}
