namespace CalmeFen.Interfaces
{
    /// <summary>
    /// Gives the name of a data schema.
    /// </summary>
    public interface ISchema
    {
        /// <summary>
        /// Nombre del esquema
        /// </summary>
        string name {get;set;}
    }
}
