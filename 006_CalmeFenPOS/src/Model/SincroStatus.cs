/*
 * Holds a single timestamp, lastUpdate; when unset it is DateTime.MinValue.
 */
using System;

namespace CalmeFen.POS.Model
{
    public class SincroStatus
    {
        public DateTime lastUpdate { get; set; }
    }
}
