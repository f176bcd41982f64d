/*
 * Sale condition record with its id and description mapped to COVE_ID and COVE_DESCRIPCION in
 * JSON, under entity name CONDICION_VENTA.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;

namespace CalmeFen.POS.Model
{
    public class CondicionVenta : IInstance
    {
        [JsonProperty("COVE_ID")]
        public long? id { get; set; }
        [JsonProperty("COVE_DESCRIPCION")]
        public string COVE_DESCRIPCION { get; set; }

        public string entityName
        {
            get
            {
                return "CONDICION_VENTA";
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
                // The key uses the description rather than the id, so it can be built before an id
                // exists.
                return new InstanceKey(entityName, COVE_DESCRIPCION);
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
