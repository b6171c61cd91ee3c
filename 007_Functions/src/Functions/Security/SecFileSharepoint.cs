/*
 * Stores the SharePoint connection settings for one named secure file in the "Sharepoint" folder.
 * saveConfig and getObject both run the app ID, user ID and password through ProtectIfNeeded, and
 * only the protected forms are kept in the properties and written by SaveAtomic. The *Decrypted
 * accessors rebuild the plain values on demand. TestAsync runs in two steps: it decrypts those
 * accessors into locals, then passes them to ckSharepoint.Connect, so a loaded or saved instance
 * is expected before the test runs.
 */
using System;
using Functions;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using App.ConcurrencyDemo;

namespace Functions.Security
{
    //------Sharepoint------\\
    [Serializable()] //to serialize by Json
    [SupportedOSPlatform("windows")]
    public class SecFileSharepoint : ISecFileTestable
    {
        //folder name
        private const string Folder = "Sharepoint";

        //origen de los secretos del archivo
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        /// <summary>
        /// Resolved on load from the stored marker and the three protected values. saveConfig reads
        /// it before protecting, so it should be set before saving.
        /// </summary>
        public string keyClass { get; set; }
        public int connType { get; set; }
        public string tokenEndpoint { get; set; }

        public string defaultAADAppId { get; set; }
        public string userId { get; set; }

        public string siteEndpoint { get; set; }
        public string userPwd { get; set; }

        // Accesores decriptados (no se serializan).
        [Newtonsoft.Json.JsonIgnore]
        public string DefaultAADAppIdDecrypted => Secrets.Decrypt(defaultAADAppId, Security.SecretOrigin.SecFileCbc, "Sharepoint.defaultAADAppId");
        [Newtonsoft.Json.JsonIgnore]
        public string UserIdDecrypted => Secrets.Decrypt(userId, Security.SecretOrigin.SecFileCbc, "Sharepoint.userId");
        [Newtonsoft.Json.JsonIgnore]
        public string UserPwdDecrypted => Secrets.Decrypt(userPwd, Security.SecretOrigin.SecFileCbc, "Sharepoint.userPwd");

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
        public bool saveConfig(string secFileName, int iConnType, string sTokenEndpoint, string sDefaultAADAppId, string sSiteEndPoint, string sUserId, string sUserPwd)
        {
            connType = iConnType;
            tokenEndpoint = sTokenEndpoint;
            // Only defaultAADAppId, userId and userPwd are protected; connType, tokenEndpoint and
            // siteEndpoint are stored exactly as given.
            SecFileKeyClass keyClassEnum = SecFileFunctions.ParseKeyClass(keyClass);
            defaultAADAppId = SecFileFunctions.ProtectIfNeeded(sDefaultAADAppId, "Sharepoint.defaultAADAppId", keyClassEnum);
            siteEndpoint = sSiteEndPoint;
            userId = SecFileFunctions.ProtectIfNeeded(sUserId, "Sharepoint.userId", keyClassEnum);
            userPwd = SecFileFunctions.ProtectIfNeeded(sUserPwd, "Sharepoint.userPwd", keyClassEnum);
            // The error text from SaveAtomic is discarded here; callers only get the boolean.
            string ErrMsg = "";
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref ErrMsg);
        }

        //Retrieve object data
        public Boolean getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                // Loading goes into a separate instance. The fields of this object are reassigned
                // only after all three values have been protected, but keyClass is updated before
                // that.
                if (!SecFileFunctions.TryLoadFile(Folder, secFileName, out SecFileSharepoint? loaded, generateLogs))
                {
                    return false;
                }

                keyClass = SecFileFunctions.ResolveKeyClassMarker(loaded!.keyClass,
                    loaded.defaultAADAppId, loaded.userId, loaded.userPwd);

                SecFileKeyClass keyClassEnum = SecFileFunctions.ParseKeyClass(keyClass);
                int connType = loaded.connType;
                string tokenEndpoint = loaded.tokenEndpoint;
                string defaultAADAppId = loaded.defaultAADAppId;
                string siteEndpoint = loaded.siteEndpoint;
                string userId = loaded.userId;
                string userPwd = loaded.userPwd;

