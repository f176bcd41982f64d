/*
 * Abstracts a numeric input control holding a single decimal value.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IDecimalBox : IControl
    {
        decimal Value { get; set; }
    }
}
