namespace CalmeFen.Interfaces {
    /// <summary>
    /// Interfaz que otros objetos usan para obtener o guardar datos. De esta manera se ve agregada la seguridad sin necesidad de cambiar el código.
    /// Y pensando en extender las funciones a otros productos, también.
    /// </summary>
    public interface ISecurity {
        /// <summary>
        /// Overloads check reading by id, by filter or by key, and saving by id; a null id covers
        /// an instance not yet saved.
        /// </summary>
        bool canGet(IContext context, string entityName, long? id);
        bool canGet(IContext context, string entityName, string filter);
        bool canSave(IContext context, string entityName, long? id);
        bool canGet(IContext context, string entityName, InstanceKey key);
    }
}
