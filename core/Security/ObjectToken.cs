using System;
using System.Security.Cryptography;
using System.Text;

namespace OBRIVIA.Security
{
    /// <summary>A token that vouches for a row of an object as the server listed it: a keyed hash (EncryptionKey) of the object's name and the row's filter.</summary>
    public static class ObjectToken
    {
        public static string Generate(string objectName, string filter)
        {
            using (var hash = new HMACSHA256(Encoding.UTF8.GetBytes(Config.AppSettings["EncryptionKey"].Value)))
            {
                return Convert.ToBase64String(hash.ComputeHash(Encoding.UTF8.GetBytes(objectName + "|" + filter)));
            }
        }
    }
}
