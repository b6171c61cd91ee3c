/*
 * Holds one database connection setting. The connection string is stored wrapped according to
 * keyClass, and the connection type stays plain. saveConfig wraps the string and writes the object
 * through SecFileFunctions.SaveAtomic. getObject loads a file into a separate instance, copies it
 * here, and rewrites the file when the stored string comes back flagged as unwrapped. TestAsync
 * decrypts and checks the string, then opens a connection: with SqlConnection for the MS SQL
 * Server type, or through ThGdip.SqlGenericTestConnection for any other type.
 */
using System.Collections.Generic;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;
using DraviVo;
using Newtonsoft.Json;

namespace Functions.Security
{
    /// <summary>
    /// Configuraci\u00f3n de la cadena de conexi\u00f3n (Security/SecFiles/Database/*.json).
    /// </summary>
    [System.Serializable]
    [SupportedOSPlatform("windows")]
    public class SecFileDatabase : ISecFileTestable
    {
        private const string Folder = "Database";
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        /// <summary>
        /// Marcador de contrato del fichero (DPAPIMACHINE:, ENC: o vac\u00edo). Lo escribe siempre SecFileFunctions.
        /// </summary>
        public string keyClass { get; set; }

        /// <summary>
        /// This text picks the path TestAsync takes; it is compared with "MS SQL Server" ignoring
        /// case.
        /// </summary>
        public string ConectionType { get; set; }
        public string ConectionString { get; set; }

        // Se ignora al serializar: es un valor derivado.
        [JsonIgnore]
        public string ConectionStringDecrypted
        {
            get
            {
                // Decrypts on every read and caches nothing.
                return Secrets.Decrypt(this.ConectionString, SecretOrigin.SecFileCbc, "Database.ConectionString");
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
        public bool saveConfig(string secFileName, string conectionType, string conectionString)
        {
            this.ConectionType = conectionType;
            // keyClass is read from this instance, so it must be set, or left empty, before
            // saving.
            SecFileKeyClass c = SecFileFunctions.ParseKeyClass(this.keyClass);
            this.ConectionString = SecFileFunctions.ProtectIfNeeded(conectionString, "Database.ConectionString", c);

            // Guardado At\u00f3mico + Transaccional: JAM\u00c1S deja el fichero corrompido o a medias.
            string lastError = "";
            // The error text filled in by SaveAtomic is dropped; callers only see the boolean.
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref lastError);
        }

        public bool getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                SecFileDatabase sfo;
                // Loading into a separate instance leaves this object unchanged when the file
                // cannot be read.
                if (!SecFileFunctions.TryLoadFile(Folder, secFileName, out sfo, generateLogs))
                {
                    return false;
                }

                // The marker is resolved from the stored marker and the stored string before the
                // string is parsed and rewrapped.
                this.keyClass = SecFileFunctions.ResolveKeyClassMarker(sfo.keyClass, sfo.ConectionString);

                // Cada campo con SU PROPIA envoltura (DPAPIMACHINE:, ENC: seg\u00fan keyClass).
                SecFileKeyClass c = SecFileFunctions.ParseKeyClass(this.keyClass);
                string pConectionType = sfo.ConectionType;
                string pConectionString = sfo.ConectionString;

                // The flag is set through ProtectIfNeeded, and a true value triggers the rewrite
                // below.
                bool wasUnprotected = false;
                pConectionString = SecFileFunctions.ProtectIfNeeded(pConectionString, ref wasUnprotected, "Database.ConectionString", c);

                this.ConectionType = pConectionType;
                this.ConectionString = pConectionString;

                // Fichero heredado en claro: lo rescribimos con envoltura.
                if (wasUnprotected)
                {
                    string lastError = "";
                    bool saved = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref lastError);
                    // A detail text is passed for the log entry. A failed rewrite is only logged,
                    // and the method still returns true.
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, saved, lastError, "la cadena de conexión estaba SIN PROTEGER");
                }

                return true;
            }
            catch (System.Exception ex)
            {
                // Any exception yields false, and it is logged only when generateLogs is true.
                if (generateLogs) SecurityLog.LogException("SecFiles", ex, "Database/" + secFileName);
                return false;
            }
        }

        public bool checkEncriptAll()
        {
            // Each file is loaded into this same instance with logging on, so the fields are
            // overwritten on every callback.
            return SecFileFunctions.VerifyAll(Folder, (string f) => this.getObject(f, true));
        }

        /// <summary>
        /// Acción «Test»: comprueba que la cadena de conexión guardada abre de verdad.
        /// No altera nada del servidor.
        /// </summary>
        public string TestDisplayName
        {
            get
            {
                return "Base de datos";
            }
        }

        public IReadOnlyList<string> DescribeTest()
        {
            return new string[]
            {
                "Descifrar la cadena de conexión",
                "Abrir una conexión de tipo " + (this.ConectionType ?? "(sin tipo)")
            };
        }

        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            SecFileTestBuilder t = new SecFileTestBuilder(ctx, this.TestDisplayName);

            // The first step fills these locals and the connection step reads them, so the order
            // matters.
            string connStr = "";
            string type = "";
            t.StepSync("Descifrar la cadena de conexión", () =>
            {
                connStr = this.ConectionStringDecrypted ?? "";
                // Only the type is trimmed; the connection string goes to the driver exactly as
                // decrypted.
                type = (this.ConectionType ?? "").Trim();
                // Redact runs before the checks, so the string is registered even when a check
                // throws.
                t.Redact(connStr);

                if (connStr.Length == 0)
                {
                    throw new System.InvalidOperationException("La cadena de conexión está vacía.");
                }
                if (type.Length == 0)
                {
                    throw new System.InvalidOperationException("Falta el tipo de conexión.");
                }
            }, ct);

            // Ruta principal: MS SQL, con SqlConnection.
            if (type.Length == 0 || string.Equals(type, "MS SQL Server", System.StringComparison.OrdinalIgnoreCase))
            {
                await t.StepInfo("Abrir conexión", (CancellationToken c) => Task.Run<(SecFileTestSeverity, string)>(() =>
                {
                    // The using block disposes the connection even when Open throws, and the
                    // exception then propagates out of the task.
                    using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(connStr))
                    {
                        conn.Open();
                        // For example, server srv01 with database ventas gives "Conectado a srv01
                        // / ventas."
                        string server = conn.DataSource ?? "";
                        string database = conn.Database ?? "";
                        conn.Close();
                        return (SecFileTestSeverity.Ok, $"Conectado a {server} / {database}.");
                    }
                }, c), ct).ConfigureAwait(false);

                // Returning here keeps the generic path from also running for SQL Server.
                return t.Build();
            }

            // Otro motor: la pasarela gen\u00e9rica de ThGdip.
            await t.StepInfo("Abrir conexión", (CancellationToken c) => Task.Run<(SecFileTestSeverity, string)>(() =>
            {
                string lastError = "";
                object conn = null;
                // A false result throws, using lastError or a fixed message when lastError is
                // empty.
                bool ok = DraviVo.ThImgOps.ThGdip.SqlGenericTestConnection(type, connStr, true, ref conn, ref lastError);
                if (!ok)
                {
                    throw new System.InvalidOperationException(string.IsNullOrEmpty(lastError) ? "No se pudo conectar." : lastError);
                }
                return (SecFileTestSeverity.Ok, "Conexión abierta y cerrada correctamente.");
            }, c), ct).ConfigureAwait(false);

            return t.Build();
        }
    }
}
