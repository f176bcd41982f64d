/*
 * Builds a report request from the client configuration and a date range and sends it to the
 * configured first printer driver through General.PrintTicket, then shows the driver's message in
 * the view. The presenter has no model, so its base-class load hooks are empty. The wait cursor is
 * set for the print call and put back on both the normal path and the exception path.
 */
using DriversPOSCommon;
using System;
using System.Windows.Forms;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Business.Presenters
{
    public class CierreDeCajaPresenter : Presenter
    {
        public CierreDeCajaPresenter(ICierreDeCajaView view) : base(view)
        {
        }

        public new ICierreDeCajaView View
        {
            get
            {
                return (ICierreDeCajaView)base.View;
            }
        }

        public void GenerarReporte(DateTime desde, DateTime hasta)
        {
            try
            {
				Cursor.Current = Cursors.WaitCursor;

                var ticket = new Ticket();

                ticket.companyName = General.clientConfiguration.RazonSocial;
                ticket.port        = General.clientConfiguration.Puerto1;
                // The report kind is fixed to the literal code "E"; only the dates, connection
                // settings and company name vary per call.
                ticket.reporte     = "E";
                ticket.IP          = General.clientConfiguration.IP1;
                ticket.fechaDesde  = desde;
                ticket.fechaHasta  = hasta;
                // The local folder is the application root resolved by the context's MapPath.
                ticket.localFolder = this.Context.MapPath("/");

                string appPath = General.clientConfiguration.Driver1Path;

                var r = General.PrintTicket(General.clientConfiguration.Driver1, ticket, this.View, appPath);

				// The cursor is restored before any message is shown, so the dialog appears with
				// the normal cursor.
				Cursor.Current = Cursors.Default;
            
                if( r.Ok )
                {
                    // The result's ErrorMessage text is shown on success too, so the driver's
                    // message is reported for both outcomes.
                    View.ShowInfo( r.ErrorMessage );
                }
                else
                {
                    View.ShowError( r.ErrorMessage  );
                }
            }
            catch(Exception e)
            {
				// The normal restore was skipped by the exception, so it is repeated here.
				Cursor.Current = Cursors.Default;
                View.ShowError(e);
            }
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
