using System;
using System.Security.Cryptography;
using System.Text;

namespace Functions.Security
{
    /// <summary>
    /// API client tokens: NewToken gives "ckapi_" + 43 base64url characters (32 random bytes); only their hash is
    /// stored, "|ApiV1|" + hex SHA-256 of the token (a random 256-bit token needs no slow hash).
    /// </summary>
    public static class ApiKeyHasher
    {
        private const string TokenPrefix = "ckapi_";
        private const string HashPrefix = "|ApiV1|";
        private const int TokenBytes = 32;

        public static string NewToken()
        {
            byte[] rnd = new byte[TokenBytes];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(rnd);
            return TokenPrefix + Convert.ToBase64String(rnd).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        /// <summary>True when the text has the form of a token from <see cref="NewToken"/>.</summary>
        public static bool LooksLikeToken(string token)
        {
            if (string.IsNullOrEmpty(token) || !token.StartsWith(TokenPrefix, StringComparison.Ordinal)) return false;
            string body = token.Substring(TokenPrefix.Length);
            if (body.Length != 43) return false;
            foreach (char c in body)
                if (!(char.IsLetterOrDigit(c) && c < 128) && c != '-' && c != '_') return false;
            return true;
        }

        public static string Hash(string token)
        {
            if (token == null) throw new ArgumentNullException(nameof(token));
            using var sha = SHA256.Create();
            return HashPrefix + Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(token)));
        }

        public static bool IsHashed(string stored) => !string.IsNullOrEmpty(stored) && stored.StartsWith(HashPrefix, StringComparison.Ordinal);

        public static bool Verify(string stored, string token)
        {
            if (!IsHashed(stored) || token == null) return false;
            return PasswordHasher.FixedEquals(Encoding.ASCII.GetBytes(Hash(token).ToUpperInvariant()), Encoding.ASCII.GetBytes(stored.ToUpperInvariant()));
        }
    }
}
