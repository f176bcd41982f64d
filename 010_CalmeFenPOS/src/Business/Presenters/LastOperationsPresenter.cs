/*
 * Shows recent cash-movement operations in a grid. The constructor records a tracking event, and
 * CargarDatosIniciales binds LastOperations, which is loaded from the repository singleton's
 * RegistroMovimientoCaja the first time it is read.
 */
using System.Collections.Generic;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Core;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Business.Presenters
{
    public class LastOperationsPresenter : Presenter
    {
        private IEnumerable<IInstance> lastOperations;

        public LastOperationsPresenter(ILastOperationsView view) : base(view)
        {
            Tracker.Instance.TrackEvent("Ingreso a LastOperations");
        }

        public new ILastOperationsView View
        {
            get
            {
                return (ILastOperationsView)base.View;
            }
        }

        public IEnumerable<IInstance> LastOperations
        {
            get
            {
                // The field is never cleared in this class, so every later read returns the same
                // enumerable that was fetched first.
                if (lastOperations == null)
                {
                    lastOperations = SingletonPOS<Repository.Repository>.Instance.RegistroMovimientoCaja.GetLastOperations();
                }

                return lastOperations;
            }
        }

        protected override void CargarDatosIniciales()
        {
            View.GridOperations.DataSource = LastOperations;
        }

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
