/*
 * Card voucher entry for a cash close. It holds the electronic concept id and an amount under the
 * COTA_* and CDCE_ID_CDCE JSON names. CierreDeCaja holds these as Tarjetas.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;

namespace CalmeFen.POS.Model
{
    public class ComprobTarjeta : IInstance
    {
        [JsonProperty("COTA_ID")]
        public long? id { get; set; }
        [JsonProperty("CDCE_ID_CDCE")]
        public long? CDCE_ID_CDCE { get; set; }
        [JsonProperty("COTA_IMPORTE")]
        public decimal? COTA_IMPORTE { get; set; }

        public string entityName
        {
            get
            {
                return "COMPROB_TARJETA";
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
                // The key text is CDCE_ID_CDCE followed directly by the id (e.g. CDCE_ID_CDCE12),
                // or "Nulo" when no concept is set; the amount plays no part, so all vouchers of
                // one concept get the same text.
                string subclave = "Nulo";
                if (CDCE_ID_CDCE.HasValue)
                    subclave = "CDCE_ID_CDCE" + CDCE_ID_CDCE.ToString();

                return new InstanceKey(entityName, subclave);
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
