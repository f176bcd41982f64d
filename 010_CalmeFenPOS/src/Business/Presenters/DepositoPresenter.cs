/*
 * Records a cash deposit: it fills a combo with deposit types from CajaOperationsService, checks
 * the amount and the type, logs the request and passes it to RealizarDeposito, then closes the
 * view. A fresh DepositoORetiro is kept as the model, but the values are read straight from the
 * controls, so the model hooks are empty.
 */
using System.Collections.ObjectModel;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Repository;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Business.Presenters
{
    public class DepositoPresenter : Presenter
    {
        /// <summary>
        /// Filled on first read of TiposDeDeposito and never cleared.
        /// </summary>
        private ObservableCollection<TipoDeDepositoModel> tiposDeDeposito;

        public DepositoPresenter(IDepositoView view) : base(view)
        {
            Model = new DepositoORetiro();
        }

        public new DepositoORetiro Model
        {
            get
            {
                return (DepositoORetiro)base.Model;
            }
            set
            {
                base.Model = value;
            }
        }

        public new IDepositoView View
        {
            get
            {
                return (IDepositoView)base.View;
            }
        }

        protected override void CargarDatosIniciales()
        {
            View.ComboTiposDeDeposito.DataSource = TiposDeDeposito;
        }

        public ObservableCollection<TipoDeDepositoModel> TiposDeDeposito
        {
            get
            {
                if (tiposDeDeposito == null)
                {
                    // Types come from the service using the global context and client
                    // configuration.
                    tiposDeDeposito = new ObservableCollection<TipoDeDepositoModel>(CajaOperationsService.GetTiposDeDeposito(General.GetContext(), General.clientConfiguration));
                }

                return tiposDeDeposito;
            }
        }        

        /// <summary>
        /// The view closes only after Grabar returns; if Grabar throws, the exception leaves this
        /// method and the window stays open.
        /// </summary>
        public void CrearDeposito()
        {
            if (IsValid())
            {
                Grabar();
                View.Close();
            }
        }

        /// <summary>
        /// Checks run in order, and only the first failure is shown. Only a zero amount is
        /// rejected, so negative amounts pass.
        /// </summary>
        private bool IsValid()
        {
            string mensaje = null;

            if (View.DecimalBoxMonto.Value == 0)
                mensaje = "El monto no puede ser cero";
            else if (View.ComboTiposDeDeposito.SelectedItem == null)
                mensaje = "Se debe completar el tipo de Depósito";

            if (!string.IsNullOrEmpty(mensaje))
            {
                View.ShowAlert(mensaje);
                return false;
            }

            return true;
        }

        private void Grabar()
        {
            var tipoDeDeposito = View.ComboTiposDeDeposito.SelectedItem;
            var montoDeposito = View.DecimalBoxMonto.Value;
            var otrosConceptos = View.TextObservaciones.Text;

            // The log entry is written before the service call, so an attempted deposit is
            // recorded even if the service throws.
            PosLogEntry.WriteToLog(
                $"[CreateDeposito] monto={montoDeposito}, tipo={tipoDeDeposito.Descripcion}, observaciones={otrosConceptos}",
                0,
                General.GetContext()
            );

            CajaOperationsService.RealizarDeposito(tipoDeDeposito, montoDeposito, otrosConceptos, General.GetContext(), General.clientConfiguration);
        }

        #region Implementación de clase base

        protected override void CargarModelDesdeView()
        {
        }
        protected override void CargarViewDesdeModel()
        {
        }

        #endregion
    }
}
