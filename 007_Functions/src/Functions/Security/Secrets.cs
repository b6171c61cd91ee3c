using System.Runtime.Versioning;
using System.Security.Cryptography;
using System.Text;
using App.ConcurrencyDemo;

namespace Functions.Security
{
    /// <summary>
    /// Fachada única para cifrar y descifrar credenciales en Dralanex.
    /// </summary>
    /// <remarks>
    /// ════════════════════════════════════════════════════════════════
    /// | EncV4 — formato actual                                      |
    /// ════════════════════════════════════════════════════════════════
    ///
    ///   |EncV4|&lt;base64( version[1] | keyId[4] | nonce[12] | tag[16] | ciphertext )&gt;
    ///
    /// • Cifrado: AES-256-GCM con un tag de 128 bits.
    /// • keyId: identificador de la clave de contenido, no es secreto
    ///   (ver <see cref="SecFileKeyResolver"/>).
    ///   Permite detectar clave equivocada sin intentar descifrar.
    /// • AAD FIJO: <see cref="Aad"/> = "Dralanex.Secret.v4". Cambiarlo vuelve
    ///   INDESCIFRABLE todo lo guardado con el formato actual.
    /// • Las claves salen de <see cref="SecFileKeyResolver"/>.
    ///
    /// FORMATOS HEREDADOS
    /// ─────────────────────────────────────────────────────────────────
    /// Los formatos heredados (|EncV3|, |EncAES2|, |Enc2|, |Enc|) se pueden
    /// LEER a través de <see cref="Decrypt(string, SecretOrigin, string)"/>, pero NUNCA se producen.
    /// Código nuevo siempre protege con <see cref="Protect"/>.
    /// La migración convierte un heredado a |EncV4| y re-verifica la ida y vuelta.
    ///
    /// ORÍGENES
    /// ─────────────────────────────────────────────────────────────────
    /// El prefijo |Enc| no alcanza para saber cómo descifrar: Decrypt exige
    /// saber de dónde vino el dato.
    /// </remarks>
    [SupportedOSPlatform("windows")]
    public static class Secrets
    {
        // ----------------------------------------------------------------
        // Constantes del contenedor EncV4
        // ----------------------------------------------------------------
        private const string Ctx = "Secrets";

        /// <summary>Prefijo del formato actual, |EncV4|.</summary>
        public const string TagCurrent = "|EncV4|";

        /// <summary>
        /// Byte de versión interna del contenedor. Independiente del prefijo.
        /// </summary>
        private const byte FormatVersion = 5;

        /// <summary>Largo del identificador de clave en el blob.</summary>
        private const int KeyIdBytes = 4;

        /// <summary>
        /// GCM nonce length; Protect draws a fresh random one per call, so the same plaintext never
        /// yields the same token under one key.
        /// </summary>
        private const int NonceBytes = 12;
        /// <summary>
        /// Tag length also passed to the AesGcm constructor, so Protect and Unprotect agree on 128
        /// bits; Unprotect reads exactly these bytes from the blob.
        /// </summary>
        private const int TagBytes = 16;

        /// <summary>Bytes previos al ciphertext: versión + keyId + nonce + tag.</summary>
        private const int HeaderBytes = 1 + KeyIdBytes + NonceBytes + TagBytes;

        // ----------------------------------------------------------------
        // Prefijos heredados (lectura y detección)
        // ----------------------------------------------------------------
        /// <summary>Legado |EncV3|.</summary>
        private const string TagV3 = "|EncV3|";

        /// <summary>Legado |EncAES2|.</summary>
        private const string TagAes2 = "|EncAES2|";

        /// <summary>Legado |Enc2|.</summary>
        private const string TagEnc2 = "|Enc2|";

        /// <summary>Legado |Enc| — ambiguo, se resuelve por origen.</summary>
        private const string TagEnc1 = "|Enc|";

        /// <summary>
        /// Prefijo de los HASHES de contraseña.
        /// NO es un secreto cifrado: <see cref="Decrypt(string, SecretOrigin, string)"/> lo rechaza.
        /// </summary>
        private const string TagPwdHash = "|PwdV1|";

        // ----------------------------------------------------------------
        // Centinela de usuario anónimo
        // ----------------------------------------------------------------
        private const string Sentinel = "%{DralanexRequestUser}%";

        // ----------------------------------------------------------------
        // Marcadores en mensajes de excepción
        // ----------------------------------------------------------------
        /// <summary>
        /// Presencia = problema de clave (keyId desconocido en este puesto).
        /// Ausencia con mensaje criptográfico = valor alterado.
        /// </summary>
        private const string UnknownKeyMarker = "[SECRETS-KEYID-DESCONOCIDO]";

        /// <summary>
        /// " [origen]" para concatenar en logs sin alterar la frase del mensaje.
        /// Cadena vacía cuando no hay contexto.
        /// </summary>
        private static string ContextSuffix(string context)
        {
            // Null and empty both yield "", so callers can always append the suffix without a null
            // check.
            return string.IsNullOrEmpty(context) ? "" : " [" + context + "]";
        }

        /// <summary>
        /// Asegura materiales listos antes de marcar el subsistema como operativo.
        /// </summary>
        public static void EnsureAvailable(string secFilesFolder = null)
        {
            // Any failure below is logged and rethrown, so a caller that starts the service after
            // this call never runs with missing key material.
            try
            {
                // The KEK store is prepared before any content key is asked for.
                KeyStore.TryLoadKek();
                // Asking for the machine key here makes a missing or unreadable key fail at
                // startup instead of on the first Protect.
                SecFileKeyResolver.GetContentKey(SecFileKeyClass.Machine);
                // The shared key is only checked when configured; a station without a passphrase
                // still starts on its machine key alone.
                if (SecFileKeyResolver.SharedAvailable)
                {
                    SecFileKeyResolver.GetContentKey(SecFileKeyClass.Shared);
                }
                // Only key ids and fingerprints go into this line, never key bytes, so it can be
                // logged.
                System.String str = $"Subsistema de secretos operativo " +
                    $"(modo={SecFileKeyResolver.CurrentMode}, " +
                    $"keyId={SecFileKeyResolver.GetDefaultKeyId()}, " +
                    $"fpContenido={SecFileKeyResolver.GetDefaultFingerprint()}, " +
                    $"fpKEK={KeyFingerprint()})";
                // Logged at warn level, so the startup line still shows when the log filters out
                // info.
                SecurityLog.LogWarn(Ctx, str);

                // Migrating sec files is optional and runs only after both keys have loaded, so it
                // never runs against a half-initialised key set.
                if (!System.String.IsNullOrWhiteSpace(secFilesFolder))
                {
                    KeyStore.TryWriteLocationMarker(secFilesFolder);
                }
            }
            catch (System.Exception ex)
            {
                SecurityLog.LogException(Ctx, ex,
                    "El subsistema de secretos NO pudo inicializarse. " +
                    "El servicio no debe arrancar: no podría leer ni escribir credenciales.");
                // Rethrown unchanged so the caller sees the original exception type.
                throw;
            }
        }


