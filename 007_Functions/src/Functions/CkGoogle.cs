/*
 * Sends files to a Google Vision text-detection endpoint and turns the reply into a CkRecoPage of
 * lines and words, and sends prompts plus files to a Gemini generateContent endpoint. Both paths
 * use SecFile-configured endpoints and check the cost guardian before calling out. The OCR path
 * rebuilds lines by matching each detected word, in order, against the lines of the full
 * recognized text. Word boxes are scaled to 0–10000 of the page height and width. The Gemini
 * prompt and model-list methods build their URL the same way, from the decrypted SecFile url and
 * the decrypted value of its "Authorization" header passed as a key query parameter.
 */
using DraviVo;
using DraviVo.ThImgOps;
using Functions.Security;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace Functions
{
    public static class ckGoogle
    {
        public static string defaultModel= "";

        /// <summary>
        /// Reports only success or an error text; the recognized page itself is written to
        /// googleFilePath, and only when generateFile is true. features is used only to form the
        /// guardian key charged after success. Every exception is turned into a failed response
        /// rather than thrown.
        /// </summary>
        public static ckAWSResponse readText(string filePath, string features, bool generateFile, string googleFilePath, string SecFile)
        {
            string strResponse = "";
            try
            {
                //Guardian check before any external call
                if (!ckConfig.GuardianCheck("GoogleVision", 1))
                {
                    return new ckAWSResponse() { Success = false, Error = "GoogleVision CostGuardian exceeded!" };
                }

                // The credentials file is resolved as <root>\SecFiles\API\<SecFile>.json, and only
                // this name is checked for existence.
                string secFilePath = ckConfig.RootPathGet() + @"\SecFiles\API\" + SecFile + ".json";
                if (!File.Exists(secFilePath))
                {
                    return new ckAWSResponse() { Success = false, Error = "SecFile not found " + secFilePath };
                }
                // Sets a process-wide environment variable, so every later reader of it in the
                // same process sees this SecFile's path.
                Environment.SetEnvironmentVariable("GOOGLE_APPLICATION_CREDENTIALS", secFilePath);

                string responseBody = "";
                // The whole file is base64-encoded inline into the request body; images are sent
                // with TEXT_DETECTION.
                string base64Image = ThGdip.ConversionsFileToBase64(filePath);
                string json = "{\"requests\":[{\"image\":{\"content\":\"" + base64Image + "\"},\"features\":[{\"type\":\"TEXT_DETECTION\"}]}]}";
                // For PDFs both the request body and the SecFile used for the REST call change.
                // The credentials variable set above still points to the SecFile passed in.
                if (Path.GetExtension(filePath).ToUpper() == ".PDF")
                {
                    SecFile = "googleVisionFiles";
                    json = "{\"requests\":[{\"inputConfig\":{\"content\":\"" + base64Image + "\",\"mimeType\":\"application/pdf\"},\"features\":[{\"type\":\"DOCUMENT_TEXT_DETECTION\"}]}]}";
                }
                // The call has a 20000 ms timeout; on failure strResponse holds the engine's error
                // text.
                if (ckServices.ServiceManager.RestEngineExecuteSecFileAPI(SecFile, "", "", "",
                                "POST", null, json, "", 20000, ref responseBody, ref strResponse) == false)
                {
                    return new ckAWSResponse() { Success = false, Error = "API " + strResponse };
                }

                JToken jsonResponse = JsonConvert.DeserializeObject<JToken>(responseBody).SelectToken("responses");
                // Two reply shapes are accepted: responses[0].fullTextAnnotation for images, or a
                // nested responses[0].responses for files. Anything else fails, with newlines in
                // the body flattened to spaces.
                if (jsonResponse[0].SelectToken("fullTextAnnotation") == null && jsonResponse[0].SelectToken("responses") == null)
                {
                    return new ckAWSResponse() { Success = false, Error = "Unexpected response " + responseBody.Replace(Environment.NewLine, " ") };
                }

                JToken jResponse;
                string response = "";
                JArray jArray;
                // In the PDF branch, the page size comes from the first page of the nested first
                // response, and the word array and full text come from responses[0].words. For
                // images, textAnnotations[0].description holds the whole text and later entries
                // are single words.
                if (Path.GetExtension(filePath).ToUpper() == ".PDF")
                {
                    jResponse = jsonResponse[0].SelectToken("responses")[0].SelectToken("fullTextAnnotation").SelectToken("pages")[0];
                    jArray = (JArray)(jsonResponse[0].SelectToken("words"));
                    response = jArray[0].SelectToken("text").ToString();
                }
                else
                {
                    jResponse = jsonResponse[0].SelectToken("fullTextAnnotation").SelectToken("pages")[0];
                    jArray = (JArray)(jsonResponse[0].SelectToken("textAnnotations"));
                    response = jArray[0].SelectToken("description").ToString();
                }

                // Height and width are the divisors for normalizing every word box. A zero value
                // makes the per-word division throw, so each word is logged and skipped.
                int height = int.Parse(jResponse.SelectToken("height").ToString());
                int width = int.Parse(jResponse.SelectToken("width").ToString());
                // The full text split on "\n" gives the expected lines. Each entry of lines is
                // consumed word by word below, while the line object's ReadString keeps the
                // original text.
                string[] lines = response.Split("\n");
                int nline = 0;
                CkRecoPage oRecoPage = new CkRecoPage();
                CkRecoLine oRecoLine = new CkRecoLine();
                oRecoLine.ReadString = lines[0];
                // Tallest normalized word height seen in the current line; it becomes the line
                // height and resets for each new line.
                int maxLineHeight = 0;
                // A line is added to the page once all its text has been consumed by matched words,
                // and the last line after the word loop; its box spans its first word to the end of
                // its last word.
                void AddLine()
                {
                    // The line box starts at its first word's Left/Top, so a line must hold at
                    // least one word when this runs.
                    oRecoLine.Left = oRecoLine.Words[0].Left;
                    oRecoLine.Top = oRecoLine.Words[0].Top;
                    oRecoLine.Height = maxLineHeight;
                    // Width runs from the line's left to the right edge of its last word, e.g.
                    // last word Left 6000 + Width 1500 − line Left 1000 = 6500.
                    oRecoLine.Width = oRecoLine.Words[oRecoLine.Words.Count - 1].Left + oRecoLine.Words[oRecoLine.Words.Count - 1].Width - oRecoLine.Left;
                    oRecoPage.PageLines.Add(oRecoLine);
                }
 
                // Starts at index 1 to skip entry 0, which holds the whole text rather than a
                // word.
                for (int i=1; i<jArray.Count; i++)
                {
                    // A line is closed lazily: only when the next word arrives and the current
                    // line's remaining text is empty does it get added and the next text line
                    // begin.
                    if (lines[nline].Trim() == "")
                    {
                        AddLine();
                        nline++;
                        oRecoLine = new CkRecoLine();
                        oRecoLine.ReadString = lines[nline];
                        maxLineHeight = 0;
                    }

                    System.Globalization.CultureInfo customCulture = new System.Globalization.CultureInfo("en-US");
                    customCulture.NumberFormat.NumberDecimalSeparator = ".";

                    string sentence = jArray[i].SelectToken("description").ToString();
                    // A word is taken only if the remaining line text starts with it. The word is
                    // then cut off along with the spaces that follow, e.g. remaining "Total 12.50"
                    // and word "Total" leave "12.50".
                    if (lines[nline].StartsWith(sentence))
                    {
                        try {
                            // The text is consumed before the box is parsed, so a word whose box
                            // fails to parse is still removed from the line text.
                            lines[nline] = lines[nline].Substring(sentence.Length).TrimStart();
                            CkRecoWord oRecoWord = new CkRecoWord();
                            // Holds x0,y0,x1,y1,x2,y2,x3,y3 for the four polygon corners, in reply
                            // order.
                            int[] vertices = new int[8];
                            JToken verticesJson = jArray[i].SelectToken("boundingPoly").SelectToken("vertices");
                            // A missing coordinate on the first corner becomes 1. On later corners
                            // it copies the same coordinate of the previous corner.
                            if (verticesJson[0].SelectToken("x") != null)
                            {
                                vertices[0] = int.Parse(verticesJson[0].SelectToken("x").ToString());
                            }
                            else
                            {
                                vertices[0] = 1;
                            }
                            if (verticesJson[0].SelectToken("y") != null)
                            {
                                vertices[1] = int.Parse(verticesJson[0].SelectToken("y").ToString());
                            }
                            else
                            {
                                vertices[1] = 1;
                            }
                            if (verticesJson[1].SelectToken("x") != null)
                            {
                                vertices[2] = int.Parse(verticesJson[1].SelectToken("x").ToString());
                            }
                            else
                            {
                                vertices[2] = vertices[0];
                            }
                            if (verticesJson[1].SelectToken("y") != null)
                            {
                                vertices[3] = int.Parse(verticesJson[1].SelectToken("y").ToString());
                            }
                            else
                            {
                                vertices[3] = vertices[1];
                            }
                            if (verticesJson[2].SelectToken("x") != null)
                            {
                                vertices[4] = int.Parse(verticesJson[2].SelectToken("x").ToString());
                            }
                            else
                            {
                                vertices[4] = vertices[2];
                            }
                            if (verticesJson[2].SelectToken("y") != null)
                            {
                                vertices[5] = int.Parse(verticesJson[2].SelectToken("y").ToString());
                            }
                            else
                            {
                                vertices[5] = vertices[3];
                            }
                            if (verticesJson[3].SelectToken("x") != null)
                            {
                                vertices[6] = int.Parse(verticesJson[3].SelectToken("x").ToString());
                            }
                            else
                            {
                                vertices[6] = vertices[4];
                            }
                            if (verticesJson[3].SelectToken("y") != null)
                            {
                                vertices[7] = int.Parse(verticesJson[3].SelectToken("y").ToString());
                            }
                            else
                            {
                                vertices[7] = vertices[5];
                            }
                            oRecoWord.ReadString = sentence;

                            //compute area, standarizing values, assessing, converting back to integer to normalize size
                            decimal iTop = vertices[1];
                            // Top is the smallest of the four y values and bottom the largest, so
                            // the box is axis-aligned whatever the corner order.
                            if (iTop > vertices[3]) iTop = vertices[3];
                            if (iTop > vertices[5]) iTop = vertices[5];
                            if (iTop > vertices[7]) iTop = vertices[7];

                            decimal iBottom = vertices[7];
                            if (iBottom < vertices[5]) iBottom = vertices[5];
                            if (iBottom < vertices[3]) iBottom = vertices[3];
                            if (iBottom < vertices[1]) iBottom = vertices[1];

                            // Scales to ten-thousandths of the page height, rounded by
                            // Convert.ToInt32. E.g. top 150 and bottom 190 on height 1000 give Top
                            // 1500 and Height 400.
                            oRecoWord.Top = System.Convert.ToInt32((iTop*10000/ height));
                            oRecoWord.Height = System.Convert.ToInt32(((iBottom - iTop)*10000/ height));

                            if (maxLineHeight < oRecoWord.Height)
                            {
                                maxLineHeight = oRecoWord.Height;
                            }

                            // Left and right are the min and max x values, scaled the same way by
                            // width, e.g. x 200 on width 800 gives Left 2500.
                            decimal iLeft = vertices[0];
                            if (iLeft > vertices[2]) iLeft = vertices[2];
                            if (iLeft > vertices[4]) iLeft = vertices[4];
                            if (iLeft > vertices[6]) iLeft = vertices[6];

                            decimal iRight = vertices[6];
                            if (iRight < vertices[4]) iRight = vertices[4];
                            if (iRight < vertices[2]) iRight = vertices[2];
                            if (iRight < vertices[0]) iRight = vertices[0];

                            oRecoWord.Left = System.Convert.ToInt32((iLeft*10000/ width));
                            oRecoWord.Width = System.Convert.ToInt32((iRight - iLeft)*10000/ width);

                            oRecoLine.Words.Add(oRecoWord);
                        }
                        catch (Exception ex) {
                            // Any parse or arithmetic failure drops only this word, logged as a
                            // debug warning.
                            ThGdip.DralanexTrackLog("GoogleVision", "GoogleVision", (int)enmLogType.Debug, 
                                (int)enmLogItemType.Warning, "OcrLineInterpretation:" + ex.Message);
                        }
                    }
                    else
                    {
                        // A word that does not match is dropped. It is logged only when the line
                        // still has text left, so words past an exhausted line pass silently.
                        if (lines[nline] != "")
                        {
                            ThGdip.DralanexTrackLog("GoogleVision", "GoogleVision", (int)enmLogType.Debug,
                                (int)enmLogItemType.Warning, "Unexpected line start!");
                        }
                    }
                }
                // The last line is added after the loop, but only if at least one word matched
                // into it.
                if (oRecoLine.Words.Count > 0)
                    AddLine();
                if (generateFile) {
                    try {
                        // The raw JSON reply is kept next to the output, at googleFilePath +
                        // "native", only when the named general setting exists.
                        if (ckConfig.ConfigGeneralSettingsExists("|GoogleVision_KeepNativeResponses|")) {
                            File.WriteAllText(googleFilePath + "native", responseBody);
                        }
                        // Save failures are only logged; the method still reports success.
                        if (oRecoPage.SavePage(googleFilePath, "GoogleVision", true, ref strResponse) == false) {
                            ThGdip.DralanexTrackLog("GoogleVision", "GoogleVision.OcrWritingResults",
                                (int)enmLogType.Debug, (int)enmLogItemType.Warning, strResponse);
                        }
                    }
                    catch (Exception ex) {
                        ThGdip.DralanexTrackLog("GoogleVision", "GoogleVision.OcrWritingResults",
                            (int)enmLogType.Debug, (int)enmLogItemType.Warning, ex.Message);
                    }
                }
                // Charges one unit to "GoogleVision" + features after a successful run; the result
                // of this call is ignored.
                ckConfig.GuardianCheck("GoogleVision" + features, 1);
                return new ckAWSResponse() { Success = true };
            }
            catch (Exception ex)
            {
                return new ckAWSResponse() { Success = false, Error = ex.Message };
            }
        }

        /// <summary>
        /// GoogleAI multimodal prompt: sends the prompt + files to a Gemini model using the API key of the SecFile.
        /// </summary>
        public static ckOpenAI.ckOpenAiResponse promptGoogleAiStudio(string secFile,
                    string prompt, List<string> files, string model)
        {
            // Defaults are temperature 1, 8192 max output tokens and topP 1.
            return promptGoogleAiStudio(secFile, prompt, files, model, 1M, 8192, 1M);
        }

        /// <summary>
        /// Flow: validate the input, try the cache for file-less prompts, check the guardian, and
        /// size-check the files. Then resolve the url and key, build the request, and POST with
        /// retries. Finally parse the candidates, charge tokens, fill the cache and return the text
        /// with token counts.
        /// </summary>
        public static ckOpenAI.ckOpenAiResponse promptGoogleAiStudio(string secFile,
                    string prompt, List<string> files, string model, decimal temperature, int maxTokens, decimal topP)
        {
            // Filled by the size check; reported only in the consumption log.
            int sumMbSizes = 0;
            System.Diagnostics.Stopwatch sw = new System.Diagnostics.Stopwatch();
            string errMsg = "";
            try
            {
                // Rejects an empty or whitespace prompt and a prompt equal to the literal
                // "Pregunta".
                if (string.IsNullOrWhiteSpace(prompt) || prompt == "Pregunta")
                {
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "No valid prompt" };
                }
                if (string.IsNullOrWhiteSpace(model))
                {
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "No model specified" };
                }
                if (files == null)
                {
                    files = new List<string>();
                }
                // Timeout is in seconds, 120 unless the GoogleAiTimeoutSec setting overrides it;
                // it is multiplied to milliseconds for the REST call.
                int timeOutSec = 120;
                ckConfig.ConfigGeneralSettingsGet("GoogleAiTimeoutSec", out timeOutSec, 120);
                List<alreTra.ExtractionResult> ExtractionResults = new List<alreTra.ExtractionResult>();
                // The key holds model, prompt and sampling values but no file content, so the
                // cache is read only when no files are passed.
                string cacheKey = model + "|" + prompt + "|" + temperature + "|" + maxTokens + "|" + topP;
                if (files == null || files.Count == 0)
                {
                    // A cache hit returns without a guardian check and with zero token counts.
                    if (ckConfig.ExtractionCacheGet("GoogleAi", cacheKey, ref ExtractionResults))
                    {
                        return new ckOpenAI.ckOpenAiResponse()
                        {
                            Success = true,
                            TextResult = ExtractionResults[0].TextSolved,
                            Object = ExtractionResults[0].TextSolved
                        };
                    }
                }
                // One unit is charged to the guardian before any payload work; token usage is
                // charged later, only on a useful reply.
                if (!ckConfig.GuardianCheck("GoogleAi", 1))
                {
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "GoogleAI CostGuardian exceeded!" };
                }
                bool fileTruncated = false;
                List<string> acceptedFiles;
                string catalogStats;
                // Decides which files are sent, may truncate the payload (logged as a warning) or
                // reject it outright. It also yields the summary stats used in logs.
                if (!ckImageProcess.AiApiControlSizeNFormat(files, "GoogleAi", out acceptedFiles, out sumMbSizes,
                                                            out fileTruncated, out catalogStats, out errMsg))
                {
                    ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Err, "SizeNFormat rejected: " + errMsg + " | " + catalogStats);
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = errMsg };
                }
                if (fileTruncated)
                {
                    ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Warning, "Payload truncated | " + catalogStats);
                }
                if (string.IsNullOrEmpty(secFile))
                {
                    secFile = "GoogleAi";
                }
                SecFileAPI secFileObj = new SecFileAPI();
                secFileObj.getObject(secFile, true);
                if (string.IsNullOrEmpty(secFileObj.url))
                {
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "SecFile does not inform url: " + secFile };
                }
                // The url is stored encrypted in the SecFile and must end so that appending the
                // model name forms the endpoint path.
                string url = Secrets.DecryptSecFileCbc(secFileObj.url, null);
                string apiKey = "";
                // The loop does not stop at the first match, so if several "Authorization" headers
                // exist, the last one supplies the key.
                foreach (SecFileAPI.headersBase header in secFileObj.headers)
                {
                    if (header.key == "Authorization") { apiKey = Secrets.DecryptSecFileCbc(header.value, null); }
                }
                if (string.IsNullOrEmpty(apiKey))
                {
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "SecFile does not inform apiKey: " + secFile };
                }
                // Produces <url><model>:generateContent?key=<apiKey>, with the key carried in the
                // query string.
                url = url + model + ":generateContent?key=" + apiKey;
                // The prompt is always the first part, followed by one inline_data part per
                // accepted file in list order.
                List<object> parts = new List<object>();
                parts.Add(new { text = prompt });
                foreach (string file in acceptedFiles)
                {
                    string fileExt = Path.GetExtension(file).ToLowerInvariant();
                    byte[] fileBytes = File.ReadAllBytes(file);
                    string mimeType = ckOpenAI.GetMimeType(file);
                    // The extension check forces application/pdf for .pdf files whatever
                    // GetMimeType returns.
                    if (fileExt == ".pdf")
                    {
                        mimeType = "application/pdf";
                    }
                    parts.Add(new { inline_data = new { mime_type = mimeType, data = Convert.ToBase64String(fileBytes) } });
                }
                // Property names are serialized exactly as written, and the decimal settings are
                // cast to double so they go out as JSON numbers.
                string nativeRequest = JsonConvert.SerializeObject(new
                {
                    contents = new[] { new { role = "user", parts = parts.ToArray() } },
                    generationConfig = new { temperature = (double)temperature, maxOutputTokens = maxTokens, topP = (double)topP }
                });
                string nativeResponse = "";
                bool executedOk = false;
                // Attempt count comes from GoogleAiMaxRetries, default 3, and is raised to at
                // least 1.
                int retries = 3;
                ckConfig.ConfigGeneralSettingsGet("GoogleAiMaxRetries", out retries, 3);
                if (retries < 1)
                {
                    retries = 1;
                }
                for (int attempt = 0; attempt < retries; attempt++)
                {
                    // The stopwatch restarts on each attempt, so ElapsedMs in the consumption log
                    // covers only the last attempt.
                    sw = System.Diagnostics.Stopwatch.StartNew();
                    nativeResponse = "";
                    errMsg = "";
                    executedOk = ckServices.ServiceManager.RestEngineExecute(url, "", "", "POST", null, nativeRequest,
                                                                             "", timeOutSec * 1000, ref nativeResponse, ref errMsg);
                    sw.Stop();
                    if (executedOk)
                    {
                        break;
                    }
                    // The logged attempt number is zero-based.
                    ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Err, $"RestExecuteFailed: attempt {attempt}/{retries} Err: {errMsg}");
                    if (attempt >= retries - 1)
                    {
                        break;
                    }
                    // Backoff doubles from 1 s: with 3 attempts it waits 1000 ms after the first
                    // failure and 2000 ms after the second, with no wait after the last.
                    System.Threading.Thread.Sleep((int)Math.Pow(2, attempt) * 1000);
                }
                if (!executedOk)
                {
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "API " + errMsg };
                }
                int tokenPrompt = 0;
                int tokenCompletion = 0;
                string textResult = "";
                // A null parse result, such as from an empty body, is reported as an invalid
                // response.
                JToken nRoot = JsonConvert.DeserializeObject<JToken>(nativeResponse);
                if (nRoot == null)
                {
                    ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Err, "Empty/invalid JSON response");
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "Empty/invalid JSON response from GoogleAI" };
                }
                // An error object in the body fails the call with its message, or the whole
                // object's text if it has no message.
                JToken nError = nRoot.SelectToken("error");
                if (nError != null)
                {
                    string _errMsg = nError.SelectToken("message")?.ToString() ?? nError.ToString();
                    ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Err, "API error: " + _errMsg);
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = _errMsg };
                }
                // Text from every part of every candidate is concatenated with no separator.
                JToken candidates = nRoot.SelectToken("candidates");
                if (candidates != null)
                {
                    foreach (JToken candidate in candidates)
                    {
                        JToken cParts = candidate.SelectToken("content")?.SelectToken("parts");
                        if (cParts != null)
                        {
                            foreach (JToken part in cParts)
                            {
                                textResult += part.SelectToken("text")?.ToString();
                            }
                        }
                    }
                }
                JToken usage = nRoot.SelectToken("usageMetadata");
                if (usage != null)
                {
                    // Missing or unparsable counts stay 0.
                    int.TryParse(usage.SelectToken("promptTokenCount")?.ToString(), out tokenPrompt);
                    int.TryParse(usage.SelectToken("candidatesTokenCount")?.ToString(), out tokenCompletion);
                }
                // An empty result is a failure, and no token consumption is charged.
                if (string.IsNullOrEmpty(textResult))
                {
                    ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Err, "No text in response: " + nativeResponse);
                    return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = "No text in GoogleAI response" };
                }
                // Consumo registrado SOLO en respuesta exitosa con texto util.
                ckConfig.GuardianCheck("GoogleAiTokensPrompt", tokenPrompt);
                ckConfig.GuardianCheck("GoogleAiTokensCompletions", tokenCompletion);
                // Results are cached only when no file was sent, matching the lookup condition
                // above.
                if (acceptedFiles == null || acceptedFiles.Count == 0)
                {
                    ExtractionResults.Add(new alreTra.ExtractionResult() { TextSolved = textResult });
                    ckConfig.ExtractionCacheSet("GoogleAi", cacheKey, ExtractionResults);
                }
                // The consumption line is written only when the named setting exists, and it is
                // logged at error level.
                if (ckConfig.ConfigGeneralSettingsExists("|GoogleAiTrackConsumption|"))
                {
                    string consuStr = $"[GoogleAI] SecFile: {secFile} | Model: {model} | Prompt: {tokenPrompt} | Completion: {tokenCompletion} | Total: {tokenPrompt + tokenCompletion} | {catalogStats} |  FilesSize(Mb): {sumMbSizes} | ElapsedMs: {sw.ElapsedMilliseconds}";
                    ThGdip.DralanexTrackLog("GOOGLEAI_TOKENS", model,
                        (int)enmLogType.Err,
                        (int)enmLogItemType.Err,
                        consuStr);
                }
                return new ckOpenAI.ckOpenAiResponse()
                {
                    Success = true,
                    TextResult = textResult,
                    Object = textResult,
                    tokenPrompt = tokenPrompt,
                    tokenCompletion = tokenCompletion
                };
            }
            catch (Exception generalEx)
            {
                ckConfig.TrackLog("promptGoogleAiStudio", (int)enmLogItemType.Err, generalEx.Message);
                return new ckOpenAI.ckOpenAiResponse() { Success = false, Error = generalEx.Message };
            }
        }

        /// <summary>
        /// Lists Gemini model names enabled for generateContent (GET modelos + API key de SecFile; no OAuth anonimo).
        /// </summary>
        public static bool GetGoogleAiModelNames(string secFile, ref List<string> modelNames, ref string errMsg)
        {
            errMsg = "";
            try
            {
                // Blank names fall back to the "GoogleAi" SecFile, as in the prompt method.
                if (string.IsNullOrWhiteSpace(secFile))
                {
                    secFile = "GoogleAi";
                }
                SecFileAPI secFileObj = new SecFileAPI();
                secFileObj.getObject(secFile, true);
                if (string.IsNullOrWhiteSpace(secFileObj.url))
                {
                    errMsg = "SecFile does not inform url: " + secFile;
                    return false;
                }
                string url = Secrets.DecryptSecFileCbc(secFileObj.url, null);
                string apiKey = "";
                // Unlike the prompt method, this stops at the first "Authorization" header.
                foreach (SecFileAPI.headersBase header in secFileObj.headers)
                {
                    if (header.key == "Authorization")
                    {
                        apiKey = Secrets.DecryptSecFileCbc(header.value, null);
                        break;
                    }
                }
                if (string.IsNullOrWhiteSpace(apiKey))
                {
                    errMsg = "SecFile does not inform Authorization/apiKey: " + secFile;
                    return false;
                }
                // Trailing slashes are trimmed and "/models" is appended unless already present,
                // e.g. ".../v1beta/models/" becomes ".../v1beta/models".
                string modelsUrl = url.TrimEnd('/');
                if (!modelsUrl.EndsWith("/models", StringComparison.OrdinalIgnoreCase))
                {
                    modelsUrl = modelsUrl + "/models";
                }
                modelsUrl = modelsUrl + "?key=" + apiKey;
                string nativeResponse = "";
                // GET with a 60000 ms timeout; on failure the engine's message is prefixed with
                // "API ".
                if (!ckServices.ServiceManager.RestEngineExecute(modelsUrl, "", "", "GET", null, "",
                                                                 "", 60000, ref nativeResponse, ref errMsg))
                {
                    errMsg = "API " + errMsg;
                    return false;
                }
                JToken root = JsonConvert.DeserializeObject<JToken>(nativeResponse);
                JToken jModels = root.SelectToken("models");
                // The caller's list is replaced only after a successful call; on failure it is
                // left as passed.
                modelNames = new List<string>();
                if (jModels != null)
                {
                    foreach (JToken jModel in jModels)
                    {
                        JToken methods = jModel.SelectToken("supportedGenerationMethods");
                        if (methods != null)
                        {
                            // Only models whose supportedGenerationMethods includes
                            // "generateContent" are kept, with their name exactly as returned.
                            if (System.Linq.Enumerable.Any(methods, m => m.ToString() == "generateContent"))
                            {
                                string name = jModel.SelectToken("name")?.ToString();
                                if (!string.IsNullOrWhiteSpace(name))
                                {
                                    modelNames.Add(name);
                                }
                            }
                        }
                    }
                }
                // Returns true even when no models are found or the reply has no "models" token.
                return true;
            }
            catch (Exception generalEx)
            {
                errMsg = "GetGoogleAiModelNames Error: " + generalEx.Message;
                return false;
            }
        }
    }
}
