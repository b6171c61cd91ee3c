/*
 * Holds one credential file for the Dralanex API. The user id and password are stored wrapped
 * according to keyClass, and the endpoint and file name stay plain. saveConfig wraps the
 * credentials and writes the object through SecFileFunctions.SaveAtomic. getObject loads a file
 * into a separate instance, copies it here, and rewrites the file when a stored credential comes
 * back flagged as unwrapped. TestAsync decrypts the credentials, asks
 * ServiceManager.RestEngineGetToken for a token, and registers that token with Redact.
 */
using System.Collections.Generic;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;
using ckServices;
using DraviVo;
using Newtonsoft.Json;

namespace Functions.Security
{
    /// <summary>
    /// Configuraci\u00f3n de la API de Dralanex (Security/SecFiles/DralanexAPI/*.json).
    /// </summary>
    [System.Serializable]
    [SupportedOSPlatform("windows")]
    public class SecFileDralanex : ISecFileTestable
    {
        private const string Folder = "DralanexAPI";
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        /// <summary>
        /// Marcador de contrato del fichero (DPAPIMACHINE:, ENC: o vac\u00edo). Lo escribe siempre SecFileFunctions.
        /// </summary>
        public string keyClass { get; set; }

        public string DralanexEndpoint { get; set; }
        public string UserId { get; set; }
        public string UserPass { get; set; }
        /// <summary>
        /// SecFileName has no JsonIgnore, so it is written into the file along with the other
        /// properties.
        /// </summary>
        public string SecFileName { get; set; }

        // Se ignoran al serializar: son valores derivados.
        [JsonIgnore]
        public string UserIdDecrypted
        {
            get
            {
                // Decrypts on every read and caches nothing; UserPassDecrypted below works the
                // same way.
                return Secrets.Decrypt(this.UserId, SecretOrigin.SecFileCbc, "DralanexAPI.UserId");
            }
        }

        [JsonIgnore]
        public string UserPassDecrypted
        {
            get
            {
                return Secrets.Decrypt(this.UserPass, SecretOrigin.SecFileCbc, "DralanexAPI.UserPass");
            }
        }

        public void createDirs()
        {
            SecFileFunctions.createDirs(Folder);
        }

        public List<string> getList()
        {
            return SecFileFunctions.getList(Folder);
        }

        /// <summary>
        /// Guarda la configuraci\u00f3n cifrando cada secreto con su propia envoltura (DPAPIMACHINE:, ENC: u otro
        /// seg\u00fan keyClass).
        /// </summary>
        public bool saveConfig(string secFileName, string dralanexEndpoint, string userID, string userPass)
        {
            this.DralanexEndpoint = dralanexEndpoint;
            // keyClass is read from this instance, so it must be set, or left empty, before
            // saving. Both credentials use the same parsed class.
            SecFileKeyClass c = SecFileFunctions.ParseKeyClass(this.keyClass);
            this.UserId = SecFileFunctions.ProtectIfNeeded(userID, "DralanexAPI.UserId", c);
            this.UserPass = SecFileFunctions.ProtectIfNeeded(userPass, "DralanexAPI.UserPass", c);
            // The name given here is stored on the object and therefore also ends up inside the
            // saved file.
            this.SecFileName = secFileName;

            // Guardado At\u00f3mico + Transaccional: JAM\u00c1S deja el fichero corrompido o a medias.
            string lastError = "";
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref lastError);
        }

        public bool getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                SecFileDralanex sfo;
                // Loading into a separate instance leaves this object unchanged when the file
                // cannot be read.
                if (!SecFileFunctions.TryLoadFile(Folder, secFileName, out sfo, generateLogs))
                {
                    return false;
                }

                // The marker is resolved from the stored marker and both stored credentials.
                this.keyClass = SecFileFunctions.ResolveKeyClassMarker(sfo.keyClass, sfo.UserId, sfo.UserPass);

