/*
 * Abstracts a button so presenters can set its caption and visibility.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IButton : IControl
    {
        string Text { get; set; }
        bool Visible { get; set; }
    }
}
