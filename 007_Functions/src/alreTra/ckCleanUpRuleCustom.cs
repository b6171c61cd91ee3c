/*
 * Implements custom clean-up rule actions that a rules engine can call by name. Each action reads
 * positional string parameters, falling back to defaults where a position is missing. It uses the
 * shared text stream both as its input and as its result. The actions call into AI services, mail
 * and messaging, Office documents, HTML and JSON parsing, barcode and OMR reading, and the batch,
 * document and page model. State shared between calls lives in the rules context: the current
 * batch, document and page, running prompt and completion token totals, and the current OpenAI
 * assistant thread. Failure is reported as a false return with the reason in errMsg.
 */
using DraviVo;
using talvaTia;
using Functions;
using Dralanex.Capture;
using alreTra.ckTextSimilarity;
using HtmlAgilityPack;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace alreTra
{
    /// <summary>
    /// The class holds no fields, so every call depends only on its arguments and the context
    /// objects it reaches through rulesContext. Every public method here has the same four-part
    /// signature. Many Spanish-named members are one-line aliases that forward unchanged to an
    /// English-named method, so behaviour must be changed only in the target method.
    /// </summary>
    public class ckCleanUpRuleCustom
    {
        /// <summary>
        /// Lists the Bedrock foundation model ids, one per line. Every id, the last one included,
        /// is followed by Environment.NewLine. Parameter 0 optionally names the security file;
        /// otherwise the configured default is used.
        /// </summary>
        public bool AmazonBedrockGetModels(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                // A missing first parameter and an empty one are treated alike: both fall back to
                // AmazonDefaultSecFile.
                string secFile = parameters.Count() > 0 && !string.IsNullOrEmpty(parameters[0])
                    ? parameters[0]
                    : ckConfig.oDralanexConfig.AmazonDefaultSecFile;
                // The async listing runs on a thread-pool task and is awaited synchronously
                // through Result, so the rule call blocks until the service answers. If the call
                // faults, Result throws an AggregateException, and its message ends up in errMsg
                // through the catch below.
                ckAWSResponse response = Task.Run(async () =>
                    await ckAwsBedrock.ListFoundationModelsAsync(secFile)).Result;
                if (!response.Success)
                {
                    // On a failed response the incoming textStream is left untouched, because the
                    // stream is only cleared after success.
                    errMsg = response.Error;
                    return false;
                }
                textStream = "";
                // response.Object is cast directly to a list of FoundationModelSummary. Any other
                // object type throws InvalidCastException, which the catch reports as a false
                // return.
                foreach (Amazon.Bedrock.Model.FoundationModelSummary oModel in (List<Amazon.Bedrock.Model.FoundationModelSummary>)response.Object)
                {
                    textStream += oModel.ModelId + System.Environment.NewLine;
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Sends a prompt and optional page files to a Bedrock model and puts the model's reply in
        /// textStream. The parameters are: 0 prompt, 1 model id (required), 2 file filter, 3 token
        /// count (default 10000), 4 temperature, 5 topP, 6 security file. All values are checked
        /// before any remote call is made.
        /// </summary>
        public bool AmazonBedrockConverse(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                // errMsg is reset at the start so that text left by an earlier rule cannot be
                // mistaken for a failure of this call.
                errMsg = "";
                // Each [TextStream] placeholder in the prompt is replaced by the current stream.
                // For example, "Summarize: [TextStream]" with stream "abc" becomes "Summarize:
                // abc". A missing or empty parameter 0 gives an empty prompt, which is allowed
                // only if files are supplied.
                var prompt = parameters.Length > 0 && !string.IsNullOrEmpty(parameters[0])
                    ? parameters[0].Replace("[TextStream]", textStream)
                    : "";
                var modelId = parameters.Length > 1 && !string.IsNullOrEmpty(parameters[1])
                    ? parameters[1]
                    : "";
                // A null filter, not an empty string, marks "no files", so the page-file lookup
                // below is skipped entirely.
                string? fileNamesFilter = parameters.Length > 2 && !string.IsNullOrEmpty(parameters[2])
                    ? parameters[2]
                    : null;
                var tokenCountStr = parameters.Length > 3 && !string.IsNullOrEmpty(parameters[3])
                    ? parameters[3]
                    : "10000";
                // Temperature and topP keep empty strings as given. The IsNullOrWhiteSpace checks
                // below turn empty or blank values into null, so the service default applies.
                var temperatureStr = parameters.Length > 4
                    ? parameters[4]
                    : null;
                var topPStr = parameters.Length > 5
                    ? parameters[5]
                    : null;
                var secFile = parameters.Length > 6 && !string.IsNullOrEmpty(parameters[6])
                    ? parameters[6]
                    : ckConfig.oDralanexConfig.AmazonDefaultSecFile;

                // Validations
                if (string.IsNullOrWhiteSpace(modelId))
                {
                    errMsg = "modelId not informed";
                    return false;
                }

                // Token count must parse as a positive int. "0", "-5" and "abc" are all rejected
                // with the same message.
                if (!int.TryParse(tokenCountStr, out int tokenCount) || tokenCount <= 0)
                {
                    errMsg = "tokenCount must be a positive integer";
                    return false;
                }

                float? temperature = null;
                if (!string.IsNullOrWhiteSpace(temperatureStr))
                {
                    // AllowDecimalPoint with InvariantCulture accepts "0.7" but rejects "0,7". It
                    // also rejects a sign such as "-0.5", an exponent, and surrounding spaces,
                    // because no other number styles are enabled.
                    if (!float.TryParse(temperatureStr, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, out float temp))
                    {
                        errMsg = "Temperature must be a decimal value";
                        return false;
                    }
                    temperature = temp;
                }

                float? topP = null;
                if (!string.IsNullOrWhiteSpace(topPStr))
                {
                    // topP is parsed with the same rules as temperature, so "0.9" is accepted and
                    // " 0.9" or "9e-1" fails.
                    if (!float.TryParse(topPStr, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, out float p))
                    {
                        errMsg = "topP must be a decimal value";
                        return false;
                    }
                    topP = p;
                }

                // Collect files (if provided)
                string fileFilter = "PreferImage";
                var fileNamesLocal = new List<string>();
                if (!string.IsNullOrWhiteSpace(fileNamesFilter))
                {
                    // FilterPagesPath fills fileNamesLocal from the filter together with the
                    // current document and page. It writes its own errMsg on failure, and that
                    // message is returned unchanged.
                    if (!rulesContext.ckBatch.FilterPagesPath(
                            fileNamesFilter,
                            fileFilter,
                            rulesContext.ckDocument,
                            rulesContext.ckPage,
                            ref fileNamesLocal,
                            ref errMsg))
                    {
                        return false;
                    }
                }

                // A call needs at least a prompt or one file. When both are empty the action fails
                // before contacting the service.
                if (string.IsNullOrWhiteSpace(prompt) && fileNamesLocal.Count == 0)
                {
                    errMsg = "prompt or documents not informed";
                    return false;
                }

                // Invoke Bedrock Converse
                ckOpenAI.ckOpenAiResponse response = ckAwsBedrock.Converse(
                    secFile,
                    modelId,
                    prompt,
                    fileNamesLocal,
                    tokenCount,
                    temperature,
                    topP,
                    null);

                if (response.Success)
                {
                    // Token usage is added to running totals in the rules context, not replaced.
                    // TokenPromptCount, TokenCompletionCount and TokenUsageCount later read those
                    // totals across all AI rules of the run.
                    rulesContext.tokenPrompt += response.tokenPrompt;
                    rulesContext.tokenCompletion += response.tokenCompletion;
                    // A null response object gives an empty stream rather than an exception.
                    textStream = response.Object?.ToString() ?? "";
                    return true;
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Sends an email for the current page's parent document. Parameters 0–4 are required:
        /// security file, mailbox, subject, body and recipients. Parameters 5–6 are optional CC and
        /// BCC. Parameter 7 is an attach flag, and parameter 8 is the content type, which defaults
        /// to "HTML". Each required position that is missing stops the call with its own message.
        /// </summary>
        public bool AzureSendMail(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                string secFile = "";
                string mailBoxName = "";
                string emailSubject = "";
                string emailBody = "";
                string emailTo = "";
                string emailCC = "";
                string emailBCC = "";
                bool addDocumentOrDocAssembly = false;
                string emailContentType = "HTML";
                string errMsgAux = "";

                // The required checks test only the count, so an empty string in a required
                // position is accepted and passed on unchanged.
                if (parameters.Count() > 0)
                {
                    secFile = parameters[0];
                }
                else
                {
                    errMsg = "No secFile parameter";
                    return false;
                }

                if (parameters.Count() > 1)
                {
                    mailBoxName = parameters[1];
                }
                else
                {
                    errMsg = "No mailboxName parameter";
                    return false;
                }

                if (parameters.Count() > 2)
                {
                    emailSubject = parameters[2];
                }
                else
                {
                    errMsg = "No emailSubject parameter";
                    return false;
                }

                if (parameters.Count() > 3)
                {
                    // Only the body gets [TextStream] substitution. It is also trimmed, so leading
                    // and trailing whitespace from the stream is removed.
                    emailBody = parameters[3].Replace("[TextStream]", textStream).Trim();
                }
                else
                {
                    errMsg = "No emailBody parameter";
                    return false;
                }

                if (parameters.Count() > 4)
                {
                    emailTo = parameters[4];
                }
                else
                {
                    errMsg = "No emailTo parameter";
                    return false;
                }

                if (parameters.Count() > 5)
                {
                    emailCC = parameters[5];
                }

                if (parameters.Count() > 6)
                {
                    emailBCC = parameters[6];
                }

                if (parameters.Count() > 7)
                {
                    // The flag is true for "1" or for "true" in any letter case. Before attaching,
                    // the document is assembled with the batch's release instructions. The attach
                    // flag is set only if that assembly succeeds, so a failed assembly aborts the
                    // mail.
                    if (parameters[7] == "1" || parameters[7].ToUpper() == "TRUE")
                    {
                        string docAssembly = "";
                        if (!rulesContext.ckPage.DocumentParentGet().DocumentAssemble(rulesContext.ckPage.DocumentParentGet().BatchParentGet().oThBatchReleaseInstructions, ref docAssembly, ref errMsg))
                        {
                            errMsg += "ckPage.DocAssembly: " + errMsgAux;
                            return false;
                        }
                        addDocumentOrDocAssembly = true;
                    }
                }

                if (parameters.Count() > 8)
                {
                    emailContentType = parameters[8];
                }

                // DocumentPublish2Mail performs the send using every value gathered above.
                // addDocumentOrDocAssembly tells it whether to attach.
                if (!rulesContext.ckPage.DocumentParentGet().DocumentPublish2Mail(secFile,
                                                                                    mailBoxName,
                                                                                    emailTo,
                                                                                    emailCC,
                                                                                    emailBCC,
                                                                                    emailSubject,
                                                                                    emailBody,
                                                                                    addDocumentOrDocAssembly,
                                                                                    emailContentType,
                                                                                    ref errMsg))
                {
                    errMsg += "ckPage.DocPublish2Mail: " + errMsgAux;
                    return false;
                };
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }


        /// <summary>
        /// Sends a prompt and selected page files to the Azure OpenAI endpoint and puts the reply
        /// text in textStream. The parameters are: 0 prompt (required), 1 model, 2 file filter, 3
        /// token count, 4 file resolution, 5 temperature, 6 topP, 7 security file. This method has
        /// no try/catch, so any exception from parsing or the call leaves it without setting
        /// errMsg.
        /// </summary>
        public bool AzureOpenAiPromptVision(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string prompt = "";
            string model = "";
            string fileNames = "";
            decimal fileResolution = 0;
            // The defaults are token count 10000, file resolution 0, temperature 0 and topP 0.
            // fileMaxSize is always 10000 because no parameter sets it.
            int tokenCount = 10000;
            decimal fileMaxSize = 10000;
            decimal temperature = 0;
            decimal topP = 0;
            string secFile = "";

            if (parameters.Count() > 0)
            {
                prompt = parameters[0].Replace("[TextStream]", textStream).Trim();
            }
            else
            {
                errMsg = "No prompt parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                model = parameters[1];
            }

            if (parameters.Count() > 2)
            {
                fileNames = parameters[2];
            }

            if (parameters.Count() > 3)
            {
                // Int32.Parse and Decimal.Parse use the current culture. Whether "0.5" or "0,5" is
                // accepted therefore depends on the machine's locale, and invalid text throws.
                tokenCount = Int32.Parse(parameters[3]);
            }

            if (parameters.Count() > 4)
            {
                fileResolution = Decimal.Parse(parameters[4]);
            }

            if (parameters.Count() > 5)
            {
                temperature = Decimal.Parse(parameters[5]);
            }

            if (parameters.Count() > 6)
            {
                topP = Decimal.Parse(parameters[6]);
            }

            if (parameters.Count() > 7)
            {
                secFile = parameters[7];
            }
            string fileFilter = "PreferImage";
            List<string> fileNamesLocal = new List<string>();
            // The page-file lookup runs even when the filter is empty. Its result alone decides
            // whether the call continues.
            if (!rulesContext.ckBatch.FilterPagesPath(fileNames, fileFilter, rulesContext.ckDocument, rulesContext.ckPage, ref fileNamesLocal, ref errMsg))
            {
                return false;
            }

            ckOpenAI.ckOpenAiResponse response = ckOpenAI.AzureApiPrompt(secFile, model, prompt, fileNamesLocal, fileResolution, tokenCount, fileMaxSize, temperature, topP);
            // A null response falls through to return true with textStream unchanged. Only a
            // non-null response with Success false is treated as an error.
            if (response != null)
            {
                if (response.Success)
                {
                    rulesContext.tokenPrompt += response.tokenPrompt;
                    rulesContext.tokenCompletion += response.tokenCompletion;
                    textStream = response.TextResult;
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Moves the rules context to another document and page so that later rules act on them.
        /// Parameter 0 is the document order and defaults to the current one. Parameter 1 is the
        /// page order and defaults to 1. For example, with no parameters while on document 2, page
        /// 3, the context moves to document 2, page 1.
        /// </summary>
        public bool BatchNavigate(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            // int.Parse throws on non-numeric text. This method has no catch, so such input
            // escapes to the caller.
            int docNumber = parameters.Count() > 0 ? int.Parse(parameters[0]) : rulesContext.ckDocument.DocumentOrder;
            int pageNumber = parameters.Count() > 1 ? int.Parse(parameters[1]) : 1;
            // The lookup and reassignment happen only when the target differs from the current
            // position, so navigating to the current page does nothing.
            if (rulesContext.ckDocument.DocumentOrder != docNumber || rulesContext.ckPage.PageOrder != pageNumber)
            {
                // The document is taken from the found page's parent instead of from DocumentGet's
                // result. This keeps ckDocument and ckPage consistent with each other.
                ThDocumentPage currentPage = rulesContext.ckBatch.DocumentGet(docNumber).PageGet(pageNumber);
                rulesContext.ckDocument = currentPage.DocumentParentGet();
                rulesContext.ckPage = currentPage;
            }
            return true;
        }

        public bool CamposSetearDesdeJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsSetFromJson(parameters, ref textStream, rulesContext, ref errMsg);
        public bool CamposEstablecerDesdeJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsSetFromJson(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Reads textStream as a JSON object. For each top-level property whose name is a field
        /// defined in the batch, it writes the property value to that field on the current page.
        /// Properties with no field definition are skipped silently. Any exception, such as invalid
        /// JSON or a JSON array whose children are not properties, is reported through the catch.
        /// </summary>
        public bool FieldsSetFromJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                JToken config = (JToken)JsonConvert.DeserializeObject(textStream);
                foreach (JToken item in config.Children())
                {
                    // Each child is cast directly to JProperty. Input that is not an object
                    // therefore throws here instead of being skipped, unlike the check in
                    // FieldsProposeFromJson.
                    string sKey = ((JProperty)item).Name;
                    // Value.ToString on a JSON string gives the bare text without quotes. A nested
                    // object or array becomes its JSON text, so {"Notes":{"a":1}} stores JSON in
                    // the Notes field.
                    string sValue = ((JProperty)item).Value.ToString();
                    // Field definitions are looked up at batch level, so a field is accepted if
                    // the batch defines it.
                    if (rulesContext.ckPage.DocumentParentGet().BatchParentGet().FieldGetDefinitionObj(sKey) != null)
                    {
                        // Values are always written at the current page's order. To target another
                        // page, navigate first with BatchNavigate.
                        rulesContext.ckPage.DocumentParentGet().FieldSetValue(sKey, sValue, rulesContext.ckPage.PageOrder);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool CamposProponerDesdeJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsProposeFromJson(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Registers proposed values (votes) for fields instead of setting them directly. Votes are
        /// settled later by FieldsResolveVotes. Parameter 0 names the generator (default "AI").
        /// Parameter 1 is the default confidence. Parameter 2 is the page order (default current
        /// page). textStream must hold a JSON object keyed by field code.
        /// </summary>
        public bool FieldsProposeFromJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                // Default generator: "AI" when not informed
                string generator = parameters.Count() > 0 && !string.IsNullOrEmpty(parameters[0]) ? parameters[0] : "AI";

                // Default confidence
                decimal defaultConfidence = 0;
                if (parameters.Count() > 1 && !string.IsNullOrEmpty(parameters[1]))
                {
                    // If TryParse fails, the out value is zero, so a bad default confidence
                    // silently becomes 0. This value is used as given and not rescaled: "0.9"
                    // stays 0.9, unlike confidences read from the JSON.
                    decimal.TryParse(parameters[1], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out defaultConfidence);
                }

                // Page order parameter (default = current page)
                int pageOrder = parameters.Count() > 2 && !string.IsNullOrEmpty(parameters[2])
                    ? int.Parse(parameters[2])
                    : rulesContext.ckPage.PageOrder;

                // Resolve document
                var doc = rulesContext.ckPage.DocumentParentGet();

                // Parse input JSON
                var jsonTokenInput = (JToken)JsonConvert.DeserializeObject(textStream);
                // Input that deserializes to nothing is rejected here with a specific message
                // instead of failing later on a null reference.
                if (jsonTokenInput == null)
                {
                    errMsg = "FieldsProposeFromJson: textStream is not valid JSON";
                    return false;
                }

                foreach (JToken item in jsonTokenInput.Children())
                {
                    // Children that are not properties are skipped. A JSON array therefore
                    // proposes nothing and still returns true.
                    if (!(item is JProperty property)) continue;

                    string fieldCode = property.Name;

                    // Only propose for existing target fields
                    if (doc.BatchParentGet().FieldGetDefinitionObj(fieldCode) == null) continue;

                    // Each field starts with an empty value, the default confidence and a success
                    // of 0. ExtractValueConfidence overwrites only what it finds.
                    string fieldValue = "";
                    decimal confidence = defaultConfidence;
                    decimal success = 0;

                    // For example, {"Total":{"value":"12.50","confidence":"0.87"}} proposes
                    // "12.50" with confidence 87. {"Name":"Ann"} proposes "Ann" with the default
                    // confidence and success 0.
                    ExtractValueConfidence(property.Value, ref fieldValue, ref confidence, ref success, defaultConfidence);

                    // Register a proposal (vote)
                    string onUiUpdateError = "";
                    // The proposal's own error text goes into a local variable and is not copied
                    // to errMsg, so a failed proposal does not fail the rule.
                    doc.FieldProposeValue(fieldCode, pageOrder, fieldValue, generator, confidence, success, "", ref onUiUpdateError);
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool CamposResolverVotos(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsResolveVotes(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Settles the proposed field votes of the current document using options built from
        /// parameters. It writes one summary line per field result to textStream. The parameters
        /// are: 0 minimum confidence, 1 strategy, 2 auto-set on accept, 3 minimum consensus share,
        /// 4 clear proposals after resolving. Any missing or empty parameter leaves the options'
        /// own default in place.
        /// </summary>
        public bool FieldsResolveVotes(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                // Build options from parameters
                ThFieldVotingOptions options = new ThFieldVotingOptions();

                // Param 0: MinConfidenceThreshold
                if (parameters.Count() > 0 && !string.IsNullOrEmpty(parameters[0]))
                {
                    // A number that fails to parse is ignored rather than reported, so the option
                    // keeps its default.
                    if (decimal.TryParse(parameters[0], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out decimal minConf))
                    {
                        options.MinConfidenceThreshold = minConf;
                    }
                }

                // Param 1: Strategy
                if (parameters.Count() > 1 && !string.IsNullOrEmpty(parameters[1]))
                {
                    // The strategy name is compared in upper case, so "majorityVote" works. Any
                    // non-empty unrecognized name, "weighted" for example, selects
                    // WeightedConsensus.
                    switch (parameters[1].ToUpper())
                    {
                        case "HIGHESTCONFIDENCE":
                            options.Strategy = ThFieldVotingStrategy.HighestConfidence;
                            break;
                        case "MAJORITYVOTE":
                            options.Strategy = ThFieldVotingStrategy.MajorityVote;
                            break;
                        default:
                            options.Strategy = ThFieldVotingStrategy.WeightedConsensus;
                            break;
                    }
                }

                // Param 2: AutoSetOnAccept
                if (parameters.Count() > 2 && !string.IsNullOrEmpty(parameters[2]))
                {
                    // The value is true for "true" in any case or "1". Any other non-empty value,
                    // "yes" included, sets it explicitly to false.
                    options.AutoSetOnAccept = parameters[2].ToUpper() == "TRUE" || parameters[2] == "1";
                }

                // Param 3: MinConsensusShare
                if (parameters.Count() > 3 && !string.IsNullOrEmpty(parameters[3]))
                {
                    // The share is parsed with NumberStyles.Any and InvariantCulture, so "0.6" is
                    // accepted and no percentage rescaling applies.
                    if (decimal.TryParse(parameters[3], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out decimal minShare))
                    {
                        options.MinConsensusShare = minShare;
                    }
                }

                // Param 4: ClearProposalsAfterResolve
                if (parameters.Count() > 4 && !string.IsNullOrEmpty(parameters[4]))
                {
                    options.ClearProposalsAfterResolve = parameters[4].ToUpper() == "TRUE" || parameters[4] == "1";
                }

                // Resolve all fields using the core library
                bool allResolved = rulesContext.ckPage.DocumentParentGet().FieldsResolveAllVotes(options, out List<ThFieldVoteResult> results, ref errMsg);

                // Output a summary as textStream
                StringBuilder summary = new StringBuilder();
                // The summary is written whatever allResolved is, so a caller that gets false
                // still receives the per-field lines in textStream.
                foreach (var result in results)
                {
                    summary.AppendLine(result.ToString());
                }
                textStream = summary.ToString();

                // The rule's result mirrors whether every field was resolved, not just whether the
                // call completed.
                return allResolved;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Takes a field's value, confidence and success from one JSON token. For an object it
        /// looks for alias-named members. Any other token is used whole as the value with the
        /// default confidence. Success is changed only when an object member supplies it.
        /// </summary>
        private void ExtractValueConfidence(JToken token, ref string value, ref decimal confidence, ref decimal success, decimal defaultConfidence)
        {
            if (token is JObject obj)
            {
                // Value aliases are tried in the order listed. The first one present with a
                // non-null value wins, even if a later alias also exists.
                value = GetPropertyStringValue(obj, "value", "val", "fieldvalue", "text");
                // If no alias matched and the object has exactly one member, that member is taken
                // as the value. For example, {"amount":"5"} gives "5". With {"confidence":"0.9"}
                // the same member supplies both the value "0.9" and a confidence of 90.
                if (value == "" && obj.Properties().Count() == 1)
                    value = obj.Properties().First().Value.ToString();

                // Confidence aliases are matched by name exactly as spelled here,
                // case-insensitively. If none parses, the caller's preset confidence (the default)
                // is kept.
                var confidenceToken = GetPropertyStringValue(obj, "confidence", "percentage", "percentaje", "accuracy", "score", "probability", "prob", "conf");
                if (TryParseConfidencePercentage(confidenceToken, out decimal parsedConfidence))
                    confidence = parsedConfidence;

                // Success is read with the same percentage rule, so "0.5" becomes 50 and "true"
                // fails to parse and leaves success at 0.
                var successToken = GetPropertyStringValue(obj, "success", "exito", "extracted");
                if (TryParseConfidencePercentage(successToken, out decimal parsedsuccess))
                    success = parsedsuccess;

            }
            else
            {
                // For strings, numbers and arrays the token's text is the value. An array
                // therefore stores its JSON text. Confidence is reset to the default.
                value = token.ToString();
                confidence = defaultConfidence;
            }
        }

        /// <summary>
        /// Returns the string value of the first named property found on the object, or "" when
        /// none is found. Names are tried in argument order, not property order, and compared
        /// case-insensitively. A property whose value is JSON null counts as absent, so
        /// {"Val":null,"text":"x"} asked for "value","val","text" gives "x".
        /// </summary>
        private string GetPropertyStringValue(JObject obj, params string[] propertyNames)
        {
            foreach (string propertyName in propertyNames)
            {
                JProperty property = obj.Properties().FirstOrDefault(p => string.Equals(p.Name, propertyName, StringComparison.OrdinalIgnoreCase));
                if (property != null && property.Value != null && property.Value.Type != JTokenType.Null)
                    return property.Value.ToString();
            }
            return "";
        }

        /// <summary>
        /// Parses a confidence into a 0–100 style percentage. Examples: "87%" gives 87, "87" gives
        /// 87, "0.87" gives 87, "1" gives 100, but "0.5%" stays 0.5 because the sign marks it as
        /// already a percentage. "0" and negative values are not scaled. Blank or unparsable text
        /// returns false with 0.
        /// </summary>
        private bool TryParseConfidencePercentage(string text, out decimal confidence)
        {
            confidence = 0;
            if (string.IsNullOrWhiteSpace(text)) return false;

            bool hasPercent = text.Contains("%");
            text = text.Replace("%", "").Trim();

            // NumberStyles.Any includes thousands separators under InvariantCulture, so a decimal
            // comma is read as grouping: "0,87" parses as 87, not 0.87.
            if (!decimal.TryParse(text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out decimal value))
                return false;

            // Keep percentage scale only: 0.87 => 87, 87 => 87
            if (!hasPercent && value > 0 && value <= 1m)
                value = value * 100m;

            confidence = value;
            return true;
        }

        public bool CamposSetearDesdeSql(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsSetfromSql(parameters, ref textStream, rulesContext, ref errMsg);
        public bool CamposEstablecerDesdeSql(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsSetfromSql(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Fills fields from a SQL query through the parent document. The parameters are: 0 page
        /// order (default current page), 1 server, 2 database, 3 command text. Missing server,
        /// database or command are passed as empty strings. textStream is neither read nor changed.
        /// </summary>
        public bool FieldsSetfromSql(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                int pageOrder = parameters.Count() > 0 && !string.IsNullOrEmpty(parameters[0]) ? int.Parse(parameters[0]) : rulesContext.ckPage.PageOrder;
                string server = parameters.Count() > 1 ? parameters[1] : "";
                string database = parameters.Count() > 2 ? parameters[2] : "";
                string sqlCommand = parameters.Count() > 3 ? parameters[3] : "";
                return rulesContext.ckPage
                    .DocumentParentGet()
                    .FieldSetValuesFromSQL(pageOrder, server, database, sqlCommand, ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool CamposSetearDesdeXml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsSetfromXml(parameters, ref textStream, rulesContext, ref errMsg);
        public bool CamposEstablecerDesdeXml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsSetfromXml(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Parses textStream as configuration XML into key/value pairs and writes each pair as a
        /// field on the current page. Unlike the JSON variant, keys are not checked against field
        /// definitions before writing.
        /// </summary>
        public bool FieldsSetfromXml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                Dictionary<string, string> values = new Dictionary<string, string>();
                ckConfig.ConfigXMLGetFromString(textStream, ref values);
                // The stream is cleared before the fields are written, so after a successful call
                // textStream is empty. After an exception it is empty too.
                textStream = "";
                foreach (KeyValuePair<string, string> item in values)
                {
                    rulesContext.ckPage.DocumentParentGet().FieldSetValue(item.Key.ToString(), item.Value.ToString(), rulesContext.ckPage.PageOrder);
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool CamposEvaluarSimilarity(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => FieldsEvaluateSimilarity(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Compares the current-page values of two fields with MatchsMaker and writes the score's
        /// text to textStream. Parameter 0 names the first field and parameter 1 the second. A
        /// missing name is passed as null to FieldGetValue. The score's ToString uses the current
        /// culture.
        /// </summary>
        public bool FieldsEvaluateSimilarity(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string pFieldC = null;
            string pFieldB = null;
            if (parameters.Count() > 0)
            {
                pFieldC = parameters[0];
            }

            if (parameters.Count() > 1)
            {
                pFieldB = parameters[1];
            }
            string pFieldC_Value = rulesContext.ckPage.FieldGetValue(pFieldC, false);
            string pFieldB_Value = rulesContext.ckPage.FieldGetValue(pFieldB, false);
            MatchsMaker matchsMaker = new MatchsMaker(pFieldC_Value, pFieldB_Value);
            var percentage = matchsMaker.GetScore();
            textStream = percentage.ToString();
            return true;
        }

        public bool CargarTextoPaginaUltima(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => LoadTextLastPage(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Extracts text from the parent document's last page and places it in textStream. The
        /// parameters are: 0 extraction engine, 1 language, 2 processing parameters. Each missing
        /// position falls back to the fixed default string given here, passed through unchanged.
        /// </summary>
        public bool LoadTextLastPage(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                string extractEngine = "PDFSmartLayerSorted+OCR";
                string language = "spa";
                string procParameters = "Per,1,1,10000,10000";
                if (parameters.Count() > 0)
                {
                    extractEngine = parameters[0];
                }
                if (parameters.Count() > 1)
                {
                    language = parameters[1];
                }
                if (parameters.Count() > 2)
                {
                    procParameters = parameters[2];
                }
                string stdOutText = "";
                // The page count is passed as the order, which addresses the last page when page
                // orders start at 1, as BatchNavigate's default also assumes.
                ThDocumentPage lastPage = rulesContext.ckPage.DocumentParentGet().PageGet(rulesContext.ckPage.DocumentParentGet().Pages.Count());
                string stdOutMask = "";
                string candidateList = "";
                Bitmap? bitmap = null;
                List<ckRuleExecResult>? cleanUpRuleResults = null;

                // Only the text output is used. The mask, candidate list, bitmap and rule results
                // are local and discarded after the call.
                lastPage.ExtractData(procParameters,
                        language,
                        extractEngine,
                        "",
                        null,
                        null,
                        null,
                        ref stdOutText,
                        ref stdOutMask,
                        "",
                        ref bitmap,
                        ref errMsg,
                        ref candidateList,
                        ref cleanUpRuleResults);

                // textStream takes whatever text ExtractData left in stdOutText. The bool that
                // ExtractData returns is not checked.
                textStream = stdOutText;
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool CargarUrlHtml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => LoadUrlHtml(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Downloads a URL's HTML into textStream, optionally converted to plain text. The
        /// parameters are: 0 URL (required), 1 exactly "plainText" to convert, 2 timeout (default
        /// 30). The "plainText" comparison is case-sensitive, so "plaintext" returns raw HTML.
        /// </summary>
        public bool LoadUrlHtml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? url = "";
            if (parameters.Length > 0)
            {
                url = parameters[0];
            }
            else
            {
                errMsg = "No url provided";
                return false;
            }

            // Determinar el parámetro 'plainText' y convertirlo a bool
            bool plainText = (parameters.Length > 1 && parameters[1] == "plainText") ? true : false;

            // Parse timeOutTime
            int timeOutTime;
            // A timeout that is missing or not an int silently falls back to 30. It is not
            // reported as an error.
            if (parameters.Length > 2 && int.TryParse(parameters[2], out timeOutTime))
            {
                // valor ok
            }
            else
            {
                timeOutTime = 30; // valor por defecto
            }

            try
            {
                // The fetch is awaited synchronously through a thread-pool task. Failures
                // therefore arrive as AggregateException and are unwrapped below.
                textStream = Task.Run(async () => await ckHtmlAgilityPack.FetchHtmlContentAsync(url!, timeOutTime)).Result;

                // A null result returns false with textStream emptied and errMsg left as it was.
                if (textStream == null)
                {
                    textStream = "";
                    return false;
                }

                // Convertir a texto plano si se indica
                textStream = plainText
                    ? ckHtmlAgilityPack.ConvertHtmlToPlainText(textStream)
                    : textStream;

                return true;
            }
            catch (AggregateException ex)
            {
                // The inner exception carries the real network or timeout message. The outer
                // AggregateException message is used only when no inner exception exists.
                errMsg = ex.InnerException?.Message ?? ex.Message;
                return false;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }

        }

        public bool CapturarJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => CaptureJson(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Replaces textStream with the first balanced {...} block found in it, or with "" when
        /// there is none, and always returns true. This is useful for taking a JSON object out of
        /// model replies that wrap it in prose.
        /// </summary>
        public bool CaptureJson(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            // .NET balancing groups track nesting: each inner { pushes onto "open", each } pops
            // it, and the final conditional fails the match while any brace is still open. Braces
            // inside JSON string values are counted like structural ones. An empty {} does not
            // match because at least one inner character is required.
            string patternJson = @"\{(?:[^{}]|(?<open>\{)|(?<-open>\}))+(?(open)(?!))\}";
            // The 500 ms timeout bounds the backtracking that this nested pattern can cause on
            // long text.
            Match result = Regex.Match(textStream, patternJson, RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
            if (result.Success)
            {
                textStream = result.Value;
            }
            else
            {
                textStream = "";
            }
            return true;
        }

        public bool CapturarHtml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => CaptureHtml(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Replaces textStream with the first HTML element found in it, or with that element's
        /// plain text when parameter 0 is exactly "plainText" (case-sensitive). It always returns
        /// true.
        /// </summary>
        public bool CaptureHtml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            bool plainText = parameters.Length > 0 && parameters[0] == "plainText" ? true : false;
            string outHtmlText = ckHtmlAgilityPack.ExtractFirstHtmlElement(textStream);
            textStream = plainText ? ckHtmlAgilityPack.ConvertHtmlToPlainText(outHtmlText) : outHtmlText;
            return true;
        }

        /// <summary>
        /// Captures an HTML table from the textStream and emits it as CSV, optionally expanding rowspan/colspan.
        /// </summary>
        /// <param name="parameters">
        /// 0: delimiter   (default ";" — accepts SEMICOLON|COMMA|PIPE|SPACE|TAB or "\t" for tab)
        /// 1: tableSelector ("0"|"last"|"biggest"|"all"|id/index string) — default "0"
        /// 2: quoting      (ALWAYS|AUTO|NONE) — default "AUTO"
        /// 3: skipEmpty    (TRUE|FALSE) — default TRUE
        /// 4: expand       (TRUE|FALSE) — default TRUE
        /// </param>
        public bool CapturarHtmlTablaACsv(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => CaptureHtmlTableToCsv(parameters, ref textStream, rulesContext, ref errMsg);
        public bool CaptureHtmlTableToCsv(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                errMsg = "";

                // The delimiter goes through ResolveCsvDelimiter, so names such as "COMMA" or
                // "TAB" map to characters and any other text is used as given.
                string delimiter = (parameters != null && parameters.Length > 0 && !string.IsNullOrEmpty(parameters[0]))
                    ? ResolveCsvDelimiter(parameters[0])
                    : ";";
                string tableSelector = (parameters != null && parameters.Length > 1 && !string.IsNullOrEmpty(parameters[1]))
                    ? parameters[1].Trim() : "0";
                string quoting = (parameters != null && parameters.Length > 2 && !string.IsNullOrEmpty(parameters[2]))
                    ? parameters[2].Trim().ToUpper() : "AUTO";
                // Flags given as anything other than "TRUE" (any case) or "1" become false. Empty
                // or missing flags stay true.
                bool skipEmpty = parameters == null || parameters.Length <= 3 || string.IsNullOrEmpty(parameters[3])
                    ? true
                    : (parameters[3].ToUpper() == "TRUE" || parameters[3] == "1");
                bool expand = parameters == null || parameters.Length <= 4 || string.IsNullOrEmpty(parameters[4])
                    ? true
                    : (parameters[4].ToUpper() == "TRUE" || parameters[4] == "1");

                // Blank input fails early with a named message and is not treated as a document
                // with no tables.
                if (string.IsNullOrWhiteSpace(textStream))
                {
                    errMsg = "CaptureHtmlTableToCsv: textStream is empty";
                    return false;
                }

                // Parse the fragment.
                HtmlAgilityPack.HtmlDocument doc = new HtmlAgilityPack.HtmlDocument();
                doc.LoadHtml(textStream);

                // "//table" finds nested tables too, in document order. A numeric selector
                // therefore counts nested tables, and "0" is always the first table opened.
                HtmlAgilityPack.HtmlNodeCollection tableNodesAll = doc.DocumentNode.SelectNodes("//table");
                if (tableNodesAll == null || tableNodesAll.Count == 0)
                {
                    textStream = "";
                    errMsg = "CaptureHtmlTableToCsv: no <table> found in textStream";
                    return false;
                }

                List<HtmlAgilityPack.HtmlNode> allTables = tableNodesAll.ToList();
                List<HtmlAgilityPack.HtmlNode> selectedTables = new List<HtmlAgilityPack.HtmlNode>();

                int tableIndex = 0;
                // Selector keywords are compared in upper case, so "last" and "Last" work.
                // "LARGEST" is accepted as a synonym for "BIGGEST".
                if (tableSelector.ToUpper() == "ALL")
                {
                    selectedTables.AddRange(allTables);
                }
                else if (tableSelector.ToUpper() == "LAST")
                {
                    selectedTables.Add(allTables[allTables.Count - 1]);
                }
                else if (tableSelector.ToUpper() == "BIGGEST" || tableSelector.ToUpper() == "LARGEST")
                {
                    // The biggest table is the one with the most cells that belong to it directly.
                    // Cells of nested tables are excluded through the closest-ancestor check.
                    // Because the comparison is strict, a tie keeps the earlier table.
                    HtmlAgilityPack.HtmlNode biggest = null;
                    int biggestCells = -1;
                    foreach (HtmlAgilityPack.HtmlNode table in allTables)
                    {
                        HtmlAgilityPack.HtmlNodeCollection cellNodes = table.SelectNodes(".//td|.//th");
                        int n = 0;
                        if (cellNodes != null)
                        {
                            foreach (HtmlAgilityPack.HtmlNode cell in cellNodes)
                            {
                                if (HtmlClosestAncestor(cell, "table") == table) n++;
                            }
                        }
                        if (n > biggestCells)
                        {
                            biggestCells = n;
                            biggest = table;
                        }
                    }
                    if (biggest != null) selectedTables.Add(biggest);
                }
                else if (int.TryParse(tableSelector, out tableIndex))
                {
                    if (tableIndex < 0 || tableIndex >= allTables.Count)
                    {
                        textStream = "";
                        errMsg = $"CaptureHtmlTableToCsv: table index {tableIndex} out of range (tables found: {allTables.Count})";
                        return false;
                    }
                    selectedTables.Add(allTables[tableIndex]);
                }
                else
                {
                    // An exact id match, ignoring case, takes priority. Only if none exists is an
                    // id containing the selector accepted. For example, "inv" picks a table with
                    // id "inv" over an earlier one with id "invoiceTable".
                    HtmlAgilityPack.HtmlNode match = allTables.FirstOrDefault(
                        t => string.Equals(t.GetAttributeValue("id", ""), tableSelector, StringComparison.OrdinalIgnoreCase));
                    if (match == null)
                    {
                        match = allTables.FirstOrDefault(
                            t => t.GetAttributeValue("id", "").IndexOf(tableSelector, StringComparison.OrdinalIgnoreCase) >= 0);
                    }
                    if (match == null)
                    {
                        textStream = "";
                        errMsg = $"CaptureHtmlTableToCsv: no table matching '{tableSelector}'";
                        return false;
                    }
                    selectedTables.Add(match);
                }

                if (selectedTables.Count == 0)
                {
                    textStream = "";
                    errMsg = $"CaptureHtmlTableToCsv: no table selected with '{tableSelector}'";
                    return false;
                }

                // Build CSV across all selected tables (newline-separated).
                StringBuilder csvAll = new StringBuilder();
                bool firstTable = true;
                foreach (HtmlAgilityPack.HtmlNode selectedTable in selectedTables)
                {
                    List<List<string>> rows = new List<List<string>>();
                    // A grid failure stops the whole call. Any CSV already built for earlier
                    // tables is discarded and textStream keeps its original HTML.
                    if (!HtmlTableToGrid(selectedTable, expand, ref rows, ref errMsg))
                    {
                        return false;
                    }

                    // The widest row sets the width of this table. Shorter rows are padded with
                    // empty cells so that every CSV line has the same number of fields.
                    int width = 0;
                    foreach (List<string> r in rows)
                    {
                        if (r.Count > width) width = r.Count;
                    }

                    StringBuilder tableCsv = new StringBuilder();
                    // skipEmpty: drop rows whose cells are all blank.
                    foreach (List<string> row in rows)
                    {
                        while (row.Count < width) row.Add("");
                        // The blank-row test runs after padding, so padding alone never makes a
                        // row kept or dropped.
                        if (skipEmpty && row.All(string.IsNullOrWhiteSpace)) continue;
                        List<string> cells = new List<string>();
                        foreach (string cell in row)
                        {
                            cells.Add(FormatCsvCell(cell, delimiter, quoting));
                        }
                        tableCsv.AppendLine(string.Join(delimiter, cells));
                    }

                    // Each table's CSV already ends with a newline. The extra AppendLine before
                    // every table after the first leaves exactly one blank line between tables.
                    if (!firstTable) csvAll.AppendLine();
                    csvAll.Append(tableCsv.ToString());
                    firstTable = false;
                }

                // Trailing line breaks are trimmed, so the output does not end with a newline.
                textStream = csvAll.ToString().TrimEnd('\r', '\n');
                return true;
            }
            catch (Exception ex)
            {
                errMsg = "CaptureHtmlTableToCsv: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Walks the table's rows and cells, expanding rowspan/colspan into a rectangular grid.
        /// When <paramref name="expand"/> is false, spans are ignored. Nested table cells
        /// are ignored so we only extract the topmost grid.
        /// </summary>
        private bool HtmlTableToGrid(HtmlAgilityPack.HtmlNode table, bool expand, ref List<List<string>> grid, ref string errMsg)
        {
            try
            {
                if (grid == null)
                {
                    grid = new List<List<string>>();
                }

                // ".//tr" also returns rows of nested tables, which is why each row's closest
                // table is checked below. A table with no rows leaves the grid unchanged and
                // succeeds.
                HtmlAgilityPack.HtmlNodeCollection rowNodes = table.SelectNodes(".//tr");
                if (rowNodes == null) return true;

                // Both maps are keyed by column index. One holds the text a rowspan repeats into
                // later rows, the other the number of rows that span still has. Within a row,
                // cellStrings.Count always equals col, which the index lookup below relies on.
                Dictionary<int, string> pendingValue = new Dictionary<int, string>();
                Dictionary<int, int> pendingRemaining = new Dictionary<int, int>();

                foreach (HtmlAgilityPack.HtmlNode row in rowNodes)
                {
                    // Skip rows of nested tables — any descendant table should not inflate the grid.
                    if (HtmlClosestAncestor(row, "table") != table) continue;

                    List<string> cellStrings = new List<string>();
                    int col = 0;

                    HtmlAgilityPack.HtmlNodeCollection cellNodes = row.SelectNodes(".//td|.//th");
                    if (cellNodes != null)
                    {
                        foreach (HtmlAgilityPack.HtmlNode cell in cellNodes)
                        {
                            // Cells whose closest row is not this row belong to a nested table and
                            // are skipped. This keeps nested content out of the parent's columns.
                            if (HtmlClosestAncestor(cell, "tr") != row) continue;

                            if (expand)
                            {
                                // Before each real cell is placed, columns still covered by a
                                // rowspan from above receive the carried value. For example, with
                                // row 1 "<td rowspan=2>A</td><td>B</td>" and row 2 "<td>C</td>",
                                // row 2 becomes A, C.
                                while (pendingValue.ContainsKey(col) && pendingRemaining.ContainsKey(col) && pendingRemaining[col] > 0)
                                {
                                    cellStrings.Add(pendingValue[col]);
                                    col++;
                                }
                            }

                            string text = HtmlNodeInnerText(cell);
                            int colspan = 1;
                            int rowspan = 1;
                            if (expand)
                            {
                                colspan = HtmlCellSpan(cell, "colspan");
                                rowspan = HtmlCellSpan(cell, "rowspan");
                            }

                            // A colspan writes the text once followed by empty cells. With rowspan
                            // also set, each spanned column is carried, so colspan=2 rowspan=2 "X"
                            // yields X, "" in both rows.
                            for (int j = 0; j < colspan; j++)
                            {
                                cellStrings.Add(j == 0 ? text : "");

                                if (rowspan > 1)
                                {
                                    // Because cellStrings was just appended at position col,
                                    // cellStrings[col] is the value for this column: the text for
                                    // the first spanned column and "" for the rest.
                                    pendingValue[col] = cellStrings[col];
                                    pendingRemaining[col] = rowspan;
                                }
                                col++;
                            }
                        }
                    }

                    if (expand)
                    {
                        // Trailing pending cells from spans at the end of this row
                        while (pendingValue.ContainsKey(col) && pendingRemaining.ContainsKey(col) && pendingRemaining[col] > 0)
                        {
                            cellStrings.Add(pendingValue[col]);
                            col++;
                        }
                        // Decrement every pending span by one row
                        foreach (int spanCol in pendingRemaining.Keys.ToList())
                        {
                            // The decrement also runs in the row where a span starts. A rowspan of
                            // n is therefore carried into the next n−1 rows, as HTML requires.
                            pendingRemaining[spanCol] = pendingRemaining[spanCol] - 1;
                            if (pendingRemaining[spanCol] <= 0)
                            {
                                pendingRemaining.Remove(spanCol);
                                pendingValue.Remove(spanCol);
                            }
                        }
                    }

                    grid.Add(cellStrings);
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = "HtmlTableToGrid: " + ex.Message;
                return false;
            }
        }

        private int HtmlCellSpan(HtmlAgilityPack.HtmlNode cell, string attr)
        {
            int n = 1;
            // A missing attribute reads as "1". Non-numeric text, zero and negative values all
            // become 1, so colspan="abc" behaves like no span.
            if (!int.TryParse(cell.GetAttributeValue(attr, "1"), out n) || n < 1) n = 1;
            // Clamp pathological values that would blow up memory or time.
            if (n > 1000) n = 1000;
            return n;
        }

        /// <summary>
        /// Walks upward starting at the node's parent, so a node is never its own ancestor. Tag
        /// names are compared ignoring case. It returns null when the node is null or no ancestor
        /// has the tag.
        /// </summary>
        private HtmlAgilityPack.HtmlNode HtmlClosestAncestor(HtmlAgilityPack.HtmlNode node, string tagName)
        {
            HtmlAgilityPack.HtmlNode parent = node == null ? null : node.ParentNode;
            while (parent != null)
            {
                if (string.Equals(parent.Name, tagName, StringComparison.OrdinalIgnoreCase)) return parent;
                parent = parent.ParentNode;
            }
            return null;
        }

        /// <summary>
        /// Extracts a clean single-line value from an HTML cell: inner markup is flattened to text,
        /// line breaks become a space, script and style content is dropped, entities are decoded,
        /// and all whitespace runs are collapsed to one space.
        /// </summary>
        private string HtmlNodeInnerText(HtmlAgilityPack.HtmlNode node)
        {
            if (node == null) return "";
            string html = node.InnerHtml ?? "";
            // Line breaks and block tags are replaced with spaces before text extraction. This
            // keeps words from adjacent blocks apart: "<p>a</p><p>b</p>" gives "a b", not "ab".
            html = Regex.Replace(html, @"<\s*br\s*/?\s*>", " ", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
            // Table tags are in the list, so a nested table inside a cell is flattened into spaced
            // text instead of being joined together.
            html = Regex.Replace(html, @"<\s*/?\s*(p|div|li|h[1-6]|tr|td|th|thead|tbody|tfoot|table)(\s[^>]*)?>", " ", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
            // The backreference \1 requires the closing tag to match the opening one. This removes
            // a whole script or style element and its content, across lines because of Singleline.
            html = Regex.Replace(html, @"<\s*(script|style)[^>]*>.*?</\s*\1\s*>", " ", RegexOptions.IgnoreCase | RegexOptions.Singleline, TimeSpan.FromMilliseconds(500));

            // The cleaned markup is parsed again so that InnerText removes any remaining inline
            // tags such as span or b.
            HtmlDocument cellDoc = new HtmlDocument();
            cellDoc.LoadHtml(html);
            string text = cellDoc.DocumentNode.InnerText ?? "";
            // Entities such as &amp; decode to &. If decoding yields null, the undecoded text is
            // kept.
            text = HtmlEntity.DeEntitize(text) ?? text;
            // Non-breaking spaces, zero-width spaces, tabs and line breaks become plain spaces.
            // The collapse below can then reduce all of them to single spaces.
            text = text
                .Replace('\u00A0', ' ').Replace('\u200B', ' ')
                .Replace('\t', ' ').Replace('\r', ' ').Replace('\n', ' ');
            text = Regex.Replace(text, @"\s{2,}", " ", RegexOptions.None, TimeSpan.FromMilliseconds(500));
            return text.Trim();
        }

        /// <summary>
        /// Maps a delimiter name to its character. Names are compared trimmed and upper-cased, so
        /// "comma" and " Tab " work. The two-character text \t also means tab.
        /// </summary>
        private string ResolveCsvDelimiter(string raw)
        {
            if (string.IsNullOrEmpty(raw)) return ";";
            switch (raw.Trim().ToUpper())
            {
                case "SEMICOLON": return ";";
                case "COMMA": return ",";
                case "PIPE": return "|";
                case "SPACE": return " ";
                case "TAB":
                case "\\T": return "\t";
                // Unrecognized values are returned raw, without the trim used for matching, so
                // "::" becomes a two-character delimiter and " ; " keeps its spaces.
                default: return raw;
            }
        }

        /// <summary>
        /// Formats one CSV field according to the quoting mode. NONE replaces delimiter occurrences
        /// with a space. ALWAYS wraps every field in quotes. Any other mode, AUTO included, wraps
        /// only fields that contain a quote, a line break or the delimiter.
        /// </summary>
        private string FormatCsvCell(string cell, string delimiter, string quoting)
        {
            if (cell == null) cell = "";
            if (quoting == "NONE")
            {
                // Best-effort strip when the downstream consumer can't handle any quoting.
                return !string.IsNullOrEmpty(delimiter) ? cell.Replace(delimiter, " ") : cell;
            }
            bool needsQuote =
                cell.Contains("\"") ||
                cell.Contains("\n") ||
                cell.Contains("\r") ||
                (!string.IsNullOrEmpty(delimiter) && cell.Contains(delimiter));
            // Inner quotes are doubled when wrapping. For example, He said "hi" becomes "He said
            // ""hi""".
            if (quoting == "ALWAYS" || needsQuote) return "\"" + cell.Replace("\"", "\"\"") + "\"";
            return cell;
        }

        public bool CodigoBarraLeer(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => BarcodeRead(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Reads barcodes from the current page into textStream. The parameters are: 0 engine, 1
        /// barcode type, 2 extra information. Each missing position falls back to the fixed default
        /// string given here. The stream is cleared first, so a failed read leaves it empty.
        /// </summary>
        public bool BarcodeRead(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string barcodeReadEngine = "SOFT";
            string barcodeReadType = "CODE39";
            string barcodeReadExtraInfo = "PNG150";
            if (parameters.Any()) barcodeReadEngine = parameters[0];
            if (parameters.Count() > 1) barcodeReadType = parameters[1];
            if (parameters.Count() > 2) barcodeReadExtraInfo = parameters[2];
            textStream = "";
            if (!rulesContext.ckPage.ExtractDataFromBarcodes(barcodeReadEngine, barcodeReadType, barcodeReadExtraInfo, ref textStream, ref errMsg)) return false;
            return true;
        }

        public bool DocumentoCrearDesdeHtml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => DocumentCreateFromHtml(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Adds a new document to the batch, built from the HTML in textStream. A non-empty
        /// parameter 0 is the document id and is first passed through the parent document's
        /// FieldDecipherString with argument 1.
        /// </summary>
        public bool DocumentCreateFromHtml(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                string docId = parameters.Count() > 0 && !string.IsNullOrEmpty(parameters[0]) ? parameters[0] : "";
                if (!string.IsNullOrEmpty(docId))
                {
                    docId = rulesContext.ckPage.DocumentParentGet().FieldDecipherString(docId, 1);
                }
                return rulesContext.ckPage
                    .DocumentParentGet()
                    .BatchParentGet()
                    .AddDocumentFromHtml(textStream, docId, ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }
        public bool DocumentoCrearDesdeElvenixId(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => DocumentCreateFromElvenixId(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Adds a document to the batch by calling AddDocumentFromThubanByIduSecFile. The
        /// parameters are: 0 the id, 1 the id field name, 2 the security file, 3 the insert order.
        /// Missing values pass as empty strings.
        /// </summary>
        public bool DocumentCreateFromElvenixId(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                string thubanIdu = parameters.Count() > 0 && !string.IsNullOrEmpty(parameters[0]) ? parameters[0] : "";
                string iduField = parameters.Count() > 1 && !string.IsNullOrEmpty(parameters[1]) ? parameters[1] : "";
                string secFile = parameters.Count() > 2 && !string.IsNullOrEmpty(parameters[2]) ? parameters[2] : "";
                // A missing or empty insert order is passed as 0.
                int insertOrder = parameters.Count() > 3 && !string.IsNullOrEmpty(parameters[3]) ? int.Parse(parameters[3]) : 0;
                return rulesContext.ckBatch.AddDocumentFromThubanByIduSecFile(thubanIdu,
                                                                              iduField,
                                                                              secFile,
                                                                              insertOrder, ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool DocumentoCrearDesdeFileSystem(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => DocumentCreateFromFileSystem(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Adds the file at parameter 0 to the batch. Without parameters the index access throws
        /// and the catch reports it.
        /// </summary>
        public bool DocumentCreateFromFileSystem(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                return rulesContext.ckBatch.AddFile(parameters[0], ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Publishes to the file system using rulesContext.ckDocument, not the current page's
        /// parent. The two stay in step only while navigation sets both, as BatchNavigate does.
        /// </summary>
        public bool DocumentPublishFileSystem(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                return rulesContext.ckDocument
                   .DocumentPublish2FileSystem(rulesContext.ckBatch.oThBatchReleaseInstructions, ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        public bool GoogleAiRecuperarModelos(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => GoogleAiGetModels(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Lists Google AI model names, one per line with a trailing newline each. Parameter 0 is
        /// the API key and an empty key is passed when it is missing. A failed lookup returns false
        /// with the stream unchanged.
        /// </summary>
        public bool GoogleAiGetModels(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? apiKey = "";
            if (parameters.Count() > 0)
            {
                apiKey = parameters[0];
            }
            List<string> modelNames = [];
            if (parameters.Count() > 0)
            {
                apiKey = parameters[0];
            }
            if (!Functions.ckGoogle.GetGoogleAiModelNames(apiKey, ref modelNames, ref errMsg)) return false;
            textStream = "";
            foreach (string o in modelNames) textStream += o + System.Environment.NewLine;
            return true;
        }

        /// <summary>
        /// Sends a prompt and selected page files to Google AI Studio and puts the reply text in
        /// textStream. The parameters are: 0 prompt (required), 1 model, 2 file filter, 3 token
        /// count, 5 security file. Position 4 is not read. File resolution and maximum size are
        /// always 1. There is no try/catch, so a bad token count throws out of the method.
        /// </summary>
        public bool GoogleAiPrompt(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string prompt = "";
            string model = "";
            string fileNames = "";
            decimal fileResolution = 1;
            int tokenCount = 10000;
            decimal fileMaxSize = 1;
            string secFile = "";

            if (parameters.Count() > 0)
            {
                prompt = parameters[0].Replace("[TextStream]", textStream).Trim();
            }
            else
            {
                errMsg = "No prompt parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                model = parameters[1];
            }

            if (parameters.Count() > 2)
            {
                fileNames = parameters[2];
            }

            if (parameters.Count() > 3)
            {
                tokenCount = Int32.Parse(parameters[3]);
            }

            if (parameters.Count() > 5)
            {
                secFile = parameters[5];
            }

            string fileFilter = "PreferPDF";
            List<string> fileNamesLocal = new List<string>();
            if (!rulesContext.ckBatch.FilterPagesPath(fileNames, fileFilter, rulesContext.ckDocument, rulesContext.ckPage, ref fileNamesLocal, ref errMsg))
            {
                return false;
            }

            ckOpenAI.ckOpenAiResponse response = Functions.ckGoogle.promptGoogleAiStudio(secFile, prompt, fileNamesLocal, model, fileResolution, tokenCount, fileMaxSize);
            // As with the other prompt actions, a null response returns true with the stream
            // unchanged.
            if (response != null)
            {
                if (response.Success)
                {
                    rulesContext.tokenPrompt += response.tokenPrompt;
                    rulesContext.tokenCompletion += response.tokenCompletion;
                    textStream = response.TextResult;
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                    return false;
                }
            }
            return true;
        }

        public bool OmrLeer(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => OmrRead(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Runs OMR detection on the current page. Parameter 0 is passed as the detection
        /// parameter, or empty when missing. Unlike BarcodeRead, textStream is not cleared first,
        /// so the extraction receives the current stream by reference.
        /// </summary>
        public bool OmrRead(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string omrDetectionParameter = "";
            if (parameters.Any())
                omrDetectionParameter = parameters[0];
            if (!rulesContext.ckPage.ExtractDataFromOmrTemplate(omrDetectionParameter, ref textStream, ref errMsg)) return false;
            return true;
        }

        public bool OpenAiRecuperarModelos(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => OpenAiGetModels(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Lists OpenAI model names, one per line with a trailing newline each. Parameter 0 is the
        /// security file, empty when missing.
        /// </summary>
        public bool OpenAiGetModels(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string secFile = "";
            if (parameters.Count() > 0)
            {
                secFile = parameters[0];
            }
            List<string> modelNames = [];
            if (parameters.Count() > 0)
            {
                secFile = parameters[0];
            }
            if (!ckOpenAI.GetModels(secFile, ref modelNames, ref errMsg)) return false;
            textStream = "";
            foreach (string o in modelNames) textStream += o + System.Environment.NewLine;
            return true;
        }

        public bool OpenAiContarTokens(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => TokenTextStreamCount(parameters, ref textStream, rulesContext, ref errMsg);
        public bool OpenAiTokenCount(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => TokenTextStreamCount(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Sends a prompt and selected page files to the OpenAI API and puts the reply in
        /// textStream. The parameter layout, defaults and fixed maximum size match
        /// AzureOpenAiPromptVision. The differences are the "PreferPDF" file filter and the
        /// ApiPrompt call. Parse errors throw out of the method because there is no try/catch.
        /// </summary>
        public bool OpenAiPromptVision(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string prompt = "";
            string model = "";
            string fileNames = "";
            decimal fileResolution = 0;
            int tokenCount = 10000;
            decimal fileMaxSize = 10000;
            decimal temperature = 0;
            decimal topP = 0;
            string secFile = "";

            if (parameters.Count() > 0)
            {
                prompt = parameters[0].Replace("[TextStream]", textStream).Trim();
            }
            else
            {
                errMsg = "No prompt parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                model = parameters[1];
            }

            if (parameters.Count() > 2)
            {
                fileNames = parameters[2];
            }

            if (parameters.Count() > 3)
            {
                tokenCount = Int32.Parse(parameters[3]);
            }

            if (parameters.Count() > 4)
            {
                fileResolution = Decimal.Parse(parameters[4]);
            }

            if (parameters.Count() > 5)
            {
                temperature = Decimal.Parse(parameters[5]);
            }

            if (parameters.Count() > 6)
            {
                topP = Decimal.Parse(parameters[6]);
            }

            if (parameters.Count() > 7)
            {
                secFile = parameters[7];
            }

            string fileFilter = "PreferPDF";
            List<string> fileNamesLocal = new List<string>();
            if (!rulesContext.ckBatch.FilterPagesPath(fileNames, fileFilter, rulesContext.ckDocument, rulesContext.ckPage, ref fileNamesLocal, ref errMsg))
            {
                return false;
            }

            ckOpenAI.ckOpenAiResponse response = ckOpenAI.ApiPrompt(secFile, model, prompt, fileNamesLocal, fileResolution, tokenCount, fileMaxSize, temperature, topP);
            if (response != null)
            {
                if (response.Success)
                {
                    rulesContext.tokenPrompt += response.tokenPrompt;
                    rulesContext.tokenCompletion += response.tokenCompletion;
                    textStream = response.TextResult;
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Generates an image from a prompt and adds the resulting file to the batch. The
        /// parameters are: 0 prompt (required, [TextStream] substituted), 1 model, 2 security file,
        /// 3 width, 4 height. Width and height default to 1024, and transparency is always off.
        /// </summary>
        public bool OpenAiImageGeneration(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string prompt = "";
            string model = "";
            string secFile = "";
            int width = 1024;
            int height = 1024;

            if (parameters.Count() > 0)
            {
                prompt = parameters[0].Replace("[TextStream]", textStream).Trim();
            }
            else
            {
                errMsg = "No prompt parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                model = parameters[1];
            }

            if (parameters.Count() > 2)
            {
                secFile = parameters[2];
            }

            if (parameters.Count() > 3)
            {
                width = Int32.Parse(parameters[3]);
            }

            if (parameters.Count() > 4)
            {
                height = Int32.Parse(parameters[4]);
            }

            ckOpenAI.ckOpenAiResponse response = ckOpenAI.ApiImageGeneration(prompt: prompt, model: model, width: width, height: height, secFile: secFile, transparencyFlag: false);
            if (response != null)
            {
                if (response.Success)
                {
                    rulesContext.tokenPrompt += response.tokenPrompt;
                    rulesContext.tokenCompletion += response.tokenCompletion;
                    // The response object is taken as a file path. The image is added to the batch
                    // only if that file exists. On success textStream is left as it was.
                    if (File.Exists(response.Object.ToString()))
                    {
                        return rulesContext.ckBatch.AddFile(response.Object.ToString(), ref errMsg);
                    }
                    else
                    {
                        textStream = "";
                        errMsg = $"Generated temp image file not found: {response.Object.ToString()}";
                        return false;
                    }
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                    return false;
                }
            }
            else
            {
                textStream = "";
                errMsg = "No response!";
                return false;
            }
        }

        /// <summary>
        /// Lists OpenAI assistants into textStream. Parameter 0 is the security file. Parameter 1
        /// must be exactly lowercase "true" to include messages; "True" or "1" leave them out.
        /// </summary>
        public bool OpenAiAssitantsList(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string secFile = "";
            int showMessages = 0;
            if (parameters.Count() > 0)
            {
                secFile = parameters[0];
            }
            if (parameters.Count() > 1)
            {
                showMessages = parameters[1] == "true" ? 1 : 0;
            }
            // The method returns true even when the response reports failure. In that case the
            // stream is emptied and errMsg holds the service error.
            ckOpenAI.ckOpenAiResponse response = ckOpenAI.AssistantsList(showMessages == 1 ? true : false, secFile);
            if (response != null)
            {
                if (response.Success)
                {
                    textStream = response.Object.ToString();
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                }
            }
            return true;
        }

        /// <summary>
        /// Sends a prompt to a named OpenAI assistant, continuing a conversation thread. The
        /// parameters are: 0 prompt (required), 1 assistant name (required), 2 thread id, 3
        /// document filter, 4 security file. After a successful reply the thread id becomes the
        /// context's current thread, so a later call without parameter 2 continues the same
        /// conversation.
        /// </summary>
        public bool OpenAiAssitantPrompt(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string prompt = "";
            string model = "";
            string? thread_id = "";
            string? documents = "";
            string? secFile = "";

            if (parameters.Count() > 0)
            {
                prompt = parameters[0].Replace("[TextStream]", textStream).Trim();
            }
            else
            {
                errMsg = "No prompt parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                model = parameters[1];
            }
            else
            {
                errMsg = "No assistant name parameter";
                return false;
            }

            if (parameters.Count() > 2)
            {
                thread_id = parameters[2];
            }

            if (parameters.Count() > 3)
            {
                documents = parameters[3];
            }

            if (parameters.Count() > 4)
            {
                secFile = parameters[4];
            }
            // A blank thread id falls back to the context's current thread, which may itself be
            // empty when no conversation exists yet.
            if (thread_id == null || thread_id.Trim() == "")
            {
                thread_id = rulesContext.OpenAiThread;
            }

            string fileFilter = "PreferPDF";
            List<string> fileNames = new List<string>();
            if (!rulesContext.ckBatch.FilterPagesPath(documents, fileFilter, rulesContext.ckDocument, rulesContext.ckPage, ref fileNames, ref errMsg))
            {
                return false;
            }

            // thread_id is passed by reference, so the call can return a new or changed id. That
            // returned id is what gets stored in the context below.
            ckOpenAI.ckOpenAiResponse response = Functions.ckOpenAI.AssistantPrompt(false, secFile, model, prompt, fileNames, ref thread_id);
            if (response != null)
            {
                if (response.Success)
                {
                    rulesContext.tokenPrompt += response.tokenPrompt;
                    rulesContext.tokenCompletion += response.tokenCompletion;
                    textStream = response.TextResult;
                    rulesContext.OpenAiThread = thread_id;
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Deletes an assistant thread. Parameter 0 is the thread id and defaults to the context's
        /// current thread. Parameter 1 is the security file. With no id at all it returns false
        /// without setting errMsg.
        /// </summary>
        public bool OpenAiAssitantThreadClose(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? threadId = "";
            string? secFile = "";
            if (parameters.Count() > 0)
            {
                threadId = parameters[0];
            }
            if (parameters.Count() > 1)
            {
                secFile = parameters[1];
            }
            if (threadId == null || threadId.Trim() == "")
            {
                threadId = rulesContext.OpenAiThread;
            }
            if (threadId == null || threadId == "") return false;

            bool closed = ckOpenAI.ThreadDelete(threadId, secFile, ref errMsg);
            // The context's thread is cleared only when the deleted thread is the current one.
            // Deleting some other thread leaves the conversation in place.
            if (closed && threadId == rulesContext.OpenAiThread)
            {
                rulesContext.OpenAiThread = "";
            }
            return closed;
        }

        /// <summary>
        /// Copies the context's current assistant thread id into textStream. The result is empty
        /// when no thread has been set.
        /// </summary>
        public bool OpenAiAssitantThreadGetCurrent(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = rulesContext.OpenAiThread;
            return true;
        }

        /// <summary>
        /// Reads a thread's messages as JSON into textStream. The thread id comes from parameter 0
        /// or else the context. With no thread it returns true and leaves the stream unchanged.
        /// </summary>
        public bool OpenAIAssitantThreadGetMessages(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? threadId = "";
            string secFile = "";
            string outJsonMessages = "";

            if (parameters.Count() > 0)
            {
                threadId = parameters[0];
            }

            if (parameters.Count() > 1)
            {
                secFile = parameters[1];
            }

            if (threadId == null || threadId.Trim() == "")
            {
                threadId = rulesContext.OpenAiThread;
            }
            if (threadId == null || threadId == "") return true;

            if (!ckOpenAI.ThreadGetMessages(threadId, secFile, ref outJsonMessages, ref errMsg))
                return false;
            else
            {
                // After a successful read, the thread that was read becomes the current thread. A
                // later parameterless assistant call therefore continues it.
                rulesContext.OpenAiThread = threadId;
                textStream = outJsonMessages;
                return true;
            }
        }

        /// <summary>
        /// Same flow as OpenAIAssitantThreadGetMessages, but uses ThreadGet, so textStream receives
        /// the JSON returned for the thread instead of its messages. A successful read also makes
        /// it the current thread.
        /// </summary>
        public bool OpenAIAssitantThreadGet(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? threadId = "";
            string secFile = "";
            string outJsonMessages = "";

            if (parameters.Count() > 0)
            {
                threadId = parameters[0];
            }

            if (parameters.Count() > 1)
            {
                secFile = parameters[1];
            }

            if (threadId == null || threadId.Trim() == "")
            {
                threadId = rulesContext.OpenAiThread;
            }
            if (threadId == null || threadId == "") return true;

            if (!ckOpenAI.ThreadGet(threadId, secFile, ref outJsonMessages, ref errMsg)) return false;
            else
            {
                rulesContext.OpenAiThread = threadId;
                textStream = outJsonMessages;
                return true;
            }
        }

        /// <summary>
        /// Calls VectorStoreFileList with an empty store id and writes the returned object's text
        /// to textStream. Parameter 0, the security file, is required. A failed response empties
        /// the stream and sets errMsg but still returns true.
        /// </summary>
        public bool OpenAiVectorStoresList(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? secFile = "";
            if (parameters.Count() > 0)
            {
                secFile = parameters[0];
            }
            else
            {
                errMsg = "No secFile parameter";
                return false;
            }

            ckOpenAI.ckOpenAiResponse response = ckOpenAI.VectorStoreFileList("", false, secFile);
            if (response != null)
            {
                if (response.Success)
                {
                    textStream = response.Object.ToString();
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                }
            }
            return true;
        }

        /// <summary>
        /// Lists the files of one vector store. Parameter 0, the store id, and parameter 1, the
        /// security file, are both required. As with the store list, a failed response still
        /// returns true, with the stream emptied and errMsg set.
        /// </summary>
        public bool OpenAiVectorStoresFileList(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string? vectorStoreId = "";
            string? secFile = "";
            if (parameters.Count() > 0)
            {
                vectorStoreId = parameters[0];
            }
            else
            {
                errMsg = "No vector store provided";
                return false;
            }
            if (parameters.Count() > 1)
            {
                secFile = parameters[1];
            }
            else
            {
                errMsg = "No secFile parameter";
                return false;
            }

            ckOpenAI.ckOpenAiResponse response = ckOpenAI.VectorStoreFileList(vectorStoreId, false, secFile);
            if (response != null)
            {
                if (response.Success)
                {
                    textStream = response.Object.ToString();
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                }
            }
            return true;
        }

        /// <summary>
        /// Sends a WhatsApp text message. The parameters are: 0 recipient, 1 message (both
        /// required), 2 security file (default "metaWhatsapp"). The message is sent exactly as
        /// given, with no [TextStream] substitution. The async call is blocked on directly through
        /// Result, and there is no catch, so exceptions leave the method.
        /// </summary>
        public bool MetaWhatsappSendMessage(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string whatsAppTo = "";
            string whatsAppMsg = "";
            string secFile = "";

            if (parameters.Count() > 0)
            {
                whatsAppTo = parameters[0];
            }
            else
            {
                errMsg = "No whatsAppTo parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                whatsAppMsg = parameters[1];
            }
            else
            {
                errMsg = "No whatsAppMsg parameter";
                return false;
            }

            if (parameters.Count() > 2)
            {
                secFile = parameters[2];
            }
            else
            {
                secFile = "metaWhatsapp";
            }

            var response = ckMeta.WhatsAppSendMessage(secFile, whatsAppTo, whatsAppMsg).Result;
            if (response != null)
            {
                // On success the response object's text becomes textStream. A failed response
                // empties the stream and sets errMsg, yet the method still returns true.
                if (response.Success)
                {
                    textStream = response.Object.ToString();
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                }
            }
            return true;
        }

        /// <summary>
        /// Sends a WhatsApp template message. Parameter 1 is passed as the template message and
        /// parameter 2 as the language code (default "en_US"). Otherwise it behaves like
        /// MetaWhatsappSendMessage, including the default security file and returning true on a
        /// failed response.
        /// </summary>
        public bool MetaWhatsappSendTemplate(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string whatsAppTo = "";
            string whatsAppMsg = "";
            string language = "";
            string secFile = "";

            if (parameters.Count() > 0)
            {
                whatsAppTo = parameters[0];
            }
            else
            {
                errMsg = "No whatsAppTo parameter";
                return false;
            }

            if (parameters.Count() > 1)
            {
                whatsAppMsg = parameters[1];
            }
            else
            {
                errMsg = "No whatsAppMsg parameter";
                return false;
            }

            if (parameters.Count() > 2)
            {
                language = parameters[2];
            }
            else
            {
                language = "en_US";
            }

            if (parameters.Count() > 3)
            {
                secFile = parameters[3];
            }
            else
            {
                secFile = "metaWhatsapp";
            }

            var response = ckMeta.WhatsAppSendTemplate(secFile, whatsAppTo, whatsAppMsg, language).Result;
            if (response != null)
            {
                if (response.Success)
                {
                    textStream = response.Object.ToString();
                }
                else
                {
                    textStream = "";
                    errMsg = response.Error;
                }
            }
            return true;
        }

        public bool RestApiEjecutar(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => RestApiExecute(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Calls a REST service described by a security file through the parent document, using
        /// POST. Parameter 0 is the security file (required) and parameter 1 the auxiliary URL
        /// path. On success the response message becomes textStream. On failure it is appended to
        /// errMsg after " ApiResponse:".
        /// </summary>
        public bool RestApiExecute(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                string secFileApi = "";
                if (parameters.Count() == 0)
                {
                    errMsg = "ApiSecFile not provided";
                    return false;
                }

                secFileApi = parameters[0];
                string urlAuxPath = "";
                if (parameters.Count() > 1)
                {
                    urlAuxPath = parameters[1];
                }
                ThDocument? pDocument = rulesContext.ckPage.DocumentParentGet();
                string aPostResponseMessageForAudit = "";
                // The call's boolean and numeric options are fixed here and cannot be set from
                // rule parameters.
                if (pDocument.RestApiServiceCall(secFileApi,
                                            "",
                                            "",
                                            "",
                                            "POST",
                                            urlAuxPath,
                                            true,
                                            false,
                                            false,
                                            false,
                                            0, ref aPostResponseMessageForAudit, ref errMsg))
                {
                    textStream = aPostResponseMessageForAudit;
                    return true;
                }
                else
                {
                    errMsg += " ApiResponse:" + aPostResponseMessageForAudit;
                    return false;
                }
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }
        public bool TablaAmazonObtenerCelda(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            return TableAmazonGetCell(parameters, ref textStream, rulesContext, ref errMsg);
        }

        /// <summary>
        /// Reads one cell from a table in Amazon Textract format held in textStream. The parameters
        /// are: 0 first key, 1 second key, 2 table ordinal (default "0"). The keys are passed as
        /// given to ExtractionEngine.TableExtractCell. A table that cannot be parsed, or a cell
        /// that is not found, empties the stream but still returns true.
        /// </summary>
        public bool TableAmazonGetCell(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            try
            {
                string key1 = "";
                if (parameters.Count() > 0)
                {
                    key1 = parameters[0];
                }

                string key2 = "";
                if (parameters.Count() > 1)
                {
                    key2 = parameters[1];
                }

                string tableOrdinal = "0";
                if (parameters.Count() > 2)
                {
                    tableOrdinal = parameters[2];
                }

                // parse amazon table structure
                string[,] tbl = new string[0, 0];
                if (!ExtractionEngine.TableGetFromAmazonTextractFormat(textStream, ref tbl, ref errMsg))
                {
                    textStream = "";
                    return true;
                }


                // search for corresponding cell
                string result = "";
                // Convert.ToInt32 throws on a non-numeric ordinal. That is the one case the catch
                // turns into a false return.
                if (ExtractionEngine.TableExtractCell(tbl, key1, key2, Convert.ToInt32(tableOrdinal), ref result, ref errMsg))
                {
                    textStream = result;
                }
                else
                {
                    textStream = "";
                }


                // end
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Replaces textStream with its own token count as text, using parameter 0 as the model
        /// name (default "gpt-4"). For example, a stream of a few words becomes a short number such
        /// as "5".
        /// </summary>
        public bool TokenTextStreamCount(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string model = "gpt-4";
            if (parameters.Count() > 0)
            {
                model = parameters[0];
            }

            textStream = System.Convert.ToString(Functions.ckOpenAI.TokenCount(textStream, model));

            return true;
        }

        /// <summary>
        /// Returns the running prompt-token total that the AI actions in this class add to. The
        /// total is not reset here.
        /// </summary>
        public bool TokenPromptCount(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = rulesContext.tokenPrompt.ToString();
            return true;
        }

        public bool TokenCompletionCount(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = rulesContext.tokenCompletion.ToString();
            return true;
        }

        /// <summary>
        /// Returns prompt plus completion totals. For example, 1200 prompt and 300 completion
        /// tokens give "1500".
        /// </summary>
        public bool TokenUsageCount(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = (rulesContext.tokenPrompt + rulesContext.tokenCompletion).ToString();
            return true;
        }

        /// <summary>
        /// Puts the parent document's Word text into textStream. The stream is cleared first, so a
        /// failure leaves it empty.
        /// </summary>
        public bool WordDocGetText(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = "";
            return rulesContext.ckPage
                .DocumentParentGet()
                .WordGetText(ref textStream, ref errMsg);
        }

        /// <summary>
        /// Adds a Word file to the batch. Parameter 0 must pass WordFileCheck. On failure its
        /// specific message is overwritten by the generic one below. The capture settings accept
        /// only the "DOC" type for this add.
        /// </summary>
        public bool WordDocCreate(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string docxPath = "";
            if (parameters.Count() > 0 && ckOpenXML.WordFileCheck(parameters[0], ref errMsg))
            {
                docxPath = parameters[0];
            }
            else
            {
                errMsg = "Word document source path is invalid";
                return false;
            }
            CaptureFileSystemSettings settingsFileSystem = new CaptureFileSystemSettings("");
            settingsFileSystem.sInputAcceptedFiles.Clear();
            settingsFileSystem.sInputAcceptedFiles.Add("DOC");

            return rulesContext.ckPage
                .DocumentParentGet()
                .BatchParentGet()
                .AddFile(docxPath, settingsFileSystem, ref errMsg);
        }

        /// <summary>
        /// Replaces the parent document's Word file with the one at parameter 0. Only the
        /// parameter's presence is checked here, not the file.
        /// </summary>
        public bool WordDocReplace(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string docxPath = "";
            if (parameters.Count() > 0)
            {
                docxPath = parameters[0];
            }
            else
            {
                errMsg = "Word document source path is invalid";
                return false;
            }
            return rulesContext.ckPage
                .DocumentParentGet()
                .WordReplaceDoc(docxPath, ref errMsg);
        }

        /// <summary>
        /// Fills the parent document's Word content from field values of the current page. Optional
        /// parameters 0 and 1 give the start and end lines and are empty when missing.
        /// </summary>
        public bool WordDocReplaceContentWithFields(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string pStartLine = parameters.Any() ? parameters[0] : "";
            string pEndLine = parameters.Count() > 1 ? parameters[1] : "";
            return rulesContext.ckPage
                .DocumentParentGet()
                .WordReplaceFields(ref errMsg,
                                   rulesContext.ckPage.PageOrder,
                                   pStartLine,
                                   pEndLine);
        }

        /// <summary>
        /// Replaces text in the parent document's Word file. Both parameters are required and are
        /// passed in order: parameter 0 as findReplaceText, parameter 1 as findText.
        /// </summary>
        public bool WordDocReplaceContent(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            if (parameters.Count() == 0)
            {
                errMsg = "no text provided to find/replace text";
                return false;
            }

            if (parameters.Count() < 2)
            {
                errMsg = "no text provided to replace text";
                return false;
            }

            string findReplaceText = parameters[0];
            string findText = parameters[1];
            return rulesContext.ckPage
                .DocumentParentGet()
                .WordReplaceText(findReplaceText, findText, ref errMsg);
        }

        /// <summary>
        /// Puts the parent document's Excel text into textStream. The stream is cleared first, so a
        /// failure leaves it empty.
        /// </summary>
        public bool ExcelDocGetText(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = "";
            return rulesContext.ckPage
                .DocumentParentGet()
                .ExcelGetText(ref textStream, ref errMsg);
        }

        /// <summary>
        /// Reads one Excel cell into textStream. The parameters are: 0 sheet, 1 cell reference
        /// (both required), 2 cell type (default "string"). The stream is cleared before the read.
        /// </summary>
        public bool ExcelDocGetCell(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string sheetName = "";
            string cellReference = "";
            string cellType = "";

            if (parameters.Count() == 0)
            {
                errMsg = "no sheetName provided";
                return false;
            }

            sheetName = parameters[0];
            if (parameters.Count() < 2)
            {
                errMsg = "no cellReference provided";
                return false;
            }

            cellReference = parameters[1];
            if (parameters.Count() < 3)
            {
                cellType = "string";
            }
            else
            {
                cellType = parameters[2];
            }

            textStream = "";
            return rulesContext.ckPage
                .DocumentParentGet()
                .ExcelCellGet(sheetName,
                              cellReference,
                              cellType,
                              ref textStream,
                              ref errMsg);
        }

        /// <summary>
        /// Writes one Excel cell. The parameters are: 0 sheet, 1 cell reference (both required), 2
        /// type (default "string"), 3 value. Without parameter 3 the current textStream is written,
        /// so a previous rule's output can be stored directly.
        /// </summary>
        public bool ExcelDocSetCell(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string sheetName = "";
            string cellReference = "";
            string cellType = "";
            string cellValue = "";

            if (!parameters.Any())
            {
                errMsg = "no sheetName provided";
                return false;
            }

            sheetName = parameters[0];
            if (parameters.Count() < 2)
            {
                errMsg = "no cellReference provided";
                return false;
            }

            cellReference = parameters[1];
            if (parameters.Count() < 3)
            {
                cellType = "string";
            }
            else
            {
                cellType = parameters[2];
            }

            if (parameters.Count() < 4)
            {
                cellValue = textStream;
            }
            else
            {
                cellValue = parameters[3];
            }
            return rulesContext.ckPage
                .DocumentParentGet()
                .ExcelCellSet(sheetName,
                                cellReference,
                                cellType,
                                cellValue,
                                ref errMsg);
        }

        /// <summary>
        /// Adds an Excel file to the batch after ExcelFileCheck validates parameter 0. The capture
        /// settings accept only the "XLS" type for this add. A check failure replaces its message
        /// with the generic one.
        /// </summary>
        public bool ExcelDocCreate(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string xlsxPath = "";
            if (parameters.Count() > 0 && ckOpenXML.ExcelFileCheck(parameters[0], ref errMsg))
            {
                xlsxPath = parameters[0];
            }
            else
            {
                errMsg = "Excel document source path is invalid";
                return false;
            }
            CaptureFileSystemSettings settingsFileSystem = new CaptureFileSystemSettings("");
            settingsFileSystem.sInputAcceptedFiles.Clear();
            settingsFileSystem.sInputAcceptedFiles.Add("XLS");

            return rulesContext.ckPage
                .DocumentParentGet()
                .BatchParentGet()
                .AddFile(xlsxPath, settingsFileSystem, ref errMsg);
        }

        /// <summary>
        /// Replaces the parent document's Excel file with the one at parameter 0. Only the
        /// parameter's presence is checked here.
        /// </summary>
        public bool ExcelDocReplace(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string xlsxPath = "";
            if (parameters.Count() > 0)
            {
                xlsxPath = parameters[0];
            }
            else
            {
                errMsg = "Excel document source path is invalid";
                return false;
            }
            return rulesContext.ckPage
                .DocumentParentGet()
                .ExcelReplaceDoc(xlsxPath,
                                  ref errMsg);
        }

        /// <summary>
        /// Fills the parent document's Excel content from current-page field values. Optional
        /// parameters 0 and 1 give the start and end cell references.
        /// </summary>
        public bool ExcelDocReplaceContentWithFields(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            string startCellReference = parameters.Any() ? parameters[0] : "";
            string endCellReference = parameters.Count() > 1 ? parameters[1] : "";

            return rulesContext.ckPage
                .DocumentParentGet()
                .ExcelReplaceFields(ref errMsg,
                                   rulesContext.ckPage.PageOrder,
                                   startCellReference,
                                   endCellReference);
        }

        /// <summary>
        /// Replaces text in the parent document's Excel file. Both parameters are required and are
        /// passed in order to ExcelReplaceText: parameter 0 as findReplaceText, parameter 1 as
        /// findText.
        /// </summary>
        public bool ExcelDocReplaceContent(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            if (parameters.Count() == 0)
            {
                errMsg = "no text provided to find/replace text";
                return false;
            }

            if (parameters.Count() < 2)
            {
                errMsg = "no text provided to replace text";
                return false;
            }

            string findReplaceText = parameters[0];
            string findText = parameters[1];

            return rulesContext.ckPage
                .DocumentParentGet()
                .ExcelReplaceText(findReplaceText,
                                  findText,
                                  ref errMsg);
        }

        public bool AjustarCoordenadasAArchivo(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => AdjustCoordinatesToFile(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Aligns the current page's recognized words with the text layout of another file.
        /// Parameter 0 must be an existing file. The file is loaded into a throwaway batch that
        /// uses the same workset, its first page is extracted with the "AmazonTextract" engine, and
        /// the resulting mask is loaded as a recognized page sized to that page.
        /// </summary>
        public bool AdjustCoordinatesToFile(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            if (parameters.Count() == 0 || !File.Exists(parameters[0]))
            {
                errMsg = "no valid file path provided";
                return false;
            }
            ThBatch tmpBatch = new ThBatch();
            // The temporary batch must be started before AddFile. A failure at either step returns
            // false with that step's errMsg.
            if (!tmpBatch.BatchStartup(rulesContext.ckPage.DocumentParentGet().BatchParentGet().WorksetName, "", "", ref errMsg)) return false;
            if (!tmpBatch.AddFile(parameters[0], ref errMsg)) return false;
            string stdOutMask = "";
            string candidateList = "";
            string stdOutText = "";
            List<ckRuleExecResult>? cleanUpRuleResults = new List<ckRuleExecResult>();
            Bitmap? bitmap = null;
            // Only the first page of the first document in the temporary batch is read, so any
            // further pages of the file do not take part in the alignment.
            if (!tmpBatch.Documents[0].Pages[0].ExtractData("",
                                                        "",
                                                        "AmazonTextract",
                                                        "",
                                                        null,
                                                        null,
                                                        "",
                                                        ref stdOutText,
                                                        ref stdOutMask,
                                                        "",
                                                        ref bitmap,
                                                        ref errMsg,
                                                        ref candidateList,
                                                        ref cleanUpRuleResults)) return false;
            CkRecoPage tmpPagePrev = new CkRecoPage();
            tmpPagePrev.LoadFromTextPer(stdOutMask,
                                        tmpBatch.Documents[0].Pages[0].PageWidth,
                                        tmpBatch.Documents[0].Pages[0].PageHeight,
                                        ref errMsg);
            // The current page's recognized words are aligned to the lines read from the file.
            WordAligner.AlignLines(tmpPagePrev, rulesContext.ckRecoPage);
            return true;
        }

        public bool PaginaCropear(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => PageCrop(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Crops the current page to a zone. Parameter 0 is required, may contain [TextStream], and
        /// has '|' turned into ','. For example, "10|20|300|400" becomes "10,20,300,400". Parameter
        /// 1 enables resizing when it is "true" in any case.
        /// </summary>
        public bool PageCrop(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            if (parameters.Count() == 0 || string.IsNullOrEmpty(parameters[0]))
            {
                errMsg = "no valid zone to crop";
                return false;
            }
            string cropZone = parameters[0].Replace("[TextStream]", textStream).Replace("|", ",");
            bool enableResize = parameters.Count() > 1 && parameters[1].ToUpper() == "TRUE" ? true : false;
            return rulesContext.ckPage.PageCrop(cropZone, enableResize, ref errMsg);
        }

        public bool TextStreamEstablecer(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg) => TextStreamSet(parameters, ref textStream, rulesContext, ref errMsg);
        /// <summary>
        /// Replaces textStream with parameter 0, or with "" when it is null or empty. Called with
        /// no parameters, the index access throws, and because there is no catch the exception
        /// leaves the method.
        /// </summary>
        public bool TextStreamSet(string[] parameters, ref string textStream, rulesContext rulesContext, ref string errMsg)
        {
            textStream = String.IsNullOrEmpty(parameters[0]) ? "" : parameters[0].ToString();
            return true;
        }
    }
}
