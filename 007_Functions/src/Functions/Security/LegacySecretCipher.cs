using System.Security.Cryptography;

namespace Functions.Security
{
    /// <summary>
    /// Readers of the formats written by earlier versions before |EncV4| (|EncAES2|, bare |Enc| CBC, |Enc2| and
    /// |Enc| ECB, legacy internal-user passwords). Their keys were built into those versions and are not part of
    /// this build, so these readers refuse: a value in such a format has to be entered again (it is then stored as
    /// |EncV4|). Secrets.Decrypt reports the refusal like any other unreadable value.
    /// </summary>
    internal static class LegacySecretCipher
    {
        private static CryptographicException Refuse(string format) => new CryptographicException(
            "Valor en formato heredado (" + format + "): la clave de ese formato no forma parte de esta versión. " +
            "Hay que volver a ingresar la credencial desde el formulario de configuración.");

        internal static string DecryptCbc(string body, bool aes2) => throw Refuse(aes2 ? "|EncAES2|" : "|Enc| CBC");

        internal static string DecryptLegacyEcb(string body, SecretOrigin origin) => throw Refuse((origin == SecretOrigin.WorksetEcb ? "|Enc2|/|Enc| workset" : "|Enc| Thuban") + " ECB");

        internal static string DecryptLegacyUserPassword(string value) => throw Refuse("contraseña de usuario interno");

        /// <summary>
        /// True when the text has a '?': the legacy ciphers went through ASCII, which turned every character
        /// outside it into '?', so such a decrypted value may have lost characters.
        /// </summary>
        internal static bool HasUnencodedQuery(string plaintext) => plaintext != null && plaintext.IndexOf('?') >= 0;
    }

    /// <summary>Reader of |EncV3| (DPAPI) values: the token goes to <see cref="SecretProtector"/>, which writes that format.</summary>
    internal static class LegacyDpapiCipher
    {
        internal static string UnprotectV3(string token) => new SecretProtector().Unprotect(token);
    }
}
