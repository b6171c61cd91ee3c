/*
 * Represents one document inside a batch: its pages, its document-scoped field values, its notes,
 * and value proposals from several sources that can be voted on. Field reads and writes are routed
 * by the field definition's scope. Document values live in Fields, batch values in the parent
 * batch, and page values on the page. A "Page Inherit" value is taken from the nearest earlier
 * page that has one. Bracketed defaults are computed when a field is read, and placeholders in
 * text are replaced with field values before mail, Word and Excel output. BatchParentSet must be
 * called first, because field definitions, cuts, page file names and release settings all come
 * from that batch.
 */
using DraviVo;
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;

using System.Web;
using System.Drawing;

namespace talvaTia
{
    public class ckDoc
    {
        /// <summary>
        /// Batch that owns this document; null until BatchParentSet is called. Only
        /// FieldDecipherStringSecure and TrackLog check for null. Every other caller dereferences
        /// it directly.
        /// </summary>
        private ThBatch oBatchParent;

        public string DocumentClass { get; set; }
        /// <summary>
        /// Position of the document in its batch. Field cut actions use it to find the next
        /// document at DocumentOrder + 1. The "[DocumentOrder]" default also reads it.
        /// </summary>
        public int DocumentOrder { get; set; }
        public int DocumentInitialOrder { get; set; }
        public string DocumentName { get; set; }
        public string DocumentState { get; set; }
        public string DocumentStateStageCompleted { get; set; }
        public string DocumentFilePath { get; set; }
        public List<ThDocumentPage> Pages { get; set; } = new List<ThDocumentPage>();
        public List<ThFieldValue> Fields { get; set; } = new List<ThFieldValue>();
        public List<DraviVo.ThNote> Notes { get; set; } = new List<DraviVo.ThNote>();
        /// <summary>
        /// Set true when a page is added. DocumentPublishCheckAssemblyNeeded reassembles the output
        /// file while it is true, and nothing in this class resets it.
        /// </summary>
        public bool DocumentChanged { get; set; }
        /// <summary>
        /// When true, PageAddBlank and PageAddFromImage refuse to add pages and return an error
        /// message.
        /// </summary>
        public bool DocumentProtected { get; set; }
        public string DocumentElvenixID { get; set; }
        public string ElvenixItemID { get; set; }
        public string ElvenixItemClass { get; set; }
        /// <summary>
        /// Definitions come straight from the batch, so all documents of the batch share one field
        /// set.
        /// </summary>
        public List<ThField> FieldsGetDefinitions()
        {
            return oBatchParent.GetElvenixFieldsDefinitions();
        }
        /// <summary>
        /// The Word or Excel file that the Word* and Excel* methods validate, read and overwrite in
        /// place.
        /// </summary>
        public string DocumentOriginalFilePath { get; set; } = "";
        public bool RecoHalt { get; set; }
        public string RecoHaltMsg { get; set; } = "";
        public event System.Action<int> PageDeleted;
        public event System.Action<int> PageAdded;
        public event System.Action<string, string> FieldChanged;

        public List<ThFieldProposal> FieldProposals { get; set; } = new List<ThFieldProposal>();
        public List<ThFieldVoteResult> FieldVoteResults { get; set; } = new List<ThFieldVoteResult>();

        /// <summary>
        /// The null-conditional invoke makes raising the event with no subscribers a no-op.
        /// </summary>
        public void OnPageDeleted(int pageOrder)
        {
            PageDeleted?.Invoke(pageOrder);
        }
        public void OnPageAdded(int pageOrder)
        {
            PageAdded?.Invoke(pageOrder);
        }
        public void OnFieldChanged(string fieldName, string fieldValue)
        {
            FieldChanged?.Invoke(fieldName,fieldValue);
        }

        /// <summary>
        /// Copies only the header properties assigned below and deep-copies the pages. Each cloned
        /// page is re-parented to the new document, so edits to the clone's pages do not reach this
        /// document's page list. Fields, Notes, proposals, vote results, DocumentName,
        /// DocumentChanged and the Elvenix IDs are not assigned here. The clone keeps the same
        /// batch parent, but it is not added to the batch.
        /// </summary>
        public ThDocument Clone()
        {
            ThDocument oThDocNew = new ThDocument() ;

            oThDocNew.DocumentClass = DocumentClass;
            oThDocNew.DocumentFilePath = DocumentFilePath;
            oThDocNew.DocumentInitialOrder = DocumentInitialOrder;
            oThDocNew.DocumentOrder = DocumentOrder;
            oThDocNew.DocumentState = DocumentState;
            oThDocNew.oBatchParent = oBatchParent;
            oThDocNew.DocumentProtected = DocumentProtected;

            foreach (var page in Pages)
            {
                ThDocumentPage oThPage= page.Clone();
                ((ckPage)oThPage).DocumentParentSet(oThDocNew);
                ((ckDoc)oThDocNew).Pages.Add(oThPage);
            }

            return oThDocNew;
        }
        public void BatchParentSet(ThBatch oBatch)
        {
            oBatchParent = oBatch;
        }
        public ThBatch BatchParentGet()
        {
            return oBatchParent;
        }

