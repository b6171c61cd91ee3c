/*
 * Holds one Amazon S3 credential file. The access key and secret key are stored wrapped according
 * to keyClass, and the region stays plain. saveConfig wraps new values and writes the whole object
 * through SecFileFunctions.SaveAtomic. getObject loads a file into a separate instance, copies its
 * values here, and rewrites the file when a stored key comes back flagged as unwrapped. TestAsync
 * decrypts the keys in one step and lists buckets with them in a second step; the two steps share
 * the values through captured locals.
 */
using System.Collections.Generic;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;
using Amazon;
using Amazon.S3;
using DraviVo;
using Newtonsoft.Json;

namespace Functions.Security
{
    /// <summary>
    /// Configuraci\u00f3n de Amazon S3 (Security/SecFiles/Amazon/*.json).
    /// </summary>
    [System.Serializable]
    [SupportedOSPlatform("windows")]
    public class SecFileAmazon : ISecFileTestable
    {
        private const string Folder = "Amazon";
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        /// <summary>
        /// Marcador de contrato del fichero (DPAPIMACHINE:, ENC: o vac\u00edo). Lo escribe siempre SecFileFunctions.
        /// </summary>
        public string keyClass { get; set; }

        /// <summary>
        /// Both key properties hold the values exactly as written to the file, in whatever form
        /// ProtectIfNeeded produced. AmazonRegion is stored as given, with no wrapping.
        /// </summary>
        public string AmazonAccessKey { get; set; }
        public string AmazonSecretKey { get; set; }
        public string AmazonRegion { get; set; }

        // Se ignora al serializar: es un valor derivado.
        [JsonIgnore]
        public string AmazonAccessKeyDecrypted
        {
            // Decrypts on every read and caches nothing, so each access calls Secrets.Decrypt
            // again.
            get
            {
                return Secrets.Decrypt(this.AmazonAccessKey, SecretOrigin.SecFileCbc, "Amazon.AmazonAccessKey");
            }
        }

        [JsonIgnore]
        public string AmazonSecretKeyDecrypted
        {
            get
            {
                return Secrets.Decrypt(this.AmazonSecretKey, SecretOrigin.SecFileCbc, "Amazon.AmazonSecretKey");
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
        public bool saveConfig(string secFileName, string amazonAccessKey, string amazonSecretKey, string amazonRegion)
        {
            // keyClass is read from this instance, so it must be set, or left empty, before
            // calling. Both keys are wrapped with the same parsed class.
            SecFileKeyClass keyClassEnum = SecFileFunctions.ParseKeyClass(this.keyClass);
            this.AmazonAccessKey = SecFileFunctions.ProtectIfNeeded(amazonAccessKey, "Amazon.AmazonAccessKey", keyClassEnum);
            this.AmazonSecretKey = SecFileFunctions.ProtectIfNeeded(amazonSecretKey, "Amazon.AmazonSecretKey", keyClassEnum);
            this.AmazonRegion = amazonRegion;

            // Guardado At\u00f3mico + Transaccional: JAM\u00c1S deja el fichero corrompido o a medias.
            string lastError = "";
            // The error text filled in by SaveAtomic is dropped; callers only see the boolean.
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref lastError);
        }

        public bool getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                SecFileAmazon sfo;
                // The file is read into a separate instance, so this object keeps its old values
                // when loading fails.
                if (!SecFileFunctions.TryLoadFile(Folder, secFileName, out sfo, generateLogs))
                {
                    return false;
                }

                // The marker is resolved from the stored marker and both stored keys. It becomes
                // this instance's keyClass before the keys are parsed and rewrapped below.
                this.keyClass = SecFileFunctions.ResolveKeyClassMarker(sfo.keyClass, sfo.AmazonAccessKey, sfo.AmazonSecretKey);

                // Cada campo con SU PROPIA envoltura (DPAPIMACHINE:, ENC: seg\u00fan keyClass).
                SecFileKeyClass keyClassEnum = SecFileFunctions.ParseKeyClass(this.keyClass);
                string pAmazonAccessKey = sfo.AmazonAccessKey;
                string pAmazonSecretKey = sfo.AmazonSecretKey;
                string pAmazonRegion = sfo.AmazonRegion;

                // One flag is passed to both calls, so if either call sets it, the file is
                // rewritten once.
                bool wasUnprotected = false;
                pAmazonAccessKey = SecFileFunctions.ProtectIfNeeded(pAmazonAccessKey, ref wasUnprotected, "Amazon.AmazonAccessKey", keyClassEnum);
                pAmazonSecretKey = SecFileFunctions.ProtectIfNeeded(pAmazonSecretKey, ref wasUnprotected, "Amazon.AmazonSecretKey", keyClassEnum);

                this.AmazonAccessKey = pAmazonAccessKey;
                this.AmazonSecretKey = pAmazonSecretKey;
                this.AmazonRegion = pAmazonRegion;

                // Fichero heredado en claro: lo rescribimos con envoltura.
                if (wasUnprotected)
                {
                    string lastError = "";
                    // A failed rewrite is only logged. The loaded values stay in memory and the
                    // method still returns true.
                    bool saved = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref lastError);
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, saved, lastError, null);
                }

