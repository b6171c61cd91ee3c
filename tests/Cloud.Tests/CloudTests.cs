/*
 * Integration tests that start the CloudStandIn executable under Mono, point the library's
 * settings and SecFiles at it, and then call the AWS, OpenAI, Google, Azure, Graph mail, REST and
 * WhatsApp client methods against it. CloudEnv is an xUnit collection fixture: every class marked
 * [Collection("cloud")] shares one instance, so the server starts once, the root folder and
 * environment variables are set once, and the process is stopped in Dispose after the last of
 * those tests. OCR tests draw a PNG page with Page, have a client write a recognition file, and
 * read it back with Load and Text to check the lines, their order and their boxes. Mail tests send
 * through one call and then list, download or reply through others, so each test depends on what
 * its own earlier calls left in the server's mailbox.
 */
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Xml.Serialization;
using DraviVo;
using Functions;
using Functions.Security;
using Newtonsoft.Json.Linq;
using Xunit;

// ckConfig (root folder, settings, cost counters) is process-wide: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cloud.Tests
{
    /// <summary>
    /// The cloud stand-in (stubs/CloudStandIn, mono CloudStandIn.exe port) on a free loopback port, and a root folder whose
    /// SecFiles and settings point every client at it.
    /// </summary>
    public sealed class CloudEnv : IDisposable
    {
        /// <summary>
        /// Root is a new temp folder for each fixture; Url is the plain HTTP base of the server;
        /// Work, under Root, receives the generated images and the clients' output files.
        /// </summary>
        public readonly string Root, Url, Work;
        /// <summary>
        /// Kept so Dispose can stop the server.
        /// </summary>
        readonly Process proc;

        public CloudEnv()
        {
            // Two ports: the first serves every HTTP endpoint in Url, and the second is the HTTPS
            // port used only by the sign-in URL in GeneralStartupConfigs.
            int port = FreePort(), tls = FreePort();
            Url = "http://127.0.0.1:" + port;
            Root = Path.Combine(Path.GetTempPath(), "cloud-tests-" + Guid.NewGuid().ToString("N"));
            // Resolved against the test output directory, so the executable must sit two folders
            // above it under CloudStandIn.
            string exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../CloudStandIn/CloudStandIn.exe"));
            // the stand-in keeps its TLS certificate, and this test process its trusted roots, under a config folder of the test's own
            string config = Path.Combine(Root, "config");
            // Set before Process.Start so the child inherits it; the certificate read below is
            // looked up under this same folder.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config);
            // The arguments are the quoted executable path, the HTTP port, then the TLS port.
            // Output is redirected so the constructor can wait for the startup line.
            proc = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + port + " " + tls) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            // ReadLine blocks until the server prints its first line; start counts as done only if
            // that line contains "listening", and otherwise stderr is read into the exception.
            string line = proc.StandardOutput.ReadLine();
            if (line == null || !line.Contains("listening")) throw new Exception("stand-in did not start: " + proc.StandardError.ReadToEnd());
            // Mono here trusts the stand-in's self-signed certificate, as a site trusts its sign-in server's
            string pem = Path.Combine(Root, "standin.pem");
            // Wraps the DER bytes that Mono's HttpListener stored for the TLS port in PEM armour
            // (Base64 with line breaks) so cert-sync can import them.
            File.WriteAllText(pem, "-----BEGIN CERTIFICATE-----\n" + Convert.ToBase64String(File.ReadAllBytes(Path.Combine(config, ".mono", "httplistener", tls + ".cer")), Base64FormattingOptions.InsertLineBreaks) + "\n-----END CERTIFICATE-----\n");
            // stdout is read to the end before WaitForExit, so a filled pipe cannot keep cert-sync
            // from exiting.
            using (var sync = Process.Start(new ProcessStartInfo("cert-sync", "--quiet --user \"" + pem + "\"") { UseShellExecute = false, RedirectStandardOutput = true })) { sync.StandardOutput.ReadToEnd(); sync.WaitForExit(); }

            Work = Path.Combine(Root, "work");
            Directory.CreateDirectory(Path.Combine(Root, "key"));
            Directory.CreateDirectory(Work);
            // The master key path points into the key folder created just above, inside this run's
            // Root.
            Environment.SetEnvironmentVariable("DRALANEX_MASTERKEY_PATH", Path.Combine(Root, "key", "master.dpapi"));
            // AWS_ENDPOINT_URL is the AWS SDK's environment override for every service endpoint,
            // so all AWS calls in these tests go to Url.
            Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL", Url);
            // GeneralStartupConfigs is a pipe-separated list of Key=Value settings: Graph goes to
            // the plain HTTP URL and sign-in goes to the HTTPS port whose certificate was just
            // trusted.
            ckConfig.oDralanexConfig = new ThDralanexConfig { GeneralWorkingPath = Root, GeneralStartupConfigs = "AzureGraphUrl=" + Url + "|AzureLoginUrl=https://127.0.0.1:" + tls };
            string err = "";
            // Must succeed before any SecFile is saved, since the SecFiles folder used below lives
            // under Root.
            if (!ckConfig.RootPathSet(Root, ref err)) throw new Exception(err);

            // the SecFiles a site would keep, each pointing at the stand-in
            if (!new SecFileAmazon().saveConfig("aws", "AKIDSTANDIN", "secret", "eu-west-1")) throw new Exception("SecFile Amazon");
            // The OpenAI base URL ends in /v1, so the client's paths are appended to it.
            if (!new SecFileOpenAi().saveConfig("openai", "sk-standin", Url + "/v1", ref err)) throw new Exception(err);
            // Each call saves an API SecFile with one endpoint URL and one header name and value.
            Api("googleVision", Url + "/v1/images:annotate", "x-goog-api-key", "gkey");
            // Written after the SecFile of the same name, with a JSON body that holds only a
            // service-account type.
            File.WriteAllText(Path.Combine(Root, "SecFiles", "API", "googleVision.json"), "{\"type\":\"service_account\"}");
            Api("GoogleAi", Url + "/v1beta/models/", "Authorization", "gkey");
            Api("azureVision", Url + "/computervision/imageanalysis:analyze?features=read&api-version=2023-10-01", "Ocp-Apim-Subscription-Key", "akey");
            Api("whatsapp", Url + "/v19.0/1234567890/messages", "Authorization", "Bearer wtoken");
            // Only this SecFile carries a stored JSON body, which the REST test expects to be sent
            // on POST and left out on GET.
            Api("orders", Url + "/rest/orders", "X-Api-Key", "k-123", "{\"status\":\"new\"}");
            // An Azure SecFile for the client-credentials flow in tenant1; the empty strings leave
            // the remaining fields blank.
            if (!new SecFileAzure().saveConfig("azure", "AcquireTokenForClient", "tenant1", "app-1", "app-secret", "", "", "", ref err)) throw new Exception(err);
        }

        /// <summary>
        /// Binding port 0 lets the OS choose a free loopback port; the listener is stopped at once
        /// so the server can bind the same number.
        /// </summary>
        static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start(); int port = ((IPEndPoint)l.LocalEndpoint).Port; l.Stop();
            return port;
        }

        /// <summary>
        /// Any save failure throws with the library's error text, which fails the whole fixture.
        /// </summary>
        void Api(string name, string url, string header, string value, string json = "")
        {
            string err = "";
            if (!new SecFileAPI().saveConfig(name, url, new List<SecFileAPI.headersBase> { new SecFileAPI.headersBase { key = header, value = value } }, json, ref err))
                throw new Exception(err);
        }

        /// <summary>A small PNG with two printed lines, as a scanned page would hold them.</summary>
        public string Page(params string[] lines)
        {
            // Height grows by 70 pixels a line plus an 80 margin, so two lines give a 700 by 220
            // page; the file name is random, so pages never collide in Work.
            string file = Path.Combine(Work, Guid.NewGuid().ToString("N") + ".png");
            using (var bmp = new Bitmap(700, 80 + 70 * lines.Length))
            using (var g = Graphics.FromImage(bmp))
            using (var font = new Font("DejaVu Sans", 26))
            {
                g.Clear(Color.White);
                for (int i = 0; i < lines.Length; i++) g.DrawString(lines[i], font, Brushes.Black, 30, 40 + 70 * i);
                bmp.Save(file, System.Drawing.Imaging.ImageFormat.Png);
            }
            return file;
        }

        /// <summary>
        /// Reads back a recognition file written by a client as XML of CkRecoPage.
        /// </summary>
        public static CkRecoPage Load(string file)
        {
            using var r = File.OpenRead(file);
            return (CkRecoPage)new XmlSerializer(typeof(CkRecoPage)).Deserialize(r);
        }

        /// <summary>
        /// Words of a line are joined by spaces and lines by newlines; Cast throws if any word is
        /// not a CkRecoWord.
        /// </summary>
        public static string Text(CkRecoPage p) => string.Join("\n", p.PageLines.Select(l => string.Join(" ", l.Words.Cast<CkRecoWord>().Select(w => w.ReadString))));

        public void Dispose()
        {
            // Stops the server only if it is still running, then waits for it to exit.
            if (!proc.HasExited) { proc.Kill(); proc.WaitForExit(); }
        }
    }

    /// <summary>
    /// Binds the name "cloud" to CloudEnv: xUnit creates one CloudEnv for all classes in that
    /// collection and disposes it after their last test.
    /// </summary>
    [CollectionDefinition("cloud")] public class CloudCollection : ICollectionFixture<CloudEnv> { }

    /// <summary>
    /// AWS calls reach the server through AWS_ENDPOINT_URL, using the "aws" SecFile saved by the
    /// fixture.
    /// </summary>
    [Collection("cloud")]
    public class AwsTests
    {
        readonly CloudEnv env;
        public AwsTests(CloudEnv env) => this.env = env;

        [Fact]
        public void Textract_reads_the_page_into_a_recognition_file()
        {
            string img = env.Page("Invoice: A-1734", "Total: 99.50 EUR"), outFile = Path.Combine(env.Work, "textract.cap");
            // GetAwaiter().GetResult() waits synchronously, so an exception thrown by the call
            // surfaces unwrapped.
            var r = ckAWS.TextractDetect(img, "", true, outFile, "aws").GetAwaiter().GetResult();
            Assert.True(r.Success, r.Error);
            var page = CloudEnv.Load(outFile);
            // Page drew two lines, so the recognition file must hold exactly two.
            Assert.Equal(2, page.PageLines.Count);
            Assert.Contains("A-1734", CloudEnv.Text(page));
            // With text drawn at x 30 on a 700-pixel page, the first word's left is about 30/700 ×
            // 10000 ≈ 430, inside the checked range.
            var first = (CkRecoWord)page.PageLines[0].Words[0];
            Assert.InRange(first.Left, 1, 2000);     // positions as parts of 10000 of the page
        }

        [Fact]
        public void Rekognition_labels_text_and_Comprehend_reads_sentiment_and_entities()
        {
            string outFile = Path.Combine(env.Work, "labels.cap");
            // Only success is checked for the label results written to outFile.
            var labels = ckAWS.RekognitionDetectLabels(env.Page("Hello World"), true, outFile, "aws").GetAwaiter().GetResult();
            Assert.True(labels.Success, labels.Error);

            string sentiment = "", err = "";
            // Results come back through the ref arguments, and the error text is the assertion
            // message.
            Assert.True(ckAWS.ComprehendDetectSentimentSync("Great service, thanks a lot", "en", "aws", ref sentiment, ref err), err);
            Assert.Equal("POSITIVE", sentiment);

            var results = new List<alreTra.ExtractionResult>();
            // The entities found are appended to results, which must not stay empty.
            Assert.True(ckAWS.ComprehendDetectEntitiesSync("Invoice of 12/03/2024 for John Smith", "en", "aws", "", ref results, ref err), err);
            Assert.NotEmpty(results);
        }

        /// <summary>A black-and-white page kept without a PDF, read with the field mode AmazonRekognitionLabels: its own image is sent.</summary>
        [Fact]
        public void Rekognition_labels_a_1bpp_page_without_a_PDF_from_its_image()
        {
            // PNG data copied to this name; PageCompression below marks the page as 1 bit per
            // pixel.
            string image = Path.Combine(env.Work, "BW1_ORIGINAL.TIF");
            File.Copy(env.Page("Hello World"), image, true);
            // ExtractData takes no SecFile name, so the default Amazon SecFile on the shared
            // config is set; it is not reset afterwards.
            ckConfig.oDralanexConfig.AmazonDefaultSecFile = "aws";
            var page = new ThDocumentPage { PagePhysicalID = "BW1", PagePath = image, PageCompression = "Format1bppIndexed" };
            string cleaned = "", raw = "", err = "";
            Assert.True(page.ExtractData("AmazonRekognitionLabels", "", "", ref cleaned, ref raw, ref err), err);
            // The raw answer must contain the label "Text" for the page's printed words.
            Assert.Contains("Text", raw);
        }

        [Fact]
        public void Comprehend_and_SageMaker_classify_the_text()
        {
            var label = new prireVia.ML.DralanexPredictionLabeled(); string err = "", prediction = "";
            // Uses the classifier endpoint ARN and fills the label through ref; its
            // CLASSIFICATION_ID carries the class.
            Assert.True(ckAWS.ComprehendClassifySync("invoice number 17, invoice total 20", "arn:aws:comprehend:eu-west-1:1:document-classifier-endpoint/docs", "aws", ref label, ref err), err);
            Assert.Equal("INVOICE", label.CLASSIFICATION_ID);
            // Calls a SageMaker endpoint by name and returns the predicted class as text.
            Assert.True(ckAWS.SageMakerClassifySync("receipt, receipt and total", "docs-endpoint", "aws", ref prediction, ref err), err);
            Assert.Equal("receipt", prediction);
        }

        [Fact]
        public void Missing_Amazon_SecFile_is_refused_before_any_call()
        {
            // "nosuch" was never saved by the fixture, so the call must fail with a "not found"
            // error.
            var r = ckAWS.TextractDetect(env.Page("x"), "", false, "", "nosuch").GetAwaiter().GetResult();
            Assert.False(r.Success);
            Assert.Contains("not found", r.Error);
        }

        [Fact]
        public void Bedrock_lists_models_and_converse_extracts_the_fields_asked_for()
        {
            // Only success of the model listing is checked.
            var models = ckAwsBedrock.ListFoundationModelsAsync("aws").GetAwaiter().GetResult();
            Assert.True(models.Success, models.Error);

            // The prompt asks for two of three fields, so the reply JSON must hold exactly those
            // two values and no Customer key.
            var r = ckAwsBedrock.Converse("aws", "standin-text-1", "Return InvoiceNumber and Total as JSON.\nInvoiceNumber: F-2024-17\nTotal: 1,250.00\nCustomer: ACME", null, 500);
            Assert.True(r.Success, r.Error);
            var jo = JObject.Parse(r.TextResult);
            Assert.Equal("F-2024-17", (string)jo["InvoiceNumber"]);
            Assert.Equal("1,250.00", (string)jo["Total"]);
            Assert.Null(jo["Customer"]);
            // The result reports a positive prompt-token count.
            Assert.True(r.tokenPrompt > 0);
        }
    }

    /// <summary>
    /// OpenAI, Google and Azure clients, each reaching the server through the URL saved in its
    /// SecFile.
    /// </summary>
    [Collection("cloud")]
    public class AiAndOcrTests
    {
        readonly CloudEnv env;
        public AiAndOcrTests(CloudEnv env) => this.env = env;

        [Fact]
        public void OpenAI_prompt_with_an_image_answers_from_the_image_text()
        {
            var names = new List<string>(); string err = "";
            // Model names are listed from the SecFile's endpoint; the first one is then used for
            // the prompt.
            Assert.True(ckOpenAI.GetModels("openai", ref names, ref err), err);
            Assert.NotEmpty(names);

            string img = env.Page("Invoice: A-1734", "Total: 99.50 EUR");
            // The page image is passed in the image list, and the answer is parsed as JSON with a
            // Total key.
            var r = ckOpenAI.ApiPrompt("openai", names[0], "Give the Total as JSON.", new List<string> { img }, 1, 300, 0, 0, 0);
            Assert.True(r.Success, r.Error);
            Assert.Equal("99.50 EUR", (string)JObject.Parse(r.TextResult)["Total"]);
        }

        [Fact]
        public void Google_Vision_reads_the_page_and_Gemini_answers()
        {
            string outFile = Path.Combine(env.Work, "google.cap");
            // The true flag asks for outFile to be written, which Load reads next.
            var r = ckGoogle.readText(env.Page("Parcel: 6021-XZ", "Weight: 12.5 kg"), "", true, outFile, "googleVision");
            Assert.True(r.Success, r.Error);
            var page = CloudEnv.Load(outFile);
            // each line once, in order, with its box
            Assert.Equal("Parcel: 6021-XZ\nWeight: 12.5 kg", CloudEnv.Text(page));
            // The first line must sit above the second, and the second must have a width.
            Assert.True(page.PageLines[0].Top < page.PageLines[1].Top && page.PageLines[1].Width > 0);

            var names = new List<string>(); string err = "";
            // Only success of the model listing is checked before the prompt.
            Assert.True(ckGoogle.GetGoogleAiModelNames("GoogleAi", ref names, ref err), err);
            // The answer must be JSON whose Date equals the value in the prompt.
            var g = ckGoogle.promptGoogleAiStudio("GoogleAi", "What is the Date?\nDate: 2024-03-12\nPlace: Madrid", null, "standin-text-1");
            Assert.True(g.Success, g.Error);
            Assert.Equal("2024-03-12", (string)JObject.Parse(g.TextResult)["Date"]);
        }

        [Fact]
        public void Azure_Vision_reads_the_page_into_a_recognition_file()
        {
            string outFile = Path.Combine(env.Work, "azure.cap");
            // Unlike the AWS and Google calls, this method takes the SecFile name first and the
            // image third.
            var r = ckAzure.CognitiveServiceComputerVision("azureVision", "", env.Page("Parcel: 6021-XZ", "Weight: 12.5 kg"), true, outFile).GetAwaiter().GetResult();
            Assert.True(r.Success, r.Error);
            var page = CloudEnv.Load(outFile);
            // each line once, in order, with its words' boxes
            Assert.Equal("Parcel: 6021-XZ\nWeight: 12.5 kg", CloudEnv.Text(page));
            Assert.True(page.PageLines[0].Top < page.PageLines[1].Top && page.PageLines[1].Width > 0);
            // Every word in every line must have a box with positive width and height.
            Assert.All(page.PageLines.SelectMany(l => l.Words.Cast<CkRecoWord>()), w => Assert.True(w.Width > 0 && w.Height > 0));
        }
    }

    /// <summary>
    /// Mail goes through Graph endpoints with bearer tokens; REST and WhatsApp calls go through API
    /// SecFiles.
    /// </summary>
    [Collection("cloud")]
    public class MessagingTests
    {
        readonly CloudEnv env;
        public MessagingTests(CloudEnv env) => this.env = env;

        /// <summary>An access token from the stand-in's sign-in endpoint (client-credentials grant, as MSAL posts it).</summary>
        string Token()
        {
            // Posts a form-encoded client-credentials request to tenant1's token endpoint and
            // returns the access_token field of the JSON reply.
            using var wc = new WebClient();
            wc.Headers[HttpRequestHeader.ContentType] = "application/x-www-form-urlencoded";
            return (string)JObject.Parse(wc.UploadString(env.Url + "/tenant1/oauth2/v2.0/token", "client_id=app&client_secret=s&grant_type=client_credentials&scope=https%3A%2F%2Fgraph.microsoft.com%2F.default"))["access_token"];
        }

        [Fact]
        public void Graph_mail_sent_is_listed_unread_and_downloaded_by_the_recipient()
        {
            string token = Token(), resp = "", err = "";
            string att = Path.Combine(env.Work, "note.txt");
            File.WriteAllText(att, "attached text");
            // The file at att is sent as an attachment; "HTML" is the body type.
            Assert.True(ckAzure.MailSend(token, "sender@example.test", "Batch 42 published", "<p>done</p>", "ops@example.test", "", "", att, "HTML", ref resp, ref err), err);

            var folders = new Dictionary<string, string>();
            Assert.True(ckAzure.MailGetFolders(token, "ops@example.test", folders, ref resp, ref err), err);
            // MailGetFolders fills id to display name; Single requires exactly one folder named
            // Inbox.
            string inbox = folders.Single(f => f.Value == "Inbox").Key;
            var ids = new List<string>();
            Assert.True(ckAzure.MailGetUnread(token, "ops@example.test", inbox, 10, ids, ref resp, ref err), err);
            // Each sending test writes to a recipient of its own, so exactly one unread message is
            // expected here.
            Assert.Single(ids);
            Assert.True(ckAzure.MailDownload(token, "ops@example.test", ids[0], env.Work, ref resp, ref err), err);
            // MailDownload saves each message as its id plus ".eml" in the given folder.
            string eml = File.ReadAllText(Path.Combine(env.Work, ids[0] + ".eml"));
            Assert.Contains("note.txt", eml);
            Assert.Contains("sender@example.test", eml);
        }

        [Fact]
        public void Graph_reply_draft_gets_the_reply_body_and_the_original_mail_keeps_its_own()
        {
            string token = Token(), resp = "", err = "";
            Assert.True(ckAzure.MailSend(token, "client@example.test", "Order 7", "<p>order</p>", "orders@example.test", "", "", "", "HTML", ref resp, ref err), err);
            var folders = new Dictionary<string, string>();
            Assert.True(ckAzure.MailGetFolders(token, "orders@example.test", folders, ref resp, ref err), err);
            string inbox = folders.Single(f => f.Value == "Inbox").Key;
            var ids = new List<string>();
            Assert.True(ckAzure.MailGetUnread(token, "orders@example.test", inbox, 10, ids, ref resp, ref err), err);
            // Creates a reply draft to the unread message with the given body.
            Assert.True(ckAzure.MailReplyDraft(token, "orders@example.test", inbox, ids[0], "<p>received</p>", ref resp, ref err), err);

            // Reads the mailbox directly from Graph with the same token, so the check does not
            // pass through the library.
            JObject Get(string path) { using var wc = new WebClient(); wc.Headers[HttpRequestHeader.Authorization] = "Bearer " + token; return JObject.Parse(wc.DownloadString(env.Url + "/v1.0/users/orders@example.test" + path)); }
            Assert.Equal("<p>received</p>", (string)Get("/mailFolders/drafts/messages")["value"].Single().SelectToken("body.Content"));
            // The original message's body must still be the one it was sent with.
            Assert.Equal("<p>order</p>", (string)Get("/messages/" + ids[0]).SelectToken("body.content"));
        }

        [Fact]
        public void Graph_mail_with_an_Azure_SecFile_signs_in_through_MSAL()
        {
            string resp = "", err = "";
            // Signs in with the "azure" SecFile and keeps the token it gets for later calls.
            Assert.True(ckAzure.MailSendWithSecFile("azure", "robot@example.test", "Signed in", "hello", "desk@example.test", "", "", "", "Text", ref resp, ref err), err);
            var folders = new Dictionary<string, string>();
            // This overload takes the SecFile name instead of a token.
            Assert.True(ckAzure.MailGetFolders("azure", "desk@example.test", folders, ref err), err);
            var ids = new List<string>();
            string token = "";
            Assert.True(ckAzure.GetCredentials("azure", ref token, ref err), err);    // the cached token
            // The cached token must open the same mailbox the SecFile send wrote to.
            Assert.True(ckAzure.MailGetUnread(token, "desk@example.test", folders.Single(f => f.Value == "Inbox").Key, 10, ids, ref resp, ref err), err);
            Assert.Single(ids);
        }

        [Fact]
        public void Graph_mail_with_an_Azure_SecFile_signs_in_again_once_the_cached_token_has_expired()
        {
            string resp = "", err = "";
            // A second SecFile, so the expired entry below does not replace the token cached for
            // "azure".
            Assert.True(new SecFileAzure().saveConfig("azure2", "AcquireTokenForClient", "tenant1", "app-1", "app-secret", "", "", "", ref err), err);
            var expired = DateTimeOffset.UtcNow.AddSeconds(-30);     // Graph refuses it, as it refuses any token past its expiry
            // Seeds the cache for "azure2" with a token that expired 30 seconds ago; the send
            // below can only succeed if a new token is acquired.
            ckAzure.TokenAdd(new Microsoft.Identity.Client.AuthenticationResult("standin.expired", false, "", expired, expired, "tenant1", null, "", new[] { "https://graph.microsoft.com/.default" }, Guid.NewGuid()), "azure2");
            Assert.True(ckAzure.MailSendWithSecFile("azure2", "robot@example.test", "Signed in again", "hello", "desk2@example.test", "", "", "", "Text", ref resp, ref err), err);
        }

        [Fact]
        public void Rest_call_takes_url_headers_and_stored_body_from_the_API_SecFile()
        {
            string resp = "", err = "";
            // The server echoes the request's path, headers and body as JSON, so the response
            // shows what the SecFile put into the call.
            Assert.True(ckServices.ServiceManager.RestEngineExecuteSecFileAPI("orders", "", "", "", "POST", null, "", "", 30, ref resp, ref err), err);
            var echo = JObject.Parse(resp);
            Assert.Equal("/rest/orders", (string)echo["path"]);
            Assert.Equal("k-123", (string)echo["headers"]["X-Api-Key"]);
            Assert.Equal("{\"status\":\"new\"}", (string)echo["body"]);

            Assert.True(ckServices.ServiceManager.RestEngineExecuteSecFileAPI("orders", "", "", "", "GET", null, "", "", 30, ref resp, ref err), err);
            Assert.Equal("", (string)JObject.Parse(resp)["body"]);     // GET never carries the stored body
        }

        [Fact]
        public void Graph_refuses_a_token_it_did_not_issue()
        {
            string resp = "", err = "";
            // "forged" is passed where a token is expected, so listing the folders must fail.
            Assert.False(ckAzure.MailGetFolders("forged", "ops@example.test", new Dictionary<string, string>(), ref resp, ref err));
        }

        [Fact]
        public void WhatsApp_message_gets_a_message_id_and_a_bad_number_is_refused()
        {
            // The Object of a successful result is the message id, which starts with "wamid.".
            var r = ckMeta.WhatsAppSendMessage("whatsapp", "34600111222", "Your document is ready").GetAwaiter().GetResult();
            Assert.True(r.Success, r.Error);
            Assert.StartsWith("wamid.", (string)r.Object);

            // A recipient that is not a phone number must give a failed result.
            var bad = ckMeta.WhatsAppSendMessage("whatsapp", "not-a-number", "x").GetAwaiter().GetResult();
            Assert.False(bad.Success);
        }
    }
}