        // ----------------------------------------------------------------
        // Diagnóstico — huellas y verificación
        // ----------------------------------------------------------------
        /// <summary>
        /// Fingerprint de la KEK activa, solo para diagnóstico.
        /// </summary>
        public static string KeyFingerprint()
        {
            // Fingerprint only, so comparing two machines does not expose the key.
            return KeyStore.GetFingerprint();
        }

        /// <summary>
        /// Fingerprint de la clave de CONTENIDO en uso. Comparar este valor entre
        /// el equipo que cifró y el que no puede descifrar es la forma de saber,
        /// sin exponer la clave, si comparten lo MISMO.
        /// </summary>
        public static string ContentKeyFingerprint()
        {
            // Returns the content-key fingerprint, not the KEK one that KeyFingerprint gives; the
            // two are compared for different failures.
            return SecFileKeyResolver.GetDefaultFingerprint();
        }

        /// <summary>Clave de firma del token JWT del servicio indicado.</summary>
        public static byte[] JwtSigningKey(string serviceName, int generation = 1)
        {
            // Generation defaults to 1; callers that rotate the signing key pass a higher
            // generation.
            return KeyStore.DeriveJwtSigningKey(serviceName, generation);
        }

        // ----------------------------------------------------------------
        // Detección de formato
        // ----------------------------------------------------------------
        /// <summary>
        /// True para los prefijos |Enc*| y para el centinela "%{DralanexRequestUser}%".
        /// NO para |PwdV1| (ver <see cref="IsPasswordHash"/>): un hash no es un valor cifrado.
        /// </summary>
        public static bool IsProtected(string value)
        {
            // Null and empty are never treated as protected, so callers can store them as they
            // are.
            if (System.String.IsNullOrEmpty(value))
            {
                return false;
            }
            // The sentinel counts as protected so that guards written with IsProtected leave it
            // alone and never encrypt it.
            if (value == Sentinel)
            {
                return true;
            }

            // Ordinal prefix checks only; the body is not validated, so "|Enc|" followed by
            // anything passes. |PwdV1| is deliberately not in the list.
            return
                value.StartsWith(TagCurrent, System.StringComparison.Ordinal) ||
                value.StartsWith(TagV3, System.StringComparison.Ordinal) ||
                value.StartsWith(TagAes2, System.StringComparison.Ordinal) ||
                value.StartsWith(TagEnc2, System.StringComparison.Ordinal) ||
                value.StartsWith(TagEnc1, System.StringComparison.Ordinal);
        }

        /// <summary>
        /// True para un hash de contraseña |PwdV1|, que se VERIFICA por recálculo y
        /// no se descifra.
        /// </summary>
        public static bool IsPasswordHash(string value)
        {
            // A hash is recognised by prefix alone; Protect, Decrypt and Reprotect all check this
            // before doing any crypto.
            return
                !System.String.IsNullOrEmpty(value) &&
                value.StartsWith(TagPwdHash, System.StringComparison.Ordinal);
        }

        /// <summary>True si <paramref name="value"/> está en formato |EncV4| actual (cualquier versión interna).</summary>
        public static bool IsCurrentFormat(string value)
        {
            // Checks the prefix only; the internal version byte is judged later by TryGetKeyId and
            // Unprotect.
            return
                !System.String.IsNullOrEmpty(value) &&
                value.StartsWith(TagCurrent, System.StringComparison.Ordinal);
        }

