/*
 * Maps one material group row: an id and a description read from the GRMA_ID and GRMA_DESCRIPCION
 * JSON keys. entityName and the three IInstance methods throw NotImplementedException, and key
 * reads entityName first.
 */
namespace CalmeFen.POS.Model 
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    public class GrupoMaterial : IInstance
    {
        [JsonPropertyAttribute("GRMA_ID")]
        public long? id { get; set; }

        [JsonPropertyAttribute("GRMA_DESCRIPCION")]
        public string GRMA_DESCRIPCION { get; set; }

        public string entityName => throw new NotImplementedException();

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public InstanceKey key { get { return new InstanceKey(entityName, GRMA_DESCRIPCION); } }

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
