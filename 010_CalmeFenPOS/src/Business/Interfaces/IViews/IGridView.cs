/*
 * Abstracts a grid bound to an untyped enumerable, with an untyped selected row.
 */
using System.Collections;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IGridView : IControl
    {
        IEnumerable DataSource { get; set; }
        object SelectedItem { get; }
    }
}
