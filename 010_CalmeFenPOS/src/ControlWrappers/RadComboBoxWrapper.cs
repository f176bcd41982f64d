/*
 * Adapts a Telerik RadComboBox to IComboBox for BaseModel items, giving a typed selection, its id,
 * a has-selection check, and a visibility flag that an optional label follows.
 */
using System.Collections;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Models;
using Telerik.Windows.Controls;
using System.Windows.Controls;
using static CalmeFen.POS.Business.Interfaces.IViews.IBusyIndicator;

namespace CalmeFen.POS.ControlWrappers
{
    public class RadComboBoxWrapper<TModel> : IComboBox<TModel>
        where TModel : BaseModel
    {
        private RadComboBox control;
        private Label labelControl;

        public RadComboBoxWrapper(RadComboBox control) : this(control, null)
        {
        }

        public RadComboBoxWrapper(RadComboBox control, Label labelControl)
        {
            this.control = control;
            this.labelControl = labelControl;
        }

        public IEnumerable DataSource 
        { 
            get
            {
                return control.ItemsSource;
            }
            set
            {
                control.ItemsSource = value;
            }
        }

        /// <summary>
        /// The getter casts SelectedValue, so a null value returns null and a value of another type
        /// throws InvalidCastException. The setter writes both SelectedItem and SelectedValue.
        /// </summary>
        public TModel SelectedItem 
        { 
            get
            {
                return (TModel)control.SelectedValue;
            }
            set
            {
                control.SelectedItem = value;
                control.SelectedValue = value;
            }
        }

        public long? SelectedId
        {
            get
            {
                return SelectedItem?.id;
            }
        }

        public bool TieneItemSeleccionado
        {
            get
            {
                // A null or zero id counts as no selection, so an item with id 0 is treated as
                // unselected.
                return SelectedId != null && SelectedId != 0;
            }
        }

        public bool Visible
        {
            get
            {
                return control.Visibility == System.Windows.Visibility.Visible;
            }
            set
            {
                // Hiding uses Collapsed, so the combo takes no layout space; the label, if one was
                // given, copies the same visibility.
                control.Visibility = value ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                if (labelControl != null)
                    labelControl.Visibility = control.Visibility;
            }
        }
    }
}
