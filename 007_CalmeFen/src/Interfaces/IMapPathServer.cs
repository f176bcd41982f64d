/*
 * Declares one method, MapPath, mapping a logical path to a string.
 */
namespace CalmeFen.Interfaces
{
    public interface IMapPathServer
    {
        string MapPath(string logical);
    }
}