                // The same flag is passed to all three calls, so one rewrite below covers
                // whichever values needed protecting.
                bool migrated = false;
                defaultAADAppId = SecFileFunctions.ProtectIfNeeded(defaultAADAppId, ref migrated, "Sharepoint.defaultAADAppId", keyClassEnum);
                userId = SecFileFunctions.ProtectIfNeeded(userId, ref migrated, "Sharepoint.userId", keyClassEnum);
                userPwd = SecFileFunctions.ProtectIfNeeded(userPwd, ref migrated, "Sharepoint.userPwd", keyClassEnum);

                // Set values
                this.connType = connType;
                this.tokenEndpoint = tokenEndpoint;
                this.defaultAADAppId = defaultAADAppId;
                this.siteEndpoint = siteEndpoint;
                this.userId = userId;
                this.userPwd = userPwd;

                // Legacy migration: transparent rewrite protected and atomic version
                if (migrated)
                {
                    string saveErr = "";
                    // A failed rewrite is only logged. The load still returns true, with the
                    // protected values held in memory.
                    bool saved = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref saveErr);
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, saved, saveErr, null);
                }

                return true;
            }
            catch (Exception ex)
            {
                // With generateLogs false, the exception is swallowed silently and the result is
                // still false.
                if (generateLogs)
                    SecurityLog.LogException("SecFiles", ex, Folder + "/" + secFileName);
                return false;
            }
        }

        public bool checkEncriptAll()
        {
            // VerifyAll calls getObject for each file name. Each file is therefore loaded into
            // this same instance, which ends up holding the last one, and any legacy file is
            // rewritten protected along the way.
            return SecFileFunctions.VerifyAll(Folder, s => this.getObject(s));
        }

        /* ---------------- Prueba de conexión (ISecFileTestable) ---------------- */

        public string TestDisplayName => "SharePoint";

        /// <summary>
        /// Reads siteEndpoint when called, so the description reflects whatever file was last
        /// loaded or saved.
        /// </summary>
        public IReadOnlyList<string> DescribeTest() => new[]
        {
            "Descifrar App ID, usuario y contraseña",
            "Abrir el sitio " + (siteEndpoint ?? "(sin sitio)")
        };

        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            SecFileTestBuilder t = new SecFileTestBuilder(ctx, TestDisplayName);
            // These locals are filled by the decrypt step and then read by the connection step;
            // the lambdas share them through closure.
            string appId = "", user = "", pwd = "";

            // Las credenciales se descifran de verdad (si el token está corrupto,
            // falla ACÁ con un motivo real en vez de dar un falso positivo).
            t.StepSync("Descifrar credenciales", () =>
            {
                appId = DefaultAADAppIdDecrypted ?? "";
                user = UserIdDecrypted ?? "";
                pwd = UserPwdDecrypted ?? "";
                // Only the user and password are redacted from test output; the app ID is not.
                t.Redact(user, pwd);
                // Only the site URL is required; empty credentials are passed on as "" and left
                // for SharePoint to reject.
                if (string.IsNullOrWhiteSpace(siteEndpoint))
                    throw new InvalidOperationException("Falta la URL del sitio.");
            }, ct, false);

            // cliente de sharepoint
            await t.StepInfo("Abrir el sitio", ct => Task.Run(() =>
            {
                // Connect is synchronous, so Task.Run keeps it off the caller's thread. The token
                // only stops the task from starting if it is already cancelled.
                ClientContext? cliente = null;
                try
                {
                    string pEx = "";
                    ckSharepoint connSharepoint = new ckSharepoint();
                    // pEx receives Connect's failure text, which becomes the step's error message
                    // when it is not empty.
                    if (!connSharepoint.Connect(connType, tokenEndpoint ?? "", appId,
                            siteEndpoint ?? "", user, pwd, ref cliente, 1, ref pEx))
                    {
                        throw new InvalidOperationException(
                            string.IsNullOrEmpty(pEx) ? "SharePoint rechazó la conexión." : pEx);
                    }
                    return (SecFileTestSeverity.Ok, "Conexión establecida.");
                }
                finally
                {
                    // Errors from Dispose are swallowed so they cannot replace the step's result
                    // or the original exception.
                    try { cliente?.Dispose(); } catch { }
                }
            }, ct), ct, false).ConfigureAwait(false);

            return t.Build();
        }
    }
}
