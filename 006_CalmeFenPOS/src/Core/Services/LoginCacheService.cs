/*
 * Stores the last login in the local file cache as one string that joins user name, password, user
 * id and schema name with a fixed separator. It then parses that string back into a
 * LoginCacheEntry.
 */
using System;
using System.Globalization;
using CalmeFen.Interfaces;
using CalmeFen.Libs;

namespace CalmeFen.POS.Core.Services
{
    public static class LoginCacheService
    {
        public const string CacheKey = "lastlogin";
        public const string PasswordSeparator = "$##$$##$";

        public static void SaveLastLogin(IContext context, string userName, string password, long? userId, string schemaName)
        {
            if (context == null)
                throw new ArgumentNullException(nameof(context));

            // Nulls become empty strings so the four fields always fill four slots. The user id is
            // written in invariant culture so that reading it back does not depend on locale.
            string[] values = new[]
            {
                userName ?? string.Empty,
                password ?? string.Empty,
                userId?.ToString(CultureInfo.InvariantCulture) ?? string.Empty,
                schemaName ?? string.Empty
            };

            string payload = string.Join(PasswordSeparator, values);
            FileSystemManager.SaveLocalFileCache(CacheKey, payload, context);
        }

        public static bool TryGetLastLogin(IContext context, out LoginCacheEntry entry)
        {
            entry = null;
            if (context == null)
                return false;

            if (!FileSystemManager.TryGetFileCache(CacheKey, out string payload, context, false))
                return false;

            if (string.IsNullOrEmpty(payload))
                return false;

            // Fewer than two pieces means no separator was found, so the entry is rejected;
            // missing trailing pieces fall back to empty or null. For example, "ana$##$$##$pw"
            // gives user "ana", password "pw", no id and an empty schema.
            string[] pieces = payload.Split(new[] { PasswordSeparator }, StringSplitOptions.None);
            if (pieces.Length < 2)
                return false;

            entry = new LoginCacheEntry
            {
                UserName = pieces[0],
                Password = pieces.Length > 1 ? pieces[1] : string.Empty,
                UserId = ParseNullableLong(pieces, 2),
                SchemaName = pieces.Length > 3 ? pieces[3] : string.Empty
            };

            return true;
        }

        private static long? ParseNullableLong(string[] pieces, int index)
        {
            // A missing index or non-numeric text, including an empty string, gives null.
            if (pieces.Length <= index)
                return null;

            return long.TryParse(pieces[index], NumberStyles.Integer, CultureInfo.InvariantCulture, out long value)
                ? (long?)value
                : null;
        }

        public class LoginCacheEntry
        {
            public string UserName { get; set; }
            public string Password { get; set; }
            public long? UserId { get; set; }
            public string SchemaName { get; set; }
        }
    }
}
