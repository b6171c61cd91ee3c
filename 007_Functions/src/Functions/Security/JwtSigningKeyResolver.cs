using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Functions.Security
{
    /// <summary>
    /// HS256 signing key of the API tokens. With no configured value the key is derived from this machine's master
    /// key (Secrets.JwtSigningKey: per service and generation), so only this installation can sign and validate.
    /// With a configured passphrase (stored protected, |Enc..|, or plain) the key is PBKDF2-SHA256 of it, salted
    /// by service and generation, so several installations with the same passphrase accept each other's tokens.
    /// Keys are cached until <see cref="InvalidateCache"/>.
    /// </summary>
    public static class JwtSigningKeyResolver
    {
        public const int MinPassphraseLength = 32;
        private const int KeyBytes = 48;
        private const int Iterations = 100_000;
        private static readonly Dictionary<string, (byte[] key, JwtKeyMode mode)> Cache = new Dictionary<string, (byte[], JwtKeyMode)>();
        private static readonly object Gate = new object();

        public static byte[] Resolve(string configured, string serviceName, int generation, out JwtKeyMode mode)
        {
            string cacheKey = (configured ?? "") + "\n" + serviceName + "\n" + generation;
            lock (Gate)
            {
                if (Cache.TryGetValue(cacheKey, out var hit)) { mode = hit.mode; return hit.key; }
            }
            byte[] key;
            if (string.IsNullOrWhiteSpace(configured))
            {
                mode = JwtKeyMode.MasterKeyDerived;
                key = Secrets.JwtSigningKey(serviceName, generation);
            }
            else
            {
                mode = JwtKeyMode.Passphrase;
                string passphrase = Secrets.IsProtected(configured) ? Secrets.Decrypt(configured, SecretOrigin.SecFileCbc, "APITokenSigningKey") : configured;
                string why = ValidatePassphrase(passphrase);
                if (why != null) throw new InvalidOperationException("APITokenSigningKey: " + why);
                byte[] salt = Encoding.UTF8.GetBytes("Dralanex.Jwt/" + (serviceName ?? "").Trim().ToLowerInvariant() + "/gen" + generation);
                using var kdf = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(passphrase.Trim()), salt, Iterations, HashAlgorithmName.SHA256);
                key = kdf.GetBytes(KeyBytes);
            }
            lock (Gate) Cache[cacheKey] = (key, mode);
            return key;
        }

        /// <summary>First 16 hex characters of SHA-256 of the key: names the key (JWT "kid") without revealing it.</summary>
        public static string Fingerprint(byte[] key)
        {
            using var sha = SHA256.Create();
            return Convert.ToHexString(sha.ComputeHash(key ?? new byte[0])).Substring(0, 16);
        }

        public static void InvalidateCache()
        {
            lock (Gate) Cache.Clear();
        }

        /// <summary>Null when the text can serve as signing passphrase, else the message to show.</summary>
        public static string ValidatePassphrase(string passphrase)
        {
            string p = (passphrase ?? "").Trim();
            if (p.Length < MinPassphraseLength)
                return $"La passphrase de firma JWT debe tener al menos {MinPassphraseLength} caracteres.";
            if (p.Distinct().Count() < 10)
                return "La passphrase de firma JWT tiene muy pocos caracteres distintos.";
            return null;
        }
    }
}
