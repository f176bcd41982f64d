using System;
using Newtonsoft.Json;

namespace CalmeFen.POS.Model
{
    /// <summary>
    /// Fiscal ticket of a sales order as it travels inside the order's JSON ("Ticket").
    /// </summary>
    public class TicketDeOv
    {
        public TicketDeOv()
        {
            // Tickets are paired with the central copies by GUID; one present in the JSON
            // overwrites this one.
            TIDO_GUID = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// The remote id travels as "id".
        /// </summary>
        [JsonProperty("id")]
        public int remoteId { get; set; }

        [JsonProperty("TIDO_GUID")]
        public string TIDO_GUID { get; set; }

        [JsonProperty("TIDO_NRO_FACTURA")]
        public long? TIDO_NRO_FACTURA { get; set; }

        [JsonProperty("TIDO_TOTAL")]
        public decimal? TIDO_TOTAL { get; set; }

        /// <summary>
        /// Equality and hash use only TIDO_GUID, as for the order lines.
        /// </summary>
        public override bool Equals(object obj) => obj is TicketDeOv t && string.Equals(TIDO_GUID, t.TIDO_GUID);

        public override int GetHashCode() => (TIDO_GUID ?? "").GetHashCode();
    }
}
