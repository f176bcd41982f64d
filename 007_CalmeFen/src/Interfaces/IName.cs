/*
 * One settable name property for any type that exposes a name.
 */
namespace CalmeFen.Interfaces
{
    public interface IName
    {
        /// <summary>
        /// Nombre
        /// </summary>
        string name { get; set; }  
    }

}
