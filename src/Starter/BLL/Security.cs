/*
 * Encrypts and decrypts the connection string kept as AppSetting.CnnHash with AES, using a key and
 * IV that both derive from the same fixed password and salt. Because of that, Decrypt reverses
 * Encrypt on any machine, and the same text always encrypts to the same Base64 string.
 */
using System.Security.Cryptography;
using System.Text;

namespace Starter.BLL
{
    /// <summary>
    /// Keeps the connection string encrypted (AES) as AppSetting.CnnHash.
    /// </summary>
    public static class Security
    {
        private static readonly byte[] Salt = Encoding.ASCII.GetBytes("Starter.BLL.Security");

        /// <summary>
        /// Each call runs PBKDF2 (Rfc2898DeriveBytes, 1000 iterations) from scratch, so every Aes
        /// instance gets identical key material.
        /// </summary>
        private static Aes CreateAes()
        {
            var aes = Aes.Create();
            using (var key = new Rfc2898DeriveBytes("AppSetting.CnnHash", Salt, 1000))
            {
                // The 32 bytes make this AES-256, and the IV is the next 16 bytes of the same
                // derived stream. The two calls must stay in this order, or the key and IV trade
                // places and older hashes no longer decrypt.
                aes.Key = key.GetBytes(32);
                aes.IV = key.GetBytes(16);
            }
            return aes;
        }

        public static string Encrypt(string text)
        {
            using (var aes = CreateAes())
            using (var encryptor = aes.CreateEncryptor())
            {
                var bytes = Encoding.UTF8.GetBytes(text);
                return Convert.ToBase64String(encryptor.TransformFinalBlock(bytes, 0, bytes.Length));
            }
        }

        public static string Decrypt(string hash)
        {
            using (var aes = CreateAes())
            using (var decryptor = aes.CreateDecryptor())
            {
                // Input that is not Base64 throws FormatException, and Base64 that was not
                // produced by Encrypt normally fails the padding check with a
                // CryptographicException.
                var bytes = Convert.FromBase64String(hash);
                return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 0, bytes.Length));
            }
        }
    }
}
