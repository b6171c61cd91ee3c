using System;
using System.Collections.Generic;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Functions.Security
{
    /// <summary>
    /// SecFile scheme <b>Thuban</b>: connection settings and credentials for the Thuban connector.
    /// Credentials are protected with origin <see cref="SecretOrigin.ThubanEcb"/>.
    /// </summary>
    [SupportedOSPlatform("windows")]
    [Serializable]
    public class SecFileThuban : ISecFileTestable
    {
        private const string Folder = "Thuban";
        private const SecretOrigin Origin = SecretOrigin.ThubanEcb;

        /// <summary>
        /// Marker of the key class the file was saved with ("machine"/"shared").
        /// Lives in the JSON next to the others, in plain text (it's not a secret — it's a label).
        /// </summary>
        public string? keyClass { get; set; }

        // --- Persisted serialized fields (encrypted or plain text) ---
        public string? ThubanProxyServer { get; set; }
        public string? ThubanTruPreviousPage { get; set; }
        public string? ThubanEndPoint { get; set; }
        public string? ThubanUser { get; set; }
        public string? ThubanPass { get; set; }

        // --- Computed properties (decrypted, never serialized) ---
        [JsonIgnore]
        public string? ThubanUserDecrypted => Secrets.Decrypt(ThubanUser, Origin, "Thuban.ThubanUser");

        [JsonIgnore]
        public string? ThubanPassDecrypted => Secrets.Decrypt(ThubanPass, Origin, "Thuban.ThubanPass");

        // --- Operaciones ---

        public void createDirs() => SecFileFunctions.createDirs(Folder);

        public List<string>? getList() => SecFileFunctions.getList(Folder);

        public bool saveConfig(string secFileName,
            string? thubanProxyServer, string? thubanTruPreviousPage, string? thubanEndPoint,
            string? thubanUser, string? thubanPass)
        {
            ThubanProxyServer = thubanProxyServer;
            ThubanTruPreviousPage = thubanTruPreviousPage;
            ThubanEndPoint = thubanEndPoint;
            // The current marker decides the key class; saveConfig doesn't change keyClass, so a
            // new instance saves as machine.
            var keyClass = SecFileFunctions.ParseKeyClass(this.keyClass);
            // For a shared file without a passphrase this throws before SaveAtomic, so nothing is
            // written.
            ThubanUser = SecFileFunctions.ProtectIfNeeded(thubanUser, "Thuban.ThubanUser", keyClass);
            ThubanPass = SecFileFunctions.ProtectIfNeeded(thubanPass, "Thuban.ThubanPass", keyClass);
            string? e = ""; return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref e);
        }

        public bool getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                if (!SecFileFunctions.TryLoadFile<SecFileThuban>(Folder, secFileName, out var loaded, generateLogs))
                    return false;

                // The marker is resolved before any value is protected so migration uses the class
                // the file was saved with.
                keyClass = SecFileFunctions.ResolveKeyClassMarker(loaded.keyClass, loaded.ThubanUser, loaded.ThubanPass);
                var t_keyClassFormated = SecFileFunctions.ParseKeyClass(keyClass);

                var p_ThubanProxyServer = loaded.ThubanProxyServer;
                var p_ThubanTruPreviousPage = loaded.ThubanTruPreviousPage;
                var p_ThubanEndPoint = loaded.ThubanEndPoint;
                var p_ThubanUser = loaded.ThubanUser;
                var p_ThubanPass = loaded.ThubanPass;
                bool changed = false;

                // ACTIVE MIGRATION: if there's a value in plain text, protect it and persist.
                p_ThubanUser = SecFileFunctions.ProtectIfNeeded(p_ThubanUser, ref changed, "Thuban.ThubanUser", t_keyClassFormated);
                p_ThubanPass = SecFileFunctions.ProtectIfNeeded(p_ThubanPass, ref changed, "Thuban.ThubanPass", t_keyClassFormated);

                ThubanProxyServer = p_ThubanProxyServer;
                ThubanTruPreviousPage = p_ThubanTruPreviousPage;
                ThubanEndPoint = p_ThubanEndPoint;
                ThubanUser = p_ThubanUser;
                ThubanPass = p_ThubanPass;
                // A failed re-save only logs; the load still returns true with the protected
                // values in memory.
                if (changed)
                {
                    string persistError = "";
                    bool persisted = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref persistError);
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, persisted, persistError);
                }

                return true;
            }
            catch (Exception ex)
            {
                if (generateLogs) SecurityLog.LogException("SecFiles", ex, "Thuban/" + secFileName);
                return false;
            }
        }

        /// <summary>
        /// Reads all the scheme's SecFiles: iterates every SecFile in the folder with
        /// <see cref="getList"/> and runs <see cref="getObject"/> on each one with
        /// <c>generateLogs=true</c> (which also protects plaintext values found). Returns <c>true</c>
        /// only if it got the list and no file failed to load; <c>false</c> if the
        /// getList failed or at least one SecFile couldn't be read.
        /// </summary>
        public bool checkEncriptAll()
            => SecFileFunctions.VerifyAll(Folder, secFileName => getObject(secFileName, generateLogs: true));

        // ------------------------------------------------------------------
        // ISecFileTestable — Test contra Thuban.
        // --------------------------------------------------------------------

        /// <inheritdoc />
        public string TestDisplayName => Folder;

        /// <inheritdoc />
        public IReadOnlyList<string> DescribeTest() => new[]
        {
            "Descifrar usuario y contraseña",
            "Login HTTP contra " + (ThubanEndPoint ?? "(sin endpoint)"),
        };

        /// <inheritdoc />
        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            var t = new SecFileTestBuilder(ctx, TestDisplayName);
            string user = "";
            string pass = "";

            t.StepSync("Descifrar credenciales", () =>
            {
                user = ThubanUserDecrypted ?? "";
                pass = ThubanPassDecrypted ?? "";
                // Redacted before the checks that may throw, so the values don't show in step
                // output.
                t.Redact(user, pass);
                if (string.IsNullOrWhiteSpace(ThubanEndPoint))
                    throw new InvalidOperationException("Falta el endpoint de Thuban.");
                if (user.Length == 0 || pass.Length == 0)
                    throw new InvalidOperationException("Faltan usuario o contraseña.");
            }, ct);

            // Sentinel password: it is requested interactively when the credential is used,
            // so the login can't be tested on its own.
            if (string.Equals(pass, "%{DralanexRequestUser}%", StringComparison.Ordinal))
            {
                await t.StepInfo("Login HTTP", _ => Task.FromResult<(SecFileTestSeverity, string)>(
                    (SecFileTestSeverity.Warning,
                     "Este SecFile usa el centinela %{DralanexRequestUser}%: la contraseña se pide " +
                     "interactivamente al usar la credencial, así que no se puede probar sola.")),
                    ct).ConfigureAwait(false);
                return t.Build();
            }

            await t.StepInfo("Login HTTP", token => Task.Run<(SecFileTestSeverity, string)>(() =>
            {
                string tokenId = "";
                string httpMsg = "";
                // The argument 2 is passed to ThubanLogin as given.
                bool ok = DraviVo.ThubanJsonServices.ThubanLogin(
                    ThubanProxyServer ?? "", ThubanTruPreviousPage ?? "", ThubanEndPoint ?? "",
                    user, pass, ref tokenId, 2, ref httpMsg);
                // The returned session value is redacted before the step result is logged.
                t.Redact(tokenId);
                if (!ok)
                    throw new InvalidOperationException(
                        string.IsNullOrEmpty(httpMsg) ? "Thuban rechazó el login." : httpMsg);
                return (SecFileTestSeverity.Ok,
                        string.IsNullOrEmpty(httpMsg) ? "Login correcto; token emitido." : httpMsg);
            }, token), ct).ConfigureAwait(false);
            return t.Build();
        }
    }
}
