using System;
using System.Security.Cryptography;
using System.Text;

namespace Functions.Security
{
    /// <summary>
    /// Protects/unprotects secrets persisted in SecFiles using Windows DPAPI
    /// (ProtectedData).
    ///
    /// Scopes:
    ///   LocalMachine (default): decryptable by any user on the same machine.
    ///   CurrentUser:            decryptable only by the same Windows user that
    ///                           protected on the same machine.
    ///
    /// Token format: "|EncV3|&lt;base64(version + flags + DPAPI blob)&gt;".
    ///   - The payload includes a flags byte (bit 0 = LocalMachine, bit 1 = entropy)
    ///     so each token can be decrypted with the right scope and entropy check.
    ///   - Optional entropy: an activation code combined with the application entropy.
    ///
    /// Windows only: the constructor throws <see cref="PlatformNotSupportedException"/>
    /// on other platforms.
    /// </summary>
    public sealed class SecretProtector
    {
        /// <summary>Tag that identifies a token already encrypted with <see cref="SecretProtector"/>.</summary>
        private const string Tag = "|EncV3|";

        /// <summary>Internal payload version; independent of the tag to allow future evolution.</summary>
        private const byte Version = 3;

        /// <summary>Flags bit 0: LocalMachine scope (0 = CurrentUser).</summary>
        private const byte FlagLocalMachine = 0x01;

        /// <summary>Flags bit 1: use entropy (additional activation code).</summary>
        private const byte FlagEntropy = 0x02;

        private readonly DataProtectionScope _scope;

        /// <summary>
        /// Additional entropy (application salt) applied to protect/unprotect; decryption
        /// only succeeds when the same entropy is supplied. Null when no entropy is used.
        /// </summary>
        private readonly byte[]? _entropy;

        /// <summary>
        /// Default application entropy: base64 of the SHA-256 of a fixed class constant.
        /// </summary>
        private static string GetApplicationEntropy()
        {
            // The SHA-256 of this constant, as base64, is the entropy every default-constructed
            // instance applies; changing the constant makes all existing entropy tokens
            // undecryptable.
            const string k = "Cpk-2f9a...";
            using (var h = SHA256.Create())
            {
                return Convert.ToBase64String(h.ComputeHash(Encoding.UTF8.GetBytes(k)));
            }
        }

        /// <summary>Initializes the instance with the given DPAPI scope (and the entropy of <see cref="GetApplicationEntropy"/>).</summary>
        /// <param name="scope">LocalMachine (<see langword="default"/>) or CurrentUser.</param>
        public SecretProtector(DataProtectionScope scope = DataProtectionScope.LocalMachine)
            : this(scope, GetApplicationEntropy())
        {
        }

        /// <summary>
        /// Initializes the instance with a given DPAPI scope and an application entropy. If
        /// <paramref name="applicationEntropy"/> is <see langword="null"/> or empty, there's no entropy.
        /// </summary>
        /// <param name="scope">CurrentUser or LocalMachine.</param>
        /// <param name="applicationEntropy">Fixed entropy (UTF-8) applied to every token.</param>
        public SecretProtector(DataProtectionScope scope, string applicationEntropy)
        {
            if (!OperatingSystem.IsWindows())
            {
                throw new PlatformNotSupportedException(
                    $"{nameof(SecretProtector)} uses Windows DPAPI and runs on Windows only.");
            }

            _scope = scope;
            // Entropy presence is fixed per instance here; Protect records it in the flags byte
            // and Unprotect insists the caller supplies matching presence.
            _entropy = string.IsNullOrEmpty(applicationEntropy) ? null : Encoding.UTF8.GetBytes(applicationEntropy);
        }

        /// <summary>
        /// Combination of the fixed entropy and the activation code, hashed with SHA-256. Without
        /// an activation code the fixed entropy is returned as is (possibly <see langword="null"/>).
        /// </summary>
        private byte[]? MakeEntropy(string? activationCode)
        {
            // With no activation code the fixed entropy is reused unchanged, so Protect(text, "")
            // yields the same kind of token as Protect(text).
            if (string.IsNullOrEmpty(activationCode)) return _entropy;
            byte[] fixedE = _entropy ?? Array.Empty<byte>();
            byte[] activation = Encoding.UTF8.GetBytes(activationCode);
            // Fixed entropy bytes come first, then the activation code bytes; the order is part of
            // the key, so swapping it breaks every token protected with a code.
            byte[] combined = new byte[fixedE.Length + activation.Length];
            Buffer.BlockCopy(fixedE, 0, combined, 0, fixedE.Length);
            Buffer.BlockCopy(activation, 0, combined, fixedE.Length, activation.Length);
            // Hashing always gives 32 bytes, even when there is no fixed entropy, so an activation
            // code alone still yields entropy.
            using (var h = SHA256.Create()) return h.ComputeHash(combined);
        }

        /// <summary>
        /// Protects a secret with the fixed entropy and returns a token ready to save to the config.
        /// </summary>
        /// <param name="plaintext">Text to protect.</param>
        /// <returns>Token with the "|EncV3|" prefix.</returns>
        public string Protect(string plaintext) => Protect(plaintext, _entropy);

        /// <summary>
        /// Protects a secret with the activation code as additional entropy (combined with
        /// the fixed one).
        /// </summary>
        public string Protect(string plaintext, string activationCode) => Protect(plaintext, MakeEntropy(activationCode));

