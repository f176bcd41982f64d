/*
 * Bank record whose id and name are mapped by Newtonsoft.Json attributes to the BANC_ID and
 * BANC_NOMBRE fields, under entity name BANCO.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;

namespace CalmeFen.POS.Model
{
    public class Banco : IInstance
    {
        [JsonProperty("BANC_ID")]
        public long? id { get; set; }
        [JsonProperty("BANC_NOMBRE")]
        public string BANC_NOMBRE { get; set; }

        public string entityName
        {
            get
            {
                return "BANCO";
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
                // The key is built from the entity name and the bank name, not from the id, so it
                // can be formed before an id is assigned.
                return new InstanceKey(entityName, BANC_NOMBRE);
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
