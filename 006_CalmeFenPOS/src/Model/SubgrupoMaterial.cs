/*
 * Maps a SUBGRUPO_MATERIAL row from the central's JSON into an IInstance whose key comes from the
 * description rather than from the numeric id.
 */
namespace CalmeFen.POS.Model
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    /// <summary>
    /// Material subgroup, read from SUMA_ID and SUMA_DESCRIPCION.
    /// </summary>
    public class SubgrupoMaterial : IInstance
    {
        /// <summary>
        /// Nullable: JSON without SUMA_ID leaves id null.
        /// </summary>
        [JsonProperty("SUMA_ID")]
        public long? id { get; set; }

        [JsonProperty("SUMA_DESCRIPCION")]
        public string SUMA_DESCRIPCION { get; set; }

        public string entityName => "SUBGRUPO_MATERIAL";

        /// <summary>
        /// Built anew on each read, so the key follows any later change to SUMA_DESCRIPCION.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, SUMA_DESCRIPCION); } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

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
