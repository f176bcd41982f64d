/*
 * Same fields as SaveResult, plus a parameter string.
 */
namespace CalmeFen.POS.Model
{
    public class SaveResultFull
    {
        public bool ok;
        public int newId;
        public string error;
        public string parameter;
    }
}
