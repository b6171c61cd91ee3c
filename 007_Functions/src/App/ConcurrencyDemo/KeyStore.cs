/*
 * Finds, loads or creates a machine-bound 32-byte key-encryption key, caches it for the process,
 * and derives purpose-specific keys and a short fingerprint from it. The key is stored as a DPAPI
 * LocalMachine blob. Its path is worked out once and shared through KeyFilePath: the environment
 * variable comes first, then a pointer file beside the executable, then a default under the common
 * application data folder. Every member that needs the key goes through GetKeyEncryptionKey, which
 * reads the existing file or generates a new one, then audits folder and file ACLs and records the
 * calling account. Small text logs and a marker file are written next to the key, and unreadable
 * or missing keys produce explanatory errors instead of a silent replacement.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Text;
using Functions.Security;

namespace App.ConcurrencyDemo
{
    /// <summary>
    /// Windows-only because the code depends on DPAPI (ProtectedData), NTFS access rules and
    /// WindowsIdentity.
    /// </summary>
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    internal static class KeyStore
    {
        private const string ContextLabel = "MasterKey";
        private const string EnvVarName = "DRALANEX_MASTERKEY_PATH";
        private const string PointerFileName = "Dralanex.masterkeypath";
        private const string HomeFolderName = "Dralanex";
        private const string DefaultKeyFileName = "master.dpapi";
        private const byte KeyFormatVersion = 1;
        private const int KekLength = 32;
        /// <summary>
        /// The decrypted payload layout is one KeyFormatVersion byte followed by the KekLength key
        /// bytes, so 1 + 32 = 33. ReadKekFile rejects any payload with another length or first
        /// byte.
        /// </summary>
        private const int KeyFileLength = 33;
        /// <summary>
        /// Prefixed to the key before hashing, so the logged fingerprint is a hash of label plus
        /// key rather than of the raw key bytes.
        /// </summary>
        private const string FingerprintLabel = "Dralanex.MasterKey.Fingerprint.v1";
        private const string GenerationLogSuffix = ".gen";
        private const string ReadersLogSuffix = ".readers";
        /// <summary>
        /// Upper bound on lines in the readers log. Once it is reached, RecordReader warns and
        /// stops appending.
        /// </summary>
        private const int ReadersLogMaxLines = 200;
        private const string SecFileKeyFileName = "Dralanex.secfilekey";
        private const string MarkerFileName = "_clave-maestra.txt";

        /// <summary>
        /// Null until the first successful load. It is volatile so the unlocked fast-path read in
        /// GetKeyEncryptionKey sees a value fully published by the thread that set it under Gate.
        /// </summary>
        private static volatile byte[] _cachedKek;
        /// <summary>
        /// Set once under Gate by KeyFilePath. It is volatile for the same double-checked pattern
        /// as _cachedKek.
        /// </summary>
        private static volatile string _resolvedPath;

        /// <summary>
        /// DPAPI optional entropy. Protect and Unprotect must use identical bytes, so changing this
        /// value makes every existing key file fail to decrypt.
        /// </summary>
        private static readonly byte[] DpapiEntropy =
            Encoding.UTF8.GetBytes("Dralanex.MasterKey.v1");

        /// <summary>
        /// Serializes both path resolution and key loading or generation, so only one thread per
        /// process ever runs them.
        /// </summary>
        private static readonly object Gate = new object();

        internal static string KeyFilePath
        {
            get
            {
                // Fast path without the lock once the path is known.
                if (_resolvedPath != null) return _resolvedPath;
                lock (Gate)
                {
                    // Checked again inside the lock because another thread may have resolved the
                    // path while this one waited. Without the check, resolution and its redirect
                    // logging could run twice.
                    if (_resolvedPath == null)
                        _resolvedPath = ResolveKeyFilePath();
                    return _resolvedPath;
                }
            }
        }

        /// <summary>
        /// Returns the key file path from the first source that is set. A non-blank environment
        /// variable wins, then a non-blank pointer file, then the default location. A redirected
        /// value is validated and logged before it is returned.
        /// </summary>
        private static string ResolveKeyFilePath()
        {
            string pointerTarget = null;
            string envTarget = null;
            try
            {
                // The pointer file is read only when this variable is blank, so a set variable
                // fully overrides the pointer file.
                envTarget = Environment.GetEnvironmentVariable(EnvVarName);
                if (string.IsNullOrWhiteSpace(envTarget))
                {
                    string pointerFile = Path.Combine(AppContext.BaseDirectory, PointerFileName);
                    if (File.Exists(pointerFile))
                        pointerTarget = File.ReadAllText(pointerFile);
                }
            }
            catch (Exception ex)
            {
                // The error is rethrown rather than falling through to the default path. A silent
                // fallback could make GetKeyEncryptionKey generate a different key at the default
                // location.
                SecurityLog.LogWarn(ContextLabel, "No se pudo evaluar el desvío de ruta de la clave maestra: " + ex.Message +
                    ". NO se usa la ubicación por defecto: allí podría generarse una clave nueva que dejaría ilegibles los secretos ya protegidos.");
                throw;
            }

            if (!string.IsNullOrWhiteSpace(envTarget))
            {
                string resolved = ValidateTarget(envTarget, "la variable de entorno " + EnvVarName);
                // Every accepted redirect is logged through LogException with no exception object,
                // so each process start that uses the override leaves a record.
                SecurityLog.LogException(ContextLabel, null,
                    "Clave maestra redirigida por " + EnvVarName + " a '" + resolved +
                    "'. Es una opción de DEPURACIÓN: si esto aparece en un log de producción, " +
                    "la protección de secretos está fuera de su configuración soportada.");
                return resolved;
            }

            if (!string.IsNullOrWhiteSpace(pointerTarget))
            {
                string resolved = ValidateTarget(pointerTarget, "el archivo " + PointerFileName);
                SecurityLog.LogException(ContextLabel, null,
                    "Clave maestra redirigida por " + PointerFileName + " a '" + resolved + "'. " +
                    "Configuración soportada solo si el directorio destino tiene una ACL " +
                    "restringida definida por el administrador.");
                return resolved;
            }

            // Fallback when neither redirect is set: CommonApplicationData joined with
            // HomeFolderName and DefaultKeyFileName. This path is not passed through
            // ValidateTarget.
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                HomeFolderName,
                DefaultKeyFileName);
        }

        /// <summary>
        /// Normalizes a user-supplied path and rejects relative paths and directory paths by
        /// throwing ArgumentException after logging. A network path only logs a warning and is
        /// still returned.
        /// </summary>
        private static string ValidateTarget(string raw, string source)
        {
            // Strips whitespace, then surrounding quotes, then whitespace again. For example, a
            // raw value of two spaces, a quoted C:\Keys\m.dpapi and a trailing space becomes
            // C:\Keys\m.dpapi.
            string candidate = raw.Trim().Trim('"').Trim();

            // On Windows, a rooted path can still be drive- or root-relative. "\keys\m" has root
            // "\" (length 1) and "C:keys" has root "C:" (length 2), so both are rejected.
            // "C:\keys\m" has root "C:\" (length 3) and a UNC path has a longer root, so both
            // pass. Where the separator is '/', any rooted path passes.
            if (!(Path.IsPathRooted(candidate) && (Path.GetPathRoot(candidate).Length > 2 || Path.DirectorySeparatorChar == '/'))) // net48: no Path.IsPathFullyQualified
            {
                string msg =
                    "La ruta de clave maestra indicada por " + source + " ('" + candidate +
                    "') no es absoluta. Una ruta relativa se resuelve contra el directorio de " +
                    "trabajo del proceso, que en un servicio de Windows no es el directorio de " +
                    "la aplicación y puede cambiar entre arranques: el mismo equipo terminaría " +
                    "usando archivos de clave distintos y los secretos ya protegidos quedarían " +
                    "ilegibles. Indicá la ruta completa del archivo, por ejemplo " +
                    "C:\\ProgramData\\Dralanex\\master.dpapi";
                SecurityLog.LogException(ContextLabel, null, msg);
                throw new ArgumentException(msg);
            }

            // A path counts as a directory if one exists there or if it ends in either separator,
            // such as C:\Keys\. The trailing-separator check catches directories that do not exist
            // yet.
            if (Directory.Exists(candidate) ||
                candidate.EndsWith(Path.DirectorySeparatorChar) ||
                candidate.EndsWith(Path.AltDirectorySeparatorChar))
            {
                string msg =
                    "La ruta de clave maestra indicada por " + source + " ('" + candidate +
                    "') es un DIRECTORIO. Tiene que ser la ruta completa del ARCHIVO, incluido " +
                    "su nombre (por ejemplo ...\\master.dpapi).";
                SecurityLog.LogException(ContextLabel, null, msg);
                throw new ArgumentException(msg);
            }

            // UNC paths (leading double backslash) are still accepted after this warning. The key
            // then works only on the machine that created the blob.
            if (candidate.StartsWith(@"\\", StringComparison.Ordinal))
            {
                SecurityLog.LogException(ContextLabel, null,
                    "La clave maestra (" + candidate + ") está en una ruta de red. Un blob " +
                    "DPAPI LocalMachine solo se puede descifrar en la máquina que lo creó, así " +
                    "que compartir el archivo NO comparte la clave: cada equipo va a fallar o a " +
                    "generar la suya. Tiene que estar en disco local.");
            }

            return candidate;
        }

        /// <summary>
        /// Returns the cached key or loads it once under Gate. If ReadKekFile or TryGenerateKek
        /// throws, nothing is cached and the next call tries again. Every call returns the same
        /// cached array reference.
        /// </summary>
        internal static byte[] GetKeyEncryptionKey()
        {
            if (_cachedKek != null) return _cachedKek;
            lock (Gate)
            {
                // Re-checked after taking the lock so that concurrent first callers do not each
                // read or generate the file.
                if (_cachedKek != null) return _cachedKek;

                string path = KeyFilePath;
                if (File.Exists(path))
                    _cachedKek = ReadKekFile(path);
                else
                    _cachedKek = TryGenerateKek(path);

                // These steps run only on the first successful load per process, after the key is
                // cached, and they report what they find through the log. A failed audit does not
                // undo the cached key.
                EnsureProtectedAcl(path);
                RecordReader(path);
                // Logs the 8-character fingerprint, never the key, so machines can be compared.
                SecurityLog.LogInfo(ContextLabel, "Clave maestra disponible (huella=" + ComputeFingerprint(_cachedKek) + ").");
                return _cachedKek;
            }
        }

        /// <summary>
        /// Reads the DPAPI blob, decrypts it with the fixed entropy, checks the version byte and
        /// length, and returns a fresh 32-byte array. It never generates a replacement. Every
        /// failure becomes an exception with guidance.
        /// </summary>
        private static byte[] ReadKekFile(string path)
        {
            byte[] protectedBlob;
            try
            {
                protectedBlob = File.ReadAllBytes(path);
            }
            catch (UnauthorizedAccessException uEx)
            {
                // The helper only builds and logs the exception; the throw happens here.
                throw ForeignKeyFileProbablyInaccessible(path, uEx);
            }
            catch (IOException ioEx)
            {
                throw new IOException(
                    "No se pudo leer la clave maestra de Dralanex (" + path + "): " + ioEx.Message +
                    ". Si el archivo está en uso, reintentar; si está en un recurso de red, " +
                    "moverlo a disco local (un blob DPAPI no es utilizable desde otra máquina).", ioEx);
            }

            // A zero-byte file is checked before Unprotect so it gets its own message instead of a
            // generic decryption failure.
            if (protectedBlob.Length == 0)
            {
                string msg =
                    "La clave maestra de Dralanex (" + path + ") existe pero está VACÍA (0 bytes). " +
                    "Casi seguro se interrumpió su creación. Si esta instalación todavía no " +
                    "protegió ningún secreto |EncV4|, se puede BORRAR el archivo y dejar que se " +
                    "regenere en el próximo arranque. Si ya protegió secretos con la clave " +
                    "anterior, el archivo vacío no los recupera: hay que restaurar el archivo " +
                    "original desde un respaldo de ESTA misma máquina, o reingresar las " +
                    "credenciales.";
                SecurityLog.LogException(ContextLabel, null, msg);
                throw new CryptographicException(msg);
            }

            byte[] payload;
            try
            {
                // LocalMachine scope lets any process on this machine decrypt the blob, but not a
                // process on another machine. That is why copied files fail here.
                payload = ProtectedData.Unprotect(protectedBlob, DpapiEntropy, DataProtectionScope.LocalMachine);
            }
            catch (CryptographicException cex)
            {
                SecurityLog.LogException(ContextLabel, cex,
                    "La clave maestra existe pero no se puede descifrar (" + path + "). NO se " +
                    "genera una nueva: eso destruiría todos los secretos ya protegidos.");
                throw new CryptographicException(
                    "La clave maestra de Dralanex (" + path + ") existe pero no se puede descifrar. " +
                    "Causas probables:\n" +
                    "  • El archivo se copió desde OTRA MÁQUINA. Un blob DPAPI no es portable.\n" +
                    "  • El archivo está corrupto o truncado.\n" +
                    "  • Se restauró un respaldo de otro equipo.\n" +
                    "NO se generó una clave nueva a propósito: hacerlo dejaría ilegibles todos " +
                    "los secretos ya protegidos. Si esta instalación no tiene secretos |EncV4| " +
                    "todavía, se puede borrar el archivo y dejar que se regenere. Si los tiene, " +
                    "hay que recuperar la clave original o reingresar todas las credenciales.",
                    cex);
            }

            // A decrypted payload that is too short, too long, or tagged with another version is
            // refused rather than partially used.
            if (payload.Length != KeyFileLength || payload[0] != KeyFormatVersion)
            {
                int lengthFound = payload.Length;
                // An empty payload has no version byte, so 0 is reported for it.
                int versionFound = payload.Length == 0 ? 0 : payload[0];
                // The decrypted bytes are zeroed before throwing so the rejected key material does
                // not stay in memory.
                CryptographicOperations.ZeroMemory(payload);
                throw new CryptographicException(
                    "La clave maestra de Dralanex (" + path + ") tiene un formato no reconocido " +
                    "(" + lengthFound + " bytes, versión " + versionFound + "; " +
                    "se esperaban " + KeyFileLength + " bytes, versión " + KeyFormatVersion + "). " +
                    "El archivo está corrupto. NO se regenera automáticamente.");
            }

            byte[] kek = new byte[KekLength];
            // Skips the version byte at offset 0. Bytes 1 to 32 of the payload become the key.
            Buffer.BlockCopy(payload, 1, kek, 0, KekLength);
            CryptographicOperations.ZeroMemory(payload);
            return kek;
        }

        /// <summary>
        /// Creates the directory if needed, generates a random key, and writes its DPAPI blob with
        /// CreateNew. It then appends a generation record and logs whether an earlier generation is
        /// on record. If writing hits an IOException, it reads whatever file is now at the path
        /// instead.
        /// </summary>
        private static byte[] TryGenerateKek(string path)
        {
            string dir = Path.GetDirectoryName(path);
            try
            {
                // A directory created here inherits its parent's permissions, which is why
                // creation is logged as an exception-level entry.
                if (!Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                    SecurityLog.LogException(ContextLabel, null,
                        "Se creó la carpeta de la clave maestra (" + dir + ") desde la aplicación. " +
                        "Debería haberla creado el instalador con una ACL restringida. Tal como " +
                        "queda, hereda los permisos de la carpeta padre y probablemente sea " +
                        "legible por cualquier usuario de esta máquina. Hay que restringirla.");
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                throw ForeignKeyFileProbablyInaccessible(dir, ex);
            }

            // Read before the new record is appended, so the new fingerprint never counts as
            // evidence of an earlier key.
            string priorFingerprint = ReadPriorGenerationRecord(path);
            // Cryptographically strong random bytes for the new key.
            byte[] kek = RandomNumberGenerator.GetBytes(KekLength);

            byte[] payload = new byte[KeyFileLength];
            payload[0] = KeyFormatVersion;
            Buffer.BlockCopy(kek, 0, payload, 1, KekLength);

            try
            {
                byte[] protectedBlob = ProtectedData.Protect(payload, DpapiEntropy, DataProtectionScope.LocalMachine);
                // CreateNew fails with an IOException when the file already exists, for example
                // when another process created it after the File.Exists check. FileShare.None
                // keeps other readers out until the write completes.
                using (var fs = new FileStream(path, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                {
                    fs.Write(protectedBlob, 0, protectedBlob.Length);
                    // Flush(true) pushes the blob to disk before the generation is recorded and
                    // the key is used.
                    fs.Flush(true);
                }

                string fingerprint = ComputeFingerprint(kek);
                // Appended only after the blob is on disk, so a record always refers to a key file
                // that was written.
                AppendGenerationRecord(path, fingerprint);

                // An empty prior record means no earlier generation is known, which is treated as
                // a first start. Otherwise the warning includes every earlier record joined by " |
                // ".
                if (string.IsNullOrEmpty(priorFingerprint))
                {
                    SecurityLog.LogException(ContextLabel, null,
                        "NUEVA clave maestra generada en " + path + " (huella=" + fingerprint + "). " +
                        "No hay bitácora de claves anteriores en esta máquina, así que lo esperable " +
                        "es que sea el PRIMER arranque. Si esta instalación ya venía protegiendo " +
                        "secretos, quedaron ilegibles: hay que averiguar qué pasó con el archivo " +
                        "anterior ANTES de reingresar credenciales. Anotá la huella: es lo que " +
                        "permite comparar máquinas cuando un valor no descifra.");
                }
                else
                {
                    SecurityLog.LogException(ContextLabel, null,
                        "⚠ SE GENERÓ UNA CLAVE MAESTRA NUEVA (huella=" + fingerprint + ") EN UNA MÁQUINA QUE YA " +
                        "TENÍA OTRA. Bitácora previa: " + priorFingerprint + ". " +
                        StakesLine() +
                        " Si el archivo anterior todavía existe en algún respaldo de ESTA misma " +
                        "máquina, restaurarlo AHORA y borrar el nuevo. Causa habitual: alguien " +
                        "borró o movió el archivo de clave, o cambió la ruta de desvío. Nunca es " +
                        "una operación de rutina.");
                }

                return kek;
            }
            catch (IOException ioEx)
            {
                // Any IOException during protect or write lands here, including the CreateNew
                // conflict. The unused local key is zeroed and the file is read with ReadKekFile,
                // which throws if that file is empty or unreadable.
                CryptographicOperations.ZeroMemory(kek);
                SecurityLog.LogInfo(ContextLabel,
                    "El archivo de clave apareció en " + path + " durante la generación " +
                    "(carrera con otro proceso: " + ioEx.Message + "). Se usa el que escribió el " +
                    "otro proceso.");
                return ReadKekFile(path);
            }
            catch (UnauthorizedAccessException uAuthEx)
            {
                CryptographicOperations.ZeroMemory(kek);
                throw ForeignKeyFileProbablyInaccessible(path, uAuthEx);
            }
            finally
            {
                // The payload copy is zeroed on every path. The key array itself is zeroed only on
                // the failure paths, because on success it is returned to the caller for caching.
                CryptographicOperations.ZeroMemory(payload);
            }
        }

        /// <summary>
        /// Builds and logs an access-denied message naming the current Windows account, then
        /// returns the exception for the caller to throw. If the account name cannot be read, a
        /// placeholder is used.
        /// </summary>
        private static UnauthorizedAccessException ForeignKeyFileProbablyInaccessible(
            string path, Exception inner)
        {
            string user;
            try { user = System.Security.Principal.WindowsIdentity.GetCurrent().Name; }
            catch { user = "(no se pudo determinar)"; }

            string message =
                "La cuenta '" + user + "' no tiene acceso a la clave maestra de Dralanex (" + path + ").\n" +
                "Hay que otorgarle lectura sobre esa carpeta. Lo hace el ADMINISTRADOR o el " +
                "instalador — la aplicación no modifica permisos a propósito:\n" +
                "  • Cuenta de servicio del robot o de la API: agregarla al grupo de servicio.\n" +
                "  • Usuario interactivo de Dralanex escritorio: agregarlo al grupo de usuarios de " +
                "la aplicación. El escritorio NECESITA esta clave para abrir la configuración y " +
                "guardar credenciales.\n" +
                "⚠ NO BORRAR ese archivo. " +
                StakesLine();

            SecurityLog.LogException(ContextLabel, inner, message);
            return new UnauthorizedAccessException(message, inner);
        }

        /// <summary>
        /// The generation log sits beside the key file with ".gen" appended to the full file name,
        /// for example master.dpapi.gen.
        /// </summary>
        private static string GenerationLogPath(string keyPath)
        {
            return keyPath + GenerationLogSuffix;
        }

        /// <summary>
        /// Returns all recorded generations joined with " | ", for example "lineA | lineB" for two
        /// lines. It returns an empty string when the log is missing, has no lines, or cannot be
        /// read; read errors are only logged.
        /// </summary>
        private static string ReadPriorGenerationRecord(string keyPath)
        {
            try
            {
                string logPath = GenerationLogPath(keyPath);
                if (!File.Exists(logPath)) return "";
                string[] linesText = File.ReadAllLines(logPath);
                if (linesText.Length == 0) return "";
                return string.Join(" | ", linesText);
            }
            catch (Exception ex)
            {
                SecurityLog.LogInfo(ContextLabel, "No se pudo leer la bitácora de claves maestras: " + ex.Message);
                return "";
            }
        }

        /// <summary>
        /// Appends one tab-separated line: UTC timestamp with a literal Z, fingerprint, machine
        /// name and account. Failures are logged as warnings and not thrown, because the key file
        /// has already been written.
        /// </summary>
        private static void AppendGenerationRecord(string keyPath, string fingerprint)
        {
            try
            {
                string user;
                try { user = System.Security.Principal.WindowsIdentity.GetCurrent().Name; }
                catch { user = "?"; }
                string line =
                    DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") + "Z" +
                    "\thuella=" + fingerprint +
                    "\tmaquina=" + Environment.MachineName +
                    "\tcuenta=" + user;
                // UTF-8 without a byte order mark, so appended lines from different runs stay
                // plain text without a stray marker.
                File.AppendAllText(GenerationLogPath(keyPath), line + Environment.NewLine, new UTF8Encoding(false));
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(ContextLabel,
                    "No se pudo registrar la generación de la clave maestra en la bitácora: " + ex.Message +
                    ". Si en el futuro se genera otra clave, no va a poder afirmarse que hubo una anterior.");
            }
        }

        private static string ReadersLogPathOf(string keyPath)
        {
            return keyPath + ReadersLogSuffix;
        }

        /// <summary>
        /// Adds the current account's SID, name, machine and process to the readers log the first
        /// time that SID loads the key. A SID already present, a full log, or any error means
        /// nothing is written.
        /// </summary>
        private static void RecordReader(string keyPath)
        {
            string sid = "?";
            string user = "?";
            string process = "?";

            try
            {
                // The identity is disposed right after its SID and name are copied out.
                using (var identity = System.Security.Principal.WindowsIdentity.GetCurrent())
                {
                    sid  = identity.User == null ? "?" : identity.User.Value;
                    user = identity.Name ?? "?";
                }
            }
            catch (Exception ex)
            {
                SecurityLog.LogInfo(ContextLabel, "No se pudo determinar la cuenta actual para el padrón de lectores: " + ex.Message);
                // Without a known identity the entry would be meaningless, so nothing is written
                // at all.
                return;
            }

            try
            {
                // ProcessPath can be null, in which case "?" is used.
                process = Path.GetFileName(Environment.ProcessPath) ?? "?";
            }
            catch
            {
                process = "?";
            }

            string logPath = ReadersLogPathOf(keyPath);
            try
            {
                string[] existing = File.Exists(logPath)
                    ? File.ReadAllLines(logPath)
                    : Array.Empty<string>();

                // Matching compares whole tab-separated fields with ordinal equality. A line
                // containing the field "sid=S-1-5-18" matches that probe, but "sid=S-1-5-1" never
                // matches it as a prefix.
                string probe = "sid=" + sid;
                foreach (string line in existing)
                {
                    string[] fields = line.Split('\t');
                    foreach (string field in fields)
                    {
                        if (string.Equals(field, probe, StringComparison.Ordinal)) return; // ya está
                    }
                }

                if (existing.Length >= ReadersLogMaxLines)
                {
                    SecurityLog.LogWarn(ContextLabel,
                        "El padrón de lectores de la clave maestra (" + logPath + ") llegó a " +
                        existing.Length + " renglones y no se agregan más. Es un valor imposible " +
                        "en una instalación normal: revisar si las cuentas que ejecutan Dralanex " +
                        "son distintas en cada arranque antes de definir una ACL a partir de " +
                        "este archivo.");
                    return;
                }

                string line2 =
                    DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") + "Z" +
                    "\tsid=" + sid +
                    "\tcuenta=" + user +
                    "\tmaquina=" + Environment.MachineName +
                    "\tproceso=" + process;
                File.AppendAllText(logPath, line2 + Environment.NewLine, new UTF8Encoding(false));
                SecurityLog.LogInfo(ContextLabel, "Cuenta nueva en el padrón de lectores de la clave maestra: '" + user +
                    "' (" + sid + "), proceso '" + process + "'.");
            }
            catch (Exception ex)
            {
                // When the log cannot be written, the same account, SID and process data still
                // reaches the security log.
                SecurityLog.LogInfo(ContextLabel, "No se pudo anotar la cuenta en el padrón de lectores (" + logPath +
                    "): " + ex.Message + ". Dato para la ACL: cuenta='" + user + "' sid=" + sid +
                    " proceso='" + process + "'.");
            }
        }

        /// <summary>
        /// Audits the folder first and then the file. The folder's result from
        /// IsInheritanceDisabled decides how inherited broad-group rules on the file are judged.
        /// </summary>
        private static void EnsureProtectedAcl(string keyPath)
        {
            string dir = Path.GetDirectoryName(keyPath);
            bool inheritanceDisabled = IsInheritanceDisabled(dir);

            AuditAcl(dir, isDirectory: true, inheritanceDisabled: inheritanceDisabled);
            AuditAcl(keyPath, isDirectory: false, inheritanceDisabled: inheritanceDisabled);
        }

        /// <summary>
        /// True for exactly six well-known groups: Everyone, Users, Authenticated Users, Guests,
        /// Anonymous and Interactive.
        /// </summary>
        private static bool IsBroadGroupSid(System.Security.Principal.SecurityIdentifier sid)
        {
            return sid.IsWellKnown(System.Security.Principal.WellKnownSidType.WorldSid)
                || sid.IsWellKnown(System.Security.Principal.WellKnownSidType.BuiltinUsersSid)
                || sid.IsWellKnown(System.Security.Principal.WellKnownSidType.AuthenticatedUserSid)
                || sid.IsWellKnown(System.Security.Principal.WellKnownSidType.BuiltinGuestsSid)
                || sid.IsWellKnown(System.Security.Principal.WellKnownSidType.AnonymousSid)
                || sid.IsWellKnown(System.Security.Principal.WellKnownSidType.InteractiveSid);
        }

        /// <summary>
        /// Rights that let a holder add, delete, re-permission or take ownership of entries, as
        /// opposed to only reading them.
        /// </summary>
        private static bool IsDestructiveRight(FileSystemRights rights)
        {
            return (rights & (FileSystemRights.CreateFiles |
                              FileSystemRights.DeleteSubdirectoriesAndFiles |
                              FileSystemRights.Delete |
                              FileSystemRights.ChangePermissions |
                              FileSystemRights.TakeOwnership)) != 0;
        }

        /// <summary>
        /// Returns true only if the folder has at least one explicit, non-destructive allow rule
        /// for a broad group, and no broad-group allow rule that is inherited or destructive. It
        /// returns false for an empty path, on any error, or when no broad-group rule carries the
        /// listed rights.
        /// </summary>
        private static bool IsInheritanceDisabled(string dirPath)
        {
            if (string.IsNullOrEmpty(dirPath)) return false;
            try
            {
                var dirInfo = new DirectoryInfo(dirPath);
                AuthorizationRuleCollection rules = FileSystemAclExtensions.GetAccessControl(dirInfo).GetAccessRules(true, true, typeof(System.Security.Principal.SecurityIdentifier));
                bool hasExplicitEveryone = false;
                foreach (FileSystemAccessRule rule in rules)
                {
                    if (rule.AccessControlType != AccessControlType.Allow) continue;
                    const FileSystemRights meaningful =
                        FileSystemRights.ListDirectory |
                        FileSystemRights.CreateFiles |
                        FileSystemRights.AppendData |
                        FileSystemRights.DeleteSubdirectoriesAndFiles |
                        FileSystemRights.Delete |
                        FileSystemRights.ChangePermissions |
                        FileSystemRights.TakeOwnership;
                    if ((rule.FileSystemRights & meaningful) == 0) continue;
                    // The cast holds because GetAccessRules was asked for SecurityIdentifier
                    // references.
                    var sid = (System.Security.Principal.SecurityIdentifier)rule.IdentityReference;
                    if (!IsBroadGroupSid(sid)) continue;
                    // One inherited or destructive broad-group rule decides the result
                    // immediately, whatever explicit rules come later.
                    if (rule.IsInherited || IsDestructiveRight(rule.FileSystemRights)) return false;
                    hasExplicitEveryone = true;
                }
                return hasExplicitEveryone;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Logs one warning for each allow rule that grants a broad group any of the listed rights.
        /// Explicit read-only folder rules get an explanatory message. Inherited read-only file
        /// rules are skipped when the folder passed IsInheritanceDisabled. Errors are logged at
        /// info level only.
        /// </summary>
        private static void AuditAcl(string path, bool isDirectory, bool inheritanceDisabled)
        {
            if (string.IsNullOrEmpty(path)) return;
            try
            {
                AuthorizationRuleCollection rules = isDirectory
                    ? FileSystemAclExtensions.GetAccessControl(new DirectoryInfo(path)).GetAccessRules(true, true, typeof(System.Security.Principal.SecurityIdentifier))
                    : FileSystemAclExtensions.GetAccessControl(new FileInfo(path)).GetAccessRules(true, true, typeof(System.Security.Principal.SecurityIdentifier));

                string subject = isDirectory ? "La carpeta de la clave maestra" : "El archivo de clave maestra";

                // Rules that carry none of these bits, for example only Synchronize or
                // ReadAttributes, are ignored as harmless.
                const FileSystemRights meaningful =
                    FileSystemRights.ListDirectory |
                    FileSystemRights.CreateFiles |
                    FileSystemRights.AppendData |
                    FileSystemRights.DeleteSubdirectoriesAndFiles |
                    FileSystemRights.Delete |
                    FileSystemRights.ChangePermissions |
                    FileSystemRights.TakeOwnership;

                foreach (FileSystemAccessRule rule in rules)
                {
                    if (rule.AccessControlType != AccessControlType.Allow) continue;
                    if ((rule.FileSystemRights & meaningful) == 0) continue;

                    var sid = (System.Security.Principal.SecurityIdentifier)rule.IdentityReference;
                    if (!IsBroadGroupSid(sid)) continue;

                    // ListDirectory shares its bit with ReadData, so for the key file this flag
                    // means the group can read the blob.
                    bool readable  = (rule.FileSystemRights & FileSystemRights.ListDirectory) != 0;
                    bool destroyer = IsDestructiveRight(rule.FileSystemRights);
                    // For the folder, a rule counts as read-only if it is non-destructive and
                    // explicit. For the file, it counts only if it is non-destructive, inherited,
                    // and the folder passed IsInheritanceDisabled.
                    bool onlyRead  = !destroyer && (isDirectory ? !rule.IsInherited : inheritanceDisabled && rule.IsInherited);

                    // An accepted read-only rule on the file is expected and produces no warning.
                    // An accepted one on the folder is still reported, but as a documented
                    // limitation.
                    if (onlyRead && !isDirectory) continue;

                    var b = new System.Text.StringBuilder();
                    b.Append(subject + " (" + path + ") concede '" + rule.FileSystemRights +
                        "' a " + "'" + SidDisplayName(sid) + "'");
                    if (onlyRead)
                    {
                        b.Append(" por un permiso EXPLÍCITO de sólo lectura: es el piso que deja el " +
                            "instalador, no un permiso que se aflojó después. Sin él, Dralanex no " +
                            "puede leer la clave con la cuenta que lo ejecuta y no arranca. El " +
                            "límite que implica: DPAPI LocalMachine deja desproteger el blob a " +
                            "cualquier proceso local, así que mientras ese grupo conserve lectura, " +
                            "cualquier usuario de esta máquina puede descifrar los secretos de " +
                            "Dralanex. Para endurecerlo, restringir la carpeta a la cuenta de " +
                            "servicio y a las cuentas que figuran en master.dpapi.readers.");
                    }
                    else
                    {
                        // Inherited rules are attributed to the parent folder's ACL. Explicit ones
                        // get no cause attached.
                        b.Append(rule.IsInherited ? " por HERENCIA: la carpeta está tomando la ACL de %ProgramData% y el endurecimiento del instalador no se aplicó en este equipo. " : ". ");
                        if (readable)
                        {
                            b.Append("Cualquier usuario de esta máquina puede descifrar los secretos de Dralanex: DPAPI LocalMachine permite desproteger el blob a cualquier proceso local, así que la ACL es la única barrera. ");
                        }
                        if (destroyer)
                        {
                            b.Append("Y puede BORRARLA o REEMPLAZARLA, lo que deja ilegibles de forma irreversible todas las credenciales ya protegidas en este equipo. ");
                        }
                        b.Append("Hay que restringirla a la cuenta de servicio y a los usuarios que ejecutan la aplicación.");
                    }
                    // Warnings are per rule, so a folder with three offending rules logs three
                    // entries.
                    SecurityLog.LogWarn(ContextLabel, b.ToString());
                }
            }
            catch (Exception ex)
            {
                SecurityLog.LogInfo(ContextLabel, "No se pudo auditar la ACL de " + path + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Falls back to the raw SID string when the SID cannot be translated to an account name,
        /// for example for an orphaned SID.
        /// </summary>
        private static string SidDisplayName(System.Security.Principal.SecurityIdentifier sid)
        {
            try { return sid.Translate(typeof(System.Security.Principal.NTAccount)).Value; }
            catch { return sid.Value; }
        }

        /// <summary>
        /// True only when the passphrase key file exists in the same directory as the master key
        /// file. Any error, including path resolution failing, yields false.
        /// </summary>
        private static bool IsSecFileKeyConfigured()
        {
            try
            {
                string dir = Path.GetDirectoryName(KeyFilePath);
                if (string.IsNullOrEmpty(dir)) return false;
                return File.Exists(Path.Combine(dir, SecFileKeyFileName));
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Chooses the consequence sentence used in loss and access warnings, depending on whether
        /// that passphrase key file is present.
        /// </summary>
        private static string StakesLine()
        {
            if (!IsSecFileKeyConfigured())
            {
                return "Esta clave es lo ÚNICO que descifra los valores |EncV4| de esta " +
                       "instalación: perderla obliga a reingresar todas las credenciales a mano.";
            }
            return "NOTA: esta instalación tiene configurada una passphrase de SecFiles " +
                   "(" + SecFileKeyFileName + "), así que el contenido " +
                   "|EncV4| NO se cifra con esta clave maestra sino con esa passphrase. " +
                   "Perder este archivo obliga a volver a sembrar la passphrase, no a " +
                   "reingresar las credenciales.";
        }

        /// <summary>
        /// Forces the key to load or be created. It returns true or lets the underlying exception
        /// escape; it never returns false.
        /// </summary>
        internal static bool TryLoadKek()
        {
            GetKeyEncryptionKey();
            return true;
        }

        /// <summary>
        /// Derives a 32-byte content key with HKDF-SHA256 from the master key, with no salt and the
        /// fixed info "secfile-content". The same master key always yields the same content key.
        /// </summary>
        internal static byte[] DeriveSecFileContentKey()
        {
            byte[] kek = GetKeyEncryptionKey();
            return HKDF.DeriveKey(
                HashAlgorithmName.SHA256,
                kek,
                KekLength,
                salt: null,
                info: Encoding.UTF8.GetBytes("secfile-content"));
        }

        /// <summary>
        /// Derives a 48-byte HKDF-SHA256 signing key, separated by service name and generation
        /// number. A blank service name is refused so that different services never share a key.
        /// </summary>
        internal static byte[] DeriveJwtSigningKey(string serviceName, int generation)
        {
            if (string.IsNullOrWhiteSpace(serviceName))
            {
                throw new ArgumentException(
                    "serviceName es obligatorio: sin él, dos instalaciones de Dralanex en la " +
                    "misma máquina compartirían la clave de firma JWT.",
                    nameof(serviceName));
            }
            // The service name is trimmed and lower-cased, so " Api " with generation 2 gives
            // "jwt-signing/api/gen2", the same label as "api" with generation 2. Changing the
            // generation yields an unrelated key.
            string label = "jwt-signing/" + serviceName.Trim().ToLowerInvariant() + "/gen" + generation;
            return HKDF.DeriveKey(
                HashAlgorithmName.SHA256,
                GetKeyEncryptionKey(),
                48,
                salt: null,
                info: Encoding.UTF8.GetBytes(label));
        }

        internal static string GetFingerprint()
        {
            return ComputeFingerprint(GetKeyEncryptionKey());
        }

        /// <summary>
        /// Hashes label plus key with SHA-256 and keeps the first 8 uppercase hex characters, which
        /// are the first 4 digest bytes. The same key always gives the same fingerprint on every
        /// machine.
        /// </summary>
        private static string ComputeFingerprint(byte[] kek)
        {
            byte[] labelBytes = Encoding.UTF8.GetBytes(FingerprintLabel);
            byte[] data = new byte[labelBytes.Length + kek.Length];
            Buffer.BlockCopy(labelBytes, 0, data, 0, labelBytes.Length);
            Buffer.BlockCopy(kek, 0, data, labelBytes.Length, kek.Length);
            try
            {
                byte[] digest = SHA256.HashData(data);
                return Convert.ToHexString(digest).Substring(0, 8);
            }
            finally
            {
                // The buffer holds a copy of the key, so it is zeroed whether or not hashing
                // succeeds.
                CryptographicOperations.ZeroMemory(data);
            }
        }

        /// <summary>
        /// Writes an informational marker into an existing directory describing which key protects
        /// its files. Missing directories are skipped, and every failure, including a key load
        /// error raised by the body builders, is only logged.
        /// </summary>
        internal static void TryWriteLocationMarker(string directory)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(directory) || !Directory.Exists(directory)) return;
                // The text depends on the mode reported by SecFileKeyResolver. Both bodies call
                // GetFingerprint, so writing a marker can load or generate the master key.
                string stakes = SecFileKeyResolver.CurrentMode == SecFileKeyMode.Passphrase
                    ? PassphraseMarkerBody()
                    : MasterKeyMarkerBody();
                string markerPath = Path.Combine(directory, MarkerFileName);
                string tempPath = markerPath + ".tmp";
                // Written to a temporary file first and then moved over the marker with overwrite,
                // so readers see either the old or the new full text.
                File.WriteAllText(tempPath, stakes, new UTF8Encoding(false));
                File.Move(tempPath, markerPath, true);
            }
            catch (Exception ex)
            {
                SecurityLog.LogInfo(ContextLabel, "No se pudo escribir el marcador de ubicación: " + ex.Message);
            }
        }

        /// <summary>
        /// Lists the key path, fingerprint, keyId and machine name. Building it resolves the path
        /// and loads the key.
        /// </summary>
        private static string MasterKeyMarkerBody()
        {
            string nl = Environment.NewLine;
            return
                "Los archivos .cfg de esta carpeta están cifrados (formato |EncV4|) con la" + nl +
                "clave maestra de ESTA máquina:" + nl +
                nl +
                "    " + KeyFilePath + nl +
                "    Huella:  " + GetFingerprint() + nl +
                "    keyId:   " + SecFileKeyResolver.GetDefaultKeyId() + nl +
                "    Equipo:  " + Environment.MachineName + nl +
                nl +
                "Esa clave NO es portable: no sirve en otra máquina, ni siquiera copiándola." + nl +
                "Si se pierde, los valores |EncV4| de esta carpeta son IRRECUPERABLES y hay" + nl +
                "que reingresar las credenciales desde el formulario de configuración." + nl +
                nl +
                "Si necesitás que VARIOS puestos lean estos mismos archivos, hay que" + nl +
                "configurar una passphrase de SecFiles compartida. Sin eso, cada equipo" + nl +
                "cifra con su propia clave y no se leen entre sí." + nl +
                nl +
                "El desinstalador NO borra la clave maestra: puede haber otras instalaciones" + nl +
                "de Dralanex en este equipo usando la misma." + nl +
                nl +
                "Este archivo es informativo y no contiene ningún secreto." + nl;
        }

        /// <summary>
        /// Emphasizes the keyId as the value to compare. It derives the passphrase file and seed
        /// file paths from the master key's directory, using an empty string when that directory is
        /// null.
        /// </summary>
        private static string PassphraseMarkerBody()
        {
            string nl = Environment.NewLine;
            return
                "Los archivos .cfg de esta carpeta están cifrados (formato |EncV4|) con una" + nl +
                "PASSPHRASE COMPARTIDA, no con la clave de esta máquina." + nl +
                nl +
                "    keyId:   " + SecFileKeyResolver.GetDefaultKeyId() + nl +
                "    Equipo:  " + Environment.MachineName + nl +
                nl +
                "════════════════════════════════════════════════════════════════════════" + nl +
                " EL keyId ES EL DATO QUE HAY QUE COMPARAR" + nl +
                "════════════════════════════════════════════════════════════════════════" + nl +
                "Dos puestos que deban leer los MISMOS archivos tienen que mostrar el mismo" + nl +
                "keyId acá. Si difieren, no comparten passphrase y no se van a entender: no" + nl +
                "es un problema de los archivos ni de permisos." + nl +
                nl +
                "ESTOS ARCHIVOS SÍ SE PUEDEN COPIAR a otro puesto, tal cual, sin re-cifrar," + nl +
                "siempre que ese puesto tenga la misma passphrase." + nl +
                nl +
                "LA PASSPHRASE NO ESTÁ ACÁ NI EN NINGÚN ARCHIVO LEGIBLE. En este equipo vive" + nl +
                "envuelta con DPAPI en:" + nl +
                nl +
                "    " + Path.Combine(Path.GetDirectoryName(KeyFilePath) ?? "",
                                      SecFileKeyFileName) + nl +
                nl +
                "Ese archivo NO es portable —está atado a esta máquina—, así que copiarlo a" + nl +
                "otro puesto no sirve. Lo que se comparte es el VALOR de la passphrase, que" + nl +
                "se instala dejando un archivo de siembra:" + nl +
                nl +
                "    " + Path.Combine(Path.GetDirectoryName(KeyFilePath) ?? "",
                                      SecFileKeyFileName) + ".seed" + nl +
                nl +
                "Dralanex lo absorbe en el primer arranque y lo BORRA." + nl +
                nl +
                "⚠ SI SE PIERDE LA PASSPHRASE, los valores |EncV4| de esta carpeta son" + nl +
                "IRRECUPERABLES en todos los puestos a la vez. Tiene que estar guardada" + nl +
                "fuera de estos equipos." + nl +
                nl +
                "La clave maestra local (" + KeyFilePath + ", huella " + GetFingerprint() + ")" + nl +
                "ya NO cifra este contenido: sólo protege la passphrase en disco. Su huella" + nl +
                "es distinta en cada equipo y eso es lo esperado — no la uses para comparar." + nl +
                nl +
                "Este archivo es informativo y no contiene ningún secreto." + nl;
        }
    }
}
