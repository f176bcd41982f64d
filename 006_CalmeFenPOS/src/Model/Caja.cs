/*
 * Cash register model built on BaseModel. Its closed flag lives in one bool field that is exposed
 * two ways: as a nullable bool for code, and as a character string under the JSON name
 * CAJA_CERRADA.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Model
{
    public class Caja : BaseModel
    {
        [JsonProperty("CAJA_ID")]
        public override long? id { get; set; }
        [JsonProperty("CAJA_DESCRIPCION")]
        public string CAJA_DESCRIPCION { get; set; }
        [JsonProperty("CAJA_CERRADA")]
        public string CAJA_CERRADA_SERIALIZE
        {
            get
            {
                // Serializes through YUtils.Bool2Char and falls back to "N" when that conversion
                // gives null.
                return YUtils.IsNull(YUtils.Bool2Char(cerrada), "N");
            }
            set
            {
               // When YUtils.String2Bool yields null for the incoming JSON text, the flag is
               // stored as false.
               cerrada = YUtils.IsNull(YUtils.String2Bool(value),false);
            }
        }
        private bool cerrada;

        [JsonIgnore]
        public bool? CAJA_CERRADA
        {
            get
            {
                return cerrada;
            }
            set
            {
                // Assigning null stores false, so this getter never returns null.
                cerrada = YUtils.IsNull(value,false);
            }
        }

        public override string entityName
        {
            get
            {
                return "CAJA";
            }
        }

      

        public override InstanceKey key
        {
            get
            {
                // The key uses the register description, not the id.
                return new InstanceKey(entityName, CAJA_DESCRIPCION);
            }
        }

       
    }

}
