/*
 * Public fields reporting a save: success flag, new id and error text.
 */
namespace CalmeFen.POS.Model
{
    public class SaveResult
    {
        public bool ok;
        public int newId;
        public string error;
    }
}
