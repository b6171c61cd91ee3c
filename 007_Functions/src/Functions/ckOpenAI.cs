/*
 * Sends REST requests to the OpenAI API or an Azure OpenAI endpoint and shapes the answers into
 * ckOpenAiResponse objects. Every request goes through Call: Resolve first turns a SecFile into a
 * base URL and key, charging the credential guardian. Call then adds the matching auth header,
 * sends synchronously on one shared HttpClient, and returns either the raw JSON or the API's error
 * message. Chat methods build a JSON body and read back the choices and token usage, and Prompt
 * also caches its answers. AssistantPrompt chains thread creation, uploads, the message, the run
 * and then polling, in that order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Functions
{
    /// <summary>
    /// OpenAI (and Azure OpenAI) REST calls: chat prompts, image generation, assistants, threads, files and
    /// vector stores, model list and token counts. The endpoint and key come from SecFiles\OpenAI\&lt;secFile&gt;.cfg;
    /// an empty secFile takes the first SecFile of that folder. Each credential use is charged to the
    /// "OpenAICredential" guardian counter, as AWS calls charge "AWSCredential".
    /// </summary>
    public static class ckOpenAI
    {
        /// <summary>
        /// Object holds raw JSON or plain text depending on the method; the token counts stay 0
        /// except after Chat and AssistantPrompt.
        /// </summary>
        public class ckOpenAiResponse
        {
            public bool Success { get; set; }
            public string Error { get; set; } = "";
            public object Object { get; set; }
            public string TextResult { get; set; } = "";
            public int tokenPrompt { get; set; }
            public int tokenCompletion { get; set; }
        }

        /// <summary>
        /// One instance is shared by every call in the process; the 300-second timeout leaves room
        /// for long completions.
        /// </summary>
        private static readonly HttpClient http = new HttpClient { Timeout = TimeSpan.FromSeconds(300) };

        /// <summary>Base URL of the API (up to and including "/v1" or the Azure "/openai" root) and key of a SecFile.</summary>
        private static bool Resolve(string secFile, ref string baseUrl, ref string apiKey, ref string errMsg)
        {
            var sec = new Security.SecFileOpenAi();
            // An empty name takes the first listed SecFile; if the list is empty it stays empty
            // and fails the check below.
            if (string.IsNullOrWhiteSpace(secFile))
                secFile = sec.getList().FirstOrDefault() ?? "";
            if (string.IsNullOrWhiteSpace(secFile) || !sec.getObject(secFile))
            {
                errMsg = "ckOpenAI: SecFile OpenAI not found: " + secFile;
                return false;
            }
            // Charged once per Call, before the key is read, so a polled assistant run is charged
            // once for every request it makes.
            if (!ckConfig.GuardianCheck("OpenAICredential", 1))
            {
                errMsg = "OpenAI CostGuardian exceeded!";
                return false;
            }
            apiKey = sec.SecretKeyDecrypted ?? "";
            string url = sec.EndpointEffective.TrimEnd('/');
            // Cuts the endpoint after its API root, so an endpoint ending in /v1/chat/completions
            // keeps only the part up to /v1; a root not followed by a slash is left untouched.
            foreach (var root in new[] { "/v1", "/openai" })
            {
                int i = url.IndexOf(root + "/", StringComparison.OrdinalIgnoreCase);
                if (i >= 0) { url = url.Substring(0, i + root.Length); break; }
            }
            baseUrl = url;
            return true;
        }

        /// <summary>One API call; the answer's JSON text comes back in response, or the API's error message in errMsg.</summary>
        private static bool Call(string secFile, bool useAzure, HttpMethod method, string path, object body, ref string response, ref string errMsg, bool assistantsV2 = false)
        {
            string baseUrl = "", apiKey = "";
            if (!Resolve(secFile, ref baseUrl, ref apiKey, ref errMsg)) return false;
            try
            {
                // The path is appended as given and may carry a query string, e.g.
                // "/assistants?limit=100".
                var req = new HttpRequestMessage(method, baseUrl + path);
                // Azure takes the key in an api-key header, while OpenAI takes it as a Bearer
                // token.
                if (useAzure) req.Headers.Add("api-key", apiKey);
                else req.Headers.Authorization = new AuthenticationHeaderValue("Bearer", apiKey);
                // Only assistant, thread and vector-store requests send this beta header.
                if (assistantsV2) req.Headers.Add("OpenAI-Beta", "assistants=v2");
                // Ready-made HttpContent such as a multipart form is sent as is, other objects are
                // serialized to JSON, and a null body sends no content, as for GET and DELETE.
                if (body is HttpContent content) req.Content = content;
                else if (body != null) req.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
                // Blocks the calling thread; ConfigureAwait(false) keeps the continuation off the
                // caller's synchronization context.
                using var resp = http.SendAsync(req).ConfigureAwait(false).GetAwaiter().GetResult();
                var text = resp.Content.ReadAsStringAsync().ConfigureAwait(false).GetAwaiter().GetResult();
                if (!resp.IsSuccessStatusCode)
                {
                    string apiMsg = text;
                    // Uses error.message from the JSON body and falls back to the raw text when
                    // the body is not JSON or has no such field.
                    try { apiMsg = (string)JObject.Parse(text).SelectToken("error.message") ?? text; } catch { }
                    // For example, "OpenAI 401: <API message>".
                    errMsg = $"OpenAI {(int)resp.StatusCode}: {apiMsg}";
                    return false;
                }
                response = text;
                return true;
            }
            catch (Exception ex)
            {
                // Network failures, the HttpClient timeout and malformed URLs end here as a failed
                // call.
                errMsg = "ckOpenAI: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// On success both Object and TextResult hold the raw JSON; here assistantsV2 defaults to
        /// true, unlike in Call.
        /// </summary>
        private static ckOpenAiResponse CallResponse(string secFile, bool useAzure, HttpMethod method, string path, object body, bool assistantsV2 = true)
        {
            string json = "", errMsg = "";
            if (!Call(secFile, useAzure, method, path, body, ref json, ref errMsg, assistantsV2))
                return new ckOpenAiResponse { Success = false, Error = errMsg };
            return new ckOpenAiResponse { Success = true, Object = json, TextResult = json };
        }

        public static string GetMimeType(string filePath)
        {
            // The extension is compared in lower case; no extension or an unknown one gives
            // application/octet-stream.
            switch (Path.GetExtension(filePath ?? "").ToLowerInvariant())
            {
                case ".png": return "image/png";
                case ".jpg": case ".jpeg": return "image/jpeg";
                case ".gif": return "image/gif";
                case ".webp": return "image/webp";
                case ".bmp": return "image/bmp";
                case ".tif": case ".tiff": return "image/tiff";
                case ".pdf": return "application/pdf";
                case ".txt": return "text/plain";
                case ".csv": return "text/csv";
                case ".htm": case ".html": return "text/html";
                case ".json": return "application/json";
                case ".xml": return "application/xml";
                case ".md": return "text/markdown";
                case ".doc": return "application/msword";
                case ".docx": return "application/vnd.openxmlformats-officedocument.wordprocessingml.document";
                case ".xls": return "application/vnd.ms-excel";
                case ".xlsx": return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
                default: return "application/octet-stream";
            }
        }

        /// <summary>Tokens of a text in the model's encoding (cl100k_base when the model is unknown or empty).</summary>
        public static int TokenCount(string text, string model)
        {
            SharpToken.GptEncoding enc;
            // A model the library does not know makes GetEncodingForModel throw, and the count
            // then falls back to cl100k_base.
            try { enc = string.IsNullOrWhiteSpace(model) ? SharpToken.GptEncoding.GetEncoding("cl100k_base") : SharpToken.GptEncoding.GetEncodingForModel(model); }
            catch { enc = SharpToken.GptEncoding.GetEncoding("cl100k_base"); }
            // A null text counts as 0 tokens.
            return enc.Encode(text ?? "").Count;
        }

        public static bool GetModels(string secFile, ref List<string> modelNames, ref string errMsg)
        {
            string json = "";
            if (!Call(secFile, false, HttpMethod.Get, "/models", null, ref json, ref errMsg)) return false;
            modelNames = new List<string>();
            // A missing data array leaves an empty list, and the call still returns true.
            foreach (var m in (JObject.Parse(json)["data"] as JArray) ?? new JArray())
                modelNames.Add((string)m["id"]);
            return true;
        }

        /// <summary>Chat completion with the prompt and the files as images (data URLs; files above fileMaxSize KB are refused).</summary>
        public static ckOpenAiResponse ApiPrompt(string secFile, string model, string prompt, List<string> fileNames, decimal fileResolution, int tokenCount, decimal fileMaxSize, decimal temperature, decimal topP)
            => ChatWithFiles(false, secFile, model, prompt, fileNames, fileResolution, tokenCount, fileMaxSize, temperature, topP);

        public static ckOpenAiResponse AzureApiPrompt(string secFile, string model, string prompt, List<string> fileNames, decimal fileResolution, int tokenCount, decimal fileMaxSize, decimal temperature, decimal topP)
            => ChatWithFiles(true, secFile, model, prompt, fileNames, fileResolution, tokenCount, fileMaxSize, temperature, topP);

        private static ckOpenAiResponse ChatWithFiles(bool useAzure, string secFile, string model, string prompt, List<string> fileNames, decimal fileResolution, int tokenCount, decimal fileMaxSize, decimal temperature, decimal topP)
        {
            try
            {
                var content = new JArray { new JObject { ["type"] = "text", ["text"] = prompt ?? "" } };
                // fileResolution 0 lets the API choose the detail; below 1 asks for "low", 1 or more for "high".
                string detail = fileResolution <= 0 ? "auto" : fileResolution < 1 ? "low" : "high";
                foreach (var f in fileNames ?? new List<string>())
                {
                    var fi = new FileInfo(f);
                    // The first missing file ends the call before any request is sent.
                    if (!fi.Exists) return new ckOpenAiResponse { Success = false, Error = "File not found: " + f };
                    // The size is compared in KB with decimal division; fileMaxSize 0 turns the
                    // check off. For example, 1,536,000 bytes is 1500 KB, which is refused when
                    // the limit is 1000.
                    if (fileMaxSize > 0 && fi.Length / 1024m > fileMaxSize)
                        return new ckOpenAiResponse { Success = false, Error = $"File too big: {f} ({fi.Length / 1024} KB > {fileMaxSize} KB)" };
                    // The whole file is read into memory and base64-encoded, with its MIME type
                    // taken from the extension.
                    string url = "data:" + GetMimeType(f) + ";base64," + Convert.ToBase64String(File.ReadAllBytes(f));
                    content.Add(new JObject { ["type"] = "image_url", ["image_url"] = new JObject { ["url"] = url, ["detail"] = detail } });
                }
                var body = new JObject
                {
                    ["model"] = model,
                    ["messages"] = new JArray { new JObject { ["role"] = "user", ["content"] = content } },
                    ["max_tokens"] = tokenCount
                };
                // Zero or negative values leave the API default in place, so an explicit 0 is
                // never sent.
                if (temperature > 0) body["temperature"] = temperature;
                if (topP > 0) body["top_p"] = topP;
                return Chat(useAzure, secFile, model, body);
            }
            catch (Exception ex)
            {
                return new ckOpenAiResponse { Success = false, Error = ex.Message };
            }
        }

        /// <summary>Text-only chat completion; with several responses the texts are joined by new lines. Answers are cached by the OpenAI cache settings.</summary>
        public static ckOpenAiResponse Prompt(bool useAzure, string secFile, string model, string prompt, int numResponses, int maxTokens, decimal temperature, decimal topP, decimal frequencyPenalty)
        {
            // Every input is part of the key, so changing any one of them uses a different cache
            // entry.
            var hashKey = $"{useAzure}|{secFile}|{model}|{prompt}|{numResponses}|{maxTokens}|{temperature}|{topP}|{frequencyPenalty}";
            var cached = new List<alreTra.ExtractionResult>();
            // A cache hit returns with no request and no guardian charge, and its token counts are
            // 0.
            if (ckConfig.ExtractionCacheGet("OpenAI", hashKey, ref cached) && cached.Count > 0)
                return new ckOpenAiResponse { Success = true, Object = cached[0].TextSolved, TextResult = cached[0].TextSolved };
            var body = new JObject
            {
                ["model"] = model,
                ["messages"] = new JArray { new JObject { ["role"] = "user", ["content"] = prompt ?? "" } },
                ["max_tokens"] = maxTokens,
                ["n"] = Math.Max(1, numResponses)
            };
            if (temperature > 0) body["temperature"] = temperature;
            if (topP > 0) body["top_p"] = topP;
            // Tested for nonzero rather than positive, so negative penalties are sent.
            if (frequencyPenalty != 0) body["frequency_penalty"] = frequencyPenalty;
            var res = Chat(useAzure, secFile, model, body);
            // Only successful answers are cached; failures are retried on the next call.
            if (res.Success)
                ckConfig.ExtractionCacheSet("OpenAI", hashKey, new List<alreTra.ExtractionResult> { new alreTra.ExtractionResult { TextSolved = res.TextResult } });
            return res;
        }

        private static ckOpenAiResponse Chat(bool useAzure, string secFile, string model, JObject body)
        {
            // Azure names the deployment in the path and takes an api-version.
            string path = useAzure ? $"/deployments/{Uri.EscapeDataString(model ?? "")}/chat/completions?api-version=2024-06-01" : "/chat/completions";
            string json = "", errMsg = "";
            if (!Call(secFile, useAzure, HttpMethod.Post, path, body, ref json, ref errMsg))
                return new ckOpenAiResponse { Success = false, Error = errMsg };
            var jo = JObject.Parse(json);
            // Takes each choice's message.content, using "" where it is missing.
            var texts = ((jo["choices"] as JArray) ?? new JArray()).Select(c => (string)c.SelectToken("message.content") ?? "").ToList();
            int tp = (int?)jo.SelectToken("usage.prompt_tokens") ?? 0, tc = (int?)jo.SelectToken("usage.completion_tokens") ?? 0;
            // Usage is charged after the answer arrives, and the results are ignored, so going
            // over the limit does not fail this call.
            ckConfig.GuardianCheck("OpenAITokensInput", tp);
            ckConfig.GuardianCheck("OpenAITokensOutput", tc);
            // No choices counts as a failure even though the HTTP call succeeded and its tokens
            // were already charged.
            if (texts.Count == 0)
                return new ckOpenAiResponse { Success = false, Error = "OpenAI: empty response" };
            // With n greater than 1, the answers are joined by new lines.
            var text = string.Join(Environment.NewLine, texts);
            return new ckOpenAiResponse { Success = true, Object = json, TextResult = text, tokenPrompt = tp, tokenCompletion = tc };
        }

        /// <summary>Generates one image; TextResult holds its URL (or base64 data when the API returns no URL).</summary>
        public static ckOpenAiResponse ApiImageGeneration(string prompt, string model, int width, int height, string secFile, bool transparencyFlag)
        {
            // Asks for exactly one image, with a size such as "1024x1024" built from width and
            // height.
            var body = new JObject { ["model"] = model, ["prompt"] = prompt ?? "", ["n"] = 1, ["size"] = $"{width}x{height}" };
            if (transparencyFlag) body["background"] = "transparent";
            // Sent without the assistants beta header.
            var res = CallResponse(secFile, false, HttpMethod.Post, "/images/generations", body, false);
            if (!res.Success) return res;
            var data = JObject.Parse((string)res.Object).SelectToken("data[0]");
            // The URL is preferred, then the base64 data, then "".
            res.TextResult = (string)data?["url"] ?? (string)data?["b64_json"] ?? "";
            return res;
        }

        /// <summary>Lists the assistants; with showMessages the JSON is indented for reading.</summary>
        public static ckOpenAiResponse AssistantsList(bool showMessages, string secFile)
        {
            // A single page of at most 100 assistants; no further pages are fetched.
            var res = CallResponse(secFile, false, HttpMethod.Get, "/assistants?limit=100", null);
            if (res.Success && showMessages)
                res.Object = res.TextResult = JToken.Parse((string)res.Object).ToString(Formatting.Indented);
            return res;
        }

        /// <summary>
        /// Sends the prompt (and the files, attached for file search) to the assistant named by model on the
        /// thread threadId (a new thread when empty; its id is returned in threadId), runs it and waits for the answer.
        /// </summary>
        public static ckOpenAiResponse AssistantPrompt(bool useAzure, string secFile, string model, string prompt, List<string> fileNames, ref string threadId)
        {
            try
            {
                string json = "", errMsg = "";
                // The new id is written back through threadId, so the caller can reuse the thread
                // on the next call.
                if (string.IsNullOrWhiteSpace(threadId))
                {
                    if (!Call(secFile, useAzure, HttpMethod.Post, "/threads", new JObject(), ref json, ref errMsg, true))
                        return new ckOpenAiResponse { Success = false, Error = errMsg };
                    threadId = (string)JObject.Parse(json)["id"];
                }
                var attachments = new JArray();
                foreach (var f in fileNames ?? new List<string>())
                {
                    // Each file is uploaded on its own; the first failed upload is returned as is,
                    // with threadId already set.
                    var up = FileUpload(f, Path.GetFileName(f), "assistants", useAzure, secFile);
                    if (!up.Success) return up;
                    attachments.Add(new JObject
                    {
                        ["file_id"] = (string)JObject.Parse((string)up.Object)["id"],
                        ["tools"] = new JArray { new JObject { ["type"] = "file_search" } }
                    });
                }
                var msg = new JObject { ["role"] = "user", ["content"] = prompt ?? "" };
                if (attachments.Count > 0) msg["attachments"] = attachments;
                if (!Call(secFile, useAzure, HttpMethod.Post, $"/threads/{threadId}/messages", msg, ref json, ref errMsg, true))
                    return new ckOpenAiResponse { Success = false, Error = errMsg };
                // The model argument is sent as the assistant id.
                if (!Call(secFile, useAzure, HttpMethod.Post, $"/threads/{threadId}/runs", new JObject { ["assistant_id"] = model }, ref json, ref errMsg, true))
                    return new ckOpenAiResponse { Success = false, Error = errMsg };
                var run = JObject.Parse(json);
                string runId = (string)run["id"], status = (string)run["status"];
                // The run is polled once a second for up to 5 minutes.
                var deadline = DateTime.UtcNow.AddMinutes(5);
                // Polling stops at any status other than these three, or at the deadline, which
                // leaves a still-running status that then fails below.
                while ((status == "queued" || status == "in_progress" || status == "cancelling") && DateTime.UtcNow < deadline)
                {
                    Thread.Sleep(1000);
                    if (!Call(secFile, useAzure, HttpMethod.Get, $"/threads/{threadId}/runs/{runId}", null, ref json, ref errMsg, true))
                        return new ckOpenAiResponse { Success = false, Error = errMsg };
                    run = JObject.Parse(json);
                    status = (string)run["status"];
                }
                if (status != "completed")
                    return new ckOpenAiResponse { Success = false, Error = $"OpenAI assistant run {status}: {(string)run.SelectToken("last_error.message")}" };
                // Only the newest message is read, which after a completed run is the assistant's
                // answer.
                if (!Call(secFile, useAzure, HttpMethod.Get, $"/threads/{threadId}/messages?order=desc&limit=1", null, ref json, ref errMsg, true))
                    return new ckOpenAiResponse { Success = false, Error = errMsg };
                // The text parts of that message are concatenated; non-text parts add "".
                var text = string.Join("", (JObject.Parse(json).SelectToken("data[0].content") as JArray ?? new JArray())
                    .Select(c => (string)c.SelectToken("text.value") ?? ""));
                return new ckOpenAiResponse
                {
                    Success = true, Object = text, TextResult = text,
                    tokenPrompt = (int?)run.SelectToken("usage.prompt_tokens") ?? 0,
                    tokenCompletion = (int?)run.SelectToken("usage.completion_tokens") ?? 0
                };
            }
            catch (Exception ex)
            {
                return new ckOpenAiResponse { Success = false, Error = ex.Message };
            }
        }

        /// <summary>
        /// threadId goes into the path unescaped.
        /// </summary>
        public static bool ThreadDelete(string threadId, string secFile, ref string errMsg)
        {
            string json = "";
            return Call(secFile, false, HttpMethod.Delete, $"/threads/{threadId}", null, ref json, ref errMsg, true);
        }

        public static bool ThreadGetMessages(string threadId, string secFile, ref string outJson, ref string errMsg)
            => Call(secFile, false, HttpMethod.Get, $"/threads/{threadId}/messages?order=asc&limit=100", null, ref outJson, ref errMsg, true);

        public static bool ThreadGet(string threadId, string secFile, ref string outJson, ref string errMsg)
            => Call(secFile, false, HttpMethod.Get, $"/threads/{threadId}", null, ref outJson, ref errMsg, true);

        /// <summary>With an empty vectorStoreId lists the vector stores, else the files of that store.</summary>
        public static ckOpenAiResponse VectorStoreFileList(string vectorStoreId, bool useAzure, string secFile)
            => CallResponse(secFile, useAzure, HttpMethod.Get, string.IsNullOrWhiteSpace(vectorStoreId) ? "/vector_stores?limit=100" : $"/vector_stores/{vectorStoreId}/files?limit=100", null);

        public static ckOpenAiResponse VectorStoreFileGet(string vectorStoreId, string fileId, bool useAzure, string secFile)
            => CallResponse(secFile, useAzure, HttpMethod.Get, $"/vector_stores/{vectorStoreId}/files/{fileId}", null);

        /// <summary>
        /// Attaches a file that was already uploaded, by its id, to the vector store.
        /// </summary>
        public static ckOpenAiResponse VectorStoreFileAdd(string vectorStoreId, string fileId, bool useAzure, string secFile)
            => CallResponse(secFile, useAzure, HttpMethod.Post, $"/vector_stores/{vectorStoreId}/files", new JObject { ["file_id"] = fileId });

        public static ckOpenAiResponse VectorStoreFileDelete(string vectorStoreId, string fileId, bool useAzure, string secFile)
            => CallResponse(secFile, useAzure, HttpMethod.Delete, $"/vector_stores/{vectorStoreId}/files/{fileId}", null);

        /// <summary>Uploads a file (multipart) for the given purpose; Object holds the API's JSON answer (with "id").</summary>
        public static ckOpenAiResponse FileUpload(string filePath, string fileName, string purpose, bool useAzure, string secFile)
        {
            // A missing file fails before the SecFile is resolved, so no guardian charge is made.
            if (!File.Exists(filePath)) return new ckOpenAiResponse { Success = false, Error = "File not found: " + filePath };
            var form = new MultipartFormDataContent();
            // A null purpose falls back to "assistants".
            form.Add(new StringContent(purpose ?? "assistants"), "purpose");
            var file = new ByteArrayContent(File.ReadAllBytes(filePath));
            file.Headers.ContentType = MediaTypeHeaderValue.Parse(GetMimeType(filePath));
            // A non-blank fileName replaces the file's own name in the upload.
            form.Add(file, "file", string.IsNullOrWhiteSpace(fileName) ? Path.GetFileName(filePath) : fileName);
            // Sent without the assistants beta header; on success Object holds the JSON with the
            // new file's id.
            return CallResponse(secFile, useAzure, HttpMethod.Post, "/files", form, false);
        }
    }
}
