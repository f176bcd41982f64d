/*
 * Maps a health-coverage record from JSON: razón social, code, plan, nullable coverage value, name
 * and a linked client id. The instance key is built from the entity name and OBSO_NOMBRE. The
 * interface's loading, comparison and filling methods throw NotSupportedException.
 */
using System;
using CalmeFen.Libs;
using Newtonsoft.Json;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
    public class ObraSocial : IInstance
    {
        //OBSO_ID
        [JsonProperty("OBSO_ID")]
        public long? id { get; set; }

        //OBSO_RAZON_SOCIAL
        [JsonProperty("OBSO_RAZON_SOCIAL")]
        public string OBSO_RAZON_SOCIAL { get; set; }

        //OBSO_CODIGO
        [JsonProperty("OBSO_CODIGO")]
        public string OBSO_CODIGO { get; set; }

        //OBSO_PLAN
        [JsonProperty("OBSO_PLAN")]
        public string OBSO_PLAN { get; set; }

        //OBSO_COBERTURA
        [JsonProperty("OBSO_COBERTURA")]
        public decimal? OBSO_COBERTURA { get; set; }

        //OBSO_NOMBRE
        [JsonProperty("OBSO_NOMBRE")]
        public string OBSO_NOMBRE { get; set; }

        //CLIE_ID_CLIE
        [JsonProperty("CLIE_ID_CLIE")]
        public long? CLIE_ID_CLIE { get; set; }

        public string entityName => "OBRA_SOCIAL";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The key uses OBSO_NOMBRE, not OBSO_RAZON_SOCIAL or the id. Records that share a name
        /// give the same key values, and a null name is passed on unchanged.
        /// </summary>
        public InstanceKey key => new InstanceKey(entityName, OBSO_NOMBRE);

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
