/*
 * Defines script hook classes whose public Boolean methods a host calls during desktop, batch,
 * viewer and recognition processing, passing domain objects by ref. In DralanexScript every hook
 * returns true and touches none of its arguments or fields. DralanexScriptTemplate and
 * DralanexScriptCleanUpRules run their work inside try/catch: a normal run returns true, while an
 * exception sets bHalt, copies the exception message into sHaltMsg and returns false. Halt state
 * and text output are kept in public instance fields, so a caller reads them from the same
 * instance after the call.
 */
using DraviVo;
using System;

namespace DralanexScripting
{
    /// <summary>
    /// Each hook here takes its arguments by ref but assigns none of them, so the caller's
    /// references are unchanged and every call reports success.
    /// </summary>
    public class DralanexScript
    {
        public Boolean Desktop_ScanningStart(ref System.Object ObdeRo)
        {
            return true;
        }
        public Boolean Desktop_PublishRequested(ref System.Object ObdeRo, ref ThBatch oDralanexBatch)
        {
            return true;
        }
        public Boolean Desktop_CaptureFilesystem(ref System.Object ObdeRo)
        {
            return true;
        }
        public Boolean Desktop_WorksetConfigurationGet(ref System.Object ObdeRo)
        {
            return true;
        }
        public Boolean Desktop_WorksetElvenixWFClicked(ref System.Object ObdeRo)
        {
            return true;
        }
        /// <summary>
        /// The web service result string is passed by ref yet never read or replaced, so validation
        /// passes for any document and any result.
        /// </summary>
        public Boolean WebServiceValidation(ref ThDocument oDralanexDocument, ref string oXMLDOCWebServiceResult)
        {
            return true;
        }
        public Boolean Batch_BatchCreate(ref ThBatch oDralanexBatch)
        {
            return true;
        }
        public Boolean Batch_PageAdd(ref ThBatch oDralanexBatch, ref ThDocumentPage oDralanexDocumentPage)
        {
            return true;
        }
        public Boolean Batch_PageAdded(ref ThBatch oDralanexBatch, ref ThDocumentPage oDralanexDocumentPage)
        {
            return true;
        }
        public Boolean Batch_DocumentAdded(ref ThDocument oDralanexDocument)
        {
            return true;
        }
        public Boolean Batch_DocumentFileAdded(ref ThDocument oDralanexDocument)
        {
            return true;
        }
        public Boolean Batch_DocumentElvenixAdded(ref ThDocument oDralanexDocument)
        {
            return true;
        }
        public Boolean Batch_DocumentValidate(ref ThDocument oDralanexDocument)
        {
            return true;
        }
        public Boolean Batch_DocumentValidated(ref ThDocument oDralanexDocument)
        {
            return true;
        }
        public Boolean Batch_PageValidate(ref ThDocumentPage oDralanexDocumentPage)
        {
            return true;
        }
        public Boolean Batch_PageValidated(ref ThDocumentPage oDralanexDocumentPage)
        {
            return true;
        }
        public Boolean Batch_DocumentsRecognized(ref ThBatch oDralanexBatch)
        {
            return true;
        }
        public Boolean Batch_DocumentsSeparate(ref ThBatch oDralanexBatch)
        {
            return true;
        }
        public Boolean Batch_DocumentsSeparated(ref ThBatch oDralanexBatch)
        {
            return true;
        }
        public Boolean Batch_Release(ref ThBatch oDralanexBatch)
        {
            return true;
        }
        /// <summary>
        /// The release instructions type is qualified with the MelnoRo namespace, which the using
        /// directives at the top do not import.
        /// </summary>
        public Boolean Batch_DocumentPublish(ref ThBatch oDralanexBatch, ref ThDocument oDralanexDocument, ref MelnoRo.ThBatchReleaseInstructions oDralanexReleaseInstructions)
        {
            return true;
        }
        public Boolean Batch_Released(ref ThBatch oDralanexBatch)
        {
            
            return true;
        }
        public Boolean DocViewer_PageLoad(ref ThDocumentPage oDralanexDocumentPage)
        {
            return true;
        }
        public Boolean DocViewer_PageLoaded(ref ThDocumentPage oDralanexDocumentPage, ref ThDocumentViewer oDralanexDocumentViewer)
        {
            return true;
        }
        public Boolean DocViewer_DocumentLoad(ref ThDocument oDralanexDocument)
        {
            return true;
        }
        public Boolean DocViewer_DocumentLoaded(ref ThDocument oDralanexDocument, ref ThDocumentViewer oDralanexDocumentViewer)
        {
            return true;
        }
        public Boolean DocViewer_DocumentClose(ref ThDocument oDralanexDocument, ref ThDocumentViewer oDralanexDocumentViewer)
        {
            return true;
        }
        /// <summary>
        /// Unlike the other viewer hooks, this one gets only the closed document's order number,
        /// passed as an Int32 by ref, and no document or viewer.
        /// </summary>
        public Boolean DocViewer_DocumentClosed(ref Int32 iDralanexDocumentOrder)
        {
            return true;
        }
        public Boolean DocViewer_FieldGotFocus(ref ThDocumentViewer oDralanexDocumentViewer, ref ThField oDralanexField, ref System.Object oVisualFieldObj)
        {
            return true;
        }
        public Boolean DocViewer_FieldKeyUp(ref ThDocumentViewer oDralanexDocumentViewer, ref ThField oDralanexField, ref System.Object oVisualFieldObj)
        {
            return true;
        }
        public Boolean DocViewer_FieldValueChanged(ref ThDocumentViewer oDralanexDocumentViewer, ref ThField oDralanexField, ref System.Object oVisualFieldObj)
        {
            return true;
        }
        public Boolean DocViewer_CustomButton1(ref ThDocument oDralanexDocument, ref ThDocumentViewer oDralanexDocumentViewer)
        {
            return true;
        }
        public Boolean DocViewer_CustomButton2(ref ThDocument oDralanexDocument, ref ThDocumentViewer oDralanexDocumentViewer)
        {
            return true;
        }
        public Boolean DocViewer_CustomButton3(ref ThDocument oDralanexDocument, ref ThDocumentViewer oDralanexDocumentViewer)
        {
            return true;
        }
        /// <summary>
        /// This is the only hook in the class with no parameters.
        /// </summary>
        public Boolean SrvWorksetProcess_BeforeCapture()
        {
            return true;
        }

