using DriversPOSCommon;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    /// <summary>
    /// Till-closing screen; it also receives the printer driver's progress.
    /// </summary>
    public interface ICierreDeCajaView : IView, IProgress
    {
    }
}
