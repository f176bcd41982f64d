/*
 * Generates a per-schema token by encrypting the id together with the current date, and computes
 * lowercase-hex HMAC-SHA256 digests of UTF-8 text.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace CalmeFen.Libs
{
    public static class SecurityTokenUtils
    {
        public static string GenerateSpecialToken(int schemaId)
        {
            var strTxt = schemaId.ToString();
            var strSep = "-";
            // Date keeps only the day, so the OLE Automation value is a whole day count and an
            // id's token stays the same for one day.
            var strTxtFecha = YUtils.Now().Date.ToOADate().ToString();
            var strTxtComplejo = strTxt + strSep + strTxtFecha;
            Log.wl($"[GetSpecialToken]{ strTxtComplejo}");
            return Security.Criptography.Encriptar(strTxtComplejo);
        }

        /* Security methods */
        public static string HMACSHA256(string text, string key)
        {
            UTF8Encoding encoding = new UTF8Encoding();

            byte[] keyByte = encoding.GetBytes(key);
            byte[] messageBytes = encoding.GetBytes(text);
            using (var hmacsha256 = new HMACSHA256(keyByte))
            {
                byte[] hashmessage = hmacsha256.ComputeHash(messageBytes);
                // The hex string has its dashes removed and is lowercased, giving 64 characters
                // for a 32-byte hash.
                return BitConverter.ToString(hashmessage).Replace("-", "").ToLower();
            }
        }
    }
}
