/*
 * Country record mapped from PAIS_* JSON fields, keyed under entity "PAIS" by the country name
 * rather than by the numeric id.
 */
using Newtonsoft.Json;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Models
{
    public class PaisModel : BaseModel
    {
        [JsonProperty("PAIS_ID")]
        public override long? id { get; set; }
        [JsonProperty("PAIS_PAIS")]
        public string PAIS_PAIS { get; set; }
        public override string entityName { get { return "PAIS"; } }
        public override InstanceKey key => new InstanceKey(this.entityName, this.PAIS_PAIS);
    }
}
