/*
 * A view that exposes only one decimal box, for a percentage.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IDescuentoGralView : IView
    {
        IDecimalBox DecimalBoxPorcentaje { get; }
    }
}
