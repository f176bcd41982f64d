using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CalmeFen.Libs.Security
{
    /// <summary>
    /// Reversible DES encryption of the local cache files; the text comes back as Base64.
    /// </summary>
    public static class Criptography
    {
        private static readonly byte[] key = Encoding.ASCII.GetBytes("CalmeFen");
        private static readonly byte[] iv = Encoding.ASCII.GetBytes("PosCache");
        private static readonly byte[] oldKey = Encoding.ASCII.GetBytes("CalmeOld");

        public static string Encriptar(string text)
        {
            return Transform(text, key, true);
        }

        /// <summary>
        /// Throws on text that Encriptar did not produce.
        /// </summary>
        public static string DesEncriptar(string text)
        {
            return Transform(text, key, false);
        }

        /// <summary>
        /// Reads passwords written with the former key.
        /// </summary>
        public static string DesEncriptarObsoleto(string text)
        {
            return Transform(text, oldKey, false);
        }

        private static string Transform(string text, byte[] desKey, bool encrypt)
        {
            using (var des = DES.Create())
            using (var transform = encrypt ? des.CreateEncryptor(desKey, iv) : des.CreateDecryptor(desKey, iv))
            {
                var input = encrypt ? Encoding.UTF8.GetBytes(text) : Convert.FromBase64String(text);
                var output = transform.TransformFinalBlock(input, 0, input.Length);
                return encrypt ? Convert.ToBase64String(output) : Encoding.UTF8.GetString(output);
            }
        }
    }
}
