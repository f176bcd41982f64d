/*
 * JSON shape of one perception amount attached to a sale order. The server id maps to the "id"
 * field, and the local id stays out of JSON.
 */
using System;
using Newtonsoft.Json;

namespace CalmeFen.POS.Model
{
    public class PercepcionDeOV
    {
        [JsonProperty("id")]
        public Nullable<Int32> remoteId { get; set; }

        /// <summary>
        /// The local id is never written to or read from JSON, so it cannot clash with the server's
        /// "id".
        /// </summary>
        [JsonIgnore]
        public Nullable<Int64> id { get; set; }
        [JsonProperty("PEDO_IMPORTE")]
        public Decimal PEDO_IMPORTE { get; set; }
        [JsonProperty("PEDO_IMPUESTO")]
        public String PEDO_IMPUESTO { get; set; }
        [JsonProperty("PEDO_EDITADO_A_MANO")]
        public Boolean PEDO_EDITADO_A_MANO { get; set; }
        /// <summary>
        /// The return flag goes through LegacyNullableBooleanJsonConverter in both directions.
        /// </summary>
        [JsonProperty("PEDO_ES_DEVOLUCION")]
        [JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
        public Nullable<Boolean> PEDO_ES_DEVOLUCION { get; set; }
    }
}
