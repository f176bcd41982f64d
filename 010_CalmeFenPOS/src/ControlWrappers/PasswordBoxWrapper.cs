/*
 * Presents a WPF PasswordBox through the ITextBox view interface, mapping Text to the password and
 * read-only to disabling the control.
 */
using System.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;

namespace CalmeFen.POS.ControlWrappers
{
    public class PasswordBoxWrapper : ITextBox
    {
        PasswordBox control;

        public PasswordBoxWrapper(PasswordBox control)
        {
            this.control = control;
        }

        public string Text
        {
            get
            {
                return control.Password;
            }
            set
            {
                control.Password = value;
            }
        }

        public bool IsReadOnly
        {
            get
            {
                return !control.IsEnabled;
            }
            set
            {
                // Read-only is expressed by disabling the box, so a read-only box also greys out
                // and cannot take focus through Focus().
                control.IsEnabled = !value;
            }
        }

        public void Focus()
        {
            control.Focus();
        }
    }
}