                return true;
            }
            catch (System.Exception ex)
            {
                // Any exception during the load or the rewrite yields false, and it is logged only
                // when generateLogs is true.
                if (generateLogs) SecurityLog.LogException("SecFiles", ex, "Amazon/" + secFileName);
                return false;
            }
        }

        public bool checkEncriptAll()
        {
            // Each file name that VerifyAll hands back is loaded into this same instance with
            // logging on, so every call overwrites the instance's fields.
            return SecFileFunctions.VerifyAll(Folder, (string f) => this.getObject(f, true));
        }

        /// <summary>
        /// Acción «Test»: comprueba que las credenciales guardadas sirven de verdad,
        /// listando los buckets de la cuenta.
        /// No altera nada de AWS: solo lee.
        /// </summary>
        public string TestDisplayName
        {
            get
            {
                return "Amazon S3";
            }
        }

        public IReadOnlyList<string> DescribeTest()
        {
            // A null region shows as "(sin región)" in the step list instead of throwing.
            return new string[]
            {
                "Descifrar las credenciales almacenadas",
                "Crear el cliente S3 para la región " + (this.AmazonRegion ?? "(sin región)"),
                "Listar los buckets de la cuenta"
            };
        }

        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            SecFileTestBuilder t = new SecFileTestBuilder(ctx, this.TestDisplayName);

            // The first step fills these locals and the second step reads them, so the steps must
            // stay in this order.
            string access = "";
            string secret = "";
            string region = "";
            t.StepSync("Descifrar credenciales", () =>
            {
                access = this.AmazonAccessKeyDecrypted ?? "";
                secret = this.AmazonSecretKeyDecrypted ?? "";
                // Only the region is trimmed; the keys are used exactly as decrypted.
                region = (this.AmazonRegion ?? "").Trim();
                // Redact runs before the emptiness check, so the values are registered with the
                // builder even when the step throws.
                t.Redact(access, secret);

                if (access.Length == 0 || secret.Length == 0 || region.Length == 0)
                {
                    throw new System.InvalidOperationException("Faltan Access Key, Secret Key o Región.");
                }
            }, ct);

            // The blocking S3 calls run inside Task.Run, which receives the token c supplied by
            // StepInfo.
            await t.StepInfo("Listar buckets", (CancellationToken c) => Task.Run<(SecFileTestSeverity, string)>(() =>
            {
                // The client is disposed whether the lambda returns or throws.
                using (AmazonS3Client s3 = ckAWS.S3CreateClient(access, secret, region))
                {
                    List<string> buckets = new List<string>();
                    string lastError = "";

                    if (ckAWS.GetBucketListStringsSync(s3, ref buckets, ref lastError))
                    {
                        int n = buckets.Count;
                        // For example, 3 buckets gives "Conectado. 3 bucket(s) disponibles." and 0
                        // gives the no-buckets text. Both count as Ok.
                        string resumen = n == 0
                            ? "Conectado. La cuenta no tiene buckets S3."
                            : $"Conectado. {n} bucket(s) disponibles.";
                        return (SecFileTestSeverity.Ok, resumen);
                    }

                    // Only an error text equal to "Access Denied", ignoring case, becomes a
                    // Warning. Any other failure throws, with a fixed message when lastError is
                    // empty.
                    if (string.Equals(lastError, "Access Denied", System.StringComparison.OrdinalIgnoreCase))
                    {
                        // Las credenciales autentican pero sin permiso de listado: la conexión es v\u00e1lida.
                        return (SecFileTestSeverity.Warning, "Credenciales válidas, pero la cuenta no tiene permiso s3:ListAllMyBuckets.");
                    }

                    throw new System.InvalidOperationException(
                        string.IsNullOrEmpty(lastError) ? "AWS rechazó la conexión." : lastError);
                }
            }, c), ct).ConfigureAwait(false);

            return t.Build();
        }
    }
}