        /// <summary>
        /// Replaces every occurrence of startSeparator + fieldName + finishSeparator with that
        /// field's value for page iFieldPage. Only names in the batch release instructions'
        /// FieldsList are tried, and they are matched case-sensitively. For example, with "{" and
        /// "}" and InvNo = "123", "Ref {InvNo}" becomes "Ref 123". A null input becomes "". Without
        /// a batch parent the text comes back unchanged. On an exception the error is logged and
        /// the text, as far as it was replaced, is returned.
        /// </summary>
        public string FieldDecipherStringSecure(string textStream, int iFieldPage, string startSeparator, string finishSeparator, string postFormatRules)
        {
            try
            {
                if (textStream == null)
                {
                    textStream = "";
                }

                if(oBatchParent != null)
                {
                    // This cheap check skips the loop over every defined field when the text
                    // cannot contain a placeholder.
                    if(textStream.Contains(startSeparator) && textStream.Contains(finishSeparator))
                    {
                        foreach (var field in ((ckBatch)oBatchParent).oThBatchReleaseInstructions.FieldsList.Select(f => f.FieldName).ToArray())
                        {
                            if (textStream.Contains(startSeparator + field + finishSeparator))
                            {
                                // String.Replace substitutes all occurrences at once. The values
                                // are produced by FieldGetValue, so defaults such as
                                // "[TotalPages]" are already evaluated here.
                                textStream = textStream.Replace(startSeparator + field + finishSeparator, FieldGetValue(field, iFieldPage));
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                TrackLog("CAPTIKA", "FieldDecipherStringSecure", 1, 1, exc.Message);
            }
            
            return textStream;
        }
        /// <summary>
        /// Runs two passes, braces first and then square brackets, so "{Name}" and "[Name]" both
        /// resolve. A value inserted in the first pass is itself scanned in the second.
        /// </summary>
        public string FieldDecipherString(string textStream, int iFieldPage)
        {
            textStream= FieldDecipherStringSecure(textStream, iFieldPage, "{", "}","");
            textStream = FieldDecipherStringSecure(textStream, iFieldPage, "[", "]", "");

            return textStream;
        }
        public bool FieldGetDefinition(string fieldName, ref ThField oFieldDef)
        {
            return oBatchParent.FieldGetDefinition(fieldName, ref oFieldDef);
        }
        /// <summary>
        /// Returns null when the batch has no definition with this name, instead of reporting it
        /// through a bool.
        /// </summary>
        public ThField FieldGetDefinitionObj(string fieldName)
        {
            ThField thFieldRet = null;

            if (oBatchParent.FieldGetDefinition(fieldName, ref thFieldRet))
            {
                return thFieldRet;
            }
            
            return null;
        }
        /// <summary>
        /// Looks up the definition first; an undefined field yields "" with no default applied. The
        /// stored value is then read according to FieldScope. If the value is still empty, or is
        /// itself a "[...]" token, the definition's FieldDefault is evaluated instead. A scope not
        /// listed below reads as "", so only a default can give it a value.
        /// </summary>
        public string FieldGetValue(string fieldName, int iFieldPage)
        {
            string cRetVal = "";

            ThField ofieldDefinition = null;
            if (FieldGetDefinition(fieldName, ref ofieldDefinition)== false)
            {
                return "";
            }

            switch (ofieldDefinition.FieldScope)
            {
                case "":
                case "Document":

                    //value
                    {
                        // Name matching here ignores case, while the document branch of
                        // FieldSetValue matches the exact name.
                        foreach (var field in Fields)
                        {
                            if (field.FieldName.ToUpper() == fieldName.ToUpper())
                            {
                                cRetVal = field.FieldValue;
                                break;
                            }
                        }
                    }

                    break;

                case "Batch":

                    cRetVal = oBatchParent.FieldGetValue(fieldName);

                break;

                case "Page":
                case "Page Temp":

                    // Pages are looked up by PageOrder, but the range is checked against
                    // Pages.Count, so orders are expected to run 1..Count. An out-of-range page
                    // returns "" straight away and skips default evaluation.
                    if(iFieldPage==0 || iFieldPage > Pages.Count)
                    {
                        return "";
                    }

                    cRetVal = PageGet(iFieldPage).FieldGetValue(fieldName,true);

                break;

                case "Page Inherit":

                    if (iFieldPage == 0 || iFieldPage > Pages.Count)
                    {
                        return "";
                    }

                    if (ofieldDefinition.FieldScope == "Page Inherit")
                    {
                        // Walks backwards from the requested page until a non-empty value is found
                        // or page 1 has been checked. Example: page 4 requested, pages 4 and 3
                        // empty, page 2 holds "ACME" → "ACME". Page orders with no page are
                        // skipped.
                        for (int i = 0; string.IsNullOrEmpty(cRetVal) && (iFieldPage - i) > 0; i++)
                        {
                            if (PageGet(iFieldPage - i) != null)
                            {
                                cRetVal = PageGet(iFieldPage - i).FieldGetValue(fieldName, true);
                            }
                        }
                    }
                    else
                    {
                        cRetVal = PageGet(iFieldPage).FieldGetValue(fieldName, true);
                    }
                break;

                default:

                break;
            }

            // Page lookups may yield null, and the default check below calls Length, First and
            // Last on the string, so null is normalised to "".
            if (cRetVal == null)
            {
                cRetVal = "";
            }

            // Evaluated as (default set AND value empty) OR (value looks like "[...]" AND default
            // set), so a default is always required. A stored bracket token such as "[X]" is
            // replaced by the field's default, not evaluated itself.
            if ((!string.IsNullOrEmpty(ofieldDefinition.FieldDefault) && cRetVal == "") || 
                (cRetVal.Length > 0 && cRetVal.Last() == ']' && cRetVal.First() == '[') && 
                !string.IsNullOrEmpty(ofieldDefinition.FieldDefault))
            {

                switch (ofieldDefinition.FieldDefault)
                {
                    case "[UniqueGUID]":

                        // The generated GUID is written back, so later reads find a non-empty
                        // value and return the same GUID instead of a new one.
                        cRetVal = Guid.NewGuid().ToString();
                        FieldSetValue(fieldName, cRetVal, iFieldPage);

                        break;
                    case "[TotalPages]":

                        // Counts pages that PageisVisible accepts with a threshold of 0, while
                        // "[FinalPages]" uses the batch's blank-page threshold.
                        cRetVal = (PagesCount()).ToString();

                        break;
                    case "[FinalPages]":

                        cRetVal = (PagesCount(((ckBatch)BatchParentGet()).oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel)).ToString();

                        break;
                    case "[BatchName]":

                        cRetVal = ((ckBatch)BatchParentGet()).BatchName;

                        break;
                    case "[PageOrder]":

                        cRetVal = iFieldPage.ToString();

                        break;
                    case "[PCName]":

                        cRetVal = System.Net.Dns.GetHostName();

                        break;
                    case "[Batch CreationTime]":

                        // DateTime.ToString() without a format follows the current culture.
                        cRetVal = BatchParentGet().BatchDateCreation.ToString();

                        break;
                    case "[DocumentOrder]":

                        cRetVal = DocumentOrder.ToString();

                        break;

                    case "[UserName]":

                        cRetVal = DraviVo.ThImgOps.ThGdip.oUserCredential.UserName;

                        break;

                    case "[CaptikaVersion]":

                        cRetVal = Functions.ckConfig.DralanexGetVersion();

                        break;

                    default:

                        // Date defaults: fields of type "Date" always get yyyy-MM-dd. Otherwise
                        // the text after "[Date", trimmed and without its last character, is the
                        // format. Example: "[Date dd/MM/yyyy]" → " dd/MM/yyyy]" → "dd/MM/yyyy". A
                        // format DateTime rejects falls back to yyyy-MM-dd in the catch.
                        if (string.IsNullOrEmpty(ofieldDefinition.FieldDefault) == false &&
                            ofieldDefinition.FieldDefault.StartsWith("[Date") == true)
                        {
                            try
                            {
                                if (ofieldDefinition.FieldType == "Date")
                                {
                                    cRetVal = DateTime.Now.ToString("yyyy-MM-dd");
                                }
                                else
                                {
                                    string cTmp = ofieldDefinition.FieldDefault.Substring(5).Trim();
                                    cTmp = cTmp.Substring(0, cTmp.Length - 1);
                                    cRetVal = DateTime.Now.ToString(cTmp);
                                }
                            }
                            catch (Exception exc)
                            {
                                cRetVal = DateTime.Now.ToString("yyyy-MM-dd");
                            }
                        }
                        else
                        {
                            // Any other default, bracketed or not, is returned literally. Apart
                            // from the GUID, defaults are computed on every read and never stored.
                            cRetVal = ofieldDefinition.FieldDefault;
                        }

                    break;

                }
            }

            return cRetVal;
        }

        /// <summary>
        /// Shortest form: sets the value on page 1, with no field action and no source, and
        /// discards the modified document.
        /// </summary>
        public void FieldSetValue(string fieldName, string fieldValue)
        {
            ThDocument tmpDoc = null;
            FieldSetValue(fieldName, fieldValue, 1, false, "", "", ref tmpDoc);
        }
        public void FieldSetValue(string fieldName, string fieldValue, int iFieldPage)
        {
            FieldSetValue(fieldName, fieldValue, iFieldPage, false);
        }
        public void FieldSetValue(string fieldName, string fieldValue, int iFieldPage, bool performFieldAction)
        {
            FieldSetValue(fieldName, fieldValue, iFieldPage, performFieldAction, "");
        }
        public void FieldSetValue(string fieldName, string fieldValue, int iFieldPage, bool performFieldAction, string fieldSource)
        {
            FieldSetValue( fieldName, fieldValue, iFieldPage, performFieldAction, fieldSource, "");
        }
        /// <summary>
        /// The new ThDocument only gives the ref parameter something to receive; callers of this
        /// overload never see which document a cut produced.
        /// </summary>
        public void FieldSetValue(string fieldName, string fieldValue, int iFieldPage, bool performFieldAction, string fieldSource, string fieldCoordinates)
        {
            ThDocument tmpDoc = new ThDocument();
            FieldSetValue(fieldName, fieldValue, iFieldPage, performFieldAction, fieldSource, fieldCoordinates,ref tmpDoc);
        }

        /// <summary>
        /// Writes a value according to the field's scope. For document fields with
        /// performFieldAction, the definition's FieldAction may cut the document at iFieldPage and
        /// store the value on the following document. oThDocumentModified receives that document
        /// only in the "IFCHANGED" cut case. Undefined fields are ignored. Any exception, for
        /// example from a page order PageGet cannot find, is swallowed by the catch at the end, and
        /// the set silently does nothing.
        /// </summary>
        public void FieldSetValue(string fieldName, string fieldValue, int iFieldPage,bool performFieldAction,string fieldSource, string fieldSourceCoordinates, ref ThDocument oThDocumentModified)
        {
            try
            {
                string cErrMsg = "";

                //Get Field definition
                ThField oThFieldDef =null;
                if (FieldGetDefinition(fieldName, ref oThFieldDef))
                {
                    ThFieldValue oThField;
                    string oPreviousValue;

                    if (fieldValue != "")
                    {
                        // The value is escaped in place, so the escaped form is what gets stored,
                        // compared and passed to FieldChanged.
                        DraviVo.ThImgOps.ThGdip.EscapeXmlCharacters(ref fieldValue);
                    }

                    switch (oThFieldDef.FieldScope)
                    {
                        case "":
                        case "Document":

                            //value
                            oThField = Fields.FirstOrDefault(f => f.FieldName == fieldName);
                            if(oThField == null)
                            {
                                oThField = new ThFieldValue();
                                oThField.FieldName = fieldName;
                                Fields.Add(oThField);
                            }

                            if (performFieldAction == true)
                            {
                                switch (oThFieldDef.FieldAction)
                                {
                                    case "CUT-CLEARFIELDS":
                                    case "CUT-KEEPFIELDS":

                                        // A cut at page 1 would split off nothing, so the value is
                                        // just stored here. From page 2 on, the batch cuts this
                                        // document at iFieldPage. The "-KEEPFIELDS" actions pass
                                        // true and the "-CLEARFIELDS" actions pass false. The
                                        // value is then set on the document now at DocumentOrder +
                                        // 1.
                                        if (iFieldPage > 1)
                                        {
                                            oBatchParent.DocumentCut(DocumentOrder, iFieldPage, oThFieldDef.FieldAction== "CUT-CLEARFIELDS"?false:true, ref cErrMsg);
                                            ((ckDoc)((ckBatch)oBatchParent).DocumentGet(DocumentOrder + 1)).FieldSetValue(fieldName, fieldValue, iFieldPage);
                                        }
                                        else
                                        {
                                            oThField.FieldValue = fieldValue;
                                        }

                                    break;

                                    case "CUT-IFCHANGED-CLEARFIELDS":
                                    case "CUT-IFCHANGED-KEEPFIELDS":

                                        if (iFieldPage > 1)
                                        {
                                            // This document's current value decides the cut.
                                            // Example: Supplier is "A". A page 3 reading of "A" is
                                            // simply stored, while "B" cuts at page 3 and the next
                                            // document receives "B".
                                            if (FieldGetValue(fieldName, 1) != fieldValue)
                                            {
                                                oBatchParent.DocumentCut(DocumentOrder, iFieldPage, oThFieldDef.FieldAction == "CUT-IFCHANGED-CLEARFIELDS" ? false : true, ref cErrMsg);
                                                oThDocumentModified = ((ckBatch)oBatchParent).DocumentGet(DocumentOrder + 1);
                                                ((ckDoc)oThDocumentModified).FieldSetValue(fieldName, fieldValue, iFieldPage);
                                            }
                                            else
                                            {
                                                oThField.FieldValue = fieldValue;
                                            }
                                        }
                                        else
                                        {
                                            oThField.FieldValue = fieldValue;
                                        }
                                        break;

                                    // Re-enters without an action. The inner call stores the value
                                    // with an empty source and raises FieldChanged. This call then
                                    // overwrites the source below and raises FieldChanged a second
                                    // time.
                                    case "DONT-CUT":

                                        FieldSetValue(fieldName, fieldValue, iFieldPage);
                                        break;

                                    default:

                                        // Any action name not listed above, including an empty
                                        // one, is only logged. The value is not stored, though the
                                        // source is still updated and FieldChanged is still
                                        // raised.
                                        TrackLog("CAPTIKA", "ckDoc.FieldSetValue", 1, 1, "Field Action " + oThFieldDef.FieldAction + " unexpected for field : " + fieldName + " (" + DocumentClass + ")");
                                        break;

                                }
                            }
                            else
                            {
                                oThField.FieldValue = fieldValue;
                            }

                            //Source info
                            oThField.FieldSource = fieldSource;

                            if (FieldChanged != null)
                            {
                                FieldChanged(fieldName, fieldValue);
                            }

                            break;

                        // Batch-scoped values are delegated entirely to the batch. No FieldChanged
                        // event is raised for them here.
                        case "Batch":

                            oBatchParent.FieldSetValue(fieldName, fieldValue);

                            break;

                        case "Page":
                        case "Page Temp":

                            if (iFieldPage == 0)
                            {
                                // Logging does not stop the call; PageGet(0) below then finds no
                                // page and the outer catch ends the call.
                                TrackLog("CAPTIKA", "ckDoc.FieldSetValue", 1, 1, "FieldGetValue: Invalid Page Number for Field " + fieldName + " (" + DocumentClass + ")");
                            }

                            PageGet(iFieldPage).FieldSetValue(fieldName, fieldValue, fieldSource, fieldSourceCoordinates, false);

                            break;

                        case "Page Inherit":

                            if (iFieldPage == 0)
                            {
                                TrackLog("CAPTIKA", "ckDoc.FieldSetValue", 1, 1, "FieldGetValue: Invalid Page Number for Field " + fieldName + " (" + DocumentClass + ")");
                            }

                            // Stores a value on a page only where it differs from what that page
                            // already inherits. Example: page 1 holds "A". Setting page 3 to "A"
                            // stores nothing and drops any own "A" on page 3, because page 2
                            // already yields "A". Setting page 3 to "B" stores "B" on page 3.
                            if (FieldGetValue(fieldName, iFieldPage) != fieldValue)
                            {
                                //add value on this page
                                PageGet(iFieldPage).FieldSetValue(fieldName, fieldValue, fieldSource, fieldSourceCoordinates, false);
                            }
                            else if (iFieldPage > 1 && FieldGetValue(fieldName, iFieldPage - 1) == fieldValue)
                            {
                                //delete inherited value
                                PageGet(iFieldPage).FieldRemove(fieldName);
                            }

                            //delete repeated values on next pages
                            var SubPages = PagesGetForward(0, iFieldPage + 1);
                            // Following pages that repeat the new value lose their own copy and
                            // inherit it instead. The loop stops at the first page holding a
                            // different non-empty value, since pages after it inherit from that
                            // page. Example: pages 4 and 5 hold "B" and "C" after page 3 is set to
                            // "B". Page 4's entry is removed and page 5 is left alone.
                            foreach (var oSubPage in SubPages)
                            {
                                oPreviousValue = oSubPage.FieldGetValue(fieldName, false);

                                if (oPreviousValue != fieldValue && oPreviousValue != "")
                                {
                                    break;
                                }
                                if (oSubPage.FieldGetValue(fieldName, false) == fieldValue)
                                {
                                    oSubPage.FieldRemove(fieldName);
                                }
                            }

                            break;
                    }
                }
            }
            catch (Exception exc)
            {
                return;
            }
        }
        /// <summary>
        /// Parses "Name=Value|Name2=Value2" and sets each pair on page 1. Only the first '='
        /// splits, so "B=x=y" gives B the value "x=y". A pair without '=' makes Substring throw,
        /// and the method returns false with the message. Pairs before it stay set. An empty string
        /// fails the same way.
        /// </summary>
        public bool FieldsSetValuesFromStringList(string fieldList, ref string errMsg)
        {

            try
            {
                string[] fieldPairs = fieldList.Split('|');

                foreach (var oPair in fieldPairs)
                {
                    var fieldname = oPair.Substring(0, oPair.IndexOf('='));
                    var value = oPair.Substring(oPair.IndexOf('=') + 1);
                    FieldSetValue(fieldname, value);
                }
                return true;

            }
            catch (Exception exc)
            {
                errMsg = exc.Message;
                return false;
            }
        }
        /// <summary>
        /// Assembles the output file when pages changed or pages exist without a file. The path
        /// starts as the current DocumentFilePath, so it is left unchanged when no assembly runs.
        /// On assembly failure, DocumentFilePath is not touched.
        /// </summary>
        public bool DocumentPublishCheckAssemblyNeeded(ref string errMsg)
        {
            ThDocument oThDoc = (ThDocument)this;
            string cNewPdfFilePath = DocumentFilePath;

            if (DocumentChanged == true || (Pages.Count > 0 && String.IsNullOrEmpty(DocumentFilePath)))
            {
                if (oThDoc.DocumentAssemble(((ckBatch)oBatchParent).oThBatchReleaseInstructions, ref cNewPdfFilePath, ref errMsg) == false)
                {
                    return false;
                }
            }
            DocumentFilePath = cNewPdfFilePath;
            return true;
        }
        /// <summary>
        /// Publishes a file to a vector store. When fileId2Update is given, the old file is first
        /// confirmed to exist, so nothing is uploaded if it is missing. The new file is uploaded
        /// and added to the vector store. Only after both succeed is the old file deleted, so a
        /// failure earlier leaves the old file in place.
        /// </summary>
        public bool DocumentPublish2OpenAiVector(string apiSecName, string filePath, string vectorId, ref string fileId2Update, string fileName, bool useAzure, bool forceOverwrite, ref string errMsg)
        {
            try
            {
                if (!System.IO.File.Exists(filePath))
                {
                    errMsg = "ckDoc.PublishOpenAiVector: file to upload not found: " + filePath;
                    return false;
                }

                bool isUpdatingFile2Vector = false;

                //Check if prev file exists
                if (!String.IsNullOrEmpty(fileId2Update))
                {
                    //Verificar que existe el archivo que se intenta borrar
                    var oFileResRetrieve = Functions.ckOpenAI.VectorStoreFileGet(vectorId, fileId2Update, useAzure, apiSecName);
                    if (!oFileResRetrieve.Success)
                    {
                        errMsg = "ckDoc.PublishOpenAiVector: file to delete not found. Err: " + oFileResRetrieve.Error;
                        return false;
                    }

                    isUpdatingFile2Vector = true;
                }

                //Upload new dile
                var oFileResUpload = Functions.ckOpenAI.FileUpload(filePath, fileName, "assistants", useAzure, apiSecName);

                if (!oFileResUpload.Success)
                {
                    errMsg = "ckDoc.PublishOpenAiVector: upload fail. Err: " + oFileResUpload.Error;
                    return false;
                }

                // The upload result is JSON text, and its "id" property is the file ID that is
                // added to the vector store.
                var newFileId = (Newtonsoft.Json.JsonConvert.DeserializeObject(oFileResUpload.Object.ToString()) as dynamic).SelectToken("id").ToString();


                //Agregar el nuevo archivo al vector
                var oAddRes = Functions.ckOpenAI.VectorStoreFileAdd(vectorId, newFileId, useAzure, apiSecName);
                if (!oAddRes.Success)
                {
                    errMsg = "ckDoc.PublishOpenAiVector: add to vector fail. Err: " + oAddRes.Error;
                    return false;
                }

                if (isUpdatingFile2Vector)
                {
                    //Delete previous file
                    var oDeleteRes = Functions.ckOpenAI.VectorStoreFileDelete(vectorId, fileId2Update, useAzure, apiSecName);
                    if (!oDeleteRes.Success)
                    {
                        errMsg = "ckDoc.PublishOpenAiVector: delete of previous file fail. Err: " + oDeleteRes.Error;
                        return false;
                    }
                }



                return true;
            }
            catch (Exception exc)
            {
                errMsg="ckDoc.PublishOpenAiVector: GrlErr: " + exc.Message;
                return false;
            }
        }
        /// <summary>
        /// Uses the email settings of the batch release instructions.
        /// </summary>
        public bool DocumentPublish2Mail(ref string errMsg)
        {
            ckWorksetConfig thWorksetConfig = ((ckBatch)oBatchParent).oThBatchReleaseInstructions;

            return DocumentPublish2Mail(   thWorksetConfig.ExportToEmail_SecFile,
                                    thWorksetConfig.ExportToEmail_Mailbox,
                                    thWorksetConfig.ExportToEmail_EmailTo,
                                    thWorksetConfig.ExportToEmail_EmailCc,
                                    thWorksetConfig.ExportToEmail_EmailBcc,
                                    thWorksetConfig.ExportToEmail_EmailSubject,
                                    thWorksetConfig.ExportToEmail_EmailBody,
                                    thWorksetConfig.ExportToEmail_EmailAddFile,
                                    thWorksetConfig.ExportToEmail_EmailBodyType, ref errMsg);
        }
        public bool DocumentPublish2Mail(ckWorksetConfig releaseInst, ref string errMsg)
        {
            return DocumentPublish2Mail(releaseInst.ExportToEmail_SecFile,
                                   releaseInst.ExportToEmail_Mailbox,
                                   releaseInst.ExportToEmail_EmailTo,
                                   releaseInst.ExportToEmail_EmailCc,
                                   releaseInst.ExportToEmail_EmailBcc,
                                   releaseInst.ExportToEmail_EmailSubject,
                                   releaseInst.ExportToEmail_EmailBody,
                                   releaseInst.ExportToEmail_EmailAddFile,
                                   releaseInst.ExportToEmail_EmailBodyType, ref errMsg);
        }
        /// <summary>
        /// With attachmentDocument, the document is assembled first if needed and its output file
        /// is attached; otherwise the attachment path stays "". Recipients, subject, body and
        /// attachment path get placeholder substitution using page 1 values. apiSecName and
        /// fromMailBox are passed as given.
        /// </summary>
        public bool DocumentPublish2Mail(  string apiSecName, string fromMailBox, string toMailBox, string ccMailBox, string bccMailBox,
                                    string mailSubject, string mailBody, bool attachmentDocument, string bodyContentType, 
                                    ref string errMsg)
        {
            string documentFilePath = "";

            if (attachmentDocument == true)
            {
                if (!DocumentPublishCheckAssemblyNeeded(ref errMsg))
                {
                    return false;
                }

                documentFilePath=DocumentFilePath;
            }

            string cMessageId = "";

            toMailBox = FieldDecipherString(toMailBox, 1);
            ccMailBox = FieldDecipherString(ccMailBox, 1);
            bccMailBox = FieldDecipherString(bccMailBox, 1);
            mailSubject = FieldDecipherString(mailSubject, 1);
            mailBody = FieldDecipherString(mailBody, 1);
            documentFilePath = FieldDecipherString(documentFilePath, 1);

            return  Functions.ckAzure.MailSendWithSecFile
                                        (
                                        apiSecName, fromMailBox, mailSubject,
                                         mailBody, toMailBox, ccMailBox, bccMailBox, documentFilePath,
                                         bodyContentType, ref cMessageId, ref errMsg
                                        );
        }
        /// <summary>
        /// With the default threshold of 0, this counts the pages that PageisVisible(0) accepts.
        /// </summary>
        public int PagesCount(decimal filterBlankPagesByBytePerPixel=0)
        {
            int iPagesCount = 0;

            foreach (var oThPage in Pages)
            {
                if (oThPage.PageisVisible(filterBlankPagesByBytePerPixel))
                {
                    iPagesCount++;
                }
            }
            return iPagesCount;
        }
        /// <summary>
        /// Matches on PageOrder, not on list position, and returns null when no page has that
        /// order.
        /// </summary>
        public ThDocumentPage PageGet(int pageOrder)
        {
            return   Pages.FirstOrDefault(p => p.PageOrder == pageOrder);
        }
        /// <summary>
        /// Returns one past the highest order, not Count + 1. Pages with orders 1, 2 and 5 give 6,
        /// and an empty document gives 1.
        /// </summary>
        public int PageGetNextOrder()
        {
            if(!Pages.Any())
            {
                return 1;
            }

            return Pages.Max(page => page.PageOrder) + 1;
        }
        /// <summary>
        /// The out parameter named ckPage hides the class name, hence the fully qualified
        /// talvaTia.ckPage casts. The batch supplies the physical ID, and running out of IDs is
        /// reported as the batch's page limit. No PageOrder is assigned in this method before
        /// PageAdded is raised with it.
        /// </summary>
        public bool PageAddBlank(out ThDocumentPage ckPage, out string errMsg)
        {
            ckPage = null;
            errMsg = string.Empty;

            if (DocumentProtected == true)
            {
                errMsg="Document protected cannot be changed";
                return false;
            }

            ThDocumentPage ckpage = new ThDocumentPage();

            string pageCurrentPhysicalID = "";
            if(BatchParentGet().PageGetNextFileName(ref pageCurrentPhysicalID) == false)
            {
                errMsg = $"Limit of pages reached on Batch {((ckBatch)BatchParentGet()).BatchName} ({((ckBatch)BatchParentGet()).WorksetName})";
                return false;
            }
            ckpage.PagePhysicalID = pageCurrentPhysicalID;

            ((talvaTia.ckPage)ckpage).DocumentParentSet((ThDocument)this);
            this.Pages.Add(ckpage);
            OnPageAdded(((talvaTia.ckPage)ckpage).PageOrder);
            DocumentChanged = true;
            ckPage = ckpage;
            return true;
        }
        /// <summary>
        /// Saves the bitmap as WorkingPath/&lt;physicalID&gt;_ORIGINAL.TIF and records its size,
        /// format and resolution on a new page. The order is taken from PageGetNextOrder before the
        /// page is added, so the new page is not counted in its own order. Image.Save(path) picks
        /// the encoder from the image, not from the ".TIF" extension. Any exception becomes a
        /// prefixed errMsg.
        /// </summary>
        public bool PageAddFromImage(Bitmap oImage, out string errMsg)
        {
            errMsg = string.Empty;

            try
            {
                if (DocumentProtected == true)
                {
                    errMsg = "Document protected cannot be changed";
                    return false;
                }

                ThDocumentPage ckpage = new ThDocumentPage();

                string pageCurrentPhysicalID = "";
                if(BatchParentGet().PageGetNextFileName(ref pageCurrentPhysicalID)==false)
                {
                    errMsg = $"Limit of pages reached on Batch {((ckBatch)BatchParentGet()).BatchName} ({((ckBatch)BatchParentGet()).WorksetName})";
                    return false;
                }

                ckpage.PagePhysicalID = pageCurrentPhysicalID;

                //Original Image
                var outputPath1 = Path.Combine(((ckBatch)BatchParentGet()).WorkingPath, (pageCurrentPhysicalID + "_ORIGINAL.TIF"));
                oImage.Save(outputPath1);
                ckpage.PagePath = outputPath1;
                ckpage.PageSize = (int)new FileInfo(ckpage.PagePath).Length;
                ckpage.PageType = oImage.PixelFormat.ToString();
                ckpage.PageRawFormat = oImage.RawFormat.ToString();
                ckpage.PageCompression = "1";
                ckpage.PageResolutionX=(oImage.HorizontalResolution).ToString();
                ckpage.PageResolutionY=(oImage.VerticalResolution).ToString();
                ckpage.PageHeight = (int)oImage.PhysicalDimension.Height;
                ckpage.PageWidth = (int)oImage.PhysicalDimension.Width;

                ckpage.PageOrder = PageGetNextOrder();
                ckpage.PageInitialOrder = ckpage.PageOrder;

                this.Pages.Add(ckpage);

                ((ckPage)ckpage).DocumentParentSet((ThDocument)this);
                OnPageAdded(((ckPage)ckpage).PageOrder);
                DocumentChanged = true;

                return true;
            }
            catch (Exception exc)
            {
                errMsg = "ThDocument-PageAddFromImage: " + exc.Message;
                return false;
            }
        }
        /// <summary>
        /// Collects visible pages by order starting at getFromPage. With numberOfPagesToGet 0 the
        /// limit becomes Count - getFromPage, and the loop keeps adding while the list holds no
        /// more than that. Example: 5 pages from page 4 → limit 1 → pages 4 and 5. Hidden or
        /// missing orders are skipped and not counted.
        /// </summary>
        public List<ThDocumentPage> PagesGetForward(decimal filterPagesByBytePerPixelRatio, int getFromPage = 1, int numberOfPagesToGet = 0)
        {
            int i = getFromPage;

            List<ThDocumentPage> oThPages = new List<ThDocumentPage>();

            if (getFromPage < 1)
            {
                getFromPage = 1;
            }

            if (this.Pages.Count >= getFromPage + numberOfPagesToGet && numberOfPagesToGet != 0)
            {

            }
            else
            {
                numberOfPagesToGet = this.Pages.Count - (getFromPage);
            }

            while(oThPages.Count<=numberOfPagesToGet && i <= this.Pages.Count)
            {
                var oPage = PageGet(i);
                if(oPage !=null && oPage.PageisVisible(filterPagesByBytePerPixelRatio))
                {
                    oThPages.Add(oPage);
                }
                i++;
            }

            return oThPages;
        }
        /// <summary>
        /// Every page is recognized with the batch's recognition library. The config, template and
        /// template-name variables are passed by reference to each page, so whatever one page
        /// leaves in them is what the next page receives.
        /// </summary>
        public bool RecognizePages(string stage, ref string errMsg)
        {
            ThImgRecognitionConfig oThImgRecognitionConfig = new ThImgRecognitionConfig();
            ThImgRecognitionTemplate oThImgRecognitionTemplate = new ThImgRecognitionTemplate();

            Bitmap oImgPage = null;
            string recognizedTemplate = "";

            bool bResult = true;
            foreach (var oPage in this.Pages)
            {
                // Every page is recognized at the stage passed in, each from its own image. A page
                // that is not recognized makes this method return false with the first such page's
                // error (empty when no template matched it); the later pages are still recognized.
                string pageErrMsg = "";
                oImgPage = null;
                if (!oPage.RecognizePageWithLibrary(((ckBatch)BatchParentGet()).oImageRecognitionLibrary, stage, ref oThImgRecognitionConfig, ref oThImgRecognitionTemplate, ref recognizedTemplate,true,ref oImgPage, ref pageErrMsg) && bResult)
                {
                    bResult = false;
                    errMsg = pageErrMsg;
                }
            }

            return bResult;
        }

        /// <summary>
        /// Page-scoped fields keep their page, with values below 1 raised to 1. Every other scope,
        /// including Document, Batch and unknown ones, maps to page 1, so proposals for a document
        /// field from any page are pooled. A null definition keeps the requested page.
        /// </summary>
        private static int ResolveVotePageFor(ThField fieldDef, int requestedPage)
        {
            if (requestedPage <= 0)
            {
                requestedPage = 1;
            }

            if (fieldDef == null)
            {
                return requestedPage;
            }

            string scope = fieldDef.FieldScope;
            if (scope == "Page" || scope == "Page Temp" || scope == "Page Inherit")
            {
                return requestedPage;
            }

            return 1;
        }

        /// <summary>
        /// Keeps at most one result per field name (case-insensitive) and page; a new resolve
        /// replaces the old result.
        /// </summary>
        private void UpsertVoteResult(ThFieldVoteResult result)
        {
            this.FieldVoteResults.RemoveAll(r => string.Equals(r.FieldName, result.FieldName, StringComparison.OrdinalIgnoreCase)
                                              && r.FieldPage == result.FieldPage);
            this.FieldVoteResults.Add(result);
        }

        private static decimal ClampDecimalPercentVote(decimal value)
        {
            if (value < decimal.Zero) return decimal.Zero;
            if (value > new decimal(100)) return new decimal(100);
            return value;
        }

        /// <summary>
        /// Weight is the clamped confidence. When CombineSuccessAndAccuracy is set, the weight is
        /// confidence × success / 100, and a success of 0 or less counts as 100, so a missing
        /// success rate does not reduce the weight. Example: 80 and 50 → 40; 80 and 0 → 80.
        /// </summary>
        private static decimal ComputeProposalBaseWeight(ThFieldProposal proposal, ThFieldVotingOptions options)
        {
            decimal confidence = ClampDecimalPercentVote(proposal.Confidence);
            if (!options.CombineSuccessAndAccuracy)
            {
                return confidence;
            }

            decimal success = proposal.Success <= decimal.Zero ? new decimal(100) : ClampDecimalPercentVote(proposal.Success);
            return confidence * success / new decimal(100);
        }

        /// <summary>
        /// Builds the grouping key. With the default TrimCaseInsensitive match, " acme " and "ACME"
        /// form one group; Exact keeps them apart.
        /// </summary>
        private static string NormalizeProposalValueKey(string value, ThFieldValueMatch match)
        {
            if (value == null) return "";

            switch (match)
            {
                case ThFieldValueMatch.Exact:
                    return value;
                case ThFieldValueMatch.Trim:
                    return value.Trim();
                case ThFieldValueMatch.TrimCaseInsensitive:
                default:
                    return value.Trim().ToUpperInvariant();
            }
        }

        /// <summary>
        /// One group of proposals sharing a normalized key. members must be non-empty because the
        /// key is read from members[0].
        /// </summary>
        private sealed class VoteGroup
        {
            public string Key { get; private set; }
            public int Count { get; private set; }
            public decimal TotalWeight { get; private set; }
            public decimal AverageWeight { get; private set; }
            public decimal NoisyOrConfidence { get; private set; }
            public string RepresentativeValue { get; private set; }
            public string RepresentativeCoordinates { get; private set; }
            public List<string> Contributors { get; private set; }

            public VoteGroup(List<ThFieldProposal> members, ThFieldVotingOptions options)
            {
                this.Key = NormalizeProposalValueKey(members[0].ProposedValue, options.ValueMatch);
                this.Count = members.Count;

                decimal sum = 0m;
                double product = 1.0;
                foreach (var member in members)
                {
                    decimal w = ComputeProposalBaseWeight(member, options);
                    sum += w;
                    // Noisy-OR combination: 100 × (1 − Π(1 − w/100)). Weights 60 and 50 give 1 −
                    // 0.4 × 0.5 = 0.8 → 80, and any single weight of 100 gives 100.
                    product *= (1.0 - (double)w / 100.0);
                }
                this.TotalWeight = sum;
                this.AverageWeight = Count > 0 ? sum / Count : 0m;
                this.NoisyOrConfidence = ClampDecimalPercentVote((decimal)((1.0 - product) * 100.0));

                // The reported value is the original text of the heaviest proposal, not the
                // normalized key. OrderByDescending is stable, so on equal weights the
                // earliest-added proposal wins.
                var topByWeight = members.OrderByDescending(m => ComputeProposalBaseWeight(m, options)).First();
                this.RepresentativeValue = topByWeight.ProposedValue ?? "";
                this.RepresentativeCoordinates = topByWeight.SourceCoordinates ?? "";

                // Sources are ordered by weight, with empty sources dropped and duplicates
                // removed. These become the contributors recorded in the vote result and in the
                // source written by auto-set.
                this.Contributors = members.OrderByDescending(m => ComputeProposalBaseWeight(m, options))
                                           .Select(m => m.Source)
                                           .Where(s => !string.IsNullOrEmpty(s))
                                           .Distinct()
                                           .ToList();
            }
        }

        public bool FieldProposeValue(string fieldName, string proposedValue, string source, decimal confidence)
        {
            string errMsg = "";
            // Proposes for page 1 with a success of 0, which the weight calculation treats as 100.
            return FieldProposeValue(fieldName, 1, proposedValue, source, confidence, new decimal(0), "", ref errMsg);
        }
        public bool FieldProposeValue(string fieldName, int fieldPage, string proposedValue, string source, decimal confidence, decimal success)
        {
            string errMsg = "";
            return FieldProposeValue(fieldName, fieldPage, proposedValue, source, confidence, success, "", ref errMsg);
        }
        /// <summary>
        /// Appends a proposal after validating the name and definition. The page is resolved by
        /// scope, so FieldProposalsGet and FieldProposalsClear must be called with page 1 for
        /// fields that are not page-scoped. Confidence is clamped to 0–100 and a non-positive
        /// success is stored as 0. Proposals are never deduplicated, so a source proposing twice
        /// counts twice.
        /// </summary>
        public bool FieldProposeValue(string fieldName, int fieldPage, string proposedValue, string source, decimal confidence, decimal success, string sourceCoordinates, ref string errMsg)
        {
            try
            {
                if (string.IsNullOrEmpty(fieldName))
                {
                    errMsg = "FieldProposeValue: fieldName is empty";
                    return false;
                }

                ThField oFieldDef = null;
                if (!FieldGetDefinition(fieldName, ref oFieldDef))
                {
                    errMsg = string.Format(
                        "FieldProposeValue: field '{0}' is not defined ({1})",
                        fieldName,
                        this.DocumentClass);
                    return false;
                }

                if (fieldPage <= 0)
                {
                    fieldPage = 1;
                }
                fieldPage = ResolveVotePageFor(oFieldDef, fieldPage);

                ThFieldProposal proposal = new ThFieldProposal
                {
                    FieldName = fieldName,
                    FieldPage = fieldPage,
                    ProposedValue = proposedValue ?? "",
                    Source = source ?? "",
                    Confidence = ClampDecimalPercentVote(confidence),
                    Success = success <= decimal.Zero ? decimal.Zero : ClampDecimalPercentVote(success),
                    SourceCoordinates = sourceCoordinates ?? "",
                    ProposedAtUtc = DateTime.UtcNow
                };

                FieldProposals.Add(proposal);
                return true;
            }
            catch (Exception exc)
            {
                errMsg = "FieldProposeValue: " + exc.Message;
                TrackLog("CAPTIKA", "ckDoc.FieldProposeValue", 1, 1, errMsg);
                return false;
            }
        }

        /// <summary>
        /// Name matching ignores case, but no scope resolution happens here; a page below 1 is the
        /// only adjustment.
        /// </summary>
        public List<ThFieldProposal> FieldProposalsGet(string fieldName, int fieldPage)
        {
            if (fieldPage <= 0)
            {
                fieldPage = 1;
            }
            return FieldProposals
                .Where(p => string.Equals(p.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) && p.FieldPage == fieldPage)
                .ToList();
        }
        public void FieldProposalsClear(string fieldName, int fieldPage)
        {
            if (fieldPage <= 0)
            {
                fieldPage = 1;
            }
            FieldProposals.RemoveAll(p => string.Equals(p.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) && p.FieldPage == fieldPage);
        }
        /// <summary>
        /// Also clears vote results, unlike FieldProposalsClear, which leaves results alone.
        /// </summary>
        public void FieldProposalsClearAll()
        {
            FieldProposals.Clear();
            FieldVoteResults.Clear();
        }

        /// <summary>
        /// Groups the field's proposals by normalized value, picks a winner by options.Strategy,
        /// and checks it against thresholds. The result is always recorded with UpsertVoteResult.
        /// result is created first, so the out parameter is set even when the field is undefined or
        /// an exception occurs. Example with default options: "ACME" 90, "acme " 40, "ACNE" 70 →
        /// ACME total 130 wins, share 65%, margin 60.
        /// </summary>
        public bool FieldResolveVotes(string fieldName, int fieldPage, ThFieldVotingOptions options, out ThFieldVoteResult result, ref string errMsg)
        {
            result = new ThFieldVoteResult { FieldName = fieldName, FieldPage = fieldPage <= 0 ? 1 : fieldPage };

            try
            {
                if (options == null)
                {
                    options = new ThFieldVotingOptions();
                }

                if (fieldPage <= 0)
                {
                    fieldPage = 1;
                }

                ThField oFieldDef = null;
                if (!FieldGetDefinition(fieldName, ref oFieldDef))
                {
                    errMsg = string.Format(
                        "FieldResolveVotes: field '{0}' is not defined ({1})",
                        fieldName,
                        this.DocumentClass);
                    return false;
                }
                fieldPage = ResolveVotePageFor(oFieldDef, fieldPage);
                result.FieldPage = fieldPage;

                var proposals = FieldProposalsGet(fieldName, fieldPage);
                result.TotalProposals = proposals.Count;

                // With no proposals the call still succeeds and records a NoProposals result, so
                // callers can tell "nothing proposed" from a failure.
                if (proposals.Count == 0)
                {
                    result.Status = ThFieldVoteStatus.NoProposals;
                    UpsertVoteResult(result);
                    return true;
                }

                var groups = proposals
                    .GroupBy(p => NormalizeProposalValueKey(p.ProposedValue, options.ValueMatch))
                    .Select(g => new VoteGroup(g.ToList(), options))
                    .ToList();

                result.DistinctValues = groups.Count;

                decimal totalConsensusWeight = groups.Sum(g => g.TotalWeight);
                // Keeps the share division from dividing by zero when every proposal has weight 0;
                // the share then comes out as 0.
                if (totalConsensusWeight <= decimal.Zero) totalConsensusWeight = 0.0000001m;

                VoteGroup winner = null;
                VoteGroup runnerUp = null;

                switch (options.Strategy)
                {
                    case ThFieldVotingStrategy.HighestConfidence:
                        // HighestConfidence: the winner is the group holding the single heaviest
                        // proposal. The runner-up is the heaviest other group by total weight,
                        // even when that group outweighs the winner.
                        ThFieldProposal highestProposal = proposals.OrderByDescending(p => ComputeProposalBaseWeight(p, options)).First();
                        string highestKey = NormalizeProposalValueKey(highestProposal.ProposedValue, options.ValueMatch);
                        winner = groups.First(g => g.Key == highestKey);
                        runnerUp = groups.OrderByDescending(g => g.TotalWeight).Where(g => g.Key != winner.Key).FirstOrDefault();
                        break;

                    case ThFieldVotingStrategy.MajorityVote:
                        // MajorityVote ranks groups by proposal count, with average weight
                        // breaking ties. WeightedConsensus, the default, ranks by total weight
                        // with noisy-OR confidence breaking ties.
                        var sortedByCount = groups.OrderByDescending(g => g.Count).ThenByDescending(g => g.AverageWeight).ToList();
                        winner = sortedByCount.First();
                        runnerUp = sortedByCount.Skip(1).FirstOrDefault();
                        break;

                    case ThFieldVotingStrategy.WeightedConsensus:
                    default:
                        var sortedByWeight = groups.OrderByDescending(g => g.TotalWeight).ThenByDescending(g => g.NoisyOrConfidence).ToList();
                        winner = sortedByWeight.First();
                        runnerUp = sortedByWeight.Skip(1).FirstOrDefault();
                        break;
                }

                // With a single group there is no runner-up, so the margin equals the winner's
                // whole total weight.
                decimal runnerUpWeight = runnerUp != null ? runnerUp.TotalWeight : decimal.Zero;

                result.WinningValue = winner.RepresentativeValue;
                result.Confidence = ClampDecimalPercentVote(winner.NoisyOrConfidence);
                result.ConsensusShare = ClampDecimalPercentVote((winner.TotalWeight / totalConsensusWeight) * new decimal(100));
                result.MarginOverRunnerUp = winner.TotalWeight - runnerUpWeight;
                result.Contributors = winner.Contributors;
                result.SourceCoordinates = winner.RepresentativeCoordinates;

                // The confidence threshold always applies; the share and margin checks are skipped
                // when their minimum is 0 or less.
                bool passConfidence = result.Confidence >= options.MinConfidenceThreshold;
                bool passShare = options.MinConsensusShare <= decimal.Zero || result.ConsensusShare >= options.MinConsensusShare;
                bool passMargin = options.MinMarginOverRunnerUp <= decimal.Zero || result.MarginOverRunnerUp >= options.MinMarginOverRunnerUp;

                result.Accepted = passConfidence && passShare && passMargin;
                result.Status = result.Accepted ? ThFieldVoteStatus.Accepted : ThFieldVoteStatus.BelowThreshold;

                if (result.Accepted && options.AutoSetOnAccept)
                {
                    // The source becomes SetSourcePrefix + ":" + contributors joined by "+".
                    // performFieldAction is false, so auto-set never cuts the document.
                    string setSource = options.SetSourcePrefix + ":" + string.Join("+", result.Contributors);
                    FieldSetValue(fieldName, result.WinningValue, fieldPage, false, setSource, result.SourceCoordinates);
                    result.ValueWasSet = true;
                }

                // Proposals are cleared after the result is filled, so the result still counts
                // them.
                if (options.ClearProposalsAfterResolve)
                {
                    FieldProposalsClear(fieldName, fieldPage);
                }

                UpsertVoteResult(result);
                return true;
            }
            catch (Exception exc)
            {
                errMsg = "FieldResolveVotes: " + exc.Message;
                TrackLog("CAPTIKA", "ckDoc.FieldResolveVotes", 1, 1, errMsg);
                return false;
            }
        }

        public bool FieldResolveVotes(string fieldName, int fieldPage, out ThFieldVoteResult result, ref string errMsg)
        {
            return FieldResolveVotes(fieldName, fieldPage, new ThFieldVotingOptions(), out result, ref errMsg);
        }

        public bool FieldsResolveAllVotes(ThFieldVotingOptions options, out List<ThFieldVoteResult> results, ref string errMsg)
        {
            results = new List<ThFieldVoteResult>();
            bool allOk = true;

            try
            {
                if (options == null)
                {
                    options = new ThFieldVotingOptions();
                }

                // The (name, page) keys are materialized before the loop, so clearing proposals
                // inside FieldResolveVotes does not disturb the enumeration. Keys are resolved in
                // page order, then name order.
                var distinctFields = FieldProposals
                    .Select(p => new { p.FieldName, p.FieldPage })
                    .Distinct()
                    .OrderBy(p => p.FieldPage)
                    .ThenBy(p => p.FieldName)
                    .ToList();

                foreach (var key in distinctFields)
                {
                    string localErr = "";
                    ThFieldVoteResult oResult;
                    if (FieldResolveVotes(key.FieldName, key.FieldPage, options, out oResult, ref localErr))
                    {
                        results.Add(oResult);
                    }
                    else
                    {
                        allOk = false;
                        // A failed field does not stop the others; its message is appended to
                        // errMsg with " | " between entries.
                        errMsg = errMsg + (errMsg.Length > 0 ? " | " : "") + localErr;
                    }
                }

                return allOk;
            }
            catch (Exception exc)
            {
                errMsg = errMsg + (errMsg.Length > 0 ? " | " : "") + "FieldsResolveAllVotes: " + exc.Message;
                TrackLog("CAPTIKA", "ckDoc.FieldsResolveAllVotes", 1, 1, exc.Message);
                return false;
            }
        }

        public bool FieldsResolveAllVotes(out List<ThFieldVoteResult> results, ref string errMsg)
        {
            return FieldsResolveAllVotes(new ThFieldVotingOptions(), out results, ref errMsg);
        }

        /// <summary>
        /// Forwards to the service manager's REST call with a null argument and an empty post file;
        /// the response and any error come back through the ref parameters.
        /// </summary>
        public bool RestApiServiceCall(string apiSecName, string url, string controller, string token, string method,
                                    string jSonString, bool decipherJsonString, bool decipherUrl, bool postDocPDF, bool postDocImg, int timeOut,
                                    ref string restResponse, ref string errMsg)
        {
            string postFile = "";

            return ckServices.ServiceManager.RestEngineExecuteSecFileAPI(
                    apiSecName,
                    url,
                    controller,
                    token,
                    method,
                    null,
                    jSonString,
                    postFile,
                    timeOut,
                    ref restResponse,
                    ref errMsg);
        }
        public bool WordCheck(ref string errMsg)
        {
            return   Functions.ckOpenXML.WordFileCheck(DocumentOriginalFilePath, ref errMsg);
        }
        /// <summary>
        /// Validates the original file before extracting its text.
        /// </summary>
        public bool WordGetText(ref string textExtracted, ref string errMsg)
        {
            if (!WordCheck(ref errMsg))
            {
                return false;
            }

            return Functions.ckOpenXML.WordTextGet(DocumentOriginalFilePath, ref textExtracted, ref errMsg);
        }
        /// <summary>
        /// Both files are validated before the copy overwrites DocumentOriginalFilePath; copy
        /// errors are returned in errMsg.
        /// </summary>
        public bool WordReplaceDoc(string documentSourcePath, ref string errMsg)
        {
            try
            {

                if (WordCheck(ref errMsg) == false)
                {
                    return false;
                }

                if (Functions.ckOpenXML.WordFileCheck(documentSourcePath, ref errMsg) == false)
                {
                    return false;
                }

                File.Copy(documentSourcePath, DocumentOriginalFilePath, true);

                return true;

            }
            catch (Exception exc)
            {
                errMsg = exc.Message;
                return false;
            }

        }
        /// <summary>
        /// Maps every release field to its value for pageOrder and rewrites the original file in
        /// place. The separators go to the library instead of into the keys. Dictionary.Add throws
        /// on a duplicate field name, and that exception is not caught here.
        /// </summary>
        public bool WordReplaceFields(ref string errMsg, int pageOrder = 1, string separatorStart="<w:t>", string separatorEnd= "</w:t>")
        {
            if (!WordCheck(ref errMsg))
            {
                return false;
            }

            Dictionary<string, string> lista = new Dictionary<string, string>();

            foreach (var oDefField in ((ckBatch)BatchParentGet()).oThBatchReleaseInstructions.FieldsList)
            {
                lista.Add(oDefField.FieldName, FieldGetValue(oDefField.FieldName, pageOrder));
            }

            return Functions.ckOpenXML.WordTextReplace(DocumentOriginalFilePath, DocumentOriginalFilePath, lista, ref errMsg, separatorStart, separatorEnd);
        }
        /// <summary>
        /// Replaces one literal text in place with empty separators, after validating the file.
        /// </summary>
        public bool WordReplaceText(string findText, string replaceText, ref string errMsg)
        {
            if (!WordCheck(ref errMsg))
            {
                return false;
            }

            Dictionary<string, string> lista = new Dictionary<string, string>();
            lista.Add(findText, replaceText);

            return Functions.ckOpenXML.WordTextReplace(DocumentOriginalFilePath, DocumentOriginalFilePath, lista, ref errMsg, "", "");
        }

        public bool ExcelCheck(ref string errMsg)
        {
            return Functions.ckOpenXML.ExcelFileCheck(DocumentOriginalFilePath, ref errMsg);
        }
        /// <summary>
        /// Unlike WordGetText, no file check runs before extraction.
        /// </summary>
        public bool ExcelGetText(ref string textExtracted, ref string errMsg)
        {
            return Functions.ckOpenXML.ExcelTextGet(DocumentOriginalFilePath, ref textExtracted, ref errMsg);
        }
        public bool ExcelCellGet(string sheetName, string cellReference, string valueType, ref string extractedValue, ref string errMsg)
        {
            return Functions.ckOpenXML.ExcelGetCellValue(DocumentOriginalFilePath, sheetName, cellReference, valueType, ref extractedValue, ref errMsg);
        }
        public bool ExcelCellSet(string sheetName, string cellReference, string valueType, string newValue, ref string errMsg)
        {
            return Functions.ckOpenXML.ExcelSetCellValue(DocumentOriginalFilePath, sheetName, cellReference, valueType, newValue, ref errMsg);
        }
        /// <summary>
        /// Same as WordReplaceDoc, with Excel validation on both files before the overwrite.
        /// </summary>
        public bool ExcelReplaceDoc(string documentSourcePath, ref string errMsg)
        {
            try
            {

                if (ExcelCheck(ref errMsg) == false)
                {
                    return false;
                }

                if (Functions.ckOpenXML.ExcelFileCheck(documentSourcePath, ref errMsg) == false)
                {
                    return false;
                }

                File.Copy(documentSourcePath, DocumentOriginalFilePath, true);

                return true;

            }
            catch (Exception exc)
            {
                errMsg = exc.Message;
                return false;
            }

        }
        /// <summary>
        /// Maps each release field, wrapped in the separators, to its value for pageOrder and
        /// rewrites the original workbook in place. A duplicate key makes Dictionary.Add throw.
        /// </summary>
        public bool ExcelReplaceFields(ref string errMsg, int pageOrder = 1, string separatorStart = "", string separatorEnd = "")
        {
            Dictionary<string, string> lista = new Dictionary<string, string>();

            foreach (var oDefField in ((ckBatch)BatchParentGet()).oThBatchReleaseInstructions.FieldsList)
            {
                // Here the separators are part of each search key, unlike the Word version, and by
                // default they are empty, so cell text is searched for the bare field name. The
                // file is not checked first.
                lista.Add(separatorStart + oDefField.FieldName+ separatorEnd, FieldGetValue(oDefField.FieldName, pageOrder));
            }

            return Functions.ckOpenXML.ExcelTextReplace(DocumentOriginalFilePath, DocumentOriginalFilePath, lista, ref errMsg);
        }
        public bool ExcelReplaceText(string findText, string replaceText, ref string errMsg)
        {
            if (!ExcelCheck(ref errMsg))
            {
                return false;
            }

            Dictionary<string, string> lista = new Dictionary<string, string>();
            lista.Add(findText, replaceText);

            return Functions.ckOpenXML.ExcelTextReplace(DocumentOriginalFilePath, DocumentOriginalFilePath, lista, ref errMsg);
        }

        /// <summary>
        /// Logs through the parent batch when one is set, and through the global logger otherwise.
        /// This lets methods log before BatchParentSet has been called.
        /// </summary>
        public bool TrackLog(string captikaApp,string moduleName, int logLvl, int logState, string logDescription)
        {
            if(BatchParentGet() != null)
            {
               return ((ckBatch)BatchParentGet()).TrackLog(captikaApp,moduleName, logLvl, logState, logDescription);
            }
            else
            {
                return DraviVo.ThImgOps.ThGdip.DralanexTrackLog(captikaApp, moduleName, logLvl, logState, logDescription);
            }
        }
    }
}
