// Migrador idempotente de secretos bajo SecFiles\ (.cfg de Dralanex).
//
// Table define, para cada carpeta consumidora de SecFiles, QUÉ campos tiene
// y CON QUÉ SecretOrigin se leen.
//
//   * Un valor cifrado con una clave que no está disponible (huérfano)
//     queda INTACTO y se reporta, no se destruye.
//   * Un .cfg no parseable no se reescribe.
//   * El .cfg original se copia a SecFiles\_migration-YYYYMMDD-HHMMSS\<Carpeta>\
//     antes de reescribirlo. Si la corrida deja resultados revisables, el
//     backup lleva el marcador _REVISAR.txt y no se borra automáticamente.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using App.ConcurrencyDemo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Functions.Security
{
    /// <summary>
    /// Marked Windows-only because AuditBackupAcl reads NTFS access rules through
    /// DirectoryInfo.GetAccessControl and NTAccount. Every public entry point builds a
    /// MigrationReport and reports failures through its FatalError or its entries rather than by
    /// throwing. All of them reach MigrateFile for the per-file work, either in a batch over Table
    /// (RunCore) or for a single file (ChangeKeyClass).
    /// </summary>
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public static class SecretMigrator
    {
        /// <summary>
        /// Context tag passed as the first argument to every SecurityLog call in this class, so all
        /// migrator lines can be filtered together.
        /// </summary>
        private const string Ctx = "Migrator";
        /// <summary>
        /// Backup folders are named BackupPrefix plus the run timestamp. AuditUnroutedFolders skips
        /// any folder starting with this prefix. CleanupBackups lists with the literal pattern
        /// "_migration-*", so the two must stay in step.
        /// </summary>
        private const string BackupPrefix = "_migration-";
        /// <summary>
        /// When a backup folder contains this file, CleanupBackups keeps that folder on every later
        /// run until someone deletes the file by hand.
        /// </summary>
        private const string ReviewMarker = "_REVISAR.txt";

        /// <summary>
        /// Routing table. Folder is matched case-insensitively against the subfolders of SecFiles.
        /// Origin decides how legacy ciphertext is read by Secrets.Reprotect. Fields lists the
        /// top-level JSON string properties that are migrated; other properties are left alone,
        /// except keyClass and headers[].value. RunCore walks the rows in this order. A SecFiles
        /// subfolder missing here that holds .cfg files is reported as Failed by
        /// AuditUnroutedFolders.
        /// </summary>
        private static readonly (string Folder, SecretOrigin Origin, string[] Fields)[] Table =
        {
            ("Thuban", SecretOrigin.ThubanEcb, new[] { "ThubanUser", "ThubanPass" }),
            ("Amazon", SecretOrigin.SecFileCbc, new[] { "AmazonAccessKey", "AmazonSecretKey" }),
            ("DralanexAPI", SecretOrigin.SecFileCbc, new[] { "UserId", "UserPass" }),
            ("Database", SecretOrigin.SecFileCbc, new[] { "ConectionString" }),
            ("Sharepoint", SecretOrigin.SecFileCbc, new[] { "defaultAADAppId", "userId", "userPwd" }),
            ("OpenAI", SecretOrigin.SecFileCbc, new[] { "secretKey" }),
            ("Azure", SecretOrigin.SecFileCbc, new[] { "tenantId", "appId", "clientSecret", "redirectUri", "userID", "userPass" }),
            ("API", SecretOrigin.SecFileCbc, new[] { "url", "json" }),
            ("SFTP", SecretOrigin.SecFileCbc, new[] { "UserName", "Password" }),
            ("Internal", SecretOrigin.SecFileCbc, new[] { "Value" })
        };

        /// <summary>
        /// Simulation only: it is Run with dryRun forced to true, so scope is Completa with no
        /// previous key. Nothing is backed up, written, marked or deleted; the report and the logs
        /// show what a real run would do.
        /// </summary>
        public static MigrationReport DryRun(DateTime timestamp)
        {
            return Run(timestamp, true);
        }

        /// <summary>
        /// Same call as Run: a full-scope pass with no previous key. Values encrypted under a
        /// different key id are reported as orphans and not touched.
        /// </summary>
        public static MigrationReport MigrateLegacyFormats(DateTime timestamp, bool dryRun = false)
        {
            return RunCore(timestamp, null, dryRun, MigrationScope.Completa);
        }

        /// <summary>
        /// Full-scope pass with no previous key. It protects plaintext, re-encrypts legacy formats
        /// and changes key classes. Only non-dry, full runs delete old backups.
        /// </summary>
        public static MigrationReport Run(DateTime timestamp, bool dryRun = false)
        {
            return RunCore(timestamp, null, dryRun, MigrationScope.Completa);
        }

        /// <summary>
        /// Derives the old key from a passphrase and runs in SoloClaves scope. Only current-format
        /// values whose key id equals the derived one are re-encrypted; plaintext and legacy values
        /// are left for a full run. If derivation throws, the report carries FatalError and no file
        /// is read.
        /// </summary>
        public static MigrationReport Rekey(DateTime timestamp, string previousPassphrase, bool dryRun = false)
        {
            try
            {
                // The out keyId is what MigrateValue compares, as uppercase hex, with the key id
                // embedded in each current-format value.
                byte[] key = SecFileKeyResolver.DeriveKeyWithKeyIdOut(previousPassphrase, out byte[] keyId);
                return RunCore(timestamp, new PreviousKey(key, keyId, "passphrase anterior"), dryRun, MigrationScope.SoloClaves);
            }
            catch (Exception ex)
            {
                // The report is built here because RunCore never ran, so TargetKeyId and
                // PreviousKeyId stay unset.
                var report = new MigrationReport { IsDryRun = dryRun, Scope = MigrationScope.SoloClaves };
                report.FatalError = "No se pudo derivar la clave anterior desde la passphrase indicada: " + ex.Message;
                SecurityLog.LogException(Ctx, ex, report.FatalError);
                return report;
            }
        }

        /// <summary>
        /// Same flow as Rekey, but the old key and its id come from
        /// SecFileKeyResolver.GetMachineKeyWithId instead of a passphrase. Scope is again
        /// SoloClaves, so old backups are not cleaned afterwards.
        /// </summary>
        public static MigrationReport RekeyFromMasterKey(DateTime timestamp, bool dryRun = false)
        {
            try
            {
                byte[] key = SecFileKeyResolver.GetMachineKeyWithId(out byte[] keyId);
                return RunCore(timestamp, new PreviousKey(key, keyId, "derivada del KEK"), dryRun, MigrationScope.SoloClaves);
            }
            catch (Exception ex)
            {
                var report = new MigrationReport { IsDryRun = dryRun, Scope = MigrationScope.SoloClaves };
                report.FatalError = "No se pudo derivar la clave anterior desde el KEK: " + ex.Message;
                SecurityLog.LogException(Ctx, ex, report.FatalError);
                return report;
            }
        }

        /// <summary>
        /// Re-encrypts one .cfg under the target key class. The checks run in order: shared
        /// availability, then routing, then file existence. MigrateFile is then called with
        /// targetClass set, which forces the keyClass marker and counts a marker change as a
        /// change. Unlike RunCore, this path writes no review marker, audits no unrouted folders
        /// and cleans no backups.
        /// </summary>
        public static MigrationReport ChangeKeyClass(string folder, string secFileName, SecFileKeyClass target, DateTime timestamp, bool dryRun = false)
        {
            var report = new MigrationReport { IsDryRun = dryRun, Scope = MigrationScope.Completa };
            try
            {
                // Checked before anything is read, so no file is written when the shared key is
                // unavailable. MigrateFile repeats the same test for the batch path, where it
                // yields an Orphaned entry instead.
                if (target == SecFileKeyClass.Shared && !SecFileKeyResolver.SharedAvailable)
                {
                    report.FatalError = "No se puede marcar el archivo como compartido: este puesto no tiene passphrase de SecFiles configurada. Configurala primero, con el mismo valor que el resto de los puestos.";
                    SecurityLog.LogException(Ctx, null, report.FatalError);
                    return report;
                }

                // Table holds value tuples, so FirstOrDefault returns a default tuple whose Folder
                // is null when nothing matches. That is why the next line tests Folder instead of
                // the tuple.
                var route = Table.FirstOrDefault(t => string.Equals(t.Folder, folder, StringComparison.OrdinalIgnoreCase));
                if (route.Folder == null)
                {
                    report.FatalError = "La carpeta '" + folder + "' no está en la tabla de enrutamiento del migrador, así que no se sabe qué campos tiene ni con qué origen leerlos. Agregarla a la tabla antes de poder compartir sus archivos.";
                    SecurityLog.LogException(Ctx, null, report.FatalError);
                    return report;
                }

                // Unlike RunCore, root resolution is not wrapped separately here. A failure
                // reaches the outer catch and becomes FatalError with the exception type name.
                string secFilesRoot = Path.Combine(ckConfig.RootPathGet(), "SecFiles");
                // The path uses folder as the caller passed it, while MigrateFile receives
                // route.Folder as its label. For example, ("amazon", "prod") reads
                // SecFiles\amazon\prod.cfg and logs it as Amazon/prod.
                string path = Path.Combine(secFilesRoot, folder, secFileName + ".cfg");
                if (!File.Exists(path))
                {
                    report.FatalError = "No existe " + path + ".";
                    SecurityLog.LogException(Ctx, null, report.FatalError);
                    return report;
                }

                // The key id of the target class. It goes into the report and the logs, and it is
                // the destination shown by RekeyValue entries.
                report.TargetKeyId = SecFileKeyResolver.GetKeyId(target);
                // Same naming rule as RunCore, at one-second resolution. A call with the same
                // timestamp shares the backup folder, and BackupOriginal keeps whichever copy got
                // there first.
                string backupDir = Path.Combine(secFilesRoot, BackupPrefix + timestamp.ToString("yyyyMMdd-HHmmss"));
                SecurityLog.LogWarn(Ctx, (dryRun ? "[SIMULACRO] " : "")
                    + $"Cambio de clase de {folder}/{secFileName} a {target} "
                    + "(keyId destino=" + report.TargetKeyId + ").");

                // dryRun is forwarded: MigrateFile then only logs what it would write and returns
                // before BackupOriginal.
                MigrateFile(path, route.Folder, route.Origin, route.Fields, backupDir, report, dryRun, null, MigrationScope.Completa, target);
                // No WriteReviewMarker call follows, so a failed value in this path is visible
                // only in the report and the logs.
                LogSummary(report);
            }
            catch (Exception ex)
            {
                report.FatalError = ex.GetType().Name + ": " + ex.Message;
                SecurityLog.LogException(Ctx, ex, "Falló el cambio de clase de " + folder + "/" + secFileName);
            }
            return report;
        }

        /// <summary>
        /// Shared batch pipeline. It resolves SecFiles, computes the run's backup folder and
        /// resolves the target key id before touching any file. It then processes every Table
        /// folder and audits unrouted folders. On real runs it writes the review marker and, in
        /// Completa scope only, cleans backups. After the key check, problems become report entries
        /// rather than aborting the run.
        /// </summary>
        private static MigrationReport RunCore(DateTime timestamp, PreviousKey previousKey, bool dryRun, MigrationScope scope)
        {
            var report = new MigrationReport { IsDryRun = dryRun, Scope = scope };
            try
            {
                string secFilesRoot;
                // Separate try so that a failure to resolve the root path gets its own FatalError
                // message instead of the generic one in the outer catch.
                try
                {
                    secFilesRoot = Path.Combine(ckConfig.RootPathGet(), "SecFiles");
                }
                catch (Exception ex)
                {
                    report.FatalError = "No se pudo resolver el RootPath de Dralanex.";
                    SecurityLog.LogException(Ctx, ex, report.FatalError);
                    return report;
                }

                // A missing SecFiles folder returns an empty report with no FatalError, and
                // LogSummary is not called.
                if (!Directory.Exists(secFilesRoot))
                {
                    SecurityLog.LogInfo(Ctx, "No existe la carpeta SecFiles; nada que migrar.");
                    return report;
                }

                // Only the path is computed here. BackupOriginal creates the folder on the first
                // real write, so a run that changes nothing leaves no backup folder behind.
                string backupDir = Path.Combine(secFilesRoot, BackupPrefix + timestamp.ToString("yyyyMMdd-HHmmss"));
                SecurityLog.LogInfo(Ctx, dryRun
                    ? "SIMULACRO de migración en " + secFilesRoot + " — no se va a escribir nada."
                    : "Iniciando migración de SecFiles en " + secFilesRoot);

                string targetKeyId;
                try
                {
                    // Resolving the id also proves the content key is reachable. If it throws, the
                    // run stops before any file is opened.
                    targetKeyId = SecFileKeyResolver.GetDefaultKeyId();
                }
                catch (Exception ex)
                {
                    report.FatalError = "No se pudo resolver la clave de contenido; no se migra nada. SecretMigrator tiene que correr DESPUÉS de Secrets.EnsureAvailable().";
                    SecurityLog.LogException(Ctx, ex, report.FatalError);
                    return report;
                }

                report.TargetKeyId = targetKeyId;
                // Null when no previous key was supplied; WriteReviewMarker then prints
                // "(ninguno)".
                report.PreviousKeyId = previousKey?.KeyIdHex;
                SecurityLog.LogInfo(Ctx, $"Modo={SecFileKeyResolver.CurrentMode}, keyId destino={targetKeyId}"
                    + (previousKey is null
                        ? ". Sin clave anterior: los valores cifrados con OTRA clave se van a reportar como huérfanos y NO se van a tocar."
                        : $", clave anterior={previousKey.KeyIdHex} ({previousKey.Source})."));

                // Each folder has its own catch, so a listing error in one folder is recorded as a
                // Failed entry with "(carpeta)" placeholders and the remaining folders still run.
                foreach (var (folder, origin, fields) in Table)
                {
                    try
                    {
                        MigrateFolder(secFilesRoot, folder, origin, fields, backupDir, report, dryRun, previousKey, scope);
                    }
                    catch (Exception ex)
                    {
                        report.Add(new MigrationEntry(folder, "(carpeta)", "(carpeta)", MigrationOutcome.Failed, ex.GetType().Name + ": " + ex.Message));
                        SecurityLog.LogException(Ctx, ex, "Falló el procesamiento de la carpeta " + folder);
                    }
                }

                // Runs in dry runs too; it only adds entries and log lines.
                AuditUnroutedFolders(secFilesRoot, report);

                // Dry runs neither write the review marker nor delete any old backup.
                if (!dryRun)
                {
                    // Written before cleanup, so this run's backup folder already carries the
                    // marker when CleanupBackups scans. Later clean runs will keep it as well.
                    WriteReviewMarker(backupDir, report);
                    // SoloClaves runs (Rekey, RekeyFromMasterKey) never delete backups, so the
                    // originals from before re-encryption remain on disk.
                    if (scope == MigrationScope.Completa)
                    {
                        CleanupBackups(secFilesRoot, report);
                    }
                }

                LogSummary(report);
            }
            catch (Exception ex)
            {
                // Anything not handled further down ends here. The caller still receives the
                // report, with entries gathered so far and FatalError set.
                report.FatalError = ex.GetType().Name + ": " + ex.Message;
                SecurityLog.LogException(Ctx, ex, "Error general del migrador; el arranque continúa");
            }
            return report;
        }

        /// <summary>
        /// Sweeps SecFiles for subfolders that are neither backups nor in Table. A folder with at
        /// least one .cfg file, or whose files cannot be listed, gets a Failed entry. For example,
        /// SecFiles\Foo with two .cfg files yields the entry "Foo/(carpeta)" and a log line saying
        /// "2 archivo(s)". Folders with no .cfg files are ignored silently.
        /// </summary>
        private static void AuditUnroutedFolders(string secFilesRoot, MigrationReport report)
        {
            string[] directories;
            try
            {
                // If the root cannot be listed, only a warning is logged and no entry is added, so
                // this alone does not change the report counts.
                directories = Directory.GetDirectories(secFilesRoot);
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(Ctx, $"No se pudieron listar las carpetas de {secFilesRoot} para el barrido de " + $"control: {ex.Message}");
                return;
            }

            // Case-insensitive, matching the lookup in ChangeKeyClass, so "amazon" on disk counts
            // as routed to "Amazon".
            var routed = new HashSet<string>(Table.Select(t => t.Folder), StringComparer.OrdinalIgnoreCase);
            foreach (string directory in directories)
            {
                string name = Path.GetFileName(directory);
                if (string.IsNullOrEmpty(name)
                    || name.StartsWith(BackupPrefix, StringComparison.OrdinalIgnoreCase)
                    || routed.Contains(name))
                {
                    continue;
                }

                int cfgCount;
                try
                {
                    cfgCount = Directory.GetFiles(directory, "*.cfg").Length;
                }
                catch
                {
                    // -1 marks an unknown count. It is treated as non-zero, so the folder is still
                    // reported, and the log says "archivos" instead of a number.
                    cfgCount = -1;
                }

                if (cfgCount != 0)
                {
                    report.Add(new MigrationEntry(name, "(carpeta)", "(carpeta)", MigrationOutcome.Failed, "Carpeta de SecFiles ausente de la tabla de enrutamiento del migrador."));
                    SecurityLog.LogException(Ctx, null, "La carpeta SecFiles\\" + name + " tiene "
                        + (cfgCount < 0 ? "archivos" : $"{cfgCount} archivo(s)")
                        + " .cfg y NO está en la tabla de enrutamiento de SecretMigrator. Esos secretos no se migran ni se re-cifran al cambiar la passphrase, y quedarían ilegibles sin aviso. Agregá la carpeta a la tabla con su SecretOrigin y sus campos. Hasta entonces se conservan los backups de esta corrida.");
                }
            }
        }

        /// <summary>
        /// Missing folders are skipped without an entry. A listing failure is logged and rethrown
        /// so that RunCore records a folder-level Failed entry. Each file is then migrated on its
        /// own, and its exceptions map to outcomes: IOException becomes Deferred for the next
        /// start, UnauthorizedAccessException and anything else become Failed. Invalid JSON never
        /// reaches these catches because MigrateFile handles it.
        /// </summary>
        private static void MigrateFolder(string secFilesRoot, string folder, SecretOrigin origin, string[] fields, string backupDir, MigrationReport report, bool dryRun, PreviousKey previousKey, MigrationScope scope)
        {
            string folderPath = Path.Combine(secFilesRoot, folder);
            if (!Directory.Exists(folderPath))
            {
                return;
            }

            string[] files;
            try
            {
                // Both patterns are listed and merged with an ignore-case Distinct, so a file
                // matched by both appears once.
                files = Directory.GetFiles(folderPath, "*.cfg")
                    .Concat(Directory.GetFiles(folderPath, "*.CFG"))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToArray();
            }
            catch (Exception ex)
            {
                SecurityLog.LogException(Ctx, ex, "No se pudo listar " + folderPath);
                throw;
            }

            foreach (string file in files)
            {
                string secFile = Path.GetFileNameWithoutExtension(file);
                try
                {
                    MigrateFile(file, folder, origin, fields, backupDir, report, dryRun, previousKey, scope);
                }
                catch (IOException ex)
                {
                    report.Add(new MigrationEntry(folder, secFile, "(archivo)", MigrationOutcome.Deferred, ex.Message));
                    SecurityLog.LogWarn(Ctx, $"{folder}/{secFile}: archivo en uso, se difiere al próximo arranque " + $"({ex.Message})");
                }
                catch (UnauthorizedAccessException ex)
                {
                    report.Add(new MigrationEntry(folder, secFile, "(archivo)", MigrationOutcome.Failed, ex.Message));
                    SecurityLog.LogException(Ctx, ex, folder + "/" + secFile + ": sin permisos. Verificá el acceso de la cuenta del servicio sobre la carpeta SecFiles.");
                }
                catch (Exception ex)
                {
                    report.Add(new MigrationEntry(folder, secFile, "(archivo)", MigrationOutcome.Failed, ex.GetType().Name + ": " + ex.Message));
                    SecurityLog.LogException(Ctx, ex, "Falló la migración de " + folder + "/" + secFile);
                }
            }
        }

        /// <summary>
        /// Reads the file as UTF-8 and parses it as a JSON object; invalid JSON gives a Failed
        /// entry and the file stays as it was. The key class comes from targetClass, or else from
        /// the stored keyClass marker plus the non-empty field values. Each listed field and each
        /// headers[i].value string then goes through MigrateValue. The file is written only if
        /// something changed: backup first, then an atomic replace with compact JSON.
        /// </summary>
        private static void MigrateFile(string path, string folder, SecretOrigin origin, string[] fields, string backupDir, MigrationReport report, bool dryRun, PreviousKey previousKey, MigrationScope scope, SecFileKeyClass? targetClass = null)
        {
            string secFile = Path.GetFileNameWithoutExtension(path);
            string text = File.ReadAllText(path, Encoding.UTF8);

            JObject root;
            try
            {
                root = JObject.Parse(text);
            }
            catch (JsonException ex)
            {
                report.Add(new MigrationEntry(folder, secFile, "(archivo)", MigrationOutcome.Failed, "El .cfg no es JSON válido: " + ex.Message));
                SecurityLog.LogException(Ctx, ex, folder + "/" + secFile + ": el .cfg no es JSON válido");
                return;
            }

            bool changed = false;
            // Null when the property is absent or is not a scalar holding a string.
            string storedMarker = (root["keyClass"] as JValue)?.Value as string;
            // Only non-empty string values are handed to ResolveKeyClassMarker; missing, null and
            // non-string fields are dropped.
            string[] values = fields
                .Select(field => (root[field] as JValue)?.Value as string)
                .Where(value => !string.IsNullOrEmpty(value))
                .ToArray();

            // When targetClass is set, the stored marker and the values are ignored entirely.
            SecFileKeyClass keyClass = targetClass ?? SecFileFunctions.ParseKeyClass(SecFileFunctions.ResolveKeyClassMarker(storedMarker, values));
            // A shared file on a station without the shared key is left exactly as found. Its
            // Orphaned entry uses "(archivo)" as the field name.
            if (keyClass == SecFileKeyClass.Shared && !SecFileKeyResolver.SharedAvailable)
            {
                report.Add(new MigrationEntry(folder, secFile, "(archivo)", MigrationOutcome.Orphaned, "Marcado como compartido y este puesto no tiene passphrase configurada."));
                SecurityLog.LogException(Ctx, null, folder + "/" + secFile + ": está marcado como COMPARTIDO entre puestos y acá no hay passphrase configurada. No se migra ni se re-cifra: el archivo queda INTACTO. Configurá la misma passphrase que el resto de los puestos.");
                return;
            }

            string marker = SecFileFunctions.FormatKeyClass(keyClass);
            // The marker is put into root whenever it differs, but it counts as a change only for
            // ChangeKeyClass. In a batch run, a file lacking keyClass whose values are all
            // AlreadyCurrent is not rewritten. The new marker is saved only if some value also
            // changed.
            if (!string.Equals(storedMarker, marker, StringComparison.Ordinal))
            {
                root["keyClass"] = marker;
                if (targetClass.HasValue)
                {
                    changed = true;
                }
            }

            foreach (string field in fields)
            {
                var token = root[field] as JValue;
                // The Type check guards the string cast; numbers, booleans and nulls in a listed
                // field are skipped without an entry.
                if (token != null && token.Type == JTokenType.String
                    && MigrateValue((string)token.Value, origin, folder, secFile, field, report, previousKey, keyClass, scope, out string migrated))
                {
                    token.Value = migrated;
                    changed = true;
                }
            }

            // Every object in a top-level headers array with a string "value" is migrated with the
            // same origin and key class, whether or not headers is listed in Fields.
            if (root["headers"] is JArray headers)
            {
                for (int index = 0; index < headers.Count; index++)
                {
                    if (!(headers[index] is JObject header))
                    {
                        continue;
                    }
                    var valueToken = header["value"] as JValue;
                    if (valueToken == null || valueToken.Type != JTokenType.String)
                    {
                        continue;
                    }
                    // This only labels the report entry. A header with key "Authorization" becomes
                    // "headers[Authorization].value"; one with no key at index 2 becomes
                    // "headers[[2]].value".
                    string headerKey = header["key"]?.ToString() ?? $"[{index}]";
                    if (MigrateValue((string)valueToken.Value, origin, folder, secFile, "headers[" + headerKey + "].value", report, previousKey, keyClass, scope, out string migratedHeader))
                    {
                        valueToken.Value = migratedHeader;
                        changed = true;
                    }
                }
            }

            if (!changed)
            {
                return;
            }

            // Entries were already added by MigrateValue, so a dry-run report has the same
            // outcomes as a real run; only the write is skipped.
            if (dryRun)
            {
                SecurityLog.LogInfo(Ctx, $"[SIMULACRO] {folder}/{secFile} se migraría correctamente.");
                return;
            }

            // The backup must exist before the overwrite. If BackupOriginal throws,
            // WriteAtomically never runs and the original stays in place.
            BackupOriginal(path, folder, secFile, backupDir);
            // Formatting.None writes compact JSON, so the rewritten file no longer has the
            // original indentation.
            WriteAtomically(path, root.ToString(Formatting.None));
            SecurityLog.LogInfo(Ctx, "Migrado " + folder + "/" + secFile);
        }

        /// <summary>
        /// Returns true only when migrated holds a new value to store. For current-format values:
        /// right key gives AlreadyCurrent, a readable key class goes to ChangeValueKeyClass, a key
        /// id equal to previousKey goes to RekeyValue, anything else is Orphaned. Other values stop
        /// here in SoloClaves scope. Otherwise plaintext is protected and legacy ciphertext is
        /// re-protected using origin.
        /// </summary>
        private static bool MigrateValue(string value, SecretOrigin origin, string folder, string secFile, string field, MigrationReport report, PreviousKey previousKey, SecFileKeyClass keyClass, MigrationScope scope, out string migrated)
        {
            migrated = null;
            // Empty values add no entry, so they are not part of the report's totals.
            if (string.IsNullOrEmpty(value))
            {
                return false;
            }

            if (Secrets.IsCurrentFormat(value))
            {
                if (Secrets.IsCorrectKeyFor(value, keyClass))
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.AlreadyCurrent, null));
                    return false;
                }

                // This branch comes before the SoloClaves check, so class changes also happen
                // during Rekey runs.
                if (Secrets.TryGetKeyClass(value, out SecFileKeyClass currentClass))
                {
                    return ChangeValueKeyClass(value, currentClass, keyClass, folder, secFile, field, report, out migrated);
                }

                // The return value is ignored. A null id is replaced by a text that can never
                // match the hex KeyIdHex, so such values end up Orphaned.
                Secrets.TryGetKeyId(value, out string keyId);
                if (keyId == null)
                {
                    keyId = "(sin keyId — formato v4 previo)";
                }

                // The match is ordinal against the uppercase hex from Convert.ToHexString.
                if (previousKey is not null && string.Equals(keyId, previousKey.KeyIdHex, StringComparison.Ordinal))
                {
                    return RekeyValue(value, previousKey, folder, secFile, field, report, keyClass, out migrated);
                }

                // The detail names both ids when a previous key was given, so the log shows which
                // keys were tried; the value itself is not modified.
                string detail = previousKey is null
                    ? $"Cifrado con la clave {keyId}; esta instalación usa {report.TargetKeyId}. No se aportó la clave anterior. " + "Volver a correr con SecretMigrator.Rekey(passphrase anterior)."
                    : $"Cifrado con la clave {keyId}; se aportó {previousKey.KeyIdHex} " + $"y esta instalación usa {report.TargetKeyId}. Ninguna de las dos sirve.";
                report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Orphaned, detail));
                SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: HUÉRFANO. {detail} El valor queda INTACTO. " + "Si la passphrase anterior se perdió, la credencial hay que reingresarla.");
                return false;
            }

            // In SoloClaves scope, plaintext and legacy values get no entry and no change; a later
            // Completa run handles them.
            if (scope == MigrationScope.SoloClaves)
            {
                return false;
            }

            if (!Secrets.IsProtected(value))
            {
                try
                {
                    string protectedValue = Secrets.Protect(value, $"{folder}/{secFile}.{field}", keyClass);
                    // When Protect hands the input back unchanged, nothing is written and the
                    // outcome is AlreadyCurrent rather than a migration.
                    if (string.Equals(protectedValue, value, StringComparison.Ordinal))
                    {
                        report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.AlreadyCurrent, "Secrets.Protect lo devolvió sin tocar (hash o formato heredado)."));
                        return false;
                    }
                    migrated = protectedValue;
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.MigratedFromPlaintext, null));
                    SecurityLog.LogWarn(Ctx, $"{folder}/{secFile}.{field}: estaba en TEXTO PLANO; se protegió con la " + $"clave {keyClass}.");
                    return true;
                }
                catch (Exception ex)
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "No se pudo proteger el texto plano: " + ex.Message));
                    SecurityLog.LogException(Ctx, ex, $"{folder}/{secFile}.{field}: no se pudo proteger un valor en texto plano");
                    return false;
                }
            }

            try
            {
                // Origin comes from the Table row (ThubanEcb or SecFileCbc). A false reprotected
                // means nothing changes, and suspect marks text that came back containing '?'.
                migrated = Secrets.Reprotect(value, origin, out bool reprotected, out bool suspect, $"{folder}/{secFile}.{field}", keyClass);
                if (!reprotected)
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.AlreadyCurrent, "Sin cambios: el valor descifra a vacío, no hay secreto que migrar."));
                    return false;
                }
                // A suspect result still replaces the value, but it counts in Suspect. That makes
                // WriteReviewMarker leave a marker and LogSummary log a warning.
                report.Add(new MigrationEntry(folder, secFile, field,
                    suspect ? MigrationOutcome.MigratedSuspect : MigrationOutcome.Migrated,
                    suspect ? "El texto recuperado contiene '?': el cifrado heredado en ASCII pudo haber destruido caracteres acentuados. Verificar a mano." : null));
                if (suspect)
                {
                    SecurityLog.LogWarn(Ctx, $"{folder}/{secFile}.{field}: posible daño previo por codificación ASCII " + "(el texto recuperado contiene '?'). La credencial puede estar mal guardada desde antes; verificarla a mano.");
                }
                return true;
            }
            catch (Exception ex)
            {
                report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, ex.GetType().Name + ": " + ex.Message));
                // The failing value is logged through SecurityLog.DescribeValue, not as the raw
                // string, and it stays in the file.
                SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: NO se migró, el valor {SecurityLog.DescribeValue(value)} queda intacto. {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Decrypts the value through the default Unprotect path, encrypts the plaintext under the
        /// target class and reads the result back before accepting it. An empty plaintext or a
        /// failed round trip leaves the value intact with a Failed entry. On success the outcome is
        /// Rekeyed with "clase from → to" as detail.
        /// </summary>
        private static bool ChangeValueKeyClass(string value, SecFileKeyClass from, SecFileKeyClass to, string folder, string secFile, string field, MigrationReport report, out string migrated)
        {
            migrated = null;
            try
            {
                string plain = Secrets.Unprotect(value, $"{folder}/{secFile}.{field}");
                // Writing an encryption of an empty string would replace a stored secret with
                // nothing, so empty plaintext stops here.
                if (string.IsNullOrEmpty(plain))
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "El descifrado devolvió vacío al cambiar de clase. No se escribe."));
                    SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: el descifrado dio vacío al pasar de {from} " + "a " + to + ". El valor queda INTACTO.");
                    return false;
                }

                string reprotected = Secrets.Protect(plain, $"{folder}/{secFile}.{field}", to);
                // The new value is used only if it decrypts back to exactly the same plaintext;
                // otherwise the original stays in the file.
                if (Secrets.Unprotect(reprotected, null) != plain)
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "La verificación de ida y vuelta con la clave destino falló."));
                    SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: el valor re-cifrado para la clase {to} no se " + "pudo volver a leer. El valor queda INTACTO.");
                    return false;
                }

                migrated = reprotected;
                report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Rekeyed, $"clase {from} → {to}"));
                return true;
            }
            catch (Exception ex)
            {
                report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "Cambio de clase: " + ex.GetType().Name + ": " + ex.Message));
                SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: falló el cambio de clase {from} → {to}. " + $"El valor queda INTACTO. {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Same shape as ChangeValueKeyClass, but it decrypts with the explicit previous key and
        /// key id. The result is encrypted under the file's key class and verified through the
        /// default Unprotect path. Success records "old hex → TargetKeyId" as detail.
        /// </summary>
        private static bool RekeyValue(string value, PreviousKey previousKey, string folder, string secFile, string field, MigrationReport report, SecFileKeyClass keyClass, out string migrated)
        {
            migrated = null;
            try
            {
                string plain = Secrets.Unprotect(value, previousKey.Key, previousKey.KeyId, $"{folder}/{secFile}.{field}");
                if (string.IsNullOrEmpty(plain))
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "El descifrado con la clave anterior devolvió vacío. No se escribe."));
                    SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: el descifrado con la clave anterior dio " + "vacío. El valor queda INTACTO.");
                    return false;
                }

                string reprotected = Secrets.Protect(plain, $"{folder}/{secFile}.{field}", keyClass);
                // Verification uses the default key path with no explicit key, so it proves the
                // new value is readable by later normal reads.
                if (Secrets.Unprotect(reprotected, null) != plain)
                {
                    report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "La verificación de ida y vuelta con la clave nueva falló."));
                    SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: el valor re-cifrado no se pudo volver a " + "leer. El valor queda INTACTO. Es un error de derivación, no de datos.");
                    return false;
                }

                migrated = reprotected;
                report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Rekeyed, previousKey.KeyIdHex + " → " + report.TargetKeyId));
                return true;
            }
            catch (Exception ex)
            {
                report.Add(new MigrationEntry(folder, secFile, field, MigrationOutcome.Failed, "Re-cifrado: " + ex.GetType().Name + ": " + ex.Message));
                SecurityLog.LogError(Ctx, $"{folder}/{secFile}.{field}: falló el re-cifrado con la clave anterior " + $"({previousKey.Source}). El valor queda INTACTO. {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Writes to a unique temp file next to the target, then replaces the target with it. For
        /// example, the temp name is "prod.cfg.&lt;process id&gt;.&lt;32 hex digits&gt;.migrating".
        /// CreateNew fails rather than reuse an existing file. On any failure the temp file is
        /// deleted if possible and the original exception is rethrown, leaving the target as it
        /// was.
        /// </summary>
        private static void WriteAtomically(string path, string content)
        {
            string tempPath = $"{path}.{Environment.ProcessId}.{Guid.NewGuid():N}.migrating";
            try
            {
                // UTF-8 without a byte-order mark.
                byte[] bytes = new UTF8Encoding(false).GetBytes(content);
                using (var stream = new FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                {
                    stream.Write(bytes, 0, bytes.Length);
                    // Flush(true) also flushes operating-system buffers, so the bytes are on disk
                    // before the move.
                    stream.Flush(true);
                }
                MoveWithRetry(tempPath, path);
            }
            catch
            {
                try
                {
                    if (File.Exists(tempPath))
                    {
                        File.Delete(tempPath);
                    }
                }
                catch (Exception ex)
                {
                    SecurityLog.LogWarn(Ctx, "No se pudo eliminar el temporal " + tempPath + ": " + ex.Message);
                }
                // Rethrows the original exception, so MigrateFolder still sees an IOException as
                // Deferred.
                throw;
            }
        }

        /// <summary>
        /// Up to four overwrite moves. Only IOException is retried; any other exception propagates
        /// at once. After failures it sleeps 120, 240, 360 and 480 ms, 1200 ms in total, including
        /// the wait after the last attempt. The last IOException is then thrown.
        /// </summary>
        private static void MoveWithRetry(string source, string destination)
        {
            IOException lastError = null;
            for (int attempt = 1; attempt <= 4; attempt++)
            {
                try
                {
                    File.Move(source, destination, true);
                    return;
                }
                catch (IOException ex)
                {
                    lastError = ex;
                    Thread.Sleep(120 * attempt);
                }
            }
            throw lastError;
        }

        /// <summary>
        /// Copies the original into backupDir\folder\secFile.cfg unless a copy already exists. The
        /// first copy wins, so the backup keeps the state from before this run even when the same
        /// file is written twice with one timestamp. File.Copy without overwrite enforces the same
        /// rule.
        /// </summary>
        private static void BackupOriginal(string path, string folder, string secFile, string backupDir)
        {
            string folderBackup = Path.Combine(backupDir, folder);
            string backupPath = Path.Combine(folderBackup, secFile + ".cfg");
            if (File.Exists(backupPath))
            {
                return;
            }

            // Must be evaluated before CreateDirectory, so the ACL audit runs only when this call
            // created the run's backup folder.
            bool createdBackupDir = !Directory.Exists(backupDir);
            Directory.CreateDirectory(folderBackup);
            if (createdBackupDir)
            {
                AuditBackupAcl(backupDir);
            }
            File.Copy(path, backupPath, false);
        }

        /// <summary>
        /// Reads explicit and inherited Allow rules as account names and collects broad groups
        /// matched by name. A match produces one log line; the ACL itself is not changed and the
        /// migration is not stopped. Any failure while reading rules is logged at info level only.
        /// </summary>
        private static void AuditBackupAcl(string backupDir)
        {
            try
            {
                AuthorizationRuleCollection rules = new DirectoryInfo(backupDir).GetAccessControl().GetAccessRules(true, true, typeof(NTAccount));
                var broadAccess = new List<string>();
                foreach (FileSystemAccessRule rule in rules)
                {
                    if (rule.AccessControlType != AccessControlType.Allow)
                    {
                        continue;
                    }
                    string identity = rule.IdentityReference.Value;
                    // The same identity can appear in several rules, so it is listed only once.
                    if ((identity.Equals("Everyone", StringComparison.OrdinalIgnoreCase)
                         || identity.EndsWith("\\Everyone", StringComparison.OrdinalIgnoreCase)
                         || identity.EndsWith("\\Users", StringComparison.OrdinalIgnoreCase)
                         || identity.EndsWith("\\Authenticated Users", StringComparison.OrdinalIgnoreCase)
                         || identity.EndsWith("\\INTERACTIVE", StringComparison.OrdinalIgnoreCase))
                        && !broadAccess.Contains(identity))
                    {
                        broadAccess.Add(identity);
                    }
                }

                if (broadAccess.Count > 0)
                {
                    SecurityLog.LogException(Ctx, null, "La carpeta de backup " + backupDir + " es accesible por " + string.Join(", ", broadAccess) + ". Contiene los .cfg ORIGINALES, cifrados con claves que están en el fuente: cualquiera que pueda leerla tiene las credenciales. La carpeta hereda la ACL de SecFiles, así que el problema está ahí y no en el backup. Restringir SecFiles y borrar estos backups a mano.");
                }
            }
            catch (Exception ex)
            {
                SecurityLog.LogInfo(Ctx, "No se pudo auditar la ACL del backup " + backupDir + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Writes the marker only if the run has suspect, failed or orphaned entries; Deferred
        /// alone does not trigger it. The backup folder must also exist, which means at least one
        /// file was backed up in this run. Each problem becomes a tab-separated line such as
        /// "Orphaned&lt;TAB&gt;Amazon/prod.AmazonSecretKey&lt;TAB&gt;detail". A write failure is
        /// only logged.
        /// </summary>
        private static void WriteReviewMarker(string backupDir, MigrationReport report)
        {
            if (report.Suspect == 0 && report.Failed == 0 && report.Orphaned == 0)
            {
                return;
            }
            if (!Directory.Exists(backupDir))
            {
                return;
            }

            try
            {
                var lines = new List<string>
                {
                    "Revisar antes de borrar esta carpeta.",
                    "Contiene los .cfg originales, cifrados con claves que están en el fuente:",
                    "trátalos como si estuvieran en texto plano.",
                    "",
                    "keyId destino de la corrida: " + report.TargetKeyId,
                    "keyId anterior aportado:     " + (report.PreviousKeyId ?? "(ninguno)"),
                    ""
                };
                lines.AddRange(report.Entries
                    .Where(entry => entry.Outcome == MigrationOutcome.MigratedSuspect
                                    || entry.Outcome == MigrationOutcome.Orphaned
                                    || entry.Outcome == MigrationOutcome.Failed)
                    .Select(entry => $"{entry.Outcome}\t{entry.Folder}/{entry.SecFile}.{entry.Field}\t{entry.Detail}"));
                File.WriteAllLines(Path.Combine(backupDir, ReviewMarker), lines, Encoding.UTF8);
                SecurityLog.LogWarn(Ctx, $"Se dejó {ReviewMarker} en {backupDir}: el backup no se va a borrar " + "automáticamente hasta que alguien revise y elimine ese archivo.");
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(Ctx, "No se pudo escribir el marcador de revisión: " + ex.Message);
            }
        }

        /// <summary>
        /// If the report is not clean, every backup is kept. Otherwise it deletes each
        /// "_migration-*" folder without a review marker, including this run's own folder. A folder
        /// that cannot be deleted is logged and the loop continues with the next one.
        /// </summary>
        private static void CleanupBackups(string secFilesRoot, MigrationReport report)
        {
            if (!report.IsClean)
            {
                SecurityLog.LogWarn(Ctx, $"Se conservan los backups de migración: {report.Failed} fallidos, {report.Suspect} sospechosos, {report.Orphaned} huérfanos, {report.Deferred} diferidos.");
                return;
            }

            string[] backups;
            try
            {
                // The pattern is the literal form of BackupPrefix; changing one without the other
                // leaves old backups undeleted.
                backups = Directory.GetDirectories(secFilesRoot, "_migration-*");
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(Ctx, "No se pudieron listar los backups previos: " + ex.Message);
                return;
            }

            foreach (string backup in backups)
            {
                try
                {
                    if (File.Exists(Path.Combine(backup, ReviewMarker)))
                    {
                        SecurityLog.LogWarn(Ctx, $"Se conserva {backup}: tiene {ReviewMarker} pendiente de revisión.");
                        continue;
                    }
                    Directory.Delete(backup, true);
                    SecurityLog.LogInfo(Ctx, "Backup de migración eliminado: " + backup);
                }
                catch (Exception ex)
                {
                    SecurityLog.LogException(Ctx, ex, "No se pudo eliminar el backup " + backup + ". Contiene secretos prácticamente en claro: borrarlo a mano.");
                }
            }
        }

        /// <summary>
        /// A report with no entries logs "nothing to do". Otherwise it logs one summary at Error
        /// level if anything failed or is orphaned, Warn if anything is suspect or deferred, and
        /// Info otherwise. Then it adds orphan advice and one line per problem entry. Deferred
        /// entries are listed here but not in the review marker.
        /// </summary>
        private static void LogSummary(MigrationReport report)
        {
            string prefix = report.IsDryRun ? "[SIMULACRO] " : "";
            if (report.Total == 0)
            {
                SecurityLog.LogInfo(Ctx, prefix + "Migración de SecFiles: nada que hacer.");
                return;
            }

            string summary = prefix + "Migración de SecFiles (keyId destino=" + report.TargetKeyId + "): "
                + $"{report.Migrated} migrados, "
                + $"{report.MigratedFromPlaintext} desde texto plano, "
                + $"{report.Rekeyed} re-cifrados, "
                + $"{report.AlreadyCurrent} ya al día, "
                + $"{report.Suspect} sospechosos, {report.Orphaned} huérfanos, "
                + $"{report.Deferred} diferidos, {report.Failed} fallidos.";

            if (report.Failed > 0 || report.Orphaned > 0)
            {
                SecurityLog.LogError(Ctx, summary);
            }
            else if (report.Suspect > 0 || report.Deferred > 0)
            {
                SecurityLog.LogWarn(Ctx, summary);
            }
            else
            {
                SecurityLog.LogInfo(Ctx, summary);
            }

            if (report.Orphaned > 0)
            {
                SecurityLog.LogError(Ctx, $"{report.Orphaned} valores están cifrados con una clave que esta instalación " + "no tiene. Reintentar la migración NO los va a recuperar. Las dos únicas salidas son: correr SecretMigrator.Rekey() aportando la passphrase con la que se cifraron, o reingresar esas credenciales desde el formulario. Los valores quedaron INTACTOS: si la passphrase aparece, todavía sirven.");
            }

            foreach (MigrationEntry entry in report.Entries.Where(entry =>
                         entry.Outcome == MigrationOutcome.MigratedSuspect
                         || entry.Outcome == MigrationOutcome.Orphaned
                         || entry.Outcome == MigrationOutcome.Failed
                         || entry.Outcome == MigrationOutcome.Deferred))
            {
                string line = $"{entry.Folder}/{entry.SecFile}.{entry.Field} → {entry.Outcome}: {entry.Detail}";
                if (entry.Outcome == MigrationOutcome.Orphaned || entry.Outcome == MigrationOutcome.Failed)
                {
                    SecurityLog.LogError(Ctx, line);
                }
                else
                {
                    SecurityLog.LogWarn(Ctx, line);
                }
            }
        }

        /// <summary>
        /// Carries the old key bytes, their key id and a Source label used only in log text.
        /// KeyIdHex is recomputed on each access as uppercase hex. It is compared ordinally with
        /// ids from Secrets.TryGetKeyId and stored as report.PreviousKeyId.
        /// </summary>
        private sealed record PreviousKey(byte[] Key, byte[] KeyId, string Source)
        {
            internal string KeyIdHex => Convert.ToHexString(KeyId);
        }
    }
}
