/*
 * Lets the user count cash and electronic payments at the till and saves the count as an "Arqueo"
 * record. The constructor attaches the presenter, fills the cash grid with default denominations,
 * and loads the branch's active electronic payment concepts into the card dropdown. It then calls
 * RefreshWindow, which creates the shared cdc record. Editing quantities, adding rows (button or
 * F4) or deleting electronic rows recomputes the cash, electronic and overall totals. Saving
 * copies the grids into cdc through UpdateObject, stores it with the shared context, closes the
 * window and opens the comparison popup.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.POS.Windows.popups;
using CalmeFen.Interfaces;
using DriversPOSCommon;
using Telerik.Windows.Controls.GridView;
namespace CalmeFen.POS.Windows;

/// <summary>
/// Interaction logic for CierreDeCaja.xaml
/// </summary>
public partial class CierreDeCajaWindow : BasePOSWindow, ICierreDeCajaView, IProgress
{
    /// <summary>
    /// Data context shared by the loaders and by SaveCierre; CreateNewCDC and RefreshWindow replace
    /// it with a fresh one from General.GetContext.
    /// </summary>
    private CalmeFen.Interfaces.IContext context;
    /// <summary>
    /// Record being built; it is null until RefreshWindow runs, and UpdateObject writes into it, so
    /// that method needs it created first.
    /// </summary>
    public CierreDeCaja cdc;
    /// <summary>
    /// Currency found by code 'ARS' in RefreshWindow; when no row matches it stays null and
    /// ActualizarConteo receives a null id.
    /// </summary>
    Moneda mone;
    IEnumerable<ConceptoCobroElectronico> tarje;
    ObservableCollection<ConceptoCobroElectronico> tipoTarjeta;

    public CierreDeCajaWindow() : base()
    {
        InitializeComponent();
        Presenter = new CierreDeCajaPresenter(this);
        Presenter.InitializeView();

        // The cash grid must have a source before RefreshWindow, because UpdateObject casts
        // grdBilletes.ItemsSource without a null check.
        ObservableCollection<EfectivoCierreDeCaja> denominaciones = new ObservableCollection<EfectivoCierreDeCaja>(CierreDeCajaService.DenominacionesDefault());
        grdBilletes.ItemsSource = denominaciones;

        // Starts the picker at the current time; RefreshWindow copies its SelectedValue into
        // CIDC_FECHA_HORA.
        txtFechaHora.SelectedTime = DateTime.Now.TimeOfDay;

        context = General.GetContext();
        tarje = RepConceptoCobroElectronico.GetActivesForSucursal(General.GetSucursalId(), context);

        // Copied into an ObservableCollection so the dropdown binds to a collection that reports
        // changes.
        tipoTarjeta = new ObservableCollection<ConceptoCobroElectronico>(tarje.Cast<ConceptoCobroElectronico>());

        ddlTarjetas.ItemsSource = tipoTarjeta;

        RefreshWindow();
    }
    public new CierreDeCajaPresenter Presenter
    {
        get { return (CierreDeCajaPresenter)base.Presenter; }
        set { base.Presenter = value; }
    }

    /// <summary>
    /// Handler for General.LogStatus; Dispatcher.Invoke makes the status bar update on the UI
    /// thread whatever thread raises the event.
    /// </summary>
    private void General_LogStatus(string text, int level, int progress)
    {
        Application.Current.Dispatcher.Invoke(() =>
        {
            statusText.Text = text;
            statusProgress.Value = progress;
        });
    }

    private void CreateNewCDC()
    {
        context = General.GetContext();
        cdc = CierreDeCajaService.CrearNuevo(context, General.clientConfiguration, DateTime.Now);
    }

    /// <summary>
    /// Replaces both grids with an earlier count, recalculates the displayed totals, then pushes
    /// the rows into cdc so the record matches the screen.
    /// </summary>
    public void FillRowWithPreviousCaja(ObservableCollection<EfectivoCierreDeCaja> billetes, ObservableCollection<CobElectrCierreDeCaja> ResumenCobros)
    {
        grdBilletes.ItemsSource = billetes;
        grdCobrosElectronicos.ItemsSource = ResumenCobros;

        SumoTotalEfectivo();
        SumoTotalElectronico();

        UpdateObject();
    }

    /// <summary>
    /// Moves the grid contents into cdc; the electronic grid has no source until its first row is
    /// added, so an empty collection stands in.
    /// </summary>
    private void UpdateObject()
    {
        HelperArqueoDeCaja arq = new HelperArqueoDeCaja(null, null);

        ObservableCollection<CobElectrCierreDeCaja> cobrosElectronicos = grdCobrosElectronicos.ItemsSource != null ? (ObservableCollection<CobElectrCierreDeCaja>)grdCobrosElectronicos.ItemsSource : new ObservableCollection<CobElectrCierreDeCaja>();
        ObservableCollection<EfectivoCierreDeCaja> billetes = (ObservableCollection<EfectivoCierreDeCaja>)grdBilletes.ItemsSource;

        CierreDeCajaService.ActualizarConteo(cdc, billetes, cobrosElectronicos, mone?.id);

        // The system-side totals come from a helper created with two null arguments and are stored
        // next to the counted amounts.
        cdc.CIDC_IMPORTE_EFECTIVO_SIS = arq.TotalEfectivoSistema;
        cdc.CIDC_IMPORTE_TARJETAS_SIS = arq.TotalTarjetasSistema;
    }

    /// <summary>
    /// F4 adds an electronic payment row, the same action as the add button.
    /// </summary>
    private void Window_KeyUp(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.F4)
        {
            AgregoDetALaGrillaElec();
        }
    }

    /// <summary>
    /// Each call subscribes General_LogStatus again, so repeated calls add repeated handlers.
    /// </summary>
    private void RefreshWindow()
    {
        General.LogStatus += General_LogStatus;
        context = General.GetContext();
        mone = RepMoneda.GetInstances(context, "MONE_CODIGO = 'ARS'")
                        .FirstOrDefault();

        ObservableCollection<BilletesDeCierre> readonlyBilletes = new ObservableCollection<BilletesDeCierre>();
        ObservableCollection<ComprobTarjeta> readonlyComprobantes = new ObservableCollection<ComprobTarjeta>();

        CreateNewCDC();

        // The new record starts with empty note and card-voucher collections.
        cdc.Billetes = readonlyBilletes;
        cdc.Tarjetas = readonlyComprobantes;

        cdc.CIDC_FECHA_HORA = txtFechaHora.SelectedValue;

        UpdateObject();
    }

    /// <summary>
    /// UpdateObject runs first so the latest grid edits are in cdc before it is logged and saved.
    /// </summary>
    private void SaveCierre()
    {
        UpdateObject();
        PosLogEntry.WriteToLog($"[SaveCierre] Guardando cierre de caja, id={cdc.id}, cerrada={cdc.CIDC_CERRADA}", 0, General.GetContext());
        CierreDeCajaService.GuardarArqueo(cdc, context);
    }

    public void InformProgress(string text, int percent)
    {
    }
    /// <summary>
    /// A missing electronic list becomes an empty one, so the comparison window always receives two
    /// collections.
    /// </summary>
    private void DetalleArqueoPopup()
    {
        ObservableCollection<EfectivoCierreDeCaja>? efec = (ObservableCollection<EfectivoCierreDeCaja>?)grdBilletes.ItemsSource;
        ObservableCollection<CobElectrCierreDeCaja>? tarj = (ObservableCollection<CobElectrCierreDeCaja>?)grdCobrosElectronicos.ItemsSource;

        if (tarj == null)
            tarj = new ObservableCollection<CobElectrCierreDeCaja>();

        var view = new ComparacionArqueoCajaWindow(efec, tarj);
        view.cdc = this.cdc;
        view.ActivateWhenOpen();
        // Runs after this window is closed, so the popup takes this window's owner instead of this
        // window.
        view.Owner = Owner;
        view.ShowDialog();
    }

    /// <summary>
    /// Only edits to the Cantidad column recompute the cash total; edits to other columns leave it
    /// unchanged.
    /// </summary>
    private void grdBilletes_CellEditEnded(object sender, Telerik.Windows.Controls.GridViewCellEditEndedEventArgs e)
    {
        var fila = (EfectivoCierreDeCaja)e.Cell.ParentRow.Item;
        PosLogEntry.WriteToLog("[grdBilletes_CellEditEnded] Editando efectivo, column=" + e.Cell.Column.Name, 0, General.GetContext());

        if (e.Cell.Column.Name == "Cantidad")
        {
            SumoTotalEfectivo();
        }
    }

    /// <summary>
    /// Sums EFEC_IMPORTE over every denomination row; for example, rows of 1000, 500 and 0 give
    /// 1500, and the overall total is then updated.
    /// </summary>
    private void SumoTotalEfectivo()
    {
        decimal total = 0;

        foreach (EfectivoCierreDeCaja row in (ObservableCollection<EfectivoCierreDeCaja>)grdBilletes.ItemsSource)
        {
            total = total + row.EFEC_IMPORTE;
        }
        TotalEfectivo.Value = total;

        CalculoTotalArqueo();
    }

    private void grdCobrosElectronicos_CellEditEnded(object sender, Telerik.Windows.Controls.GridViewCellEditEndedEventArgs e)
    {
    }

    /// <summary>
    /// Selects the row that holds the clicked button so that SelectedItem is the row to remove.
    /// </summary>
    private void DeleteItem2(object sender, RoutedEventArgs e)
    {
        var element = e.OriginalSource as FrameworkElement;
        if (element is Button button)
        {
            var row = button.ParentOfType<Telerik.Windows.Controls.GridView.GridViewRow>();
            if (row != null)
            {
                row.IsSelected = true;
            }
        }

        // A plain List source is first wrapped in an ObservableCollection, so the removal goes
        // through a collection that notifies the grid.
        if (grdCobrosElectronicos.ItemsSource is List<CobElectrCierreDeCaja>)
        {
            grdCobrosElectronicos.ItemsSource = new ObservableCollection<CobElectrCierreDeCaja>((List<CobElectrCierreDeCaja>)grdCobrosElectronicos.ItemsSource);
            ((ObservableCollection<CobElectrCierreDeCaja>)grdCobrosElectronicos.ItemsSource).Remove((CobElectrCierreDeCaja)grdCobrosElectronicos.SelectedItem);
        }
        else
            ((ObservableCollection<CobElectrCierreDeCaja>)grdCobrosElectronicos.ItemsSource).Remove((CobElectrCierreDeCaja)grdCobrosElectronicos.SelectedItem);
        SumoTotalElectronico();
    }

    private void butCreoCobro(object sender, RoutedEventArgs e)
    {
        AgregoDetALaGrillaElec();
    }

    /// <summary>
    /// Adds a row only when an amount above zero is entered and a card concept is selected;
    /// otherwise nothing changes.
    /// </summary>
    private void AgregoDetALaGrillaElec()
    {
        if (Importe.Value.HasValue)
        {
            if (Importe.Value.Value > 0 && ddlTarjetas.SelectedItem != null)
            {
                CobElectrCierreDeCaja tarjeta = new CobElectrCierreDeCaja();
                tarjeta.ELEC_NOMBRE = ((ConceptoCobroElectronico)ddlTarjetas.SelectedItem).CDCE_NOMBRE;
                tarjeta.ELEC_ID = ((ConceptoCobroElectronico)ddlTarjetas.SelectedItem).id.Value;
                tarjeta.ELEC_IMPORTE = Convert.ToDecimal(Importe.Value); ;

                // The first row creates the grid's collection; later rows are appended to it.
                if (grdCobrosElectronicos.ItemsSource != null)
                    ((ObservableCollection<CobElectrCierreDeCaja>)grdCobrosElectronicos.ItemsSource).Add(tarjeta);
                else
                {
                    ObservableCollection<CobElectrCierreDeCaja> tarjetasCierreColecction = new ObservableCollection<CobElectrCierreDeCaja>();
                    tarjetasCierreColecction.Add(tarjeta);
                    grdCobrosElectronicos.ItemsSource = tarjetasCierreColecction;
                }
                SumoTotalElectronico();
            }
        }
    }

    /// <summary>
    /// Nullable total so it can be assigned to TotalCobElect.Value; for example, rows of 200 and
    /// 350 give 550.
    /// </summary>
    private void SumoTotalElectronico()
    {
        decimal? total = 0;

        foreach (CobElectrCierreDeCaja row in (ObservableCollection<CobElectrCierreDeCaja>)grdCobrosElectronicos.ItemsSource)
        {
            total = total + row.ELEC_IMPORTE;
        }

        TotalCobElect.Value = total;
        CalculoTotalArqueo();
    }

    private void CalculoTotalArqueo()
    {
        // Lifted addition: if either total is empty, the overall total is empty too.
        TotalCierre.Value = TotalEfectivo.Value + TotalCobElect.Value;
    }

    /// <summary>
    /// Both branches save an open (CIDC_CERRADA false) "Arqueo" record; a zero cash total first
    /// needs a Yes in a warning that defaults to No.
    /// </summary>
    private void butArqueoCaja_Click(object sender, RoutedEventArgs e)
    {
        if (TotalEfectivo.Value == 0)
        {
            MessageBoxResult messageBoxResult = MessageBox.Show("¿Está seguro que desea realizar el cierre de caja sin cargar el efectivo?", "Cierre de caja", System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No);
            if (messageBoxResult == System.Windows.MessageBoxResult.Yes)
            {
                General.log("Guardando Cierre de Caja...");
                cdc.CIDC_CERRADA = false;
                cdc.CIDC_TIPO_DE_ACCION = "Arqueo";
                SaveCierre();
                // The window closes before the popup opens; DetalleArqueoPopup still reads the
                // grids and cdc of this instance.
                Close();
                DetalleArqueoPopup();
            }
            else
            {
                return;
            }
        }
        else
        {
            General.log("Guardando Cierre de Caja...");
            cdc.CIDC_CERRADA = false;
            cdc.CIDC_TIPO_DE_ACCION = "Arqueo";
            SaveCierre();
            Close();
            DetalleArqueoPopup();
        }


    }
    private void ReporteElectronico_Click(object sender, RoutedEventArgs e)
    {
        // Both bounds start at the current moment and are used as they are when no dates are
        // requested.
        DateTime desde = DateTime.Now;
        DateTime hasta = DateTime.Now;

        bool pedir = DebePedirFechas();
        bool debeGenerar = false;
        if (pedir)
        {
            DateRangePopup pop = new DateRangePopup();
            pop.ShowDialog();

            // The report is generated only when both dates are present and the start is not after
            // the end; otherwise a message is shown and nothing else happens.
            if (!pop.GetFechaDesde().HasValue || !pop.GetFechaHasta().HasValue)
            {
                MessageBox.Show("Debe ingresar un rango de fechas.");
            }
            else if (pop.GetFechaDesde().Value > pop.GetFechaHasta().Value)
            {
                MessageBox.Show("Debe ingresar un rango de fechas válido.");
            }
            else
            {
                desde = pop.GetFechaDesde().Value;
                hasta = pop.GetFechaHasta().Value;
                debeGenerar = true;
            }
        }
        else
        {
            debeGenerar = true;
        }

        if (debeGenerar)
        {
            Presenter.GenerarReporte(desde, hasta);
        }
    }

    /// <summary>
    /// Returns true, so every report request opens the date-range dialog.
    /// </summary>
    private bool DebePedirFechas()
    {
        return true;
    }

}
