/*
 * Maps, from JSON, the last invoice, credit note and debit note numbers kept for one point-of-sale
 * and document-type pair. The instance key is built from PUVE_ID_PUVE alone. The interface's
 * loading, comparison and filling methods throw NotSupportedException.
 */
using System;
using CalmeFen.Libs;
using Newtonsoft.Json;
using CalmeFen.Interfaces;
using System.Collections.Generic;

namespace CalmeFen.POS.Model
{
    public class NroPorPtoDeVenta : IInstance
    {
        //id
        [JsonProperty("id")]
        public long? id { get; set; }

        //TIFA_ID_TIFA
        [JsonProperty("TIFA_ID_TIFA")]
        public long? TIFA_ID_TIFA { get; set; }

        //PUVE_ID_PUVE
        [JsonProperty("PUVE_ID_PUVE")]
        public long? PUVE_ID_PUVE { get; set; }

        //NPPD_ULTIMO_NUMERO_FV
        [JsonProperty("NPPD_ULTIMO_NUMERO_FV")]
        public long? NPPD_ULTIMO_NUMERO_FV { get; set; }

        //NPPD_ULTIMO_NUMERO_NC
        [JsonProperty("NPPD_ULTIMO_NUMERO_NC")]
        public long? NPPD_ULTIMO_NUMERO_NC { get; set; }

        //NPPD_ULTIMO_NUMERO_ND
        [JsonProperty("NPPD_ULTIMO_NUMERO_ND")]
        public long? NPPD_ULTIMO_NUMERO_ND { get; set; }

        public string entityName => "NRO_POR_PTO_DE_VENTA";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// A null PUVE_ID_PUVE becomes "0" through GetValueOrDefault. TIFA_ID_TIFA is left out, so
        /// rows for the same point of sale with different types give the same key string.
        /// </summary>
        public InstanceKey key => new InstanceKey(entityName, PUVE_ID_PUVE.GetValueOrDefault().ToString());

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotSupportedException();
        }

        public void FillFromDynamics(IContext context, object data, RepoInstanceBag repoInstances)
        {
            throw new NotSupportedException();
        }
    }
}
