/*
 * Compares the counted cash and electronic collections against the balances the system holds, and
 * lets the user close the register with or without recording a difference, start a new count, or
 * print X and Z reports. The constructor totals the counted notes and builds a map from payment
 * method name to amount. ActivateWhenOpen sends that map to the closing service, fills the grid,
 * stores the system totals and picks which close buttons to show. The close handlers reuse those
 * stored totals, so ActivateWhenOpen must run first, and the caller must set cdc before any close.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using CalmeFen.POS.Model;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Core.Services;
using System.Collections.ObjectModel;
using System.Media;
using System.Windows.Threading;
using Telerik.Windows.Controls.GridView;
using CalmeFen.POS.Repository;
using DriversPOSCommon;
using Telerik.Windows.Controls;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using System.Printing;
using System.Windows.Media.Animation;
using CalmeFen.Libs.Std;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for ComparacionArqueoCajaWindow.xaml
    /// </summary>
    public partial class ComparacionArqueoCajaWindow : Window, IProgress
    {
        public CierreDeCaja cdc;

        /// <summary>
        /// Counted amounts keyed by payment method name: the cash entry under
        /// HelperCobro.K_PAGO_EFECTIVO plus one entry per electronic collection. This map is what
        /// gets compared against the system.
        /// </summary>
        private Dictionary<string, decimal> _resumenArqueo;
        private ObservableCollection<EfectivoCierreDeCaja> _billetes;
        private ObservableCollection<CobElectrCierreDeCaja> _resumenCobros;

        private decimal _totalEfectivoArqueo;
        private decimal _totalEfectivoSistema;
        private decimal _totalSistema;

        /// <summary>
        /// Non-cash system balance, derived as the total minus cash; a system total of 1500 with
        /// 1000 in cash gives 500. Both fields stay zero until ActivateWhenOpen runs.
        /// </summary>
        private decimal TotalTarjetasSistema => _totalSistema - _totalEfectivoSistema;

        public ComparacionArqueoCajaWindow(ObservableCollection<EfectivoCierreDeCaja> billetes, ObservableCollection<CobElectrCierreDeCaja> resumenCobros)
        {
            InitializeComponent();
            _billetes = billetes;
            _resumenCobros = resumenCobros;

            _resumenArqueo = new Dictionary<string, decimal>();
            _totalEfectivoArqueo = billetes.Sum(b => b.EFEC_IMPORTE);
            _resumenArqueo.Add(HelperCobro.K_PAGO_EFECTIVO, _totalEfectivoArqueo);

            foreach (var c in resumenCobros)
            {
                // Dictionary.Add throws on a repeated key, so each ELEC_NOMBRE must be unique and
                // differ from the cash key; ELEC_IMPORTE.Value throws if an amount is null.
                _resumenArqueo.Add(c.ELEC_NOMBRE, c.ELEC_IMPORTE.Value);
            }
        }

        public void ActivateWhenOpen()
        {
            txtFechaHora.SelectedTime = DateTime.Now.TimeOfDay;

            var resumen = CierreDeCajaService.ObtenerComparacion(General.GetContext(), _resumenArqueo);

            _totalSistema = resumen.Sum(r => { return r.SaldoActual; });
            // When the system returns no cash row, cash is taken as 0 and the whole system total
            // counts as cards.
            _totalEfectivoSistema = resumen.FirstOrDefault(r => r.MetodoDePago == HelperCobro.K_PAGO_EFECTIVO)?.SaldoActual ?? 0;

            var TotalArqueo = _resumenArqueo.Sum(kv => kv.Value);

            grdResultado.ItemsSource = resumen;

            // Rounds to one decimal with the default to-even midpoint rule: a difference of 0.04
            // or 0.05 becomes 0.0 and counts as balanced, while 0.06 becomes 0.1 and brings up the
            // difference buttons.
            var diferencia = Math.Round(TotalArqueo - _totalSistema, 1);

            General.log($"Comparación cierre de caja. Total Diferencias: {diferencia}");

            if (diferencia == 0)
            {
                GenerarNuevoCierre.Visibility = Visibility.Collapsed;
                CerrarCajaConDif.Visibility = Visibility.Collapsed;
                CerrarCaja.Visibility = Visibility.Visible;
            }
            else
            {
                GenerarNuevoCierre.Visibility = Visibility.Visible;
                CerrarCajaConDif.Visibility = Visibility.Visible;
                CerrarCaja.Visibility = Visibility.Collapsed;
            }
        }

        private void General_LogStatus(string text, int level, int progress)
        {
            // Dispatcher.Invoke runs the update synchronously on the UI thread, so this can be
            // called from a background thread.
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                statusText.Text = text;
                statusProgress.Value = progress;
            });
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
        }
        public void InformProgress(string text, int percent)
        {

        }

        private void butCreoCobro(object sender, RoutedEventArgs e)
        {
        }

        private void CalculoTotalArqueo()
        {
        }
        private void butNuevoCierre_Click(object sender, RoutedEventArgs e)
        {
            // This window closes first, then a fresh closing window opens modally, pre-filled with
            // the same notes and collections so the count can be redone; background
            // synchronization starts only after that dialog returns, and its exceptions are
            // discarded.
            Close();
            CierreDeCajaWindow cierreDeCajaWindow = new CierreDeCajaWindow { cdc = this.cdc };
            cierreDeCajaWindow.FillRowWithPreviousCaja(_billetes, _resumenCobros);
            cierreDeCajaWindow.ShowDialog();
            Task.Run(() =>
            {
                try { General.Sincronize(this); } catch (Exception) { /* NOP */ }
            });
        }
        private void butCerrarCaja_Click(object sender, RoutedEventArgs e)
        {
            General.log("Guardando Cierre de Caja...");
            // Closes the register with the system's cash and card totals, not the counted ones; an
            // unset checkbox counts as false.
            CierreDeCajaService.CerrarCaja(cdc, General.GetContext(), General.clientConfiguration, _totalEfectivoSistema, TotalTarjetasSistema, RetiroDeTickets.IsChecked.GetValueOrDefault());

            Close();
        }

        private void butCerrarCajaConDif_Click(object sender, RoutedEventArgs e)
        {
            General.log("Guardando Cierre de Caja...");

            // The cash difference is recorded before the register is closed, from the counted cash
            // and the system cash stored by ActivateWhenOpen.
            CierreDeCajaService.RegistrarDiferenciaEfectivo(_totalEfectivoArqueo, _totalEfectivoSistema, General.GetContext());

            CierreDeCajaService.CerrarCaja(cdc, General.GetContext(), General.clientConfiguration, _totalEfectivoSistema, TotalTarjetasSistema, RetiroDeTickets.IsChecked.GetValueOrDefault());

            Close();
        }

        private void butReporteX_Click(object sender, RoutedEventArgs e)
        {
            // X and Z reports differ only in the report letter; both go to the first configured
            // printer driver, port and IP.
            Ticket ticket = new Ticket();

            ticket.companyName = General.clientConfiguration.RazonSocial;
            ticket.port = General.clientConfiguration.Puerto1;
            ticket.reporte = "X";
            ticket.IP = General.clientConfiguration.IP1;

            General.PrintTicket(General.clientConfiguration.Driver1, ticket, this, General.clientConfiguration.Driver1Path);
        }

        private void butReporteZ_Click(object sender, RoutedEventArgs e)
        {
            Ticket ticket = new Ticket();

            ticket.companyName = General.clientConfiguration.RazonSocial;
            ticket.port = General.clientConfiguration.Puerto1;
            ticket.reporte = "Z";
            ticket.IP = General.clientConfiguration.IP1;

            General.PrintTicket(General.clientConfiguration.Driver1, ticket, this, General.clientConfiguration.Driver1Path);
        }
    }
}
