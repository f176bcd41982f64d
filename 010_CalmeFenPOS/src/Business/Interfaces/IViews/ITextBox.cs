/*
 * Abstracts a text input with editable text, a read-only flag and focus.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ITextBox : IControl
    {
        string Text { get; set; }
        bool IsReadOnly { get; set; }
        void Focus();
    }
}
