using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;

namespace Functions.Security
{
    /// <summary>Archivo seguro de la API key de OpenAI.</summary>
    [Serializable()] //to serialize by Json
    [SupportedOSPlatform("windows")]
    public class SecFileOpenAi : ISecFileTestable
    {
        //folder name
        private const string Folder = "OpenAI";

        //origen de los secretos del archivo
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        /// <summary>Endpoint por defecto (api.openai.com).</summary>
        public const string DefaultEndpoint = "https://api.openai.com/v1/completions";

        public string keyClass { get; set; }

        /// <summary>API key protegida (o legacy sin proteger, que se migra al leerla).</summary>
        public string secretKey { get; set; }

        public string endpoint { get; set; }

        /// <summary>Endpoint efectivo (el guardado o el default si viene vacío).</summary>
        [Newtonsoft.Json.JsonIgnore]
        public string EndpointEffective => string.IsNullOrWhiteSpace(endpoint) ? DefaultEndpoint : endpoint.Trim();

        /// <summary>API key descifrada (no se serializa).</summary>
        [Newtonsoft.Json.JsonIgnore]
        public string SecretKeyDecrypted => Secrets.Decrypt(secretKey, Security.SecretOrigin.SecFileCbc, "OpenAI.secretKey");

        #region TestMetodosConnecionAI
        /// <summary>
        /// Deriva la URL para probar la credencial. El objetivo es verificar la KEY
        /// pegándole a un endpoint que NO genere cargo: GET /models sobre la misma
        /// base del endpoint configurado (a diferencia de completions, que se cobra por token).
        /// </summary>
        internal static (string url, bool esModels) NormalizeModelsUrl(string endpoint)
        {
            // A blank endpoint falls back to the default; trailing slashes are removed so the
            // suffix checks below match.
            string baseUrl = (string.IsNullOrWhiteSpace(endpoint) ? DefaultEndpoint : endpoint!.Trim())
                .TrimEnd('/');

            if (baseUrl.EndsWith("/models", StringComparison.OrdinalIgnoreCase))
                return (baseUrl, true);

            int idx = baseUrl.IndexOf("/v1/", StringComparison.OrdinalIgnoreCase);
            if (idx >= 0)
                return (baseUrl.Substring(0, idx + 3) + "/models", true); // .../v1/models

            if (baseUrl.EndsWith("/v1", StringComparison.OrdinalIgnoreCase))
                return (baseUrl + "/models", true);

            // With no /v1 segment, the configured URL itself is queried; esModels false lets the
            // test treat 404 or 405 as a warning instead of a failure.
            return (baseUrl, false); // no se reconoce el endpoint: se hace un GET igual
        }
        #endregion

        //Create subdirectory if it already doesn't exist
        public void createDirs()
        {
            SecFileFunctions.createDirs(Folder);
        }

        //Get list of file names that are in the folder.
        public List<String> getList()
        {
            return SecFileFunctions.getList(Folder);
        }

        //to save in ".dat" file all data
        public Boolean saveConfig(string secFileName, string SecretKey, string Endpoint, ref string ErrMsg)
        {
            SecFileKeyClass keyClassEnum = SecFileFunctions.ParseKeyClass(keyClass);
            // keyClass must be set before this call, since it picks how the key is protected.
            secretKey = SecFileFunctions.ProtectIfNeeded(SecretKey, "OpenAI.secretKey", keyClassEnum);
            endpoint = Endpoint;
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref ErrMsg);
        }

        //Retrieve object data
        public Boolean getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                if (!SecFileFunctions.TryLoadFile(Folder, secFileName, out SecFileOpenAi? loaded, generateLogs))
                {
                    return false;
                }

                // Resolving the marker from the stored key keeps older files without keyClass
                // readable.
                keyClass = SecFileFunctions.ResolveKeyClassMarker(loaded!.keyClass, loaded.secretKey);

                SecFileKeyClass keyClassEnum = SecFileFunctions.ParseKeyClass(keyClass);
                string secretKey = loaded.secretKey;
                string endpoint = loaded.endpoint;