        /// <summary>
        /// No method in this class reads or writes these halt fields; they keep their initial
        /// values unless code holding the instance sets them.
        /// </summary>
        public bool bHalt = false;
        public string sHaltMsg = "";
        /// <summary>
        /// The document and page positions both start at 0 and the field name starts empty.
        /// </summary>
        public long lHaltOnDoc = 0;
        public long lHaltOnPage = 0;
        public string sHaltOnField = "";
    }
    /// <summary>
    /// Holds the page-template recognition hook, with its own halt flag and message, separate from
    /// those in DralanexScript.
    /// </summary>
    public class DralanexScriptTemplate
    {
        /// <summary>
        /// The bitmap and template arguments are passed by value and are not used; on the normal
        /// path bHalt is false when the method returns true.
        /// </summary>
        public Boolean TemplateRecognize(ref ThDocumentPage oDralanexDocumentPage, object oBitmap, ThImgRecognitionTemplate oRecoTemplate)
        {
            try
            {
                bHalt = true;
                bHalt = false;
                return true;
            }
            catch (Exception exc)
            {
                // Failure path: the exception message is kept in sHaltMsg and false is returned,
                // so a caller needs both the return value and these fields to learn why
                // recognition stopped.
                bHalt = true;
                sHaltMsg = exc.Message;
                return false;
            }
        }
        public bool bHalt = false;
        public string sHaltMsg = "";
    }
    public class DralanexScriptCleanUpRules
    {
        /// <summary>
        /// ProcessText delivers its text through this field rather than its return value; it stays
        /// null until the first call assigns it.
        /// </summary>
        public string oTextStreamOut;
        /// <summary>
        /// Returns true on the normal path, leaving oTextStreamOut holding the value assigned last
        /// in the try block; the page argument is not used.
        /// </summary>
        public Boolean ProcessText(string oTextStreamIn, ref ThDocumentPage oDralanexDocumentPage)
        {
            try
            {

                if (oTextStreamIn == "1")
                {
                    oTextStreamOut = "OK";
                }
                else
                {
                    oTextStreamOut = "ERROR";
                }
                oTextStreamOut = "Hello world!";
                return true;
            }
            catch (Exception exc)
            {
                // As in the template class, an exception sets bHalt and sHaltMsg and returns
                // false; in that case oTextStreamOut keeps whatever value it held before.
                bHalt = true;
                sHaltMsg = exc.Message;
                return false;
            }
        }
        /// <summary>
        /// bHalt becomes true only through the catch block and is never reset by ProcessText, so a
        /// halt from one call remains visible after later successful calls.
        /// </summary>
        public bool bHalt = false;
        public string sHaltMsg = "";
    }
}
