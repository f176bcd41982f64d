/*
 * VAT-condition record mapped from COIV_* JSON fields. Its instance key uses the description
 * rather than the name, so entries with equal descriptions share a key.
 */
using Newtonsoft.Json;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Models
{
    public class CondicionDeIVAModel : BaseModel
    {
        [JsonProperty("COIV_ID")]
        public override long? id { get; set; }
        [JsonProperty("COIV_NOMBRE")]
        public string COIV_NOMBRE { get; set; }
        [JsonProperty("COIV_DESCRIPCION")]
        public string COIV_DESCRIPCION { get; set; }
        public override string entityName { get { return "CONDICION_IVA"; } }
        public override InstanceKey key => new InstanceKey(this.entityName, this.COIV_DESCRIPCION);
    }
}
