// Stand-in for Windows DPAPI (System.Security.Cryptography.ProtectedData, Protect/Unprotect), which .NET 10 on
// Linux does not have. Built only for net10 (003_PrilaBex/ProtectedData) under the assembly name that
// System.Security forwards ProtectedData to; the net48 Stubs.dll gets nothing from this file (Mono has its own).
// A random 256-bit key per scope lives in a 0600 file (LocalMachine: CommonApplicationData, CurrentUser:
// ApplicationData); a blob is AES-256-CBC + HMAC-SHA256, keys bound to the optional entropy.
#if NET
using System.IO;

namespace System.Security.Cryptography
{
    public enum DataProtectionScope { CurrentUser = 0, LocalMachine = 1 }

    public static class ProtectedData
    {
        public static byte[] Protect(byte[] userData, byte[]? optionalEntropy, DataProtectionScope scope)
        {
            ArgumentNullException.ThrowIfNull(userData);
            var (enc, mac) = Keys(optionalEntropy, scope);
            using var aes = Aes.Create();
            aes.Key = enc;
            byte[] iv = RandomNumberGenerator.GetBytes(16);
            byte[] ct = aes.EncryptCbc(userData, iv);
            byte[] body = [1, .. iv, .. ct];
            return [.. body, .. HMACSHA256.HashData(mac, body)];
        }

        public static byte[] Unprotect(byte[] encryptedData, byte[]? optionalEntropy, DataProtectionScope scope)
        {
            ArgumentNullException.ThrowIfNull(encryptedData);
            var (enc, mac) = Keys(optionalEntropy, scope);
            if (encryptedData.Length < 1 + 16 + 16 + 32 || encryptedData[0] != 1)
                throw new CryptographicException("The data is not a protected blob of this machine.");
            byte[] body = encryptedData[..^32];
            if (!CryptographicOperations.FixedTimeEquals(HMACSHA256.HashData(mac, body), encryptedData.AsSpan(^32)))
                throw new CryptographicException("The data is invalid (key or entropy differs, or it was altered).");
            using var aes = Aes.Create();
            aes.Key = enc;
            return aes.DecryptCbc(body.AsSpan(17), body.AsSpan(1, 16));
        }

        private static (byte[] enc, byte[] mac) Keys(byte[]? entropy, DataProtectionScope scope)
        {
            byte[] master = MasterKey(scope);
            byte[] salt = entropy ?? [];
            return (HKDF.DeriveKey(HashAlgorithmName.SHA256, master, 32, salt, "dpapi-enc"u8.ToArray()),
                    HKDF.DeriveKey(HashAlgorithmName.SHA256, master, 32, salt, "dpapi-mac"u8.ToArray()));
        }

        private static readonly object Gate = new();

        private static byte[] MasterKey(DataProtectionScope scope)
        {
            string dir = Path.Combine(Environment.GetFolderPath(scope == DataProtectionScope.LocalMachine
                ? Environment.SpecialFolder.CommonApplicationData : Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create), ".dpapi");
            string file = Path.Combine(dir, scope == DataProtectionScope.LocalMachine ? "machine.key" : "user.key");
            lock (Gate)
            {
                if (File.Exists(file)) return File.ReadAllBytes(file);
                Directory.CreateDirectory(dir);
                byte[] key = RandomNumberGenerator.GetBytes(32);
                try
                {
                    using var fs = new FileStream(file, new FileStreamOptions { Mode = FileMode.CreateNew, Access = FileAccess.Write,
                        UnixCreateMode = UnixFileMode.UserRead | UnixFileMode.UserWrite });
                    fs.Write(key);
                    return key;
                }
                catch (IOException) when (File.Exists(file)) { return File.ReadAllBytes(file); } // another process made it first
            }
        }
    }
}
#endif
