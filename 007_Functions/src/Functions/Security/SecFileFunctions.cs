using App.ConcurrencyDemo;

using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Versioning;
using System.Text;

namespace Functions.Security
{
    /// <summary>
    /// Operational layer over the SecFiles schemes. The base dir is
    /// ckConfig.RootPathGet() + "/SecFiles", with one subfolder per scheme whose
    /// name is fixed in the concrete class (see SecFileThuban).
    ///
    /// Each file is read, modified and saved again with <see cref="SaveAtomic"/>.
    /// Credentials are protected through <see cref="Secrets"/> with an explicit
    /// context and key class; decrypted values are only exposed via the computed
    /// ...Decrypted properties of the models, which are never serialized.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static class SecFileFunctions
    {
        /// <summary>Log context and name of the root folder.</summary>
        private const string Ctx = "SecFiles";

        /// <summary>
        /// Publishing attempts against AV/indexer locks (see <see cref="PublishReplace"/>).
        /// </summary>
        private const int PublishAttempts = 4;

        /// <summary>
        /// Marcador de persistencia de la clase de clave en el <c>.cfg</c>: puesto/instalación
        /// (nunca cruza puestos). Valor JSON, NO secreto — se guarda en claro.
        /// </summary>
        internal const string KeyClassMachine = "machine";

        /// <summary>
        /// Clase de clave: compartida entre puestos (con una passphrase).
        /// </summary>
        internal const string KeyClassShared = "shared";

        /// <summary>
        /// Root folder for the SecFiles: <c>RootPathGet()</c> + "\SecFiles".
        /// </summary>
        public static string RootPath => System.IO.Path.Combine(ckConfig.RootPathGet(), Ctx);

        /// <summary>Full path of the subfolder for a scheme (e.g. <c>Thuban</c>).</summary>
        public static string FolderPath(string secFolderName)
            => System.IO.Path.Combine(RootPath, secFolderName);

        /// <summary>Full path of a SecFile (<c>.cfg</c>) inside the scheme's folder.</summary>
        public static string FilePath(string secFolderName, string secFileName)
            => System.IO.Path.Combine(FolderPath(secFolderName), secFileName + ".cfg");

        /// <summary>
        /// The name goes directly into the file path (<c>Path.Combine(folder, name + ".cfg")</c>),
        /// so it can't carry path separators, ':', quotes or other invalid
        /// chars — otherwise it would escape the scheme folder.
        /// </summary>
        private static bool IsSafeName(string? name, out string? msg)
        {
            msg = null;
            if (string.IsNullOrWhiteSpace(name))
            {
                msg = "No se informó el nombre del SecFile.";
                return false;
            }

            // Invalid file-name characters include path separators, so the name can't leave the
            // scheme folder.
            if (name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
            {
                msg = "El nombre de SecFile '" + name + "' tiene caracteres no válidos para un nombre de archivo (separadores de ruta, ':', '*', '?', etc.).";
                return false;
            }

            // "." and ".." pass the character check but would resolve to the folder or its parent.
            if (name == "." || name == "..")
            {
                msg = "'" + name + "' no es un nombre de SecFile válido.";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Creates the subfolder of the scheme if it doesn't exist. Doesn't throw (the failure
        /// is logged); it will reappear as an exception on any later save or listing.
        /// </summary>
        public static void createDirs(string secFolderName)
        {
            try
            {
                // CreateDirectory does nothing when the folder already exists.
                System.IO.Directory.CreateDirectory(FolderPath(secFolderName));
            }
            catch (Exception ex)
            {
                SecurityLog.LogException(Ctx, ex, "No se pudo crear la carpeta de SecFiles '" + secFolderName + "'");
            }
        }

        /// <summary>
        /// Lists the .cfg files in the scheme's folder. RETURNS <c>null</c> if
        /// the operation fails (ej permisos).
        /// </summary>
        public static List<string>? getList(string secFolderName)
        {
            try
            {
                createDirs(secFolderName);

                var lista = new List<string>();
                foreach (var path in System.IO.Directory.GetFiles(FolderPath(secFolderName)))
                {
                    // The extension is compared case-insensitively, so "A.CFG" lists as "A".
                    if (!path.EndsWith(".cfg", StringComparison.OrdinalIgnoreCase)) continue;

                    lista.Add(System.IO.Path.GetFileNameWithoutExtension(path));
                }

                return lista;
            }
            catch (Exception ex)
            {
                SecurityLog.LogException(Ctx, ex, "No se pudo listar los SecFiles de '" + secFolderName + "'");
                return null;
            }
        }

        /// <summary>
        /// Protects a plaintext value before it is persisted, with explicit context and
        /// class (see <see cref="SecFileKeyClass"/>). Already protected or empty values are
        /// returned as they are. Sets <paramref name="changed"/> to <see langword="true"/>
        /// if the returned value differs from the input.
        /// </summary>
        public static string? ProtectIfNeeded(string? value, ref bool changed, string? context = null,
            SecFileKeyClass cls = SecFileKeyClass.Machine)
        {
            // Null and empty values are kept as they are and never mark the file for rewriting.
            if (string.IsNullOrEmpty(value)) return value;
            if (Secrets.IsProtected(value)) return value;

            // A SHARED file must not be protected with the local key when this machine
            // can't derive the shared key: it would be unreadable for the other stations.
            // The value is left as is and nothing is marked as changed.
            if (cls == SecFileKeyClass.Shared && !SecFileKeyResolver.SharedAvailable)
            {
                // Logged as an error, yet the read still succeeds and the plaintext is left in the
                // file.
                SecurityLog.LogException(Ctx, null,
                    "No se protege un valor en texto plano" +
                    (string.IsNullOrEmpty(context) ? "" : " de " + context) +
                    ": el archivo está marcado como COMPARTIDO entre puestos y acá no hay passphrase configurada. " +
                    "Cifrarlo con la clave local lo dejaría ilegible para el resto de los puestos. " +
                    "El valor queda como está y el archivo NO se reescribe. " +
                    "Configurá la misma passphrase que los demás, o marcá el archivo como local desde el ABM de SecFiles.");
                return value;
            }

            string protectedValue = Secrets.Protect(value, context, cls);
            // Only a value that actually changed marks the file for rewriting.
            if (!string.Equals(protectedValue, value, StringComparison.Ordinal)) changed = true;
            return protectedValue;
        }

        /// <summary>
        /// Overload without the changed flag (the typical caller before saving). Throws
        /// <see cref="System.Security.Cryptography.CryptographicException"/> when a plaintext
        /// value of a SHARED file can't be protected with the shared key.
        /// </summary>
        public static string? ProtectIfNeeded(string? value, string? context = null,
            SecFileKeyClass cls = SecFileKeyClass.Machine)
        {
            // Unlike the ref overload, saving refuses rather than leaving the value in plaintext:
            // it throws before anything is written.
            if (cls == SecFileKeyClass.Shared && !SecFileKeyResolver.SharedAvailable
                && !string.IsNullOrEmpty(value) && !Secrets.IsProtected(value))
            {
                string msg = "No se puede guardar: el archivo está marcado como COMPARTIDO entre puestos y este equipo no tiene passphrase configurada, " +
                             "así que el secreto no se puede cifrar con la clave que corresponde. NO se escribe nada — guardarlo con la clave local " +
                             "lo dejaría ilegible para el resto, y guardarlo sin cifrar dejaría la credencial en claro en el .cfg.";
                SecurityLog.LogException(Ctx, null, msg + (string.IsNullOrEmpty(context) ? "" : " (campo " + context + ")"));
                throw new System.Security.Cryptography.CryptographicException(msg);
            }

            // The changed flag is not needed on save, since the file is written anyway.
            bool unused = false;
            return ProtectIfNeeded(value, ref unused, context, cls);
        }

        /// <summary>
        /// Interprets the clase de clave marker (the JSON "keyClass" field): ONLY "shared"
        /// (case-insensitive) qualifies as <see cref="SecFileKeyClass.Shared"/>; any
        /// other value (null, "", "local", whatever) is <see cref="SecFileKeyClass.Machine"/> (the
        /// default).
        /// </summary>
        public static SecFileKeyClass ParseKeyClass(string? declared)
            => string.Equals(declared?.Trim(), KeyClassShared, StringComparison.OrdinalIgnoreCase)
                ? SecFileKeyClass.Shared
                : SecFileKeyClass.Machine;

        /// <summary>
        /// Translates a clase de clave to the canonical marker persisted in the .cfg
        /// (<see cref="SecFileKeyClass.Shared"/> → "shared"; anything else →
        /// "machine").
        /// </summary>
        public static string FormatKeyClass(SecFileKeyClass cls)
            => cls == SecFileKeyClass.Shared ? KeyClassShared : KeyClassMachine;

        /// <summary>
        /// Resolves the clase de clave marker to persist in the .cfg. A non-empty
        /// <paramref name="declared"/> value wins; otherwise it is deduced from the first of the
        /// <paramref name="storedValues"/> whose key class can be read, else "machine".
        /// A read failure stops the search and yields "machine".
        /// </summary>
        public static string ResolveKeyClassMarker(string? declared, params string?[] storedValues)
        {
            // An explicit marker wins even if the stored tokens say otherwise; it is normalised,
            // so "Shared " becomes "shared" and anything else "machine".
            if (!string.IsNullOrWhiteSpace(declared)) return FormatKeyClass(ParseKeyClass(declared));

            if (storedValues != null)
            {
                foreach (var stored in storedValues)
                {
                    try
                    {
                        // Values whose class can't be read, such as plaintext or null, are skipped
                        // and the next is tried.
                        if (Secrets.TryGetKeyClass(stored, out var fromToken))
                            return FormatKeyClass(fromToken);
                    }
                    catch (Exception ex)
                    {
                        SecurityLog.LogInfo(Ctx, "No se pudo deducir la clase de clave de un SecFile: " + ex.Message);
                        // A thrown error stops the search rather than trusting a later value.
                        break;
                    }
                }
            }

            return KeyClassMachine;
        }

        /// <summary>
        /// Atomically serializes + persists a SecFile: writes to a unique temp file (in the same folder) and
        /// publishes it with <see cref="PublishReplace"/> (same-volume move that overwrites the
        /// destination). The unique name avoids clashing with other processes or threads saving
        /// the same file. The temp is deleted if something fails.
        /// </summary>
        public static bool SaveAtomic(string secFolderName, string secFileName, object model,
            ref string? errMsg)
        {
            string? path = null;
            string? temp = null;
            try
            {
                // The name is checked before any path is built, so a bad name never touches the
                // disk.
                if (!IsSafeName(secFileName, out var nameError)) { errMsg = nameError; SecurityLog.LogException(Ctx, null, secFolderName + ": " + errMsg); return false; }

                createDirs(secFolderName);
                path = FilePath(secFolderName, secFileName);

                // JsonConvert (not System.Text.Json): the [JsonIgnore] on the models comes from
                // Newtonsoft, so this is the serializer we have to use here.
                string json = JsonConvert.SerializeObject(model);

                // Fail closed: no ...Decrypted property may ever be serialized, checked directly
                // on the JSON without depending on the model's annotations.
                if (json.Contains("Decrypted\":", StringComparison.Ordinal))
                {
                    errMsg = "El modelo serializa una propiedad '...Decrypted'. NO se guarda: escribiría el secreto EN TEXTO " +
                             "PLANO en el .cfg. Falta [JsonIgnore] en esa propiedad del modelo.";
                    SecurityLog.LogException(Ctx, null, $"{secFolderName}/{secFileName}: {errMsg}");
                    return false;
                }

                // Temp with a unique name (PID + GUID + .tmp) in the destination directory,
                // so the move is same-volume.
                temp = path + "." + Environment.ProcessId + "." + Guid.NewGuid().ToString("N") + ".tmp";
                // No BOM is written, so the file starts directly with the JSON.
                var bytes = new UTF8Encoding(encoderShouldEmitUTF8Identifier: false).GetBytes(json);
                // CreateNew fails if the temp name exists instead of overwriting another writer's
                // temp.
                using (var fs = new System.IO.FileStream(temp, System.IO.FileMode.CreateNew,
                    System.IO.FileAccess.Write, System.IO.FileShare.None))
                {
                    fs.Write(bytes, 0, bytes.Length);
                    fs.Flush(flushToDisk: true); // durable bytes before the swap
                }

                // Publication: same-volume move with retry on AV/indexer locks.
                PublishReplace(temp, path);

                // Cleared so the catch block won't delete a file that is now the published
                // destination.
                temp = null; // already published: don't delete
                // Runs only after a successful publish, so readers don't see a stale cached copy.
                InvalidateSerializationCache(path);
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                SecurityLog.LogException(Ctx, ex, "No se pudo guardar " + secFolderName + "/" + secFileName);

                // Avoid leaving a lingering .tmp if something fails halfway.
                try { if (temp != null && System.IO.File.Exists(temp)) System.IO.File.Delete(temp); }
                catch (Exception cleanEx) { SecurityLog.LogWarn(Ctx, "No se pudo eliminar el temporal " + temp + ": " + cleanEx.Message); }

                return false;
            }
        }

        /// <summary>
        /// Publishes <paramref name="sourcePath"/> at <paramref name="destPath"/> overwriting
        /// it with <c>File.Move(overwrite: true)</c>. On <c>IOException</c> or
        /// <c>UnauthorizedAccessException</c> (e.g. antivirus/indexer locks) it retries with
        /// linear backoff (80/160/240 ms) before rethrowing.
        /// </summary>
        private static void PublishReplace(string sourcePath, string destPath)
        {
            // Four attempts in total: three retries sleeping 80, 160 and 240 ms, and the fourth
            // failure is rethrown.
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    System.IO.File.Move(sourcePath, destPath, overwrite: true);
                    return;
                }
                catch (Exception ex) when ((ex is System.IO.IOException || ex is UnauthorizedAccessException)
                                           && attempt < PublishAttempts)
                {
                    SecurityLog.LogInfo(Ctx,
                        $"Reintento {attempt}/{PublishAttempts - 1} publicando '{destPath}': {ex.Message}");
                    System.Threading.Thread.Sleep(80 * attempt);
                }
            }
        }

        /// <summary>
        /// Invalidates the <c>ckConfig</c> serialization cache of the path after writing a
        /// SecFile, so later reads don't return the previous content. A failure here is only
        /// logged: the write itself already succeeded.
        /// </summary>
        private static void InvalidateSerializationCache(string path)
        {
            try
            {
                ckConfig.ConfigFileSerializationInvalidate(path);
            }
            catch (Exception cacheEx)
            {
                SecurityLog.LogWarn(Ctx,
                    $"No se pudo invalidar el caché de '{path}': {cacheEx.Message}. " +
                    "El sistema puede seguir leyendo la configuración anterior " +
                    "hasta que la entrada expire.");
            }
        }

        /// <summary>
        /// Typed read of a SecFile through <c>ckConfig.ConfigFileSerializationGet</c>.
        /// Doesn't throw: a read failure, an unexpected deserialized type or an exception
        /// return <c>false</c> (logged when <paramref name="logOnError"/> is set).
        /// </summary>
        internal static bool TryLoadFile<T>(string secFolderName, string secFileName,
            out T? model, bool logOnError = true)
            where T : class, new()
        {
            model = default;
            try
            {
                string path = FilePath(secFolderName, secFileName);

                object readtmp = new T();
                string err = "";
                // The true argument is passed through to ckConfig; the read goes through its
                // cache, which SaveAtomic invalidates after each write.
                if (!ckConfig.ConfigFileSerializationGet(path, "JSON", ref readtmp, ref err, true))
                {
                    if (logOnError) SecurityLog.LogWarn(Ctx, $"No se pudo leer {secFolderName}/{secFileName}: {err}");
                    return false;
                }

                if (readtmp is not T loaded)
                {
                    // Defensive: avoids a silent cast if the deserialized type is not the expected one.
                    if (logOnError)
                        SecurityLog.LogException(Ctx, null,
                            $"{secFolderName}/{secFileName} deserializó a un tipo inesperado " +
                            $"({readtmp?.GetType().Name ?? "null"}); se esperaba {typeof(T).Name}.");
                    return false;
                }

                model = loaded;
                return true;
            }
            catch (Exception ex)
            {
                if (logOnError) SecurityLog.LogException(Ctx, ex, "Error leyendo " + secFolderName + "/" + secFileName);
                return false;
            }
        }

        /// <summary>
        /// Logs the outcome of persisting values that were protected on the fly during a read.
        /// <paramref name="migrationFail"/> may carry a scheme-specific description.
        /// </summary>
        internal static void LogProtectionOutcome(string secFolderName, string secFileName,
            bool persist, string errMsg, string? migrationFail = null)
        {
            string problem = migrationFail ?? "había valores sin proteger";
            if (persist)
            {
                SecurityLog.LogWarn(Ctx, $"{secFolderName}/{secFileName}: {problem}; se protegieron ahora.");
            }
            else
            {
                SecurityLog.LogException(Ctx, null, $"{secFolderName}/{secFileName}: {problem} y NO se pudieron guardar " +
                                       $"({errMsg}). El archivo SIGUE en texto plano.");
            }
        }

        /// <summary>
        /// Shared skeleton of the checkEncriptAll operations: iterates the scheme's SecFiles (folder
        /// <paramref name="secFolderName"/>) and evaluates each one with
        /// <paramref name="evaluate"/> passing it the FileName (without extension); returns
        /// <c>true</c> only if it got the list and there were no failures.
        /// </summary>
        internal static bool VerifyAll(string secFolderName, Func<string, bool> evaluate)
        {
            try
            {
                var list = getList(secFolderName);
                // A null list means listing failed, which counts as a verification failure, not as
                // an empty folder.
                if (list is null) return false; // logged in getList

                int failures = 0;
                foreach (var one in list)
                {
                    try
                    {
                        // A single bad file doesn't stop the others being checked.
                        if (!evaluate(one)) failures++;
                    }
                    catch (Exception ex)
                    {
                        // An evaluation that throws counts as a failure and doesn't abort the listing.
                        failures++;
                        SecurityLog.LogException(Ctx, ex, $"{secFolderName}/{one}: fallo al verificar");
                    }
                }

                if (failures > 0)
                    SecurityLog.LogWarn(Ctx, $"{secFolderName}: {failures} de {list.Count} SecFiles no se pudieron verificar.");
                // An empty folder counts as success.
                return failures == 0;
            }
            catch (Exception ex)
            {
                SecurityLog.LogException(Ctx, ex, "Fallo recorriendo los SecFiles de '" + secFolderName + "'");
                return false;
            }
        }
    }
}
