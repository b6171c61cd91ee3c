/*
 * Derives HKDF keying material of the requested length by handing the key, salt and info to
 * BouncyCastle's HKDF generator over SHA-256.
 */
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;

namespace System.Security.Cryptography
{
    /// <summary>HKDF (RFC 5869), which net48 lacks, handed on to BouncyCastle; SHA-256 only (KeyStore's only use).</summary>
    internal static class HKDF
    {
        public static byte[] DeriveKey(HashAlgorithmName hashAlgorithmName, byte[] ikm, int outputLength, byte[] salt = null, byte[] info = null)
        {
            // Checked before any work, so any other hash name fails at once.
            if (hashAlgorithmName != HashAlgorithmName.SHA256) throw new CryptographicException("HKDF: only SHA256 is available here.");
            var hkdf = new HkdfBytesGenerator(new Sha256Digest());
            hkdf.Init(new HkdfParameters(ikm, salt, info));
            byte[] okm = new byte[outputLength];
            // RFC 5869 caps the output at 255 hash lengths, which is 8160 bytes for SHA-256.
            hkdf.GenerateBytes(okm, 0, outputLength);
            return okm;
        }
    }
}
