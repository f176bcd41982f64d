using System.Runtime.Serialization;

namespace CalmeFen.Interfaces {
    /// <summary>
    /// Contract that every entity instance follows: an identity, an entity name, a key, comparison,
    /// and loading from dynamic data.
    /// </summary>
    public interface IInstance {
        /// <summary>
        /// El identificador que tiene esta instancia.
        /// </summary>
        long? id {get;set;}

        /// <summary>
        /// El nombre de la entidad a la que pertenece.
        /// </summary>
        string entityName {get;}

        /// <summary>
        /// Habilita lazy-loading
        /// </summary>
        /// <param name="coordinator">El coordinator a usar</param>
        /// <param name="context">El context a usar</param>
        void EnableLazyLoading(ICoordinator coordinator, IContext context);

        /// <summary>
        /// Clave de la instancia. Para las entidades tradicionales es id. Las abstracta tiene otras formas. Pr ejemplo: 2.23, donde 2 es el tipo de entidad concreta y 23 el id.
        /// Sirve para identificar rápidamente la instancia.
        /// </summary>
        [IgnoreDataMember]
        InstanceKey key {get;}

        /// <summary>
        /// Compara si dos instancias representan lo mismo.
        /// </summary>
        /// <param name="o">La otra instancia</param>
        /// <returns>Si representan lo mismo</returns>
        bool Equals(IInstance o, bool recursive);

        /// <summary>
        /// Este método carga los datos en una instancia vacía. Data tiene la descripción de la instancia en JAVASCRIPT.
        /// Para esa conversión se puede utilizar OrderedDictionary.
        /// Los campos que referencian a otras instancias se completan buscando las instancias necesarias o en la bolsa de
        /// instancias para completar luego o crear las instancias que aún no están localizadas y luego se completan.
        /// La búsqueda se realiza utilizando los nombres de tabla según lo especificado en los campos Prefix y Sufix de
        /// EntityDef y la búsqueda se realiza por Name.
        /// </summary>
        void FillFromDynamics(IContext context, object data, RepoInstanceBag repoInstances);
    }
}
