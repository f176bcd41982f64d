/*
 * Document-type record mapped from TIDD_* JSON fields. TIDD_NUMERO_AFIP is read into the nullable
 * EnumTipoDocumento, and the key is built from the name.
 */
using Newtonsoft.Json;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Models
{
    public class TipoDeDocumentoModel : BaseModel
    {
        [JsonProperty("TIDD_ID")]
        public override long? id { get; set; }
        [JsonProperty("TIDD_NOMBRE")]
        public string TIDD_NOMBRE { get; set; }
        [JsonProperty("TIDD_NUMERO_AFIP")]
        public EnumTipoDocumento? TIDD_NUMERO_AFIP { get; set; }
        public override string entityName { get { return "TIPO_DE_DOCUMENTO"; } }

        public override InstanceKey key => new InstanceKey(this.entityName, this.TIDD_NOMBRE);
    }
}
