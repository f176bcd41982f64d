/*
 * Extension count that returns 0 for a null sequence instead of calling Count on it.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalmeFen.POS.Core
{
    static class CommonUtils
    {
        internal static int CountOfNullable<T>(this IEnumerable<T> col)
        {
            if (col == null)
                return 0;
            return col.Count();
        }
    }
}
