/*
 * Dialog presenter that reads a general discount percentage from the view and returns it through
 * Resultado when the user accepts.
 */
using CalmeFen.POS.Business.Interfaces.IViews;

namespace CalmeFen.POS.Business.Presenters
{
    public class DescuentoGralPresenter : Presenter
    {
        public DescuentoGralPresenter(IDescuentoGralView view) : base(view)
        {
        }

        public new IDescuentoGralView View
        {
            get
            {
                return (IDescuentoGralView)base.View;
            }
        }

        public void Aceptar()
        {
            // Resultado stays null unless Aceptar runs, so callers can tell a cancel from an
            // accepted 0.
            Resultado = View.DecimalBoxPorcentaje.Value;
            CerrarAceptando();
        }

        public decimal? Resultado { get; private set; }

        #region Implementación de clase base

        protected override void CargarViewDesdeModel()
        {
        }
        
        protected override void CargarModelDesdeView()
        {
        }

        #endregion
    }
}
