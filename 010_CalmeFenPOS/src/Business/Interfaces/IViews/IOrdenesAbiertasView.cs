/*
 * A progress-reporting view that holds a grid of open orders and a timer.
 */
using DriversPOSCommon;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface IOrdenesAbiertasView : IView, IProgress
    {
        IGridView GridOrdenesAbiertas { get; }
        ITimer Timer { get; }
    }
}
