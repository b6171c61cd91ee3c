using System.Security.Cryptography;
using System.Text;

namespace Functions.Security
{
    using System.Security.Cryptography;
    using System.Text;
    using Murmur;

    /// <summary>
    /// Class to generate MurmurHash hashes from strings.
    /// </summary>
    public static class StringMurmur
    {
        /// <summary>
        /// Generates a MurmurHash from a char string.
        /// </summary>
        /// <param name="text">Text</param>
        public static string GenerateHash(string text)
        {
            byte[] data = Encoding.UTF8.GetBytes(text);

            // The seed is part of the output; changing it changes every hash already stored or
            // compared.
            HashAlgorithm hash = MurmurHash.Create128(3475832u, managed: true, preference: AlgorithmPreference.Auto);
            var hashedInputBytes = hash.ComputeHash(data);

            string hashText = "";
            // Each byte is appended as decimal with no padding or separator, so the result varies
            // in length: bytes 1 and 23 give "123", as do 12 and 3.
            foreach (var b in hashedInputBytes)
            {
                hashText += b.ToString();
            }

            return hashText;
        }
    }
}
