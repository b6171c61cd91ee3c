// Stand-in for the cloud services that 007 Functions calls (none can be had here). One plain HTTP server on a loopback
// port answers the requests the program's clients send, with the reply shapes those clients parse:
//   AWS JSON 1.1 (header X-Amz-Target; stubs/AWSSDK.*.cs): Textract DetectDocumentText/AnalyzeDocument, Rekognition
//       DetectLabels/DetectFaces, Comprehend DetectSentiment/DetectEntities/DetectKeyPhrases/ClassifyDocument;
//   SageMaker runtime POST /endpoints/<name>/invocations; Bedrock GET /foundation-models, /custom-models,
//       POST /model/<id>/converse;
//   OpenAI (ckOpenAI.cs, SecFile OpenAI endpoint ".../v1"): GET /v1/models, POST /v1/chat/completions (Azure: /openai/deployments/...);
//   Google Vision POST .../images:annotate and .../files:annotate; Gemini GET .../models, POST .../models/<m>:generateContent (CkGoogle.cs);
//   Azure Vision POST .../imageanalysis:analyze (image bytes; ckAzure.CognitiveServiceComputerVision);
//   Microsoft Graph mail /v1.0/users/<mailbox>/... (sendMail, mailFolders, messages, $value, PATCH, DELETE) kept in memory,
//       with a sign-in token endpoint POST /<tenant>/oauth2/v2.0/token whose tokens Graph then takes;
//   Meta WhatsApp POST .../<phone-id>/messages (ckMeta.cs);
//   any other REST call to /rest/...: echoed back (method, path, query, headers, body) as the REST callers' generic API.
// Real work where cheap: text detection runs Debian's `tesseract` on the posted image; chat/generation answers are built
// from the request (the "Name: value" fields the prompt names, taken from the prompt's text and the OCR of its images,
// as JSON; else the text itself); sentiment/entities/key phrases come from word rules. No model is run.
// Usage: mono CloudStandIn.exe <port> [<https-port>]   (the second port serves the same over TLS, for the sign-in library)
using System.Diagnostics;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudStandIn
{
    /// <summary>
    /// Main hands each accepted connection to a thread-pool worker. Serve reads the whole body,
    /// asks Route for a Reply and writes it with the connection closed, turning an exception from
    /// Route into a 500 JSON error. Route checks the X-Amz-Target header first and then path
    /// patterns in a fixed order, where the first match wins. Text-reading handlers share RunOcr,
    /// which parses tesseract's TSV into lines of words, and the generation handlers share Answer.
    /// Issued tokens and the in-memory mailboxes are the shared state and are touched only under
    /// the gate lock.
    /// </summary>
    public static class Program
    {
        static readonly object gate = new object();
        static readonly HashSet<string> tokens = new HashSet<string>();
        // mailbox (lower case) -> folder id -> messages
        static readonly Dictionary<string, Dictionary<string, List<JObject>>> mail = new Dictionary<string, Dictionary<string, List<JObject>>>();
        static readonly Dictionary<string, string> folderNames = new Dictionary<string, string> { ["inbox"] = "Inbox", ["sentitems"] = "Sent Items", ["drafts"] = "Drafts" };

        public static int Main(string[] args)
        {
            if (args.Length < 1) { Console.Error.WriteLine("usage: CloudStandIn <port> [<https-port>]"); return 2; }
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            if (args.Length > 1)
            {
                // sign-in libraries (MSAL) take only https authorities: a self-signed certificate for 127.0.0.1, made with Mono's
                // makecert where Mono's HttpListener looks for it (<ApplicationData>/.mono/httplistener/<port>.cer/.pvk)
                int tls = int.Parse(args[1]);
                string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener");
                Directory.CreateDirectory(dir);
                if (!File.Exists(Path.Combine(dir, tls + ".cer")))
                    using (var mk = Process.Start(new ProcessStartInfo("makecert", "-r -a sha256 -n \"CN=127.0.0.1\" -sv " + tls + ".pvk " + tls + ".cer") { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true }))
                    { mk.StandardOutput.ReadToEnd(); mk.WaitForExit(); }
                listener.Prefixes.Add("https://127.0.0.1:" + tls + "/");
            }
            listener.Start();
            Console.WriteLine("CloudStandIn listening on http://127.0.0.1:" + args[0] + "/");
            Console.Out.Flush();
            while (true)
            {
                var ctx = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
            }
        }

        sealed class Reply { public int Status = 200; public string Type = "application/json"; public byte[] Body = new byte[0]; }
        static Reply J(JToken j, int status = 200) => new Reply { Status = status, Body = Encoding.UTF8.GetBytes(j.ToString(Formatting.None)) };
        static Reply Err(int status, string message) => J(new JObject { ["message"] = message, ["error"] = new JObject { ["message"] = message } }, status);

        static void Serve(HttpListenerContext ctx)
        {
            Reply r;
            try
            {
                byte[] body;
                using (var ms = new MemoryStream()) { ctx.Request.InputStream.CopyTo(ms); body = ms.ToArray(); }
                r = Route(ctx.Request, body);
            }
            catch (Exception ex) { r = Err(500, ex.Message); }
            try
            {
                ctx.Response.StatusCode = r.Status;
                ctx.Response.KeepAlive = false;
                ctx.Response.ContentType = r.Type;
                ctx.Response.ContentLength64 = r.Body.Length;
                ctx.Response.OutputStream.Write(r.Body, 0, r.Body.Length);
                ctx.Response.Close();
            }
            catch { }
        }

        static Reply Route(HttpListenerRequest req, byte[] body)
        {
            string path = Uri.UnescapeDataString(req.Url.AbsolutePath).TrimEnd('/'), method = req.HttpMethod;
            string target = req.Headers["X-Amz-Target"];
            if (target != null) return Aws(target, JObject.Parse(Encoding.UTF8.GetString(body)));
            Match m;
            if ((m = Regex.Match(path, @"/endpoints/([^/]+)/invocations$")).Success) return SageMaker(Encoding.UTF8.GetString(body));
            if (path.EndsWith("/foundation-models")) return J(new JObject { ["modelSummaries"] = new JArray(Models.Select(id => new JObject
                { ["modelId"] = id, ["modelArn"] = "arn:aws:bedrock:local::foundation-model/" + id, ["modelName"] = id, ["providerName"] = "StandIn",
                  ["inputModalities"] = new JArray("TEXT", "IMAGE"), ["outputModalities"] = new JArray("TEXT"), ["responseStreamingSupported"] = false })) });
            if (path.EndsWith("/custom-models")) return J(new JObject { ["modelSummaries"] = new JArray() });
            if ((m = Regex.Match(path, @"/model/([^/]+)/converse$")).Success) return Converse(JObject.Parse(Encoding.UTF8.GetString(body)));
            if ((m = Regex.Match(path, @"/oauth2(/v2\.0)?/token$")).Success) return Token();
            if ((m = Regex.Match(path, @"/v1\.0/users/([^/]+)(/.*)?$")).Success) return Graph(req, m.Groups[1].Value.ToLowerInvariant(), m.Groups[2].Value, body);
            if (path.EndsWith("/chat/completions")) return Chat(JObject.Parse(Encoding.UTF8.GetString(body)));
            if (path.EndsWith("/v1/models") || (path.EndsWith("/models") && req.QueryString["key"] == null && method == "GET"))
                return J(new JObject { ["object"] = "list", ["data"] = new JArray(Models.Select(id => new JObject { ["id"] = id, ["object"] = "model", ["owned_by"] = "standin" })) });
            if (path.EndsWith("/models") && method == "GET")
                return J(new JObject { ["models"] = new JArray(Models.Select(id => new JObject { ["name"] = "models/" + id, ["supportedGenerationMethods"] = new JArray("generateContent") })) });
            if ((m = Regex.Match(path, @"/models/([^/:]+):generateContent$")).Success) return Gemini(JObject.Parse(Encoding.UTF8.GetString(body)));
            if (path.EndsWith(":annotate")) return GoogleVision(JObject.Parse(Encoding.UTF8.GetString(body)));
            if (path.EndsWith("imageanalysis:analyze")) return AzureVision(body);
            if ((m = Regex.Match(path, @"/([^/]+)/messages$")).Success && method == "POST") return WhatsApp(m.Groups[1].Value, JObject.Parse(Encoding.UTF8.GetString(body)));
            if (path.StartsWith("/rest/"))
                return J(new JObject { ["method"] = method, ["path"] = path, ["query"] = req.Url.Query,
                    ["headers"] = new JObject(req.Headers.AllKeys.Select(k => new JProperty(k, req.Headers[k]))), ["body"] = Encoding.UTF8.GetString(body) });
            return Err(404, "CloudStandIn: no service at " + method + " " + path);
        }

        /// <summary>
        /// Model listings offer only these two ids, and no handler checks the model a request
        /// names, whereas a real service rejects an unknown model.
        /// </summary>
        static readonly string[] Models = { "standin-text-1", "standin-vision-1" };

        // ---------------- OCR with tesseract ----------------
        sealed class OcrWord { public string Text; public int L, T, W, H; public float Conf; }
        sealed class Ocr { public int Width = 1, Height = 1; public List<List<OcrWord>> Lines = new List<List<OcrWord>>(); public string Text => string.Join("\n", Lines.Select(l => string.Join(" ", l.Select(w => w.Text)))); }

        static Ocr RunOcr(byte[] image)
        {
            var ocr = new Ocr();
            if (image == null || image.Length == 0) return ocr;
            string file = Path.Combine(Path.GetTempPath(), "cloudstandin-" + Guid.NewGuid().ToString("N"));
            File.WriteAllBytes(file, image);
            try
            {
                var psi = new ProcessStartInfo("tesseract", "\"" + file + "\" stdout tsv") { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
                using var p = Process.Start(psi);
                var err = p.StandardError.ReadToEndAsync();
                string tsv = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                string key = null; List<OcrWord> line = null;
                foreach (var row in tsv.Split('\n').Skip(1).Select(x => x.TrimEnd('\r').Split('\t')).Where(x => x.Length >= 12))
                {
                    int level = int.Parse(row[0]);
                    int l = int.Parse(row[6]), t = int.Parse(row[7]), w = int.Parse(row[8]), h = int.Parse(row[9]);
                    if (level == 1) { ocr.Width = Math.Max(1, w); ocr.Height = Math.Max(1, h); }
                    if (level != 5 || string.IsNullOrWhiteSpace(row[11])) continue;
                    string k = row[1] + "." + row[2] + "." + row[3] + "." + row[4];
                    if (k != key) { key = k; line = new List<OcrWord>(); ocr.Lines.Add(line); }
                    line.Add(new OcrWord { Text = row[11].Trim(), L = l, T = t, W = w, H = h, Conf = float.Parse(row[10], System.Globalization.CultureInfo.InvariantCulture) });
                }
            }
            finally { File.Delete(file); }
            return ocr;
        }

        // ---------------- AWS ----------------
        static JObject Box(Ocr o, int l, int t, int w, int h) => new JObject { ["Left"] = (float)l / o.Width, ["Top"] = (float)t / o.Height, ["Width"] = (float)w / o.Width, ["Height"] = (float)h / o.Height };
        static JObject Block(string type, string id, string text, float conf, JObject box) => new JObject { ["BlockType"] = type, ["Id"] = id, ["Text"] = text, ["Confidence"] = conf, ["Page"] = 1, ["Geometry"] = new JObject { ["BoundingBox"] = box } };

        static Reply Aws(string target, JObject rq)
        {
            string op = target.Substring(target.IndexOf('.') + 1);
            string text = (string)rq["Text"] ?? "";
            switch (op)
            {
                case "DetectDocumentText":
                // AnalyzeDocument gets the same reply as text detection, with no table, cell or
                // key-value blocks, whatever FeatureTypes asks for.
                case "AnalyzeDocument":
                {
                    var o = RunOcr(Bytes(rq.SelectToken("Document.Bytes")));
                    var blocks = new JArray(Block("PAGE", "page-1", null, 100, new JObject { ["Left"] = 0, ["Top"] = 0, ["Width"] = 1, ["Height"] = 1 }));
                    var page = blocks[0] as JObject; page["Relationships"] = new JArray(new JObject { ["Type"] = "CHILD", ["Ids"] = new JArray() });
                    var words = new JArray(); int n = 0;
                    foreach (var line in o.Lines)
                    {
                        // Lines and words share one counter, so a first line of two words gives
                        // line-1, word-2 and word-3, and the next line is line-4; the real service
                        // uses random ids.
                        string lid = "line-" + (++n);
                        int l = line.Min(w => w.L), t = line.Min(w => w.T), r = line.Max(w => w.L + w.W), b = line.Max(w => w.T + w.H);
                        var ids = new JArray();
                        foreach (var w in line) { string wid = "word-" + (++n); ids.Add(wid); words.Add(Block("WORD", wid, w.Text, w.Conf, Box(o, w.L, w.T, w.W, w.H))); }
                        var lb = Block("LINE", lid, string.Join(" ", line.Select(w => w.Text)), line.Average(w => w.Conf), Box(o, l, t, r - l, b - t));
                        lb["Relationships"] = new JArray(new JObject { ["Type"] = "CHILD", ["Ids"] = ids });
                        ((JArray)page["Relationships"][0]["Ids"]).Add(lid);
                        blocks.Add(lb);
                    }
                    foreach (var w in words) blocks.Add(w);
                    return J(new JObject { ["Blocks"] = blocks, ["DocumentMetadata"] = new JObject { ["Pages"] = 1 } });
                }
                // Finds no objects or scenes: the only label is "Text", present when OCR reads a
                // line, with one instance per line; MaxLabels and MinConfidence are not applied.
                case "DetectLabels":
                {
                    var o = RunOcr(Bytes(rq.SelectToken("Image.Bytes")));
                    var labels = new JArray();
                    if (o.Lines.Count > 0)
                        labels.Add(new JObject { ["Name"] = "Text", ["Confidence"] = o.Lines.SelectMany(x => x).Average(w => w.Conf),
                            ["Instances"] = new JArray(o.Lines.Select(x => new JObject { ["Confidence"] = x.Average(w => w.Conf),
                                ["BoundingBox"] = Box(o, x.Min(w => w.L), x.Min(w => w.T), x.Max(w => w.L + w.W) - x.Min(w => w.L), x.Max(w => w.T + w.H) - x.Min(w => w.T)) })) });
                    return J(new JObject { ["Labels"] = labels });
                }
                case "DetectFaces": return J(new JObject { ["FaceDetails"] = new JArray() });   // no face detector here: none found
                case "DetectSentiment":
                {
                    var ws = Words(text);
                    int pos = ws.Count(w => Positive.Contains(w)), neg = ws.Count(w => Negative.Contains(w));
                    // With two positive words and one negative word, the result is MIXED with
                    // Positive 0.5, Negative 0.25, Neutral 0.25 and Mixed 0.5, so the scores need
                    // not add up to 1 as Comprehend's do.
                    string s = pos > 0 && neg > 0 ? "MIXED" : pos > 0 ? "POSITIVE" : neg > 0 ? "NEGATIVE" : "NEUTRAL";
                    float tot = pos + neg + 1f;
                    return J(new JObject { ["Sentiment"] = s, ["SentimentScore"] = new JObject { ["Positive"] = pos / tot, ["Negative"] = neg / tot, ["Neutral"] = 1 / tot, ["Mixed"] = pos > 0 && neg > 0 ? 0.5f : 0f } });
                }
                case "DetectEntities":
                {
                    var ents = new JArray();
                    foreach (var (re, type) in EntityRules)
                        foreach (Match mm in re.Matches(text))
                            ents.Add(new JObject { ["Text"] = mm.Value, ["Type"] = type, ["Score"] = 0.9f, ["BeginOffset"] = mm.Index, ["EndOffset"] = mm.Index + mm.Length });
                    return J(new JObject { ["Entities"] = new JArray(ents.OrderBy(e => (int)e["BeginOffset"])) });
                }
                case "DetectKeyPhrases":
                {
                    var kp = new JArray();
                    // A key phrase is any run of one to three words of four or more letters, so
                    // "the broken delivery box" gives "broken delivery", each with a fixed score
                    // of 0.8.
                    foreach (Match mm in Regex.Matches(text, @"\b(?:[A-Za-zÀ-ÿ]{4,}\s+){0,2}[A-Za-zÀ-ÿ]{4,}\b"))
                        kp.Add(new JObject { ["Text"] = mm.Value, ["Score"] = 0.8f, ["BeginOffset"] = mm.Index, ["EndOffset"] = mm.Index + mm.Length });
                    return J(new JObject { ["KeyPhrases"] = kp });
                }
                case "ClassifyDocument":
                {
                    // classes: the most frequent longer words of the text, scored by their share
                    var top = Words(text).Where(w => w.Length > 3).GroupBy(w => w).OrderByDescending(g => g.Count()).Take(3).ToList();
                    int all = Math.Max(1, top.Sum(g => g.Count()));
                    return J(new JObject { ["Classes"] = new JArray(top.Select(g => new JObject { ["Name"] = g.Key.ToUpperInvariant(), ["Score"] = (float)g.Count() / all })) });
                }
            }
            return Err(400, "CloudStandIn: unknown operation " + target);
        }

        static byte[] Bytes(JToken b) => b == null || b.Type == JTokenType.Null ? new byte[0] : Convert.FromBase64String((string)b);
        static List<string> Words(string text) => Regex.Matches(text ?? "", @"[\p{L}\p{N}]+").Cast<Match>().Select(x => x.Value.ToLowerInvariant()).ToList();
        static readonly HashSet<string> Positive = new HashSet<string> { "good", "great", "excellent", "happy", "thanks", "thank", "love", "perfect", "bueno", "buena", "excelente", "gracias", "feliz", "perfecto" };
        static readonly HashSet<string> Negative = new HashSet<string> { "bad", "poor", "terrible", "angry", "late", "broken", "wrong", "hate", "malo", "mala", "terrible", "roto", "error", "queja", "tarde" };
        static readonly (Regex, string)[] EntityRules =
        {
            (new Regex(@"\b\d{1,4}[-/.]\d{1,2}[-/.]\d{1,4}\b"), "DATE"),
            (new Regex(@"[\w.+-]+@[\w-]+\.[\w.]+"), "OTHER"),
            (new Regex(@"(?<![\w.,/-])\d+(?:[.,]\d+)?\s?(?:€|\$|EUR|USD)?(?![\w/-])"), "QUANTITY"),
            (new Regex(@"\b[A-Z][a-zà-ÿ]+(?:\s+[A-Z][a-zà-ÿ]+)+\b"), "PERSON"),
        };

        static Reply SageMaker(string csv)
        {
            // prediction: the most frequent longer word of the posted text (the first line is the "TEXTO" header)
            var top = Words(string.Join("\n", csv.Split('\n').Skip(1))).Where(w => w.Length > 3).GroupBy(w => w).OrderByDescending(g => g.Count()).FirstOrDefault();
            return new Reply { Type = "text/csv", Body = Encoding.UTF8.GetBytes(top?.Key ?? "") };
        }

        // ---------------- generation (Bedrock, OpenAI, Gemini) ----------------
        /// <summary>The answer to a prompt: the fields it names, as JSON, from the "Name: value" lines of its text and of the OCR of its images; else the text.</summary>
        static string Answer(string prompt, List<byte[]> images)
        {
            string text = prompt ?? "";
            foreach (var img in images) text += "\n" + RunOcr(img).Text;
            var pairs = new List<KeyValuePair<string, string>>();
            foreach (Match mm in Regex.Matches(text, @"^[ \t]*([\p{L}][\p{L}\p{N} _.-]{0,40}?)[ \t]*[:=][ \t]*(\S[^\r\n]*?)[ \t]*$", RegexOptions.Multiline))
                pairs.Add(new KeyValuePair<string, string>(mm.Groups[1].Value.Trim(), mm.Groups[2].Value.Trim()));
            var named = new JObject();
            foreach (var p in pairs)
            {
                // a field counts as asked for when its name is written in the prompt besides its own "Name: value" line
                int hits = Regex.Matches(text, @"(?<![\p{L}\p{N}])" + Regex.Escape(p.Key) + @"(?![\p{L}\p{N}])", RegexOptions.IgnoreCase).Count;
                if (hits > 1 && named[p.Key] == null) named[p.Key] = p.Value;
            }
            if (named.Count > 0) return named.ToString(Formatting.None);
            return text.Trim();
        }

        /// <summary>
        /// Counts runs of letters and digits rather than a model tokenizer's tokens, so usage
        /// figures differ from a real service's.
        /// </summary>
        static int Tokens(string s) => Words(s).Count;

        static Reply Converse(JObject rq)
        {
            string prompt = ""; var images = new List<byte[]>();
            foreach (var msg in rq["messages"] ?? new JArray())
                foreach (var c in msg["content"] ?? new JArray())
                {
                    if (c["text"] != null) prompt += (prompt == "" ? "" : "\n") + (string)c["text"];
                    if (c.SelectToken("image.source.bytes") != null) images.Add(Bytes(c.SelectToken("image.source.bytes")));
                    // Only txt, csv, md and html documents are read, as UTF-8 text; pdf, doc,
                    // docx, xls and xlsx parts are dropped, whereas Bedrock reads them.
                    if (c.SelectToken("document.source.bytes") is JToken d && "txt,csv,md,html".Contains((string)c.SelectToken("document.format") ?? "-"))
                        prompt += "\n" + Encoding.UTF8.GetString(Bytes(d));
                }
            string answer = Answer(prompt, images);
            int ti = Tokens(prompt), to = Tokens(answer);
            return J(new JObject
            {
                ["output"] = new JObject { ["message"] = new JObject { ["role"] = "assistant", ["content"] = new JArray(new JObject { ["text"] = answer }) } },
                ["stopReason"] = "end_turn",
                ["usage"] = new JObject { ["inputTokens"] = ti, ["outputTokens"] = to, ["totalTokens"] = ti + to }
            });
        }

        static Reply Chat(JObject rq)
        {
            string prompt = ""; var images = new List<byte[]>();
            foreach (var msg in rq["messages"] ?? new JArray())
            {
                var c = msg["content"];
                if (c == null) continue;
                if (c.Type == JTokenType.String) { prompt += (prompt == "" ? "" : "\n") + (string)c; continue; }
                foreach (var part in c)
                {
                    if ((string)part["type"] == "text") prompt += (prompt == "" ? "" : "\n") + (string)part["text"];
                    string url = (string)part.SelectToken("image_url.url");
                    // Only data: URLs are decoded; an http image URL is skipped rather than
                    // fetched as OpenAI would.
                    if (url != null && url.StartsWith("data:")) images.Add(Convert.FromBase64String(url.Substring(url.IndexOf(',') + 1)));
                }
            }
            string answer = Answer(prompt, images);
            // Every choice carries the same answer, and completion_tokens is its word count times
            // n, so n 3 with a 5-word answer gives 15.
            int n = Math.Max(1, (int?)rq["n"] ?? 1), ti = Tokens(prompt), to = Tokens(answer) * n;
            return J(new JObject
            {
                ["id"] = "chatcmpl-" + Guid.NewGuid().ToString("N"), ["object"] = "chat.completion", ["model"] = rq["model"],
                ["choices"] = new JArray(Enumerable.Range(0, n).Select(i => new JObject { ["index"] = i, ["finish_reason"] = "stop", ["message"] = new JObject { ["role"] = "assistant", ["content"] = answer } })),
                ["usage"] = new JObject { ["prompt_tokens"] = ti, ["completion_tokens"] = to, ["total_tokens"] = ti + to }
            });
        }

        static Reply Gemini(JObject rq)
        {
            string prompt = ""; var images = new List<byte[]>();
            foreach (var c in rq["contents"] ?? new JArray())
                foreach (var part in c["parts"] ?? new JArray())
                {
                    if (part["text"] != null) prompt += (prompt == "" ? "" : "\n") + (string)part["text"];
                    var data = part["inline_data"] ?? part["inlineData"];
                    string mime = (string)(data?["mime_type"] ?? data?["mimeType"]) ?? "";
                    // Inline data that is neither image/ nor text/, such as application/pdf, is
                    // skipped, whereas Gemini reads it.
                    if (data != null && mime.StartsWith("image/")) images.Add(Bytes(data["data"]));
                    else if (data != null && mime.StartsWith("text/")) prompt += "\n" + Encoding.UTF8.GetString(Bytes(data["data"]));
                }
            string answer = Answer(prompt, images);
            return J(new JObject
            {
                ["candidates"] = new JArray(new JObject { ["content"] = new JObject { ["role"] = "model", ["parts"] = new JArray(new JObject { ["text"] = answer }) }, ["finishReason"] = "STOP" }),
                ["usageMetadata"] = new JObject { ["promptTokenCount"] = Tokens(prompt), ["candidatesTokenCount"] = Tokens(answer), ["totalTokenCount"] = Tokens(prompt) + Tokens(answer) }
            });
        }

        // ---------------- Google Vision, Azure Vision ----------------
        static JArray Vertices(int l, int t, int r, int b) => new JArray(new JObject { ["x"] = l, ["y"] = t }, new JObject { ["x"] = r, ["y"] = t }, new JObject { ["x"] = r, ["y"] = b }, new JObject { ["x"] = l, ["y"] = b });

        static Reply GoogleVision(JObject rq)
        {
            var responses = new JArray();
            foreach (var one in rq["requests"] ?? new JArray())
            {
                bool pdf = one["inputConfig"] != null;
                var o = RunOcr(Bytes(pdf ? one.SelectToken("inputConfig.content") : one.SelectToken("image.content")));
                string full = o.Text + (o.Lines.Count > 0 ? "\n" : "");
                var ann = new JArray(new JObject { ["locale"] = "en", ["description"] = full, ["boundingPoly"] = new JObject { ["vertices"] = Vertices(0, 0, o.Width, o.Height) } });
                foreach (var w in o.Lines.SelectMany(x => x)) ann.Add(new JObject { ["description"] = w.Text, ["boundingPoly"] = new JObject { ["vertices"] = Vertices(w.L, w.T, w.L + w.W, w.T + w.H) } });
                var fta = new JObject { ["text"] = full, ["pages"] = new JArray(new JObject { ["width"] = o.Width, ["height"] = o.Height }) };
                if (!pdf) responses.Add(new JObject { ["textAnnotations"] = ann, ["fullTextAnnotation"] = fta });
                else responses.Add(new JObject { ["responses"] = new JArray(new JObject { ["fullTextAnnotation"] = fta }), ["words"] = new JArray(ann.Select(a => new JObject { ["text"] = a["description"] })), ["totalPages"] = 1 });
            }
            return J(new JObject { ["responses"] = responses });
        }

        static Reply AzureVision(byte[] image)
        {
            var o = RunOcr(image);
            var words = new JArray(o.Lines.SelectMany(x => x).Select(w => new JObject
            {
                ["content"] = w.Text, ["confidence"] = w.Conf / 100,
                ["boundingBox"] = new JArray(w.L, w.T, w.L + w.W, w.T, w.L + w.W, w.T + w.H, w.L, w.T + w.H)
            }));
            return J(new JObject
            {
                ["modelVersion"] = "standin",
                ["readResult"] = new JObject
                {
                    ["content"] = o.Text, ["stringIndexType"] = "TextElements",
                    ["pages"] = new JArray(new JObject { ["height"] = o.Height, ["width"] = o.Width, ["angle"] = 0, ["pageNumber"] = 1, ["words"] = words })
                }
            });
        }

        // ---------------- sign-in, Graph mail, WhatsApp ----------------
        static Reply Token()
        {
            string t;
            // Any request to the token path gets a fresh token with no client, secret or scope
            // checked, and tokens are never removed, so expires_in is not enforced.
            lock (gate) { t = "standin." + Guid.NewGuid().ToString("N"); tokens.Add(t); }
            return J(new JObject { ["token_type"] = "Bearer", ["expires_in"] = 3600, ["ext_expires_in"] = 3600, ["access_token"] = t });
        }

        static Dictionary<string, List<JObject>> Box(string mailbox)
        {
            // A mailbox springs into being on first use with only Inbox, Sent Items and Drafts,
            // fewer folders than a real mailbox has.
            if (!mail.TryGetValue(mailbox, out var b)) mail[mailbox] = b = folderNames.Keys.ToDictionary(k => k, k => new List<JObject>());
            return b;
        }

        static Reply Graph(HttpListenerRequest req, string mailbox, string rest, byte[] body)
        {
            string auth = req.Headers["Authorization"] ?? "";
            lock (gate)
            {
                if (!auth.StartsWith("Bearer ") || !tokens.Contains(auth.Substring(7))) return Err(401, "InvalidAuthenticationToken");
                var box = Box(mailbox);
                Match m;
                if (rest == "/sendMail" && req.HttpMethod == "POST")
                {
                    var msg = (JObject)JObject.Parse(Encoding.UTF8.GetString(body))["message"];
                    var to = new[] { "toRecipients", "ccRecipients", "bccRecipients" }.SelectMany(k => (msg[k] as JArray ?? new JArray()).Select(x => ((string)x.SelectToken("emailAddress.address") ?? "").ToLowerInvariant())).Where(a => a != "").Distinct().ToList();
                    msg["from"] = new JObject { ["emailAddress"] = new JObject { ["address"] = mailbox } };
                    msg["receivedDateTime"] = DateTime.UtcNow.ToString("o");
                    box["sentitems"].Add(Copy(msg, true));
                    foreach (var a in to) Box(a)["inbox"].Add(Copy(msg, false));
                    return new Reply { Status = 202 };
                }
                if (rest == "/mailFolders" && req.HttpMethod == "GET")
                    return J(new JObject { ["value"] = new JArray(box.Select(f => new JObject { ["id"] = f.Key, ["displayName"] = folderNames[f.Key], ["totalItemCount"] = f.Value.Count, ["unreadItemCount"] = f.Value.Count(x => !(bool)x["isRead"]) })) });
                if ((m = Regex.Match(rest, @"^/mailFolders/([^/]+)/messages$")).Success && req.HttpMethod == "GET")
                {
                    if (!box.TryGetValue(m.Groups[1].Value.ToLowerInvariant(), out var list)) return Err(404, "ErrorItemNotFound");
                    IEnumerable<JObject> sel = list;
                    string filter = req.QueryString["$filter"] ?? "";
                    if (Regex.IsMatch(filter, @"isRead\s+ne\s+true|isRead\s+eq\s+false")) sel = sel.Where(x => !(bool)x["isRead"]);
                    if (int.TryParse(req.QueryString["top"] ?? req.QueryString["$top"], out int top)) sel = sel.Take(top);
                    return J(new JObject { ["value"] = new JArray(sel.Select(x => Summary(x))) });
                }
                var found = (m = Regex.Match(rest, @"^(?:/mailFolders/[^/]+)?/messages/([^/]+)(/.*)?$")).Success
                    ? box.Values.SelectMany(f => f.Select(x => new { f, x })).FirstOrDefault(p => (string)p.x["id"] == m.Groups[1].Value) : null;
                if (m.Success && found == null) return Err(404, "ErrorItemNotFound");
                if (m.Success && m.Groups[2].Value == "/$value" && req.HttpMethod == "GET")
                    return new Reply { Type = "text/plain", Body = Encoding.UTF8.GetBytes(Mime(found.x)) };
                if (m.Success && m.Groups[2].Value == "" && req.HttpMethod == "PATCH")
                {
                    foreach (var p in JObject.Parse(Encoding.UTF8.GetString(body)).Properties()) found.x[p.Name] = p.Value;
                    return J(Summary(found.x));
                }
                if (m.Success && m.Groups[2].Value == "" && req.HttpMethod == "DELETE") { found.f.Remove(found.x); return new Reply { Status = 204 }; }
                if (m.Success && m.Groups[2].Value == "" && req.HttpMethod == "GET") return J(Summary(found.x));
                if (m.Success && (m.Groups[2].Value == "/createReply" || m.Groups[2].Value == "/reply") && req.HttpMethod == "POST")
                {
                    var draft = Copy(new JObject { ["subject"] = "RE: " + found.x["subject"], ["body"] = new JObject { ["contentType"] = "Text", ["content"] = "" },
                        ["toRecipients"] = new JArray(new JObject { ["emailAddress"] = found.x["from"]?["emailAddress"] }), ["from"] = new JObject { ["emailAddress"] = new JObject { ["address"] = mailbox } } }, true);
                    // A /reply is only stored in this mailbox's Sent Items with an empty body: the
                    // request body is not read, and nothing reaches the original sender's inbox.
                    box[m.Groups[2].Value == "/reply" ? "sentitems" : "drafts"].Add(draft);
                    return m.Groups[2].Value == "/reply" ? new Reply { Status = 202 } : J(Summary(draft), 201);
                }
                return Err(400, "CloudStandIn Graph: not served " + req.HttpMethod + " " + rest);
            }
        }

        static JObject Copy(JObject msg, bool read)
        {
            var c = (JObject)msg.DeepClone();
            c["id"] = "AAMk" + Guid.NewGuid().ToString("N");
            c["isRead"] = read;
            return c;
        }

        static JObject Summary(JObject x)
        {
            var s = (JObject)x.DeepClone();
            foreach (var a in (s["attachments"] as JArray ?? new JArray())) a["contentBytes"]?.Parent?.Remove();
            s["hasAttachments"] = (x["attachments"] as JArray)?.Count > 0;
            return s;
        }

        /// <summary>The message as MIME text (RFC 5322), attachments as base64 parts.</summary>
        static string Mime(JObject x)
        {
            string Addr(string k) => string.Join(", ", (x[k] as JArray ?? new JArray()).Select(a => (string)a.SelectToken("emailAddress.address")));
            string Enc(string s) => "=?utf-8?B?" + Convert.ToBase64String(Encoding.UTF8.GetBytes(s ?? "")) + "?=";
            var sb = new StringBuilder();
            sb.Append("From: ").Append((string)x.SelectToken("from.emailAddress.address")).Append("\r\n");
            if (Addr("toRecipients") != "") sb.Append("To: ").Append(Addr("toRecipients")).Append("\r\n");
            if (Addr("ccRecipients") != "") sb.Append("Cc: ").Append(Addr("ccRecipients")).Append("\r\n");
            sb.Append("Subject: ").Append(Enc((string)x["subject"])).Append("\r\n");
            sb.Append("Date: ").Append(DateTime.Parse((string)x["receivedDateTime"] ?? DateTime.UtcNow.ToString("o")).ToUniversalTime().ToString("r")).Append("\r\n");
            sb.Append("Message-ID: <").Append((string)x["id"]).Append("@standin>\r\nMIME-Version: 1.0\r\n");
            string bodyType = (string)x.SelectToken("body.contentType") == "Text" ? "text/plain" : "text/html";
            string bodyPart = "Content-Type: " + bodyType + "; charset=utf-8\r\nContent-Transfer-Encoding: base64\r\n\r\n" + Convert.ToBase64String(Encoding.UTF8.GetBytes((string)x.SelectToken("body.content") ?? ""), Base64FormattingOptions.InsertLineBreaks) + "\r\n";
            var atts = x["attachments"] as JArray ?? new JArray();
            if (atts.Count == 0) return sb.Append(bodyPart).ToString();
            string bnd = "standin-" + Guid.NewGuid().ToString("N");
            sb.Append("Content-Type: multipart/mixed; boundary=\"").Append(bnd).Append("\"\r\n\r\n--").Append(bnd).Append("\r\n").Append(bodyPart);
            foreach (var a in atts)
                sb.Append("--").Append(bnd).Append("\r\nContent-Type: application/octet-stream; name=\"").Append((string)a["name"]).Append("\"\r\nContent-Disposition: attachment; filename=\"")
                  .Append((string)a["name"]).Append("\"\r\nContent-Transfer-Encoding: base64\r\n\r\n")
                  .Append(Convert.ToBase64String(Convert.FromBase64String((string)a["contentBytes"] ?? ""), Base64FormattingOptions.InsertLineBreaks)).Append("\r\n");
            return sb.Append("--").Append(bnd).Append("--\r\n").ToString();
        }

        static Reply WhatsApp(string phoneId, JObject rq)
        {
            string to = (string)rq["to"];
            // Checks only messaging_product and the shape of "to"; the phone id and Authorization
            // header are not checked and nothing is sent, whereas the Cloud API requires a valid
            // access token.
            if ((string)rq["messaging_product"] != "whatsapp" || string.IsNullOrEmpty(to) || !Regex.IsMatch(to, @"^\+?\d{6,15}$"))
                return J(new JObject { ["error"] = new JObject { ["message"] = "(#100) Invalid parameter", ["type"] = "OAuthException", ["code"] = 100 } }, 400);
            string id = "wamid." + Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd('=');
            return J(new JObject
            {
                ["messaging_product"] = "whatsapp",
                ["contacts"] = new JArray(new JObject { ["input"] = to, ["wa_id"] = to.TrimStart('+') }),
                ["messages"] = new JArray(new JObject { ["id"] = id })
            });
        }
    }
}