        /// <summary>
        /// Unprotects a token with the "|EncV3|" prefix and returns the original text (using
        /// the fixed entropy).
        /// </summary>
        /// <param name="token">
        /// Token previously produced by <see cref="Protect(string)"/> (or
        /// <see cref="Protect(string, string)"/> without activation code).
        /// </param>
        public string Unprotect(string token) => Unprotect(token, _entropy);

        /// <summary>
        /// Unprotects a token protected with an activation code as additional entropy. Fails if the
        /// activation code doesn't match.
        /// </summary>
        public string Unprotect(string token, string activationCode) => Unprotect(token, MakeEntropy(activationCode));

        /// <summary>Protects with an already computed entropy (null = no entropy).</summary>
        private string Protect(string plaintext, byte[]? entropy)
        {
            if (plaintext == null) throw new ArgumentNullException(nameof(plaintext));
            byte[] plain = Encoding.UTF8.GetBytes(plaintext);
            byte[] blob;
            try
            {
                blob = ProtectedData.Protect(plain, entropy, _scope);
            }
            finally
            {
                // The UTF-8 copy of the secret is wiped even when DPAPI throws; the caller's
                // string itself can't be cleared.
                CryptographicOperations.ZeroMemory(plain);
            }

            byte flags = 0;
            // The scope goes into the token so Unprotect decrypts with the scope of the protecting
            // instance, not its own.
            if (_scope == DataProtectionScope.LocalMachine)
            {
                flags |= FlagLocalMachine;
            }

            // An empty but non-null array still sets the entropy flag.
            if (entropy != null)
            {
                flags |= FlagEntropy;
            }

            // Payload layout: byte 0 version, byte 1 flags, then the DPAPI blob; a 100-byte blob
            // gives a 102-byte payload.
            byte[] payload = new byte[2 + blob.Length];
            payload[0] = Version;
            payload[1] = flags;
            Buffer.BlockCopy(blob, 0, payload, 2, blob.Length);
            return Tag + Convert.ToBase64String(payload);
        }

        /// <summary>Unprotects with an already computed entropy (validates that presence matches flags).</summary>
        private string Unprotect(string token, byte[]? entropy)
        {
            if (token == null) throw new ArgumentNullException(nameof(token));
            if (!token.StartsWith(Tag, StringComparison.Ordinal))
            {
                throw new FormatException($"Unrecognized token format (expected prefix '{Tag}').");
            }

            // A bad base64 tail throws FormatException, like a missing tag.
            byte[] payload = Convert.FromBase64String(token.Substring(Tag.Length));
            // At least one blob byte must follow the two header bytes.
            if (payload.Length < 3 || payload[0] != Version)
            {
                throw new FormatException("Corrupt or unsupported secret payload.");
            }

            byte flags = payload[1];
            // Scope comes from the token flags, so one instance can read tokens of both scopes.
            var scope = (flags & FlagLocalMachine) != 0
                ? DataProtectionScope.LocalMachine
                : DataProtectionScope.CurrentUser;
            bool tokenUsesEntropy = (flags & FlagEntropy) != 0;
            // Entropy presence is checked before DPAPI so a mismatch gives a clear message instead
            // of a generic decryption failure.
            if (tokenUsesEntropy && entropy == null)
            {
                throw new CryptographicException(
                    "This secret was protected with entropy/activation code, but none was supplied.");
            }

            if (!tokenUsesEntropy && entropy != null)
            {
                throw new CryptographicException(
                    "This secret was protected without entropy, but an activation code was supplied.");
            }

            byte[] blob = new byte[payload.Length - 2];
            Buffer.BlockCopy(payload, 2, blob, 0, blob.Length);

            // DPAPI throws CryptographicException on wrong entropy, wrong user or wrong machine.
            byte[] plain = ProtectedData.Unprotect(blob, entropy, scope);
            try
            {
                return Encoding.UTF8.GetString(plain);
            }
            finally
            {
                CryptographicOperations.ZeroMemory(plain);
            }
        }

        /// <summary>
        /// Tries to unprotect a token; returns <see langword="false"/> and an empty string
        /// if it can't be unprotected.
        /// </summary>
        public bool TryUnprotect(string token, out string plaintext)
        {
            try
            {
                // Only the fixed entropy is tried; a token protected with an activation code
                // returns false here.
                plaintext = Unprotect(token);
                return true;
            }
            catch
            {
                plaintext = string.Empty;
                return false;
            }
        }

        /// <summary>true if the string has the "|EncV3|" prefix produced by this class.</summary>
        public bool IsProtected(string? token) => token != null && token.StartsWith(Tag, StringComparison.Ordinal);

        /// <summary>
        /// Migration path from a legacy token into a DPAPI token. If the input is already "|EncV3|" it doesn't touch
        /// it; otherwise it decrypts with the provided legacy function
        /// (passed as a delegate to avoid binding this class to the legacy library) and
        /// returns the "|EncV3|" token.
        /// </summary>
        public string? MigrateFromLegacy(string? legacyToken, Func<string, string?> legacyDecrypt)
        {
            if (legacyDecrypt == null) throw new ArgumentNullException(nameof(legacyDecrypt));
            // A null input is not protected and passes on to legacyDecrypt.
            if (IsProtected(legacyToken)) return legacyToken;
            string? plain = legacyDecrypt(legacyToken!);
            // Always uses the fixed entropy; a null legacy result reaches Protect and throws
            // ArgumentNullException.
            return Protect(plain!);
        }
    }
}