        /// <summary>
        /// Extrae el identificador de clave de un valor en formato |EncV4| actual —
        /// hex de <see cref="KeyIdBytes"/> bytes — sin intentar descifrar.
        /// </summary>
        public static bool TryGetKeyId(string value, out string keyIdHex)
        {
            // Set before any early return, so a false result always leaves keyIdHex null.
            keyIdHex = null;
            // Only |EncV4| carries a keyId; legacy formats always return false here.
            if (!IsCurrentFormat(value))
            {
                return false;
            }
            // Bad Base64 or any other parse error turns into false instead of an exception.
            try
            {
                // Base64 starts right after the prefix; the rest of the string must be valid
                // Base64 or FromBase64String throws.
                System.Byte[] blob = System.Convert.FromBase64String(value.Substring(TagCurrent.Length));
                // A blob shorter than the header cannot hold a keyId, nonce and tag, even with an
                // empty ciphertext.
                if (blob.Length < HeaderBytes)
                {
                    return false;
                }
                // Only the current version byte is read; older internal versions have no keyId at
                // this offset.
                if (blob[0] != FormatVersion)
                {
                    return false;
                }

                // The keyId sits at offset 1, right after the version byte, and is 4 bytes long.
                System.Byte[] keyId = new System.Byte[KeyIdBytes];
                System.Buffer.BlockCopy(blob, 1, keyId, 0, KeyIdBytes);
                // Upper-case hex, 8 characters for 4 bytes; it is matched against the resolver's
                // ids.
                keyIdHex = System.Convert.ToHexString(keyId);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>True si <paramref name="value"/> está cifrado con CUALQUIERA de las dos claves conocidas (Machine o Shared).</summary>
        public static bool IsCurrentKey(string value)
        {
            // Only the result matters; the class found is discarded.
            SecFileKeyClass cls;
            return TryGetKeyClass(value, out cls);
        }

        /// <summary>
        /// Clase de clave con la que fue cifrado un valor |EncV4|.
        /// </summary>
        public static bool TryGetKeyClass(string value, out SecFileKeyClass cls)
        {
            // Machine is just the value left in cls when the lookup fails; check the return value
            // before using cls.
            cls = SecFileKeyClass.Machine;
            // Fails when the value is not parseable |EncV4| or when its keyId matches neither key
            // on this station.
            return TryGetKeyId(value, out System.String keyIdHex) &&
                SecFileKeyResolver.TryFindKeyById(keyIdHex, out System.Byte[] keyId, out cls);
        }

        /// <summary>
        /// True si el valor está cifrado con la clave <paramref name="cls"/> ESPECIFICADA.
        /// </summary>
        public static bool IsCorrectKeyFor(string value, SecFileKeyClass cls)
        {
            // False both for the other class and for an unknown or unparseable keyId.
            return
                TryGetKeyClass(value, out SecFileKeyClass actual) &&
                actual == cls;
        }

        /// <summary>True si el valor está protegido en un formato heredado y necesita migración.</summary>
        /// <remarks>
        /// Excluye el centinela y los hashes de contraseña.
        /// </remarks>
        public static bool NeedsMigration(string value)
        {
            // Only legacy-prefixed values qualify. Values with no prefix, such as plain user
            // passwords, return false even though Decrypt can read them.
            return
                IsProtected(value) &&
                !IsCurrentFormat(value) &&
                value != Sentinel &&
                !IsPasswordHash(value);
        }

        // ================================================================
        // PROTEGER  ( texto claro  →  |EncV4| )
        // ================================================================
        /// <summary>
        /// Cifra con AES-256-GCM y antepone 1 byte de versión + 4 de keyId + 12 de nonce + 16 de tag al texto cifrado. Codifica el blob completo en Base64 y devuelve |EncV4|.
        ///
        /// Null, vacío, el centinela, hashes de contraseña y valores ya protegidos
        /// se devuelven tal cual.
        /// </summary>
        /// <param name="cls">Clave de contenido a usar. Por defecto
        /// <see cref="SecFileKeyClass.Machine"/>.</param>
        public static string Protect(string plaintext, string context = null,
            SecFileKeyClass cls = SecFileKeyClass.Machine)
        {
            // Null in, null out, with no log entry.
            if (plaintext == null)
            {
                return null;
            }

            // An empty string is never encrypted, so empty optional fields stay empty on disk.
            if (plaintext.Length == 0)
            {
                return plaintext;
            }

            // "%{DralanexRequestUser}%" siempre se devuelve tal cual.
            if (plaintext == Sentinel)
            {
                // The sentinel stands for the anonymous request user and has to stay readable as
                // written.
                return plaintext;
            }

            // Un |EncV4| ya protegido se devuelve sin tocar.
            if (IsCurrentFormat(plaintext))
            {
                // Makes Protect idempotent on current tokens; SelfTest checks this. The key class
                // is not compared, so a machine-key token passed with cls=Shared is not
                // re-encrypted.
                return plaintext;
            }

            // UN HASH DE CONTRASEÑA NO SE CIFRA, SE COMPARA. Devuelve el valor intacto.
            if (IsPasswordHash(plaintext))
            {
                // Only the prefix and length of the value are logged, never its content.
                SecurityLog.LogWarn(Ctx,
                    $"Protect recibió un HASH de contraseña ({SecurityLog.DescribeValue(plaintext)})" + ContextSuffix(context) +
                    ". Se devuelve sin tocar: un hash no se cifra, se compara. " +
                    "Revisá el call site: probablemente le falta el guarda Secrets.IsPasswordHash().");
                // Returned as is instead of throwing, so a caller that is missing the guard keeps
                // the hash intact.
                return plaintext;
            }

            // Un valor en formato heredado (|Enc|, |Enc2|, etc.) no se re-cifra.
            if (IsProtected(plaintext))
            {
                // Re-encrypting here would wrap a legacy token inside |EncV4|; Decrypt would then
                // have to peel two layers.
                SecurityLog.LogWarn(Ctx,
                    $"Protect recibió un valor ya protegido en formato heredado " +
                    $"({SecurityLog.DescribeValue(plaintext)})" + ContextSuffix(context) + ". " +
                    $"Se devuelve sin tocar. Usá ProtectIfNeeded o Reprotect.");
                // Legacy values are upgraded only through Reprotect, which decrypts first and then
                // checks the round trip.
                return plaintext;
            }

            // Declared outside the try so finally can wipe it whatever path the try takes.
            System.Byte[] plaintextBytes = null;
            try
            {
                // Despite the local name, this is the content key for cls. AesGcm needs a 16-, 24-
                // or 32-byte key.
                System.Byte[] kek = SecFileKeyResolver.GetContentKey(cls);
                // The id stored in the blob has to belong to the same class as the key used to
                // encrypt, or Unprotect picks the wrong key.
                System.Byte[] keyId = SecFileKeyResolver.GetKeyIdBytes(cls);

                // A random 96-bit nonce for each call. Reusing a nonce under one GCM key breaks
                // both confidentiality and authenticity.
                System.Byte[] nonce = System.Security.Cryptography.RandomNumberGenerator.GetBytes(NonceBytes);
                // UTF-8 so that characters such as ñ and á round-trip; this byte length is what
                // sets the ciphertext size.
                plaintextBytes = System.Text.Encoding.UTF8.GetBytes(plaintext);
                // GCM keeps the length: ciphertext has as many bytes as plaintextBytes.
                System.Byte[] ciphertext = new System.Byte[plaintextBytes.Length];
                System.Byte[] tag = new System.Byte[TagBytes];

                // The tag size given here must match TagBytes; Unprotect gives the same size.
                using (AesGcmBc gcm = new AesGcmBc(kek, TagBytes))
                {
                    // Aad is bound into the tag; a different Aad at decryption time fails
                    // authentication even with the right key.
                    gcm.Encrypt(nonce, plaintextBytes, ciphertext, tag, Aad);
                }

                // version[1] + keyId[4] + nonce[12] + tag[16] + ciphertext
                System.Byte[] blob = new System.Byte[HeaderBytes + ciphertext.Length];
                // Layout offsets: version 0, keyId 1–4, nonce 5–16, tag 17–32, ciphertext from 33.
                // For example, 10 UTF-8 bytes give a 43-byte blob.
                blob[0] = FormatVersion;
                System.Buffer.BlockCopy(keyId, 0, blob, 1, KeyIdBytes);
                System.Buffer.BlockCopy(nonce, 0, blob, 1 + KeyIdBytes, NonceBytes);
                System.Buffer.BlockCopy(tag, 0, blob, 1 + KeyIdBytes + NonceBytes, TagBytes);
                System.Buffer.BlockCopy(ciphertext, 0, blob, HeaderBytes, ciphertext.Length);

                // Prefix plus Base64 of the whole blob, header included.
                return TagCurrent + System.Convert.ToBase64String(blob);
            }
            catch (System.Exception ex)
            {
                // Only the length of the plaintext is logged, never its content.
                SecurityLog.LogException(Ctx, ex,
                    $"No se pudo proteger un valor de {plaintext.Length} caracteres" +
                    ContextSuffix(context) + ". " +
                    $"Verificá que la clave maestra esté disponible.");
                // Rethrows instead of falling back to storing plain text.
                throw;
            }
            finally
            {
                // It can still be null if key lookup threw before encoding.
                if (plaintextBytes != null)
                {
                    // Wipes the UTF-8 copy of the secret; the managed plaintext string itself
                    // cannot be wiped.
                    System.Security.Cryptography.CryptographicOperations.ZeroMemory(plaintextBytes);
                }
            }
        }

        // ================================================================
        // DESPROTEGER  ( |EncV4|  →  texto claro )
        // ================================================================
        /// <summary>
        /// Descifra un token |EncV4| con AES-256-GCM. No requiere saber de dónde vino el dato.
        ///
        /// Si el tag falla, lanza <see cref="System.Security.Cryptography.CryptographicException"/>: valor corrompido o alterado.
        /// No se degrada a texto claro en silencio, no intenta otras claves.
        /// </summary>
        public static string Unprotect(string token, string context = null)
        {
            // With no key material the key is chosen by the keyId in the blob, covering both
            // machine and shared keys.
            return Unprotect(token, null, null, context);
        }

        /// <summary>
        /// Descifra un token |EncV4|. Sin <paramref name="keyMaterial"/>, la clave se
        /// elige por el keyId del blob; con <paramref name="keyId"/>, el blob debe llevar ese mismo.
        /// </summary>
        internal static string Unprotect(string token, byte[] keyMaterial, byte[] keyId,
            string context = null)
        {
            // Null and empty pass through unchanged, matching Protect.
            if (System.String.IsNullOrEmpty(token))
            {
                return token;
            }
            // The sentinel passes through unencrypted, matching Protect.
            if (token == Sentinel)
            {
                return token;
            }

            // Only the current format is read here; legacy prefixes throw instead of being read as
            // plain text.
            if (!token.StartsWith(TagCurrent, System.StringComparison.Ordinal))
            {
                throw new System.FormatException(
                    $"Se esperaba el prefijo '{TagCurrent}' y llegó {SecurityLog.DescribeValue(token)}" + ContextSuffix(context) + ". " +
                    $"Para leer formatos heredados usá {nameof(Decrypt)}({nameof(SecretOrigin)}).");
            }

            System.Byte[] blob;
            try
            {
                // Everything after the prefix must be Base64.
                blob = System.Convert.FromBase64String(token.Substring(TagCurrent.Length));
            }
            catch (System.FormatException ex)
            {
                // The FormatException is logged with only the prefix and length, then rethrown
                // with a fixed message that holds no part of the value.
                SecurityLog.LogException(Ctx, ex, "Contenido no-Base64 en un valor " + SecurityLog.DescribeValue(token) + ContextSuffix(context));
                throw new System.FormatException(
                    "El contenido de un valor |EncV4| no es Base64 válido.", ex);
            }

            // Below 33 bytes the fixed-offset copies below would read past the end of the array.
            if (blob.Length < HeaderBytes)
            {
                System.String truncatedMessage = $"Valor |EncV4| truncado ({blob.Length} bytes, mínimo {HeaderBytes}).";
                SecurityLog.LogError(Ctx, truncatedMessage + ContextSuffix(context));
                throw new System.FormatException(truncatedMessage);
            }

            // Versions newer than this build are reported as an upgrade problem, not as
            // corruption.
            if (blob[0] > FormatVersion)
            {
                System.String newerMessage =
                    $"El valor fue escrito con una versión posterior del formato " +
                    $"({blob[0]} > {FormatVersion}). Actualizá Dralanex en esta máquina.";
                SecurityLog.LogError(Ctx, newerMessage + ContextSuffix(context));
                throw new System.FormatException(newerMessage);
            }

            // La versión 4 no llevaba keyId: se rechaza por el byte de versión
            // antes de seleccionar clave.
            if (blob[0] == 4)
            {
                System.String v4Message =
                    "El valor está en el formato |EncV4| versión 4, anterior a la " +
                    "incorporación del identificador de clave. Esa versión nunca se " +
                    "liberó: solo existe en equipos de desarrollo. Reingresá la " +
                    "credencial desde el formulario de configuración — no hay migración " +
                    "automática porque no hay parque que migrar.";
                SecurityLog.LogError(Ctx, v4Message + ContextSuffix(context));
                throw new System.FormatException(v4Message);
            }

            // After the checks above, any other lower byte is an unknown value, not a known old
            // version.
            if (blob[0] < FormatVersion)
            {
                System.String unknownVersionMessage =
                    $"El valor tiene el prefijo {TagCurrent} pero un byte de versión interno " +
                    $"desconocido ({blob[0]}, esperado {FormatVersion}). El contenido no es un " +
                    $"blob válido de este formato.";
                SecurityLog.LogError(Ctx, unknownVersionMessage + ContextSuffix(context));
                throw new System.FormatException(unknownVersionMessage);
            }

            // --- Selección de clave por keyId -----
            // El keyId se comprueba ANTES del tag, para que el mensaje distinga
            // clave equivocada de contenido alterado.
            System.Byte[] keyIdInBlob = new System.Byte[KeyIdBytes];
            // Same offset and length as TryGetKeyId reads.
            System.Buffer.BlockCopy(blob, 1, keyIdInBlob, 0, KeyIdBytes);
            System.String keyIdHex = System.Convert.ToHexString(keyIdInBlob);

            // Used only in the tamper log message; stays Machine when the caller supplied the key.
            SecFileKeyClass escogido = SecFileKeyClass.Machine;
            // With no key supplied, an unknown keyId throws a message that carries
            // UnknownKeyMarker; SelfTest relies on that marker.
            if (keyMaterial == null)
            {
                // The resolver fills in both the key bytes and their class.
                if (!SecFileKeyResolver.TryFindKeyById(keyIdHex, out keyMaterial, out escogido))
                {
                    System.String unknownKeyMessage =
                        $"El valor fue cifrado con una clave de contenido que este puesto NO " +
                        $"tiene (keyId del valor={keyIdHex}; " +
                        $"clave de máquina={SecFileKeyResolver.GetKeyId(SecFileKeyClass.Machine)}; " +
                        (SecFileKeyResolver.SharedAvailable
                            ? $"clave compartida={SecFileKeyResolver.GetKeyId(SecFileKeyClass.Shared)}"
                            : $"clave compartida: no configurada en este puesto") +
                        $"). El contenido NO fue alterado. Causas habituales:\n" +
                        $"  • El archivo está marcado como compartido y acá no hay passphrase " +
                        $"configurada, o es distinta de la de los demás puestos.\n" +
                        $"  • El archivo es local de OTRO equipo y se copió a éste.\n" +
                        $"  • Se cambió la passphrase y falta correr SecretMigrator aportando la anterior.\n" +
                        $"Comparar Dralanex.secfilekey.gen entre los equipos resuelve cuál es. {UnknownKeyMarker}";
                    SecurityLog.LogError(Ctx, unknownKeyMessage + ContextSuffix(context));
                    // Thrown before any AES-GCM work, so a wrong key is never reported as
                    // tampering.
                    throw new System.Security.Cryptography.CryptographicException(unknownKeyMessage);
                }
            }
            else if (keyId != null)
            {
                // Se aportó una clave con identificador propio: el blob DEBE llevar ese mismo.
                // Distingue alterado de mal-cifrado antes de AES-GCM.
                if (!System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(keyIdInBlob, keyId))
                {
                    System.String mismatchMessage =
                        $"El valor no está cifrado con la clave aportada " +
                        $"(keyId del valor={keyIdHex}, keyId aportado={System.Convert.ToHexString(keyId)}). " +
                        $"El contenido NO fue alterado.";
                    SecurityLog.LogError(Ctx, mismatchMessage + ContextSuffix(context));
                    throw new System.Security.Cryptography.CryptographicException(mismatchMessage);
                }
            }

            System.Byte[] nonce = new System.Byte[NonceBytes];
            System.Byte[] tag = new System.Byte[TagBytes];
            // Everything after the 33-byte header is ciphertext; it may be zero bytes, which
            // decrypts to an empty string.
            System.Byte[] ciphertext = new System.Byte[blob.Length - HeaderBytes];
            System.Buffer.BlockCopy(blob, 1 + KeyIdBytes, nonce, 0, NonceBytes);
            System.Buffer.BlockCopy(blob, 1 + KeyIdBytes + NonceBytes, tag, 0, TagBytes);
            System.Buffer.BlockCopy(blob, HeaderBytes, ciphertext, 0, ciphertext.Length);

            // Allocated outside the try so finally always wipes it.
            System.Byte[] plaintext = new System.Byte[ciphertext.Length];
            try
            {
                using (AesGcmBc gcm = new AesGcmBc(keyMaterial, TagBytes))
                {
                    // Decrypt checks the tag before producing output; on a mismatch it throws and
                    // no plaintext is returned.
                    gcm.Decrypt(nonce, ciphertext, tag, plaintext, Aad);
                }
                // Decoded to a string before finally wipes the byte buffer.
                return System.Text.Encoding.UTF8.GetString(plaintext);
            }
            catch (System.Security.Cryptography.AuthenticationTagMismatchException ex)
            {
                SecurityLog.LogException(Ctx, ex,
                    $"Autenticación GCM fallida sobre un valor {SecurityLog.DescribeValue(token)}" +
                    ContextSuffix(context) + " con el keyId CORRECTO " +
                    $"({keyIdHex}, clase {escogido}). " +
                    $"El contenido fue ALTERADO o está corrupto: la clave es la que " +
                    $"corresponde. Revisar integridad del archivo, del disco y del último respaldo.");
                // Rethrown as a plain CryptographicException; the tag-mismatch exception is its
                // inner one.
                throw new System.Security.Cryptography.CryptographicException(
                    $"El valor está corrupto o fue alterado. La clave con la que se intentó " +
                    $"descifrar es la que le corresponde (keyId={keyIdHex}), así que no es un " +
                    $"problema de claves entre equipos.",
                    ex);
            }
            catch (System.Exception ex)
            {
                // Any other failure, for example a bad key size, is logged and rethrown unchanged.
                SecurityLog.LogException(Ctx, ex, "Fallo inesperado descifrando un valor " + SecurityLog.DescribeValue(token) + ContextSuffix(context));
                throw;
            }
            finally
            {
                // Runs on every path, including after the string has been returned.
                System.Security.Cryptography.CryptographicOperations.ZeroMemory(plaintext);
            }
        }

        // ================================================================
        // DESPROTEGER  (cualquier formato, con origen explícito)
        // ================================================================
        /// <summary>
        /// Descifra cualquier formato de Dralanex entendido. El parámetro <paramref name="origin"/>
        /// le indica de DÓNDE vino el dato.
        ///
        /// ATENCIÓN: un prefijo |Enc| viejo admite varias interpretaciones y NO SE PUEDE
        /// DISTINGUIR POR LA CADENA: hay que indicar SecFileCbc, ThubanEcb o WorksetEcb.
        ///
        /// Tabla de uso:
        /// - |EncV4|                         → cualquier origen
        /// - |EncV3|, |EncAES2|, |Enc2|      → cualquier origen
        /// - |Enc|                           → SecretOrigin.SecFileCbc, ThubanEcb o WorksetEcb
        /// - Contraseña de usuario sin prefijo → SecretOrigin.InternalUserPassword
        /// - Otro valor sin prefijo          → se devuelve tal cual
        /// </summary>
        public static string Decrypt(string value, SecretOrigin origin, string context = null)
        {
            // Depth 0 marks the outer layer; one extra layer is allowed for double protection.
            return Decrypt(value, origin, 0, context);
        }

        /// <summary>
        /// Atajo de <see cref="Decrypt(string, SecretOrigin, string)"/> con
        /// <see cref="SecretOrigin.SecFileCbc"/>.
        ///
        /// Devuelve el texto sin cifrar. NO protege: para eso pasar el resultado por
        /// <see cref="Protect"/>.
        /// </summary>
        public static string DecryptSecFileCbc(string value, string context = null)
        {
            // A bare |Enc| value is read as the CBC form here.
            return Decrypt(value, SecretOrigin.SecFileCbc, context);
        }

        /// <summary>
        /// Rules: null and empty return unchanged, the sentinel is returned as is, hashes throw,
        /// and an unknown plain value returns unchanged.
        /// </summary>
        private static string Decrypt(string value, SecretOrigin origin, int depth, string context)
        {
            // Null and empty return unchanged, matching Protect and Unprotect.
            if (System.String.IsNullOrEmpty(value))
            {
                return value;
            }

            if (value == Sentinel)
            {
                return value; // un centinela nunca está cifrado
            }

            // UN HASH DE CONTRASEÑA NO ES CIFRADO Y NO SE DESCIFRA.
            if (IsPasswordHash(value))
            {
                System.String message = "El valor es un HASH de contraseña (|PwdV1|), no un secreto cifrado: " +
                    "no se puede descifrar. Un hash se compara, no se recupera. " +
                    "Usá el verificador de contraseñas, no Secrets.Decrypt.";
                SecurityLog.LogError(Ctx, message + ContextSuffix(context));
                throw new System.InvalidOperationException(message);
            }

            System.String result;
            System.Boolean knownFormat = true;
            try
            {
                // Order matters: each prefix is tested before any shorter one that could be
                // mistaken for it, such as |EncV3| before |Enc|.
                if (value.StartsWith(TagCurrent, System.StringComparison.Ordinal))
                {
                    result = Unprotect(value, context);
                }
                else if (value.StartsWith(TagV3, System.StringComparison.Ordinal))
                {
                    // The whole value, prefix included, goes to the V3 reader; the other branches
                    // strip their prefix first.
                    result = LegacyDpapiCipher.UnprotectV3(value);
                }
                else if (value.StartsWith(TagAes2, System.StringComparison.Ordinal))
                {
                    // The flag separates |EncAES2| from the bare |Enc| CBC form, which passes
                    // false.
                    result = LegacySecretCipher.DecryptCbc(value.Substring(TagAes2.Length), true);
                }
                else if (value.StartsWith(TagEnc2, System.StringComparison.Ordinal))
                {
                    // |Enc2| is always read as WorksetEcb, whatever origin the caller passed.
                    result = LegacySecretCipher.DecryptLegacyEcb(value.Substring(TagEnc2.Length),
                        SecretOrigin.WorksetEcb);
                }
                else if (value.StartsWith(TagEnc1, System.StringComparison.Ordinal))
                {
                    System.String body = value.Substring(TagEnc1.Length);
                    // A bare |Enc| cannot tell which scheme produced it, so origin alone picks the
                    // cipher; any other origin throws.
                    result = origin switch
                    {
                        SecretOrigin.SecFileCbc =>
                            LegacySecretCipher.DecryptCbc(body, false),
                        SecretOrigin.ThubanEcb =>
                            LegacySecretCipher.DecryptLegacyEcb(body, SecretOrigin.ThubanEcb),
                        SecretOrigin.WorksetEcb =>
                            LegacySecretCipher.DecryptLegacyEcb(body, SecretOrigin.WorksetEcb),
                        _ => throw new System.ArgumentOutOfRangeException(nameof(origin),
                            $"El prefijo |Enc| es ambiguo y el origen {origin} no lo resuelve. " +
                            $"Indicá SecFileCbc o ThubanEcb según de dónde venga el valor.")
                    };
                }
                else if (origin == SecretOrigin.InternalUserPassword)
                {
                    // Only an unprefixed value with the InternalUserPassword origin is treated as
                    // a legacy user-password ciphertext.
                    result = LegacySecretCipher.DecryptLegacyUserPassword(value);
                }
                else
                {
                    // Sin prefijo conocido: se devuelve tal cual.
                    result = value;
                    // Marks that nothing was decrypted, so the double-protection check below does
                    // not run on raw input.
                    knownFormat = false;
                }
            }
            catch (System.Exception ex)
            {
                // A failure is logged with prefix, length and origin only, then rethrown.
                SecurityLog.LogException(Ctx, ex,
                    $"Fallo descifrando valor {SecurityLog.DescribeValue(value)} con origen={origin}" +
                    ContextSuffix(context) + (depth > 0 ? " (segunda capa de un valor doblemente protegido)" : ""));
                throw;
            }

            // Valor DOBLEMENTE PROTEGIDO: se detecta el prefijo en la capa interna
            // y se descifra una vez más.
            if (knownFormat && depth == 0 && IsProtected(result))
            {
                SecurityLog.LogWarn(Ctx,
                    $"Valor DOBLEMENTE protegido detectado " +
                    $"(externo={SecurityLog.DescribeValue(value)}, interno={SecurityLog.DescribeValue(result)}, " +
                    $"origen={origin})" + ContextSuffix(context) + ". " +
                    $"Hay un guarda StartsWith(\"|Enc|\") sin migrar " +
                    $"en algún lado: buscalo y reemplazalo por Secrets.IsProtected(). " +
                    $"El valor se recupera igual.");
                return Decrypt(result, origin, depth + 1, context);
            }

            return result;
        }

        /// <summary>
        /// Como <see cref="Decrypt(string, SecretOrigin, string)"/>, pero en vez de lanzar
        /// devuelve false y <paramref name="plaintext"/> en null.
        /// </summary>
        public static System.Boolean TryDecrypt(string value, SecretOrigin origin, out string plaintext)
        {
            // A null context keeps log lines without a suffix.
            return TryDecrypt(value, origin, out plaintext, null);
        }

        /// <inheritdoc cref="TryDecrypt(string, SecretOrigin, out string)"/>
        public static System.Boolean TryDecrypt(string value, SecretOrigin origin, out string plaintext,
            string context)
        {
            // Every exception turns into false, including a hash rejection or an ambiguous-origin
            // error.
            try
            {
                plaintext = Decrypt(value, origin, context);
                return true;
            }
            catch
            {
                plaintext = null;
                return false;
            }
        }

        // ================================================================
        // Reprotect  ( cualquier formato  →  |EncV4| )
        // ================================================================
        /// <summary>
        /// Lee un valor en cualquier formato y lo re-cifra a |EncV4|.
        /// Si el valor ya está en |EncV4|, lo devuelve sin tocar (changed=false).
        /// </summary>
        /// <param name="origin">Origen del dato. Necesario para saber cómo descifrar un formato legacy.</param>
        /// <param name="changed">True si re-cifró; false si lo devolvió sin tocar.</param>
        /// <param name="asciiDamaged">
        /// Solo significativo con changed=true: resultado del chequeo de caracteres
        /// sobre el texto descifrado.
        /// </param>
        public static string Reprotect(string value, SecretOrigin origin, out bool changed,
            out bool asciiDamaged, string context = null, SecFileKeyClass cls = SecFileKeyClass.Machine)
        {
            // Both out flags start false, so any early return reports "not changed".
            changed = false;
            asciiDamaged = false;

            // Vacío y null se devuelven TAL CUAL.
            if (System.String.IsNullOrEmpty(value))
            {
                return value;
            }

            // CENTINELA: tal cual, sin crear ninguna credencial.
            if (value == Sentinel)
            {
                return value;
            }

            // HASH: tal cual, y SIN Decrypt. Un hash no se migra ni se cifra nunca.
            if (IsPasswordHash(value))
            {
                return value;
            }

            // Any current token returns unchanged, whatever key class it uses; this never moves a
            // value between machine and shared keys.
            if (IsCurrentFormat(value))
            {
                return value;
            }

            // Throws on an unreadable legacy value, so the caller keeps the original. An
            // unprefixed value comes back as it is and gets encrypted.
            System.String plaintext = Decrypt(value, origin, context);

            // Un formato heredado que descifra a vacío no tiene secreto que migrar:
            // se devuelve el valor original sin tocar.
            if (System.String.IsNullOrEmpty(plaintext))
            {
                SecurityLog.LogInfo(Ctx,
                    $"Un valor en formato heredado descifra a la cadena vacía: no hay " +
                    $"secreto que migrar y se deja como está. Es lo normal en campos " +
                    $"opcionales que el saveConfig heredado cifraba igual aunque " +
                    $"estuvieran vacíos (origen={origin}, {SecurityLog.DescribeValue(value)})" + ContextSuffix(context));
                return value;
            }

            // Computed on the decrypted text; it only matters when changed ends up true.
            asciiDamaged = LegacySecretCipher.HasUnencodedQuery(plaintext);

            // plaintext is not empty and, after decrypting, normally has no prefix, so Protect
            // encrypts it here.
            System.String result = Protect(plaintext, context, cls);

            // VERIFICACIÓN DE IDA Y VUELTA: si el valor re-cifrado no descifra al
            // texto original, no se reemplaza nada.
            if (!System.String.Equals(Unprotect(result, context), plaintext,
                System.StringComparison.Ordinal))
            {
                SecurityLog.LogError(Ctx, $"{"La verificación de ida y vuelta falló: el valor re-cifrado no descifra al texto original. No se reemplaza nada."} (origen={origin})" + ContextSuffix(context));
                throw new System.Security.Cryptography.CryptographicException(
                    "La verificación de ida y vuelta falló: el valor re-cifrado no descifra al texto original. " +
                    "No se reemplaza nada.");
            }

            // Set only after the round trip succeeds.
            changed = true;
            return result;
        }

        /// <summary>
        /// Prueba rápida al arrancar. Devuelve false si el motor de
        /// Protect/Unprotect no funciona — en ese caso el servicio no debería arrancar.
        /// Cifra y desprotege una cadena conocida y compara.
        /// </summary>
        public static System.Boolean VerifyInstallation()
        {
            // Any exception turns into false, so callers only check the return value.
            try
            {
                // Non-ASCII characters and '|' check UTF-8 handling and that the prefix delimiter
                // survives inside the data.
                System.String testValue = "Contraseña de prueba con ñ, á y símbolos: |&%$#";
                System.String encrypted = Protect(testValue, context: "Secrets.VerifyInstallation");

                // A Protect that returned its input unchanged would fail here.
                if (!IsCurrentFormat(encrypted))
                {
                    SecurityLog.LogError("Secrets.VerifyInstallation",
                       "Protect no devolvió un valor con prefijo |EncV4|.");
                    return false;
                }

                // Reads by keyId, the same way stored values are read.
                System.String back = Unprotect(encrypted, context: "Secrets.VerifyInstallation");
                if (back != testValue)
                {
                    SecurityLog.LogError("Secrets.VerifyInstallation",
                       "La ida y vuelta no devolvió el texto original.");
                    return false;
                }

                // Si hay clave compartida configurada, el mismo valor TAMBIÉN debe
                // cerrar el ciclo con esa clave.
                if (SecFileKeyResolver.SharedAvailable)
                {
                    System.String sharedBlob = Protect(testValue, context: "Secrets.VerifyInstallation",
                        cls: SecFileKeyClass.Shared);
                    if (!TryGetKeyClass(sharedBlob, out SecFileKeyClass probed) ||
                        probed != SecFileKeyClass.Shared ||
                        Unprotect(sharedBlob, context: "Secrets.VerifyInstallation") != testValue)
                    {
                        SecurityLog.LogError("Secrets.VerifyInstallation",
                            "Hay passphrase compartida configurada, pero un valor cifrado " +
                            "con ella no se puede volver a leer en este puesto. " +
                            "Comparar Dralanex.secfilekey.gen contra los demás equipos.");
                        return false;
                    }
                }

                return true;
            }
            catch (System.Exception ex)
            {
                SecurityLog.LogException("Secrets.VerifyInstallation", ex,
                    "Fallo verificando la instalación del subsistema de secretos");
                return false;
            }
        }

        // ================================================================
        // Autodiagnóstico
        // ================================================================
        /// <summary>
        /// Autodiagnóstico completo del subsistema de secretos: ida y vuelta,
        /// variación del nonce, detección de alteraciones y de keyId ajeno,
        /// formatos reconocidos, hashes y centinela.
        /// </summary>
        public static System.Boolean SelfTest()
        {
            // Any exception during a check turns into false with a logged reason.
            try
            {
                System.String testValue = "Contraseña de prueba con ñ, á y símbolos: |&%$#";

                System.String token = Protect(testValue);
                if (!IsCurrentFormat(token))
                {
                    SecurityLog.LogError("Secrets.SelfTest", "Protect no devolvió un valor con prefijo |EncV4|.");
                    return false;
                }

                // Reads by keyId without supplying the key, the same as the normal read path.
                System.String roundTrip = Unprotect(token);
                if (roundTrip != testValue)
                {
                    SecurityLog.LogError("Secrets.SelfTest", "La ida y vuelta no devolvió el texto original.");
                    return false;
                }

                // Dos cifrados del mismo texto NO pueden ser iguales: el nonce se
                // regenera en cada llamada.
                if (Protect("Contraseña de prueba con ñ, á y símbolos: |&%$# ") ==
                    Protect("Contraseña de prueba con ñ, á y símbolos: |&%$# "))
                {
                    SecurityLog.LogError("Secrets.SelfTest",
                        "Dos cifrados del mismo texto dieron idéntico: el nonce no está variando.");
                    return false;
                }

                // Un valor ya protegido debe volver sin cambios.
                if (Protect(token) != token)
                {
                    SecurityLog.LogError("Secrets.SelfTest",
                        "Protect no es idempotente sobre un valor ya protegido.");
                    return false;
                }

                // ----------------------------------------------------------------
                // Caso NEGATIVO: un byte del texto cifrado alterado debe fallar.
                // ----------------------------------------------------------------
                System.Byte[] blobRaw = System.Convert.FromBase64String(token.Substring(TagCurrent.Length));
                // Cloned from blobRaw so each tamper case changes a single byte of an unaltered
                // blob.
                System.Byte[] tampered = (System.Byte[])blobRaw.Clone();
                // The last byte is ciphertext only when the plaintext is not empty; testValue is
                // not empty.
                System.Int32 cipherOffset = tampered.Length - 1;
                // Flipping one bit is enough; GCM has to reject it.
                tampered[cipherOffset] ^= 0x01;
                System.String tamperedToken = TagCurrent + System.Convert.ToBase64String(tampered);
                try
                {
                    Unprotect(tamperedToken);
                    SecurityLog.LogError("Secrets.SelfTest",
                        "Un valor ALTERADO se descifró sin error. La autenticación GCM no está funcionando.");
                    return false;
                }
                catch (System.Security.Cryptography.CryptographicException) { }

                // Mismo caso, ahora tocando el TAG (offset 17: byte 1 + keyId 4 + nonce 12).
                System.Byte[] tamperedTag = (System.Byte[])blobRaw.Clone();
                // Offset 17 is the first tag byte: version 1 + keyId 4 + nonce 12.
                tamperedTag[17] ^= 0x01;
                try
                {
                    Unprotect(TagCurrent + System.Convert.ToBase64String(tamperedTag));
                    SecurityLog.LogError("Secrets.SelfTest", "Un tag GCM alterado se aceptó como válido.");
                    return false;
                }
                catch (System.Security.Cryptography.CryptographicException) { }

                // keyId AJENO: debe rechazarse ANTES de AES-GCM (mensaje con el marcador).
                System.Byte[] tamperedKeyId = (System.Byte[])blobRaw.Clone();
                // Byte 1 is the first keyId byte; flipping every bit makes a keyId that matches
                // neither known key.
                tamperedKeyId[1] ^= 0xFF;
                try
                {
                    Unprotect(TagCurrent + System.Convert.ToBase64String(tamperedKeyId));
                    SecurityLog.LogError("Secrets.SelfTest", "Un valor con keyId ajeno se aceptó como válido.");
                    return false;
                }
                catch (System.Security.Cryptography.CryptographicException x) when (x.Message.Contains(UnknownKeyMarker, System.StringComparison.Ordinal))
                {
                    // Esperado: decisión temprana basada en keyId.
                }
                catch (System.Security.Cryptography.CryptographicException)
                {
                    SecurityLog.LogError("Secrets.SelfTest",
                        "Un keyId ajeno se detectó recién en la autenticación GCM. " +
                        "El chequeo de keyId no está corriendo antes, y el diagnóstico " +
                        "va a volver a ser ambiguo entre 'clave equivocada' y 'contenido alterado'.");
                    return false;
                }

                // ----------------------------------------------------------------
                // Caso COMPARTIDO: ambas claves en la misma pasada.
                // ----------------------------------------------------------------
                if (SecFileKeyResolver.SharedAvailable)
                {
                    // Encrypts the same text with each key, so only the key class differs between
                    // the two blobs.
                    System.String blobMachine = Protect(testValue, cls: SecFileKeyClass.Machine);
                    System.String blobShared = Protect(testValue, cls: SecFileKeyClass.Shared);

                    if (!TryGetKeyClass(blobMachine, out SecFileKeyClass clsMachine) ||
                        clsMachine != SecFileKeyClass.Machine ||
                        !TryGetKeyClass(blobShared, out SecFileKeyClass clsShared) ||
                        clsShared != SecFileKeyClass.Shared)
                    {
                        SecurityLog.LogError("Secrets.SelfTest",
                            "La clase de clave no se puede recuperar del blob. Sin eso, " +
                            "la lectura no sabe con cuál descifrar y el ABM no puede mostrar " +
                            "qué archivos están compartidos.");
                        return false;
                    }

                    if (Unprotect(blobMachine) != testValue ||
                        Unprotect(blobShared) != testValue)
                    {
                        SecurityLog.LogError("Secrets.SelfTest",
                            "Un valor cifrado con una de las dos claves no se pudo volver a " +
                            "leer eligiendo la clave por el keyId del blob.");
                        return false;
                    }

                    // Each blob must be rejected for the other class.
                    if (IsCorrectKeyFor(blobMachine, SecFileKeyClass.Shared) ||
                        IsCorrectKeyFor(blobShared,  SecFileKeyClass.Machine))
                    {
                        SecurityLog.LogError("Secrets.SelfTest",
                            "IsCorrectKeyFor da verdadero para la clase equivocada: no " +
                            "serviría para detectar un archivo marcado como compartido pero " +
                            "sin migrar.");
                        return false;
                    }
                }

                // ----------------------------------------------------------------
                // El guarda debe reconocer TODOS los formatos protegidos
                // ----------------------------------------------------------------
                foreach (System.String probe in new[] { TagCurrent, TagV3, TagAes2, TagEnc2, TagEnc1 })
                {
                    // Only the prefix is checked; "AAAAAAAA" is never decoded.
                    if (!IsProtected(probe + "AAAAAAAA"))
                    {
                        SecurityLog.LogError("Secrets.SelfTest",
                            $"IsProtected no reconoce el formato {probe}.");
                        return false;
                    }
                }

                // ----------------------------------------------------------------
                // HASHES: no son valores cifrados, Protect no los toca y Decrypt los rechaza.
                // ----------------------------------------------------------------
                System.String pwdHash = "|PwdV1|AAAAAAAA";

                // The hash checks run in the order IsProtected, then Protect, then Decrypt, each
                // with its own error message.
                if (IsProtected(pwdHash))
                {
                    SecurityLog.LogError("Secrets.SelfTest",
                        "IsProtected trata un hash |PwdV1| como valor cifrado.");
                    return false;
                }
                if (Protect(pwdHash) != pwdHash)
                {
                    SecurityLog.LogError("Secrets.SelfTest", "Protect modificó un hash de contraseña.");
                    return false;
                }
                // TryDecrypt must return false because Decrypt throws on a hash.
                if (TryDecrypt(pwdHash, SecretOrigin.SecFileCbc, out _))
                {
                    SecurityLog.LogError("Secrets.SelfTest", "Decrypt devolvió un hash de contraseña como texto plano.");
                    return false;
                }

                // ----------------------------------------------------------------
                // El centinela no debe tocarse nunca
                // ----------------------------------------------------------------
                if (Protect(Sentinel) != Sentinel || Decrypt(Sentinel, SecretOrigin.SecFileCbc) != Sentinel)
                {
                    SecurityLog.LogError("Secrets.SelfTest", "El valor centinela no se propaga intacto.");
                    return false;
                }

                SecurityLog.LogInfo("Secrets.SelfTest",
                    $"Autodiagnóstico OK (modo={SecFileKeyResolver.CurrentMode}, " +
                    $"keyId={SecFileKeyResolver.GetDefaultKeyId()}, " +
                    $"fpContenido={SecFileKeyResolver.GetDefaultFingerprint()}).");
                return true;
            }
            catch (System.Exception ex)
            {
                SecurityLog.LogException("Secrets.SelfTest", ex,
                    "El autodiagnóstico del subsistema de secretos falló");
                return false;
            }
        }

        // ----------------------------------------------------------------
        // AAD COMPARTIDO — LITERAL
        // ----------------------------------------------------------------
        /// <summary>
        /// AAD del formato |EncV4|. Si se cambia, lo guardado con este formato
        /// deja de poder leerse.
        /// </summary>
        private static readonly System.Byte[] Aad = System.Text.Encoding.UTF8.GetBytes("Dralanex.Secret.v4");

    }
}
