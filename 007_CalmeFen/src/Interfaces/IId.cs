namespace CalmeFen.Interfaces
{
    /// <summary>
    /// Unlike IInstance.id, this id is an int and may be null.
    /// </summary>
    public interface IId
    {
        /// <summary>
        /// Id del registro
        /// </summary>
        int? id { get; set; }
        
    }
}
