/*
 * Maps a currency record from JSON: id, name, code and a nullable exchange rate. Its instance key
 * is built from the entity name and MONE_NOMBRE. The interface's loading, comparison and filling
 * methods throw NotSupportedException.
 */
using System;
using CalmeFen.Libs;
using Newtonsoft.Json;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
    public class Moneda : IInstance
    {
        //MONE_ID
        [JsonProperty("MONE_ID")]
        public long? id { get; set; }

        //MONE_NOMBRE
        [JsonProperty("MONE_NOMBRE")]
        public string MONE_NOMBRE { get; set; }

        //MONE_CODIGO
        [JsonProperty("MONE_CODIGO")]
        public string MONE_CODIGO { get; set; }

        //MONE_COTIZACION
        [JsonProperty("MONE_COTIZACION")]
        public decimal? MONE_COTIZACION { get; set; }

        public string entityName => "MONEDA";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The key uses the name rather than the id or the code, so a null MONE_NOMBRE is passed to
        /// InstanceKey unchanged.
        /// </summary>
        public InstanceKey key => new InstanceKey(entityName, MONE_NOMBRE);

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
