using System;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Business.Models
{
    /// <summary>
    /// Clase base de los modelos del POS
    /// </summary>
    public abstract class BaseModel : IInstance
    {

        /// <summary>
        /// Identificador de la entidad.
        /// </summary>
        public virtual long? id { get; set; }

        /// <summary>
        /// Nombre de la entidad en la base de datos
        /// </summary>
        public abstract string entityName { get; }

        /// <summary>
        /// The key identifying this instance in the repository.
        /// </summary>
        public abstract InstanceKey key { get; }

        public virtual void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public virtual bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Fills properties from loosely typed data; repoInstances is passed so related instances
        /// can be resolved while loading.
        /// </summary>
        public virtual void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }
}
