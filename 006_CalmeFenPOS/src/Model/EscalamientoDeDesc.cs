/*
 * Maps one discount-escalation row, read from ESDD_ JSON keys: a maximum discount percentage
 * linked to a user id and a login. The remaining IInstance methods throw NotImplementedException.
 */
namespace CalmeFen.POS.Model 
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    public class EscalamientoDeDesc : IInstance
    {
        [JsonPropertyAttribute("ESDD_ID")]
        public long? id { get; set; }

        [JsonPropertyAttribute("ESDD_PORCENTAJE_MAXIMO")]
        public decimal? ESDD_PORCENTAJE_MAXIMO { get; set; }

        [JsonPropertyAttribute("ESDD_USUARIO")]
        public long? ESDD_USUARIO { get; set; }

        [JsonPropertyAttribute("ESDD_LOGIN")]
        public string ESDD_LOGIN { get; set; }

        public string entityName => "ESCALAMIENTO_DE_DESC";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The login text, not the id, forms the key, so two rows for the same login yield the same
        /// key text.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, ESDD_LOGIN); } }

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
