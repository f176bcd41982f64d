using System.Linq;

namespace CalmeFen.Libs
{
    public class StringUtils
    {
        /// <summary>
        /// The first n characters of s, or all of s when it is shorter.
        /// </summary>
        public static string Left(string s, int n)
        {
            return s == null || s.Length <= n ? s : s.Substring(0, n);
        }

        /// <summary>
        /// True when s is made of digits only.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            return !string.IsNullOrEmpty(s) && s.All(char.IsDigit);
        }

        public static string RemoveNonNumericCharacters(string s)
        {
            return s == null ? null : new string(s.Where(char.IsDigit).ToArray());
        }

        /// <summary>
        /// The bytes of s in Latin-1 (one byte a character), the encoding other than UTF-8.
        /// </summary>
        public static byte[] ToByteArray(string s)
        {
            return System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(s);
        }
    }
}
