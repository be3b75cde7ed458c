using System;
using System.Security.Cryptography;
using System.Text;

namespace PELVIFEN.Utils.Text
{
    /// <summary>
    /// Symmetric (AES) encryption of short texts, such as the licence fields of config.xml. The
    /// ciphertext is the random IV followed by the encrypted UTF-8 text, in Base64, so it fits an
    /// XML text node.
    /// </summary>
    public class Crypto
    {
        private static readonly byte[] Key = new Rfc2898DeriveBytes("PELVIFEN.Utils.Text.Crypto", Encoding.UTF8.GetBytes("PELVIFEN settings"), 1000).GetBytes(32);

        public static string EncryptText(string text)
        {
            using (SymmetricAlgorithm aes = Aes.Create())
            {
                aes.Key = Key;
                aes.GenerateIV();
                byte[] plain = Encoding.UTF8.GetBytes(text);
                byte[] cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
                byte[] data = new byte[aes.IV.Length + cipher.Length];
                aes.IV.CopyTo(data, 0);
                cipher.CopyTo(data, aes.IV.Length);
                return Convert.ToBase64String(data);
            }
        }

        /// <summary>
        /// An empty text, such as a field never set, decrypts to "".
        /// </summary>
        public static string DecryptText(string text)
        {
            if (string.IsNullOrEmpty(text))
                return "";
            byte[] data = Convert.FromBase64String(text);
            using (SymmetricAlgorithm aes = Aes.Create())
            {
                aes.Key = Key;
                byte[] iv = new byte[aes.BlockSize / 8];
                Array.Copy(data, iv, iv.Length);
                aes.IV = iv;
                byte[] plain = aes.CreateDecryptor().TransformFinalBlock(data, iv.Length, data.Length - iv.Length);
                return Encoding.UTF8.GetString(plain);
            }
        }
    }
}
