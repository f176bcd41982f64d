/*
 * Counted bill entry for a cash close: a denomination, a quantity and a currency id, serialized
 * under the BIDC_* and MONE_ID_MONE JSON names. CierreDeCaja holds a collection of these as
 * Billetes.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;

namespace CalmeFen.POS.Model
{
    public class BilletesDeCierre : IInstance
    {
        [JsonProperty("BIDC_ID")]
        public long? id { get; set; }
        [JsonProperty("BIDC_DENOMINACION")]
        public decimal? BIDC_DENOMINACION { get; set; }
        [JsonProperty("BIDC_CANTIDAD")]
        public decimal? BIDC_CANTIDAD { get; set; }
        [JsonProperty("MONE_ID_MONE")]
        public long? MONE_ID_MONE { get; set; }

        public string entityName
        {
            get
            {
                return "BILLETES_DE_CIERRE";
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
                // Keyed on the denomination alone, so entries with the same denomination in
                // different currencies pass the same arguments to InstanceKey; a null denomination
                // is passed through as is.
                return new InstanceKey(entityName, BIDC_DENOMINACION);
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
