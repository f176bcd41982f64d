/*
 * Maps one cash discount or surcharge row to JSON keys through Newtonsoft attributes; the row is a
 * percentage tied to a SUCU_ID_SUCU value. Of the IInstance members, only id, the data properties,
 * entityName and key return values, and the other three throw NotImplementedException when called.
 */
namespace CalmeFen.POS.Model 
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    public class DescuentosYRecargosEfectivo : IInstance
    {
        [JsonPropertyAttribute("DYRE_ID")]
        public long? id { get; set; }

        [JsonPropertyAttribute("DYRE_PORCENTAJE")]
        public decimal? DYRE_PORCENTAJE { get; set; }

        [JsonPropertyAttribute("SUCU_ID_SUCU")]
        public long? SUCU_ID_SUCU { get; set; }
  

        public string entityName => "DESCUENTOS_Y_RECARGO";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// String.Concat of a single string returns that same text, so the key is just the
        /// percentage as text, with a null percentage giving 0.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, String.Concat(DYRE_PORCENTAJE.GetValueOrDefault().ToString())); } }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, object data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }
}
