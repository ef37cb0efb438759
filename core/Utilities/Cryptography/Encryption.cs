using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Utilities.Cryptography
{
    /// <summary>
    /// Encrypts the texts the browser carries and hands back (a list's SQL, a record's filter): AES, its key
    /// from the EncryptionKey setting, or made for the process when none is set; the text is Base64 of the
    /// IV and the cipher.
    /// </summary>
    public class Encryption
    {
        private static byte[] processKey;

        private static byte[] Key()
        {
            string setting = Config.AppSettings["EncryptionKey"].Value;
            if (!Util.IsBlank(setting))
            {
                using (var sha = SHA256.Create())
                {
                    return sha.ComputeHash(Encoding.UTF8.GetBytes(setting));
                }
            }
            if (processKey == null)
            {
                var key = new byte[32];
                using (var random = RandomNumberGenerator.Create())
                {
                    random.GetBytes(key);
                }
                processKey = key;
            }
            return processKey;
        }

        public string Encrypt(string text)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = Key();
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
                aes.Key = Key();
                var iv = new byte[16];
                Array.Copy(data, iv, 16);
                aes.IV = iv;
                using (var decryptor = aes.CreateDecryptor())
                {
                    return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16));
                }
            }
        }

        /// <summary>Whether the text is one this key encrypted.</summary>
        public bool IsEncrypted(string text)
        {
            try
            {
                DeCrypt(text);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
