/*
 * JSON-mapped professional record holding an id, a name and a free-text note. Its key is built
 * from the name, so two professionals with the same name get equal keys. The IInstance methods
 * other than key and entityName throw NotImplementedException.
 */
using System;
using CalmeFen.Interfaces;
using Newtonsoft.Json;

namespace CalmeFen.POS.Model
{
    public class Profesional : IInstance
    {
        [JsonProperty("PROF_ID")] public Nullable<Int64> id { get; set; }
        [JsonProperty("PROF_NOMBRE")] public String PROF_NOMBRE { get; set; }
        [JsonProperty("PROF_OBSERVACION")] public String PROF_OBSERVACION { get; set; }

        public String entityName { get { return "PROFESIONAL"; } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public InstanceKey key { get { return new InstanceKey(entityName, PROF_NOMBRE); } }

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
