using System;
using System.Threading;

namespace CalmeFen.Libs
{
    /// <summary>
    /// Conversions between database values and nullable CLR values, and small helpers the
    /// repositories share. Callable as static methods or as extensions.
    /// </summary>
    public static class YUtils
    {
        public static long? UnboxFromDbInt64(this object o)
        {
            return o == null || o is DBNull ? (long?)null : Convert.ToInt64(o);
        }

        public static decimal? UnboxFromDbDecimal(this object o)
        {
            return o == null || o is DBNull ? (decimal?)null : Convert.ToDecimal(o);
        }

        public static double? UnboxFromDbDouble(this object o)
        {
            return o == null || o is DBNull ? (double?)null : Convert.ToDouble(o);
        }

        public static string UnboxFromDbString(this object o)
        {
            return o == null || o is DBNull ? null : o.ToString();
        }

        public static T IsNull<T>(this T value, T ifNull)
        {
            return value == null ? ifNull : value;
        }

        public static T IsNull<T>(this T? value, T ifNull) where T : struct
        {
            return value ?? ifNull;
        }

        public static object IsNull(this object value, object ifNull)
        {
            return value == null || value is DBNull ? ifNull : value;
        }

        public static T IsNull<T>(T? value, T ifNull, T ifNotNull) where T : struct
        {
            return value.HasValue ? ifNotNull : ifNull;
        }

        /// <summary>
        /// "S" for true, "N" for false; null stays null.
        /// </summary>
        public static string Bool2Char(this object value)
        {
            if (value == null || value is DBNull)
                return null;
            return Convert.ToBoolean(value) ? "S" : "N";
        }

        /// <summary>
        /// Reads the flags Bool2Char writes ("S"/"N"), and true/false or 1/0; anything else is null.
        /// </summary>
        public static bool? String2Bool(this string value)
        {
            switch (value?.Trim().ToUpperInvariant())
            {
                case "S": case "SI": case "Y": case "TRUE": case "1": return true;
                case "N": case "NO": case "FALSE": case "0": return false;
                default: return null;
            }
        }

        public static bool StringToBool(string value)
        {
            return String2Bool(value) ?? false;
        }

        public static object DbNullIfNull(object value)
        {
            return value ?? DBNull.Value;
        }

        public static DateTime Now()
        {
            return DateTime.Now;
        }

        /// <summary>
        /// Runs action up to tries times, waiting ms between attempts; the last failure is thrown.
        /// </summary>
        public static void CallWithRetry(Action action, int tries, int ms)
        {
            for (int i = 1; ; i++)
            {
                try
                {
                    action();
                    return;
                }
                catch (Exception) when (i < tries)
                {
                    Thread.Sleep(ms);
                }
            }
        }
    }
}
