/*
 * Strips everything except whitespace, ASCII letters, digits, hyphen and slash.
 */
using System.Text.RegularExpressions;

namespace DriversPOSCommon
{
    public static class DriverUtils
    {
        public static string RemoveSpecialCharacters(string Str)
        {
            return Regex.Replace(Str, "[^\\sA-Za-z0-9\\-/]", "");
        }
    }
}
