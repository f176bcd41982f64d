/*
 * Abstracts a combo box bound to any enumerable source, with its selection typed as a BaseModel
 * subclass and also exposed as an optional id.
 */
using System.Collections;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IComboBox<TModel> : IControl where TModel : BaseModel
    {
        IEnumerable DataSource { get; set; }
        TModel SelectedItem { get; set; }
        long? SelectedId { get; }
        bool TieneItemSeleccionado { get; }
        bool Visible { get; set; }
    }
}
