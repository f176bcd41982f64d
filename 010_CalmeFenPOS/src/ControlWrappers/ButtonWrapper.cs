/*
 * Adapts a WPF Button to the IButton view interface, so presenter code can read and set its
 * caption and visibility without touching WPF types.
 */
using System.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;

namespace CalmeFen.POS.ControlWrappers
{
    public class ButtonWrapper : IButton
    {
        Button control;
        public ButtonWrapper(Button control)
        {
            this.control = control;
        }

        public string Text {
            get
            {
                // Content must be a string or null here; any other content makes the cast throw.
                return (string) control.Content;
            }
            set
            {
                control.Content = value;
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
                if (value)
                {
                    control.Visibility = System.Windows.Visibility.Visible;
                }
                else
                {
                    // Hidden rather than Collapsed keeps the button's layout space; the getter
                    // reports false for both Hidden and Collapsed.
                    control.Visibility = System.Windows.Visibility.Hidden;
                }
            }
        }
    }
}
