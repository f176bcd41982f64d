/*
 * Passes a Telerik RadGridView's ItemsSource and current selection through IGridView.
 */
using System.Collections;
using CalmeFen.POS.Business.Interfaces.IViews;
using Telerik.Windows.Controls;

namespace CalmeFen.POS.ControlWrappers
{
    public class RadGridViewWrapper : IGridView
    {
        private RadGridView control;

        public RadGridViewWrapper(RadGridView control)
        {
            this.control = control;
        }

        public IEnumerable DataSource
        {
            get
            {
                // The as cast returns null when the items source is not enumerable, instead of
                // throwing.
                return control.ItemsSource as IEnumerable;
            }
            set
            {
                control.ItemsSource = value;
            }
        }

        public object SelectedItem
        {
            get
            {
                return control.SelectedItem;
            }
        }
    }
}
