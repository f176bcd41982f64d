/*
 * A progress-reporting view with a product sync button and a stock-only check box.
 */
using DriversPOSCommon;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ISelectProductView : IView, IProgress
    {
        IButton BotonSincronizarProductos { get; }
        ICheckBox CheckSoloConStock { get; }
    }
}
