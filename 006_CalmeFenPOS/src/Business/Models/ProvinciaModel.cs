/*
 * Province record mapped from PROV_* JSON fields, carrying its country id in PAIS_ID_PAIS. The key
 * is built from the province name only, so same-named provinces in different countries share a
 * key.
 */
using Newtonsoft.Json;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Models
{
    public class ProvinciaModel : BaseModel
    {
        [JsonProperty("PROV_ID")]
        public override long? id { get; set; }
        [JsonProperty("PROV_NOMBRE")]
        public string PROV_NOMBRE { get; set; }

        [JsonProperty("PAIS_ID_PAIS")]
        public long? PAIS_ID_PAIS { get; set; }

        public override string entityName { get { return "PROVINCIA"; } }
        public override InstanceKey key => new InstanceKey(this.entityName, this.PROV_NOMBRE);
    }
}