                bool migrated = false;
                // migrated becomes true only when the stored key was not yet protected, which is
                // what triggers the rewrite below.
                secretKey = SecFileFunctions.ProtectIfNeeded(secretKey, ref migrated, "OpenAI.secretKey", keyClassEnum);

                // Set values (los accesores decriptados leen de acá).
                this.secretKey = secretKey;
                this.endpoint = endpoint;

                // Migración transparente legacy: reescribe el .sec protegido y de forma atómica
                if (migrated)
                {
                    string saveErr = "";
                    // SaveAtomic serializes this instance, so the protected key must already be
                    // assigned; a failed save is logged and the load still succeeds.
                    bool saved = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref saveErr);
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, saved, saveErr,
                        "la API key estaba SIN PROTEGER");
                }

                return true;
            }
            catch (Exception ex)
            {
                if (generateLogs)
                    SecurityLog.LogException("SecFiles", ex, Folder + "/" + secFileName);
                return false;
            }
        }

        public bool checkEncriptAll()
        {
            // Verification is done by loading each file, so unprotected keys are migrated as a
            // side effect.
            return SecFileFunctions.VerifyAll(Folder, s => this.getObject(s));
        }

        #region ISecFileTestable
        public string TestDisplayName => Folder;

        public IReadOnlyList<string> DescribeTest() => new[]
        {
            "Descifrar la API key",
            "GET /models con la key (no consume tokens ni genera cargo)"
        };

        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            SecFileTestBuilder t = new SecFileTestBuilder(ctx, TestDisplayName);
            string key = "";
            string url = "";
            bool esModels = false;

            t.StepSync("Descifrar la API key", () =>
            {
                // An empty key fails this step before any HTTP request, so no unauthenticated call
                // is made.
                key = SecretKeyDecrypted ?? "";
                // Redaction is set before the key goes into the Authorization header or any later
                // message.
                t.Redact(key);
                if (key.Length == 0)
                    throw new InvalidOperationException("Falta la API key.");

                // The URL is derived in this step so the next step only runs with both key and URL
                // ready.
                var (u, m) = NormalizeModelsUrl(endpoint);
                url = u;
                esModels = m;
            }, ct, false);

            await t.StepInfo("Consultar modelos", async c =>
            {
                using var req = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Get, url);
                req.Headers.TryAddWithoutValidation("Authorization", $"Bearer {key}");

                // Only headers are read; the status code is all the test needs, and the body is
                // released with the response.
                using var resp = await ctx.Http.SendAsync(
                    req, System.Net.Http.HttpCompletionOption.ResponseHeadersRead, c).ConfigureAwait(false);

                if (resp.IsSuccessStatusCode)
                    return (SecFileTestSeverity.Ok, $"HTTP {(int)resp.StatusCode}. La key es válida.");

                if (resp.StatusCode == HttpStatusCode.Unauthorized)
                    throw new InvalidOperationException("HTTP 401: la API key fue rechazada.");

                // 429 shows the key was accepted, so it is a warning instead of a failure.
                if (resp.StatusCode == (HttpStatusCode)429 /* net48: no TooManyRequests */)
                    return (SecFileTestSeverity.Warning,
                        "HTTP 429: la key es válida pero está limitada por cuota.");

                // No es un rechazo de la credencial, así que no se puede afirmar
                // que funciona: /models no existe en ciertos endpoints (p.ej. vLLM).
                if (!esModels && (resp.StatusCode == HttpStatusCode.NotFound ||
                                  resp.StatusCode == HttpStatusCode.MethodNotAllowed))
                    return (SecFileTestSeverity.Warning,
                        $"La credencial no fue rechazada, pero este endpoint no expone /models " +
                        $"y no se pudo verificar del todo (HTTP {(int)resp.StatusCode}).");

                // Any other status, including 404 or 405 on a recognized /models URL, fails the
                // test with the status and reason.
                throw new InvalidOperationException($"HTTP {(int)resp.StatusCode} {resp.ReasonPhrase}.");
            }, ct, false).ConfigureAwait(false);

            return t.Build();
        }
        #endregion
    }
}
