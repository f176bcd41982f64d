/*
 * Electronic payment concept with a name, a short name and a menu flag kept in one bool field. The
 * flag is exposed to code as a nullable bool and to JSON, under CDCE_NO_EN_MENU_POS, as a string
 * converted through YUtils; null inputs become false.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;
using CalmeFen.Libs;

namespace CalmeFen.POS.Model
{
    public class ConceptoCobroElectronico : IInstance
    {
        [JsonProperty("CDCE_ID")]
        public long? id { get; set; }
        [JsonProperty("CDCE_NOMBRE")]
        public string CDCE_NOMBRE { get; set; }
        [JsonProperty("CDCE_DIMINUTIVO")]
        public string CDCE_DIMINUTIVO { get; set; }

        [JsonProperty("CDCE_NO_EN_MENU_POS")]
        public string CDCE_NO_EN_MENU_POS_SERIALIZE
        {

            get
            {
                // Converts the flag with Bool2Char, replaces a null result with "N" through
                // IsNull, then calls ToString so the property yields a string.
                return YUtils.Bool2Char(generico).IsNull("N").ToString();
            }
            set
            {
                // A null result from String2Bool is stored as false.
                this.generico = YUtils.String2Bool(value).IsNull(false);
            }
        }

        [JsonIgnore]
        public bool? CDCE_NO_EN_MENU_POS
        {
            get
            {
                return this.generico;
            }
            set
            {
                // Assigning null stores false, so the getter never returns null.
                this.generico = YUtils.IsNull(value, false);
            }
        }

        /// <summary>
        /// The backing field named generico holds the CDCE_NO_EN_MENU_POS flag; both the string
        /// property and the bool property read and write it.
        /// </summary>
        private bool generico;


        public string entityName
        {
            get
            {
                return "CONCEPTO_DE_COBRO_EL";
            }
        }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public InstanceKey key
        {
            get
            {
                // The key uses the concept name, not the id.
                return new InstanceKey(entityName, CDCE_NOMBRE);
            }
        }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }

}
