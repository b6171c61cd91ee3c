/*
 * Encrypts and decrypts with AES-GCM through BouncyCastle, keeping the key copied at construction.
 * It builds a fresh GCM cipher per call, so no state carries between calls. BouncyCastle keeps
 * ciphertext and tag in one buffer; Encrypt splits them apart and Decrypt joins them back before
 * the check.
 */
using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;

namespace Functions.Security
{
    /// <summary>
    /// AES-GCM with the calls of System.Security.Cryptography.AesGcm (.NET Core), done by BouncyCastle: net48 on
    /// Mono has no AES-GCM of its own. Same wire result: ciphertext as long as the plaintext, tag apart.
    /// </summary>
    internal sealed class AesGcmBc : IDisposable
    {
        private readonly byte[] _key;
        private readonly int _tagSize;

        public AesGcmBc(byte[] key, int tagSizeInBytes)
        {
            if (key == null || (key.Length != 16 && key.Length != 24 && key.Length != 32))
                throw new CryptographicException("AES-GCM: la clave debe tener 128, 192 o 256 bits.");
            // Copied so Dispose can zero this instance's key without touching the caller's array.
            _key = (byte[])key.Clone();
            _tagSize = tagSizeInBytes;
        }

        public void Encrypt(byte[] nonce, byte[] plaintext, byte[] ciphertext, byte[] tag, byte[] associatedData = null)
        {
            var gcm = new GcmBlockCipher(new AesEngine());
            // Tag size is given in bits: 16 bytes becomes 128.
            gcm.Init(true, new AeadParameters(new KeyParameter(_key), _tagSize * 8, nonce, associatedData));
            // Output is plaintext length plus tag: a 10-byte plaintext with a 16-byte tag gives 26
            // bytes, the first 10 to ciphertext and the last 16 to tag.
            byte[] output = new byte[gcm.GetOutputSize(plaintext.Length)];
            int n = gcm.ProcessBytes(plaintext, 0, plaintext.Length, output, 0);
            gcm.DoFinal(output, n);
            Buffer.BlockCopy(output, 0, ciphertext, 0, plaintext.Length);
            Buffer.BlockCopy(output, plaintext.Length, tag, 0, _tagSize);
        }

        public void Decrypt(byte[] nonce, byte[] ciphertext, byte[] tag, byte[] plaintext, byte[] associatedData = null)
        {
            var gcm = new GcmBlockCipher(new AesEngine());
            gcm.Init(false, new AeadParameters(new KeyParameter(_key), _tagSize * 8, nonce, associatedData));
            byte[] input = new byte[ciphertext.Length + tag.Length];
            Buffer.BlockCopy(ciphertext, 0, input, 0, ciphertext.Length);
            // tag.Length must equal the tag size given at construction, or the split BouncyCastle
            // makes falls in the wrong place and the check fails.
            Buffer.BlockCopy(tag, 0, input, ciphertext.Length, tag.Length);
            byte[] output = new byte[gcm.GetOutputSize(input.Length)];
            try
            {
                int n = gcm.ProcessBytes(input, 0, input.Length, output, 0);
                gcm.DoFinal(output, n);
            }
            catch (InvalidCipherTextException)
            {
                // A failed tag check is reported as AuthenticationTagMismatchException, and the
                // copy into plaintext below is skipped.
                throw new AuthenticationTagMismatchException();
            }
            Buffer.BlockCopy(output, 0, plaintext, 0, plaintext.Length);
        }

        /// <summary>
        /// Zeroes the key copy; the instance holds no other resources.
        /// </summary>
        public void Dispose() => Array.Clear(_key, 0, _key.Length);
    }
}
