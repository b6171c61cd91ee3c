/*
 * Persists FTP/SFTP credentials and generic secret values as serialized objects in per-type
 * folders through SecFileFunctions, protecting sensitive fields with the instance's key class on
 * save. Loading runs that protection again over the stored values. When ProtectIfNeeded flags a
 * change, the same object is written back at once and the outcome logged, so a stored plain value
 * is migrated the first time it is read. Both container types implement a self-test that decrypts
 * values and, for servers, opens and closes one session. SecFileTokenDic is a lock-guarded cache
 * mapping tokens to secret-file names, reading expiry from a JWT exp claim or a bare unix-seconds
 * value and purging expired entries during lookups.
 */
using App.ConcurrencyDemo;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Runtime.InteropServices;
using Newtonsoft.Json;
using MelnoRo.Functions;

namespace Functions.Security
{
    /// <summary>
    /// Contenedor de credenciales de un servidor FTP/SFTP, guardado cifrado en su carpeta de SecFiles.
    /// </summary>
    [Serializable, System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public class SecFileSftp : ISecFileTestable
    {
        /// <summary>
        /// Folder name passed to every SecFileFunctions call of this class; the server-type check
        /// in TestAsync also compares against it, so it doubles as the accepted "SFTP" type.
        /// </summary>
        private const string Folder = "SFTP";
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        /// <summary>
        /// saveConfig only reads this value, while getObject overwrites it with the marker resolved
        /// from the loaded file, so a load followed by a save keeps the file's key class.
        /// </summary>
        public string keyClass { get; set; }   // opcional: DataProtection | DpapiMachine | DpapiUser | SecureString
        public string ServerType { get; set; } // FTP | SFTP
        public string ServerName { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public bool EnableSsl { get; set; }
        public string CertificatePath { get; set; }

        // ───────────── Propiedades de ayuda (no persistidas) ─────────────

        [JsonIgnore]
        public string UserNameDecrypted => Secrets.Decrypt(UserName, SecretOrigin.SecFileCbc, "SFTP.UserName");

        /// <summary>
        /// Both decrypted properties call Secrets.Decrypt on every read and are excluded from JSON,
        /// so only the protected forms of UserName and Password are serialized.
        /// </summary>
        [JsonIgnore]
        public string PasswordDecrypted => Secrets.Decrypt(Password, SecretOrigin.SecFileCbc, "SFTP.Password");


        /// <summary>
        /// Both helpers forward to SecFileFunctions with this class's folder, so every SFTP file
        /// lives under the same subfolder.
        /// </summary>
        public void createDirs() => SecFileFunctions.createDirs(Folder);
        public List<string> getList() => SecFileFunctions.getList(Folder);

        // ───────────────────────────────────────────────────────────────────
        //  saveConfig  –  Guarda la config de FTP/SFTP cifrada
        // ───────────────────────────────────────────────────────────────────
        public bool saveConfig(string secFileName, string serverType, string serverName,
                               string userName, string password,
                               bool enableSsl, string certificatePath,
                               ref string ErrMsg)
        {
            // All fields are assigned on this instance before saving because SaveAtomic receives
            // this object itself, not the arguments.
            ServerType = serverType;
            ServerName = serverName;
            // The key class is parsed from whatever keyClass currently holds, so callers wanting a
            // particular protection set it before calling.
            SecFileKeyClass kc = SecFileFunctions.ParseKeyClass(keyClass);
            // The label passed here is the same one used by the decrypted property and by
            // getObject for this field.
            UserName = SecFileFunctions.ProtectIfNeeded(userName, "SFTP.UserName", kc);
            Password = SecFileFunctions.ProtectIfNeeded(password, "SFTP.Password", kc);
            EnableSsl = enableSsl;
            CertificatePath = certificatePath;

            // Returns SaveAtomic's result; on failure its message arrives through ErrMsg.
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref ErrMsg);
        }

        // ───────────────────────────────────────────────────────────────────
        //  getObject  –  Lee y normaliza/migra la config
        // ───────────────────────────────────────────────────────────────────
        public bool getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                // The file is loaded into a separate object o and copied below, so this instance
                // is left unchanged when TryLoadFile returns false.
                if (!SecFileFunctions.TryLoadFile<SecFileSftp>(Folder, secFileName,
                                                               out SecFileSftp o, generateLogs))
                    return false;

                // El keyclass guardado manda; si no vino (archivo antiguo), se infiere por el contenido.
                keyClass = SecFileFunctions.ResolveKeyClassMarker(o.keyClass, o.UserName, o.Password);
                // The resolved marker, not o.keyClass directly, decides how values are protected
                // during the migration below.
                SecFileKeyClass kc = SecFileFunctions.ParseKeyClass(keyClass);

                string type = o.ServerType, server = o.ServerName,
                       user = o.UserName, pass = o.Password,
                       certPath = o.CertificatePath;
                bool enableSsl = o.EnableSsl;
                bool mig = false;

                // mig is passed by reference to both calls so either one can set it; the file is
                // then rewritten only once, after both values are handled.
                user = SecFileFunctions.ProtectIfNeeded(user, ref mig, "SFTP.UserName", kc);
                pass = SecFileFunctions.ProtectIfNeeded(pass, ref mig, "SFTP.Password", kc);

                ServerType = type;
                ServerName = server;
                UserName = user;
                Password = pass;
                EnableSsl = enableSsl;
                CertificatePath = certPath;

                // A failed rewrite is only logged through LogProtectionOutcome; the load still
                // returns true with the protected values in memory.
                if (mig)
                {
                    string err = "";
                    var m = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref err);
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, m, err,
                        "la contraseña de FTP estaba SIN PROTEGER");
                }
                return true;

            }
            catch (Exception tx)
            {
                // With generateLogs false, any exception during load is swallowed silently and
                // only the false result remains.
                if (generateLogs)
                    SecurityLog.LogException("SecFiles", tx, $"{Folder}/{secFileName}");
                return false;
            }
        }

        // ───────────────────────────────────────────────────────────────────
        //  checkEncriptAll  –  Auditoría-migración de todos los SFTP
        // ───────────────────────────────────────────────────────────────────
        public bool checkEncriptAll()
            => SecFileFunctions.VerifyAll(Folder, f => getObject(f, true));

        /// <summary>
        /// Mira la configuración SFTP y, si todo está bien, abre la conexión. 
        /// No hace llamada de descarga ni listado, solo verifica que se puede conectar.
        /// </summary>
        public bool OpenSession(out IFtpSession session, ref string errMsg)
        {
            session = null;
            // CertificatePath is copied into a local because CheckFtpServer takes it by ref;
            // anything it writes back is not stored on this object.
            string cert = CertificatePath ?? "";
            // Null settings are passed as empty strings, and each decrypted property performs its
            // decryption here on access.
            return ckSftp.CheckFtpServer(
                ServerType ?? "", ServerName ?? "",
                UserNameDecrypted ?? "", PasswordDecrypted ?? "",
                EnableSsl, ref cert, out session, ref errMsg);
        }

        // ───────────────────────────────────────────ISecFileTestable

        public string TestDisplayName => "FTP / SFTP";

        /// <summary>
        /// The listed steps mirror those TestAsync runs; the second line embeds the current
        /// settings, with placeholders when type or server is null.
        /// </summary>
        public IReadOnlyList<string> DescribeTest() => new[]
        {
            "Descifrar usuario y contraseña",
            $"Abrir una sesión {ServerType ?? "(sin tipo)"} contra {ServerName ?? "(sin servidor)"}",
            "Cerrar la sesión",
        };

        /// <summary>
        /// Abre la misma sesión que usan las descargas y la cierra.
        /// 
        /// No se lista ni se descarga nada. Listar dependería de que el usuario tenga 
        /// permiso de ls justo en la carpeta configurada.
        /// </summary>
        public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            var t = new SecFileTestBuilder(ctx, TestDisplayName);

            // These locals are filled inside the first step and read by the second, so the steps
            // must run in this order.
            string user = "", pass = "", type = "";

            // Decryption, the required server name, the allowed type and the certificate path are
            // all checked here, before any network call is made.
            t.StepSync("Descifrar credenciales", () =>
            {
                user = UserNameDecrypted ?? "";
                pass = PasswordDecrypted ?? "";
                type = (ServerType ?? "").Trim();

                // Se redacta en cuanto existen: el mensaje de error de la librería podría 
                // traer el usuario en claro.
                t.Redact(new[] { user, pass });

                if (string.IsNullOrWhiteSpace(ServerName))
                    throw new InvalidOperationException("Falta el servidor.");

                // Accepted types are FTP, the Folder value (SFTP) and SCP, compared ignoring case
                // after trimming; for example " sftp " becomes "sftp" and matches Folder, while an
                // empty type throws.
                if (!type.Equals("FTP",    StringComparison.OrdinalIgnoreCase) &&
                    !type.Equals(Folder,   StringComparison.OrdinalIgnoreCase) &&
                    !type.Equals("SCP",    StringComparison.OrdinalIgnoreCase))

                {
                    throw new InvalidOperationException(
                        $"Tipo de servidor «{type}» no soportado. Los válidos son FTP, SFTP y SCP." +
                        (type.Equals("WINFTP", StringComparison.OrdinalIgnoreCase)
                            ? " WINFTP es un valor viejo de WinSCP y ya no existe." : ""));
                }

                // A blank CertificatePath skips this check; only a path that is set but missing
                // fails.
                if (!string.IsNullOrWhiteSpace(CertificatePath) && !File.Exists(CertificatePath))
                    throw new InvalidOperationException($"El archivo de certificado no existe: {CertificatePath}");
            }, ct);

            // La apertura es bloqueante: se hace fuera del hilo que llama.
            await t.StepInfo("Abrir sesión", c => Task.Run(() =>
            {
                string err = "";
                IFtpSession session = null;

                try
                {
                    // A false result with no error text is reported with a generic rejection
                    // message, so the step never fails with an empty one.
                    if (!OpenSession(out session, ref err))
                        throw new InvalidOperationException(string.IsNullOrEmpty(err) ? "El servidor rechazó la conexión." : err);

                    return (SecFileTestSeverity.Ok,
                            $"Sesión {type} establecida con {ServerName}.");
                }
                finally
                {
                    // Una sesión que no se cierra deja el servidor con la conexión tomada 
                    // hasta su timeout.
                    try { session?.Close(); } catch { }
                    // Close and Dispose each sit in their own try, so a failure in Close still
                    // lets Dispose run and neither replaces the step's own result or exception.
                    try { session?.Dispose(); } catch { }
                }
            }, c), ct).ConfigureAwait(false);

            return t.Build();
        }
    }

    /// <summary>
    /// Contenedor (para saves y exports) de datos genéricos usando par ClaveClass
    /// </summary>
    [Serializable, System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public class SecFileInternal : ISecFileTestable
    {
        /// <summary>
        /// Folder for generic values; every SecFileInternal file shares this subfolder.
        /// </summary>
        private const string Folder = "Internal";
        private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

        public string keyClass { get; set; }   // opcional: DataProtection | DpapiMachine | DpapiUser | SecureString
        public string Value { get; set; }
        public string Description { get; set; }

        // ───────────── Propiedades de ayuda (no persistidas) ─────────────

        [JsonIgnore]
        public string ValueDecrypted => Secrets.Decrypt(Value, SecretOrigin.SecFileCbc, "Internal.Value");

        public void createDirs() => SecFileFunctions.createDirs(Folder);
        public List<string> getList() => SecFileFunctions.getList(Folder);

        public bool saveConfig(string secFileName, string value, string description, ref string ErrMsg)
        {
            // As in the SFTP container, keyClass is whatever the instance holds at call time, and
            // the description is stored as given, without protection.
            SecFileKeyClass kc = SecFileFunctions.ParseKeyClass(keyClass);
            Value = SecFileFunctions.ProtectIfNeeded(value, "Internal.Value", kc);
            Description = description;
            
            return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref ErrMsg);
        }

        public bool getObject(string secFileName, bool generateLogs = true)
        {
            try
            {
                if (!SecFileFunctions.TryLoadFile<SecFileInternal>(Folder, secFileName,
                                                                   out SecFileInternal o, generateLogs))
                    return false;

                // Only Value is passed as content for inferring the key class when the file has no
                // stored marker.
                keyClass = SecFileFunctions.ResolveKeyClassMarker(o.keyClass, o.Value);

                SecFileKeyClass kc = SecFileFunctions.ParseKeyClass(keyClass);
                string value = o.Value;
                string desc = o.Description;
                bool mig = false;

                // ProtectIfNeeded may set mig; when it does, the object is written back below and
                // the outcome logged.
                value = SecFileFunctions.ProtectIfNeeded(value, ref mig, "Internal.Value", kc);

                Value = value;
                Description = desc;

                if (mig)
                {
                    string err = "";
                    var m = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref err);
                    SecFileFunctions.LogProtectionOutcome(Folder, secFileName, m, err, "el valor estaba SIN PROTEGER");
                }
                return true;

            }
            catch (Exception tx)
            {
                if (generateLogs)
                    SecurityLog.LogException("SecFiles", tx, $"{Folder}/{secFileName}");
                return false;
            }
        }

        public bool checkEncriptAll()
            => SecFileFunctions.VerifyAll(Folder, f => getObject(f, true));

        /// <summary>
        /// Atajo estático para lectura rápida de un valor interno.
        /// </summary>
        public static string ReadValue(string secFileName)
        {
            var sec = new SecFileInternal();
            // getObject reports a missing or unreadable file by returning false, and this shortcut
            // turns that into an exception naming the file and folder.
            if (!sec.getObject(secFileName, generateLogs: true))
                throw new InvalidOperationException($"No se pudo leer el secreto '{secFileName}' de SecFiles\\{Folder}.");

            // The stored value is decrypted only here, after the load succeeded.
            return sec.ValueDecrypted;
        }

        /// <summary>
        /// Atajo estático "seguro": intenta leer y devuelve false + ErrMsg si falla.
        /// </summary>
        public static bool TryReadValue(string secFileName, out string value, out string errMsg)
        {
            value = "";
            errMsg = "";
            // Any exception from ReadValue becomes a false result carrying its message, with value
            // left empty.
            try
            {
                value = ReadValue(secFileName);
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        // ───────────────────────────────────────────ISecFileTestable

        public string TestDisplayName => "Secreto genérico";

        public IReadOnlyList<string> DescribeTest() => new[]
        {
            "Descifrar el valor en esta máquina",
            "(no hay conexión que probar: es un valor suelto)",
        };

        /// <summary>
        /// Un valor genérico no lleva conexión. 
        /// 
        /// Esta prueba no puede decir si el valor es CORRECTO (que la clave de API funcione, que 
        /// el nombre del bucket exista): eso sólo lo comprueba el uso mismo en el servicio. Lo que 
        /// sí detecta es un valor cifrado en otra máquina que aquí no se descifra, o un valor vacío.
        /// </summary>
        public Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
        {
            var t = new SecFileTestBuilder(ctx, TestDisplayName);

            t.StepSync("Descifrar el valor", () =>
            {
                // Null from decryption is treated as empty, so both end in the empty-value error
                // below; redaction is registered first so the value can be masked in later
                // messages.
                string v = ValueDecrypted ?? "";
                t.Redact(new[] { v });

                if (v.Length == 0)
                    throw new InvalidOperationException("El valor descifrado está vacío.");
            }, ct);

            // Everything runs synchronously, so the built result is wrapped in an already
            // completed task.
            return Task.FromResult(t.Build());
        }
    }

    // Controla la cache de tokens para servicios que reciben token
    public class SecFileTokenDic
    {
        private const string Ctx = "TokenCache";
        /// <summary>
        /// Worked example: with a margin of 2, a token whose expiry is 90 seconds away already
        /// counts as expired and is dropped on the next lookup.
        /// </summary>
        private const int ExpiryMarginMinutes = 2;   // no se sirve un token que vence en menos de esto

        /// <summary>
        /// Every read or write of listOftokens goes through this lock, so one instance can be
        /// shared across threads.
        /// </summary>
        private readonly object _gate = new Object();
        /// <summary>
        /// Keys are the tokens themselves and values are the secret-file names they belong to, so a
        /// lookup by file name scans all entries; adding the same token again overwrites its file
        /// name.
        /// </summary>
        private readonly Dictionary<string, string> listOftokens = new Dictionary<string, string>();

        // ───────────────────────────────────────────────────────────────────
        //  TokenCount
        // ───────────────────────────────────────────────────────────────────
        public int TokenCount
        {
            // The count includes expired tokens that no lookup has purged yet.
            get { lock (_gate) { return listOftokens.Count; } }
        }

        // ───────────────────────────────────────────────────────────────────
        //  TokenClear
        // ───────────────────────────────────────────────────────────────────
        public void TokenClear()
        {
            lock (_gate) { listOftokens.Clear(); }
        }

        // ───────────────────────────────────────────────────────────────────
        public bool TokenGet(string secFile, ref string token)
        {
            // token starts null, so a call that finds nothing or fails leaves the caller with
            // null.
            token = null;
            lock (_gate)
            {
                // Expired keys are collected and removed in finally, since removing from a
                // Dictionary while enumerating it would throw.
                var vencidos = new List<string>();
                try
                {
                    foreach (var kv in listOftokens)
                    {
                        // Expiry is parsed from the token text on each lookup; a token with no
                        // readable expiry counts as expired and is removed.
                        var vence = GetExpirationDate(kv.Key);
                        if (!vence.HasValue || vence.Value < DateTime.UtcNow.AddMinutes(ExpiryMarginMinutes))
                        { vencidos.Add(kv.Key); continue; }

                        // If several unexpired tokens belong to the same file, the last one
                        // reached in enumeration is returned.
                        if (kv.Value == secFile) token = kv.Key;
                    }
                    // Success means an unexpired token for secFile was found; expired entries are
                    // purged in finally on this path and after an exception alike.
                    return !string.IsNullOrEmpty(token);
                }
                catch (Exception ex)
                {
                    SecurityLog.LogWarn(Ctx, $"Fallo consultando el caché de tokens: {ex.Message}");
                    return false;
                }
                finally
                {
                    // Each removal has its own try, so one failure does not stop the rest from
                    // being purged.
                    foreach (var k in vencidos)
                        try { listOftokens.Remove(k); }
                        catch (Exception ex) { SecurityLog.LogWarn(Ctx, $"Fallo limpiando un token vencido: {ex.Message}"); }
                }
            }
        }

        // ───────────────────────────────────────────────────────────────────
        public bool TokenAdd(string tokenResult, string secFile)
        {
            // Null or empty tokens are refused without touching the cache.
            if (string.IsNullOrEmpty(tokenResult)) return false;

            try
            {
                lock (_gate) { listOftokens[tokenResult] = secFile; }
                return true;
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn(Ctx, $"Fallo agregando un token al caché: {ex.Message}");
                return false;
            }
        }

        // ───────────────────────────────────────────────────────────────────
        //  GetExpirationDate – lee exp de un JWT o de un timestamp unix
        // ───────────────────────────────────────────────────────────────────
        public static DateTime? GetExpirationDate(string token)
        {
            // Null or blank input yields null, which TokenGet treats as expired.
            if (string.IsNullOrWhiteSpace(token)) return null;
            try
            {
                string t = token.Trim();
                // An optional "Bearer " prefix, matched ignoring case, is stripped (seven
                // characters) and the rest trimmed; a remainder that parses as a whole number is
                // then read as unix seconds and returned as UTC.
                if (t.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) t = t.Substring(7).Trim();

                // Token "desnudo" = tiempo unix en segundos
                if (long.TryParse(t, out long unix))
                    return DateTimeOffset.FromUnixTimeSeconds(unix).UtcDateTime;

                // JWT
                var parts = t.Split('.');
                // Text that is not a number and does not split into exactly three dot-separated
                // parts has no readable expiry.
                if (parts.Length != 3) return null;

                // Only the middle segment, the payload, is decoded; the signature is not checked,
                // so the expiry is taken as the token states it.
                string payload = Encoding.UTF8.GetString(Base64UrlDecode(parts[1]));
                var claims = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, object>>(payload);
                if (claims == null || !claims.TryGetValue("exp", out object expObj) || expObj == null)
                    return null;
                // exp is parsed from its text form, so a whole-number claim works while a
                // fractional value fails the parse and yields null.
                if (!long.TryParse(expObj.ToString(), out long exp)) return null;

                return DateTimeOffset.FromUnixTimeSeconds(exp).UtcDateTime;
            }
            catch { return null; }  // un token mal formado no se puede usar igual que uno vencido
        }

        private static byte[] Base64UrlDecode(string s)
        {
            // Converts base64url to standard base64 by mapping '-' and '_' back to '+' and '/'.
            string b = s.Replace('-', '+').Replace('_', '/');
            // Padding is restored from the remainder: a 10-character segment (10 % 4 = 2) gets
            // "==" to become 12, an 11-character one gets "="; with remainder 1 nothing is added,
            // FromBase64String throws, and GetExpirationDate returns null.
            switch (b.Length % 4) { case 2: b += "=="; break; case 3: b += "="; break; }
            return Convert.FromBase64String(b);
        }
    }
}
