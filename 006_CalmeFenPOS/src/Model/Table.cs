using System.Collections.Generic;

namespace CalmeFen.POS.Model
{
    /// <summary>
    /// A local table as described by its embedded JSON resource: its name and its columns.
    /// </summary>
    public class Table
    {
        public string name { get; set; }
        public List<Column> columns { get; set; }
    }
}
