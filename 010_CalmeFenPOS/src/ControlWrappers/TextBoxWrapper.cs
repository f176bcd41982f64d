/*
 * Thin ITextBox adapter that passes Text, Focus and IsReadOnly straight through to a WPF TextBox.
 */
using System.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;

namespace CalmeFen.POS.ControlWrappers
{
    public class TextBoxWrapper : ITextBox
    {
        private TextBox control;

        public TextBoxWrapper(TextBox control)
        {
            this.control = control;
        }

        public string Text 
        { 
            get
            {
                return control.Text;
            }
            set
            {
                control.Text = value;
            }
        }

        /// <summary>
        /// The bool returned by TextBox.Focus is ignored, so callers cannot tell whether focus was
        /// taken.
        /// </summary>
        public void Focus()
        {
            control.Focus();
        }

        /// <summary>
        /// Read-only still lets the text be set through Text here; it only blocks user edits.
        /// </summary>
        public bool IsReadOnly 
        { 
            get
            {
                return control.IsReadOnly;
            }
            set
            {
                control.IsReadOnly = value;
            }
        }
    }
}
