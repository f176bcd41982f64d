/*
 * Plain field holder linking an entity name and IRepository to local and remote ids, a JSON string
 * and a false-initialised flag.
 */
namespace CalmeFen.POS.Core
{
    using CalmeFen.Interfaces;

    public class EntitySyncDefinition
    {
        public string entityName;
        public IRepository rep;
        public long localId;
        public int remoteId;
        public string jsonDeReferencia;
        public bool modificadaDuranteLaSincronizacion = false;
    }
}
