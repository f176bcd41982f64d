/*
 * Login form contract: Usuario and Clave text boxes, the enter button and a busy indicator, plus
 * calls that open the configuration window or the main window.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ILoginView : IView
    {
        ITextBox Usuario { get; }
        ITextBox Clave { get; }
        IButton BotonIngresar { get; }
        IBusyIndicator BusyIndicator { get; }

        void ShowConfigWindow();
        void ShowMainWindow();
    }
}
