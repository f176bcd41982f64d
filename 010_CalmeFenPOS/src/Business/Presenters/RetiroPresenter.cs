/*
 * Drives the Retiro form. The CargarDatosIniciales and AsignarValoresPorDefecto overrides fill the
 * destination combo from the repository and preselect the configured default caja. CrearRetiro
 * then validates the amount and the destination, copies the form into a DepositoORetiro model,
 * logs the inputs, asks CajaManager to perform the Retiro and closes the view. The destination
 * list is loaded once and cached in a field, so the combo and the default lookup share the same
 * collection.
 */
using System.Collections.ObjectModel;
using System.Linq;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Presenters
{
    public class RetiroPresenter : Presenter
    {
        /// <summary>
        /// Cache behind CajasDestino; it stays null until the property is first read, and every
        /// later read returns the same collection.
        /// </summary>
        private ObservableCollection<Caja> cajasDestino;

        public RetiroPresenter(IRetiroView view) : base(view)
        {
            // Each presenter starts with a new DepositoORetiro, which CargarModelDesdeView fills
            // later.
            this.Model = new DepositoORetiro();
        }

        /// <summary>
        /// Typed wrapper over base.Model; the cast throws if the base holds any other type.
        /// </summary>
        public new DepositoORetiro Model
        {
            get { return (DepositoORetiro)base.Model; }
            set { base.Model = value; }
        }

        public new IRetiroView View
        {
            get { return (IRetiroView)base.View; }
        }

        protected override void CargarDatosIniciales()
        {
            View.ComboCajasDestino.DataSource = this.CajasDestino;
        }

        protected override void AsignarValoresPorDefecto()
        {
            // Picks the caja whose id equals CajaDestinoDefaultId converted to long, converting
            // again for each element. When none matches, FirstOrDefault yields null and null is
            // assigned to the combo.
            var cajaDefault = CajasDestino.Cast<Caja>()
                .Where(d => d.id == System.Convert.ToInt64(General.clientConfiguration.CajaDestinoDefaultId))
                .FirstOrDefault();

            View.ComboCajasDestino.SelectedItem = cajaDefault;
        }

        public ObservableCollection<Caja> CajasDestino
        {
            get
            {
                // Loaded lazily from the repository singleton on first access, using the client
                // configuration.
                if (cajasDestino == null)
                {
                    cajasDestino = SingletonPOS<Repository.Repository>.Instance.Caja
                        .GetInstancesNoCajaDefault(General.clientConfiguration);
                }

                return cajasDestino;
            }
        }

        /// <summary>
        /// Runs only when IsValid passes: it fills the model, saves and closes. On failure IsValid
        /// has already shown an alert and the view stays open.
        /// </summary>
        public void CrearRetiro()
        {
            if (IsValid())
            {
                CargarModelDesdeView();
                Grabar();
                View.Close();
            }
        }

        private bool IsValid()
        {
            string message = null;
            // Checks run in order and only the first failure is reported. For example, a monto of
            // 0 with no caja shows only the zero-amount message. Negative amounts pass this check.
            if (View.DecimalBoxMonto.Value == 0)
            {
                message = "El monto no puede ser cero";
            }
            else if (View.ComboCajasDestino.SelectedItem == null)
            {
                message = "Se debe completar la caja destino";
            }
            if (!string.IsNullOrEmpty(message))
            {
                View.ShowAlert(message);
                return false;
            }

            return true;
        }

        protected override void CargarModelDesdeView()
        {
            // The origin is the default caja from configuration, while the destination
            // (CAJA_ID_CADE) is the combo selection, so the two ids come from different sources.
            Model.CAJA_ID_CAJA = (long)CalmeFen.POS.Helpers.HelperCobro.GetCajaIdDefault(General.clientConfiguration);
            Model.DEOR_FECHA = System.DateTime.Now;
            Model.DEOR_MONTO = View.DecimalBoxMonto.Value;
            Model.DEOR_OBSERVACIONES = View.TextObservaciones.Text;
            // Marks the DepositoORetiro model as a Retiro rather than a deposit.
            Model.DEOR_TIPO = "Retiro";
            Model.DEOR_RETIRO_DE_TICKETS = View.ChkRetiroDeTickets.IsChecked;
            Model.CAJA_ID_CADE = View.ComboCajasDestino.SelectedId;
        }

        /// <summary>
        /// Logs the inputs and then records the Retiro through CajaManager. Amount, destination,
        /// tickets flag and observations are read directly from the view, not from Model.
        /// </summary>
        private void Grabar()
        {
            // Logear parámetros de entrada
            PosLogEntry.WriteToLog(
                $"[CreateRetiro] monto={View.DecimalBoxMonto.Value}, " +
                $"cajaDestino={View.ComboCajasDestino.SelectedId}, " +
                $"retiroDeTickets={View.ChkRetiroDeTickets.IsChecked}, " +
                $"observaciones={View.TextObservaciones.Text}",
                0, General.GetContext());

            // SelectedId.Value depends on IsValid having already required a selected caja before
            // this call.
            CajaManager.RealizarRetiro(
                View.ComboCajasDestino.SelectedId.Value,
                View.DecimalBoxMonto.Value,
                View.TextObservaciones.Text,
                View.ChkRetiroDeTickets.IsChecked,
                General.GetContext()
            );
        }

        /// <summary>
        /// Empty, because this form copies nothing from the model back into the view.
        /// </summary>
        protected override void CargarViewDesdeModel()
        {

        }

    }
}
