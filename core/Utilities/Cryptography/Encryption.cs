using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace OBRIVIA.Utilities.Cryptography
{
    /// <summary>
    /// Encrypts the texts the UI hands to the browser and gets back (a list's SQL, a row's filter, a where):
    /// AES with a key derived from the EncryptionKey setting, written as base64 of the IV and the cipher text.
    /// </summary>
    public class Encryption
    {
        private static readonly byte[] Salt = Encoding.UTF8.GetBytes("OBRIVIA.Encryption");

        /// <summary>The key, derived once, when first needed (IsEncrypted turns most plain texts away without it).</summary>
        private static readonly Lazy<byte[]> Key = new Lazy<byte[]>(() =>
        {
            using (var derive = new Rfc2898DeriveBytes(Config.AppSettings["EncryptionKey"].Value, Salt, 1000))
            {
                return derive.GetBytes(32);
            }
        });

        public string Encrypt(string text)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = Key.Value;
                aes.GenerateIV();
                using (var output = new MemoryStream())
                {
                    output.Write(aes.IV, 0, aes.IV.Length);
                    using (var crypto = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        byte[] plain = Encoding.UTF8.GetBytes(text ?? "");
                        crypto.Write(plain, 0, plain.Length);
                    }
                    return Convert.ToBase64String(output.ToArray());
                }
            }
        }

        public string DeCrypt(string text)
        {
            byte[] data = Convert.FromBase64String(text);
            using (var aes = Aes.Create())
            {
                aes.Key = Key.Value;
                byte[] iv = new byte[16];
                Array.Copy(data, iv, 16);
                aes.IV = iv;
                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] plain = decryptor.TransformFinalBlock(data, 16, data.Length - 16);
                    return Encoding.UTF8.GetString(plain);
                }
            }
        }

        /// <summary>Whether the text is one that Encrypt wrote with this key (plain SQL is not).</summary>
        public bool IsEncrypted(string text)
        {
            if (string.IsNullOrEmpty(text) || text.Length < 44 || text.Length % 4 != 0)
            {
                return false;
            }
            try
            {
                DeCrypt(text);
                return true;
            }
            catch (FormatException)
            {
                return false;
            }
            catch (CryptographicException)
            {
                return false;
            }
        }
    }
}
