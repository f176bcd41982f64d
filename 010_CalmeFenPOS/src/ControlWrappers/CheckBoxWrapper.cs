/*
 * Adapts a WPF CheckBox to ICheckBox, turning its three-state nullable value into a plain bool.
 */
using System.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;

namespace CalmeFen.POS.ControlWrappers
{
    public class CheckBoxWrapper : ICheckBox
    {
        CheckBox control;

        public CheckBoxWrapper(CheckBox control)
        {
            this.control = control;
        }

        public bool IsChecked
        {
            get 
            {
                if (control.IsChecked.HasValue)
                {
                    return control.IsChecked.Value;
                }
                else
                {
                    // The indeterminate state (null) reads as unchecked, so callers never see a
                    // third state.
                    return false;
                }
            }
            set { control.IsChecked = value; }
        }
    }
}
