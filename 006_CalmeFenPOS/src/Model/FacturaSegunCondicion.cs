/*
 * Maps one row that links a COIV id to a TIFA id with a priority, using FASC_ JSON keys for its
 * own id and priority. Its key uses only COIV_ID_COIV, so rows that share that id but differ in
 * TIFA_ID_TIFA or priority produce the same key text.
 */
namespace CalmeFen.POS.Model 
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using Microsoft.Data.SqlClient;
    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    public class FacturaSegunCondicion : IInstance
    {
        [JsonPropertyAttribute("FASC_ID")]
        public long? id { get; set; }
        [JsonPropertyAttribute("COIV_ID_COIV")]
        public long? COIV_ID_COIV { get; set; }
        [JsonPropertyAttribute("TIFA_ID_TIFA")]
        public long? TIFA_ID_TIFA { get; set; }
        /// <summary>
        /// The priority is only stored here; nothing in this class orders rows by it.
        /// </summary>
        [JsonPropertyAttribute("FASC_PRIORIDAD")]
        public long? FASC_PRIORIDAD { get; set; }

        public string entityName => "FACTURA_SEGUN_CONDIC";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public InstanceKey key { get { return new InstanceKey(entityName, string.Concat(COIV_ID_COIV.GetValueOrDefault().ToString())); } }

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
