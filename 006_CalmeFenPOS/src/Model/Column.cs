/*
 * Pair of strings: a column name and its properties text.
 */
namespace CalmeFen.POS.Model
{
    public class Column
    {
        public string name { get; set; }
        public string properties { get; set; }
    }


}