                // Cada campo con SU PROPIA envoltura (DPAPIMACHINE:, ENC: seg\u00fan keyClass).
                SecFileKeyClass c = SecFileFunctions.ParseKeyClass(this.keyClass);
                string endpoint = sfo.DralanexEndpoint;
                string userId = sfo.UserId;
                string userPass = sfo.UserPass;

                // One flag is shared by both calls, so if either call sets it, the file is
                // rewritten once.
                bool wasUnprotected = false;
                userId = SecFileFunctions.ProtectIfNeeded(userId, ref wasUnprotected, "DralanexAPI.UserId", c);
                userPass = SecFileFunctions.ProtectIfNeeded(userPass, ref wasUnprotected, "DralanexAPI.UserPass", c);

                this.DralanexEndpoint = endpoint;
                this.UserId = userId;
                this.UserPass = userPass;
                // SecFileName is set from the requested name, not from the value stored in the
                // file.
                this.SecFileName = secFileName;

                // Fichero heredado en claro: lo rescribimos con envoltura.
                if (wasUnprotected)
                {
                    string lastError = "";
                    bool saved = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref lastError);
                    // A failed rewrite is only logged, and the method still returns true.
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, saved, lastError, null);
                }

                return true;
            }
            catch (System.Exception ex)
            {
                // Any exception yields false, and it is logged only when generateLogs is true.
                if (generateLogs) SecurityLog.LogException("SecFiles", ex, "DralanexAPI/" + secFileName);
                return false;
            }
        }

        public bool checkEncriptAll()
        {
            // Each file is loaded into this same instance with logging on, overwriting its fields
            // on every callback.
            return SecFileFunctions.VerifyAll(Folder, (string f) => this.getObject(f, true));
        }

        /// <summary>
        /// Acción «Test»: comprueba que las credenciales guardadas sirven de verdad,
        /// pidiendo un token al servicio.
        /// No altera nada del servicio salvo pedir un token, que es efímero.
        /// </summary>
        public string TestDisplayName
        {
            get
            {
                return "Dralanex API";
            }
        }

        public IReadOnlyList<string> DescribeTest()
        {
            return new string[]
            {
                "Descifrar usuario y contraseña",
                "Pedir un token a " + (this.DralanexEndpoint ?? "(sin endpoint)")
            };
        }

        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            SecFileTestBuilder t = new SecFileTestBuilder(ctx, this.TestDisplayName);

            // The first step fills these locals and the token step reads them, so the order
            // matters.
            string user = "";
            string pass = "";
            string url = "";
            t.StepSync("Descifrar credenciales", () =>
            {
                user = this.UserIdDecrypted ?? "";
                pass = this.UserPassDecrypted ?? "";
                url = (this.DralanexEndpoint ?? "").Trim();
                // Redact runs before the checks; only the endpoint is trimmed.
                t.Redact(user, pass);

                // The endpoint is checked first, so when everything is missing the error names the
                // endpoint.
                if (url.Length == 0)
                {
                    throw new System.InvalidOperationException("Falta el endpoint.");
                }
                if (user.Length == 0 || pass.Length == 0)
                {
                    throw new System.InvalidOperationException("Faltan usuario o contraseña.");
                }
            }, ct);

            await t.StepInfo("Obtener token", (CancellationToken c) => Task.Run<(SecFileTestSeverity, string)>(() =>
            {
                string token = "";
                string lastError = "";
                // A false result throws with lastError, or with a fixed message when lastError is
                // empty.
                if (!ServiceManager.RestEngineGetToken(url, user, pass, ref token, ref lastError))
                {
                    throw new System.InvalidOperationException(
                        string.IsNullOrEmpty(lastError) ? "La API rechazó las credenciales." : lastError);
                }

                // The received token is registered with Redact in the same way as the credentials.
                t.Redact(token);
                return (SecFileTestSeverity.Ok, "Token emitido correctamente.");
            }, c), ct).ConfigureAwait(false);

            return t.Build();
        }
    }
}
