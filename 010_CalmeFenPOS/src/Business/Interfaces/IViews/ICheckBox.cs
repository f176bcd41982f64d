/*
 * Abstracts a check box whose checked state presenters read and set.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ICheckBox : IControl
    {
        bool IsChecked { get; set; }
    }
}
