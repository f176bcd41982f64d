namespace CalmeFen.Interfaces.Base {
    /// <summary>
    /// Base for entity instances: keeps the coordinator and context handed to EnableLazyLoading so
    /// subclasses can load related instances later.
    /// </summary>
    public abstract class InstanceBase : IInstance {
        /// <summary>
        /// Este método carga los datos en una instancia vacía. Data tiene la descripción de la instancia en JAVASCRIPT.
        /// Para esa conversión se puede utilizar OrderedDictionary.
        /// Los campos que referencian a otras instancias se completan buscando las instancias necesarias o en la bolsa de
        /// instancias para completar luego o crear las instancias que aún no están localizadas y luego se completan.
        /// La búsqueda se realiza utilizando los nombres de tabla según lo especificado en los campos Prefix y Sufix de
        /// EntityDef y la búsqueda se realiza por Name.
        /// </summary>
        public abstract void FillFromDynamics(IContext context,object data, RepoInstanceBag repoInstances);

        /// <summary>
        /// El identificador que tiene esta instancia.
        /// </summary>
        public long? id { get; set; }

        /// <summary>
        /// El nombre de la entidad a la que pertenece.
        /// </summary>
        public abstract string entityName { get;}

        /// <summary>
        /// Both stay null until EnableLazyLoading is called, so code that uses them must run after
        /// that call.
        /// </summary>
        protected ICoordinator coordinator = null;
        protected IContext context = null;
        public void EnableLazyLoading(ICoordinator coordinator, IContext context) {
            this.coordinator = coordinator;
            this.context = context;
        }
        public abstract InstanceKey key { get;}

        /// <summary>
        /// Compara si dos instancias representan lo mismo.
        /// </summary>
        /// <param name="o">La otra instancia</param>
        /// <param name="recursive">La comparación se hace recursivamente en caso que sea true</param>
        /// <returns>Si representan lo mismo</returns>
        public abstract bool Equals(IInstance o, bool recursive);

    }
}
