/*
 * Drives the sell screen around one current OrdenVenta and three child view models for detail
 * lines, returns and payments. The detail and returns models raise change events that call
 * UpdateOrderObject. That method copies the header selections into the order, recalculates
 * perceptions and return charges, and republishes the totals as bindable properties. Customer,
 * seller, invoice-type, article, catalog and open-order lists are ObservableCollections refilled
 * from repository calls, and the change hooks generated by CommunityToolkit.Mvvm chain one
 * selection into further lookups. Invoicing runs from the Facturar entry points through
 * FacturarAsync and PrintAndSaveAsync to GuardarEImprimir on a worker thread. After a successful
 * emission or send to the cashier, NuevaOrden replaces the order with a fresh one.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Avalonia.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using DriversPOSCommon;
using CalmeFen.Interfaces;
using CalmeFen.POS.Avalonia.Services;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Helpers;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels;

/// <summary>
/// Top-level sell page. Combines the header (customer/seller/invoice type),
/// the item detail grid, the returns, the totals row and the payment methods box.
/// </summary>
public partial class SellViewModel : ViewModelBase
{
    /// <summary>
    /// One static client, built on a single HttpClient, is shared by every instance of the page.
    /// EnviarACajaAsync uses it only when a LAN URL for the cashier is configured.
    /// </summary>
    private static readonly LocalCajaClient cajaLanClient = new LocalCajaClient(new System.Net.Http.HttpClient());
    private readonly IContext context;
    private readonly ClientConfiguration clientConfiguration;
    /// <summary>
    /// The branch id is fixed for the instance's lifetime. It is handed to every child view model
    /// and to each stock, order and invoice call below.
    /// </summary>
    private readonly long sucursalId;

    public long SucursalId => sucursalId;

    /// <summary>
    /// El vendedor no ve los botones ni el saldo de caja.
    /// </summary>
    public bool EsVistaVendedor => clientConfiguration.EsVistaVendedor();

    public bool MostrarBotonesDeCaja => !EsVistaVendedor;

    public bool MostrarSaldoDeCaja => clientConfiguration.SaldodeCaja && !EsVistaVendedor;

    /// <summary>
    /// UI hands the page a way to interact with the operator (confirmation dialogs).
    /// </summary>
    public ISellInteraction Interaction { get; set; }

    /// <summary>
    /// Lets the shell pass the logged in user, used to preselect the matching seller.
    /// </summary>
    public long? CurrentUserId { get; set; }

    /// <summary>
    /// NuevaOrden and LoadOrder replace this object. Each time, Payment.Bind and Devoluciones.Orden
    /// are pointed at the new instance so the children keep writing into the same order as this
    /// page.
    /// </summary>
    public OrdenVenta Orden { get; private set; }

    public OrderDetailViewModel Detail { get; }

    public PaymentViewModel Payment { get; }

    public DevolucionesViewModel Devoluciones { get; }

    public string VersionInfo
    {
        get
        {
            // GetEntryAssembly can return null, for example when hosted by a test runner, so the
            // assembly holding this code is used instead.
            var assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            var version = assembly?.GetName().Version;
            var empresa = string.IsNullOrEmpty(clientConfiguration.RazonSocial)
                ? "esquema " + clientConfiguration.SchemaId
                : clientConfiguration.RazonSocial + " (esq. " + clientConfiguration.SchemaId + ")";
            return "CalmeFen POS v" + (version?.ToString(3) ?? "?") + " · " + empresa;
        }
    }

    /// <summary>
    /// The constructor subscribes a handler that copies every warning into StatusMessage. Warnings
    /// raised here, or forwarded from Detail and Devoluciones, therefore always reach the status
    /// line as well as any outside handler.
    /// </summary>
    public event Action<string> WarningRaised;

    /// <summary>
    /// This is a silent progress sink for fiscal driver calls such as printing, the Z closure and
    /// cancellation. Only Sincronizar reports progress to the status line, through StatusProgress.
    /// </summary>
    private readonly NoOpProgress progress = new NoOpProgress();

    [ObservableProperty]
    private bool articleSearchOpen;

    /// <summary>
    /// When true, AddArticle sends the chosen article to the returns list instead of the ticket
    /// detail. Catalog additions ignore this flag.
    /// </summary>
    [ObservableProperty]
    private bool agregarADevolucion;

    [ObservableProperty]
    private bool shortcutsOpen;

    public ObservableCollection<VendedoresHabituales> Vendedores { get; } = new();
    /// <summary>
    /// Holds the 50 most recent customers or the last search result. LoadOrder and SetNuevoCliente
    /// may append one more entry so the combo can show it.
    /// </summary>
    public ObservableCollection<ClienteModel> Customers { get; } = new();
    public ObservableCollection<TipoDeFactura> TiposDeComprobante { get; } = new();
    public ObservableCollection<ArticleSearchResult> ArticleResults { get; } = new();
    /// <summary>
    /// StockEnSucursal and StockFueraSucursal are both refilled by OnSelectedArticleChanged for the
    /// article highlighted in the search popup.
    /// </summary>
    public ObservableCollection<StockUbicacion> StockEnSucursal { get; } = new();
    public ObservableCollection<StockUbicacion> StockFueraSucursal { get; } = new();
    /// <summary>
    /// OpenOrdersPopup fills this list. The cancel and recover actions work on SelectedOpenOrder
    /// from it.
    /// </summary>
    public ObservableCollection<OrdenVenta> OpenOrders { get; } = new();

    [ObservableProperty]
    private bool openOrdersOpen;

    [ObservableProperty]
    private OrdenVenta selectedOpenOrder;

    [ObservableProperty]
    private ArticleSearchResult selectedArticle;

    [ObservableProperty]
    private VendedoresHabituales selectedVendedor;

    [ObservableProperty]
    private ClienteModel selectedCustomer;

    [ObservableProperty]
    private TipoDeFactura selectedTipoDeComprobante;

    /// <summary>
    /// The price list starts at 1, and NuevaOrden resets it to 1. Its change hook pushes the value
    /// to Detail.
    /// </summary>
    [ObservableProperty]
    private int selectedPriceList = 1;

    // --- Totals row ---
    [ObservableProperty]
    private decimal netTotal;

    /// <summary>
    /// UpdateTotals copies the totals-row values from Orden. Nothing writes them back to the order,
    /// except PercepcionesDevolucion, whose change hook feeds the order.
    /// </summary>
    [ObservableProperty]
    private decimal ivaTotal;

    [ObservableProperty]
    private decimal totalTotal;

    [ObservableProperty]
    private decimal totalPagado;

    [ObservableProperty]
    private decimal percepciones;

    /// <summary>
    /// This value is nullable and editable by the operator. Its change hook writes it into the
    /// order, treating null as 0.
    /// </summary>
    [ObservableProperty]
    private decimal? percepcionesDevolucion;

    /// <summary>
    /// This is true only when the order has at least one return with TIPO "D" and the customer's
    /// perception rates list is non-empty.
    /// </summary>
    [ObservableProperty]
    private bool mostrarPercepcionDevolucion;

    /// <summary>
    /// This is a re-entrancy guard. UpdateTotals raises it while assigning PercepcionesDevolucion,
    /// so the change hook does not write the value back and recalculate again in a loop.
    /// </summary>
    private bool actualizandoPercepcionDevolucion;

    // --- Footer (total a pagar / pendiente / recargo-descuento) ---
    [ObservableProperty]
    private decimal totalAPagar;

    /// <summary>
    /// A negative value means more was collected than owed. FacturarAsync negates it for the change
    /// prompt, so -150 is offered as 150.
    /// </summary>
    [ObservableProperty]
    private decimal pendienteDePago;

    [ObservableProperty]
    private decimal recargoDescuentoPago;

    [ObservableProperty]
    private long? nroFactura;

    [ObservableProperty]
    private string statusMessage;

    /// <summary>
    /// Mientras se emite un comprobante, no se puede iniciar otra emisión.
    /// </summary>
    [ObservableProperty]
    private bool isFacturando;

    /// <summary>
    /// SetModo sets this value. Switching it on loads the catalog the first time.
    /// </summary>
    [ObservableProperty]
    private bool salonMode;

    [ObservableProperty]
    private string selectedRubro;

    [ObservableProperty]
    private ArticleSearchResult selectedCatalogItem;

    /// <summary>
    /// The flag is set before reading and is never cleared, so the catalog is read once per
    /// instance and keeps reflecting that first load.
    /// </summary>
    private bool catalogLoaded;
    /// <summary>
    /// Unfiltered catalog rows. Catalog is the filtered copy that ApplyRubroFilter rebuilds from
    /// this list.
    /// </summary>
    private readonly List<ArticleSearchResult> catalogAll = new List<ArticleSearchResult>();

    public ObservableCollection<ArticleSearchResult> Catalog { get; } = new();

    public ObservableCollection<string> CatalogRubros { get; } = new();

    /// <summary>
    /// Wires the children before the first NuevaOrden so that its selection changes already run
    /// through UpdateOrderObject and the warning chain.
    /// </summary>
    public SellViewModel(IContext context, ClientConfiguration clientConfiguration, long sucursalId)
    {
        this.context = context;
        this.clientConfiguration = clientConfiguration;
        this.sucursalId = sucursalId;
        Detail = new OrderDetailViewModel(context, clientConfiguration, sucursalId);
        Detail.DetalleChanged += UpdateOrderObject;
        Detail.WarningRaised += message => WarningRaised?.Invoke(message);
        // Every warning, whether raised here or forwarded from a child, ends up in StatusMessage.
        WarningRaised += message => StatusMessage = message;
        Payment = new PaymentViewModel(context, clientConfiguration, sucursalId);
        Devoluciones = new DevolucionesViewModel(context, clientConfiguration, sucursalId);
        Devoluciones.DevolucionesChanged += UpdateOrderObject;
        Devoluciones.WarningRaised += message => WarningRaised?.Invoke(message);
        Orden = HelperOrden.CreateNewOV(context, sucursalId);
        NuevaOrden();
    }

    /// <summary>
    /// Resets the page for the next sale. Lists are refreshed first, then a fresh order is created
    /// and bound to the children, then the header selections are reset, and finally the totals are
    /// recomputed.
    /// </summary>
    public void NuevaOrden()
    {
        RefrescarVendedoresYClientes();
        Orden = HelperOrden.CreateNewOV(context, sucursalId);
        Detail.LoadFromOrder(Array.Empty<OrdenVentaDetalle>());
        // Payment is rebound so that new payments are attached to the fresh order rather than the
        // previous one.
        Payment.Bind(Orden);
        Devoluciones.LoadFromOrder(null);
        // This assignment must come after the returns are cleared, so the returns model refers to
        // the new order from now on.
        Devoluciones.Orden = Orden;
        SelectedCustomer = null;
        // The seller is preselected only when CurrentUserId is set and matches a seller's linked
        // user. Otherwise it becomes null. The change hook then writes it into the order.
        SelectedVendedor = Vendedores.FirstOrDefault(v => CurrentUserId.HasValue && v.VEHA_USUARIO_DE_CALMEFEN == CurrentUserId);
        SelectedPriceList = 1;
        // This call is explicit because assigning null to an already null SelectedCustomer fires
        // no change hook. Without it, the invoice types of the previous customer could remain.
        CreoListaTipoDeFactura();
        // Syncs the new order with the cleared detail, returns and selections, so the totals row
        // shows the empty order.
        UpdateOrderObject();
    }

    /// <summary>
    /// Reloads the 50 most recent customers. It also reloads the sellers whose disabled column is
    /// null or not 'S'.
    /// </summary>
    public void RefrescarVendedoresYClientes()
    {
        Customers.Clear();
        foreach (var cliente in RepCliente.GetRecentInstances(context, 50))
        {
            Customers.Add(cliente);
        }
        Vendedores.Clear();
        foreach (var vendedor in RepVendedoresHabituales.GetInstances(context, "VEHA_DESHABILITADO IS NULL OR VEHA_DESHABILITADO<>'S'"))
        {
            Vendedores.Add(vendedor);
        }
    }

    /// <summary>
    /// Blank or whitespace text falls back to the recent-customer list. Any other text runs a
    /// search. Both paths are capped at 50 rows.
    /// </summary>
    public void SearchCustomers(string searchText)
    {
        IEnumerable<ClienteModel> clientes = string.IsNullOrWhiteSpace(searchText)
            ? RepCliente.GetRecentInstances(context, 50)
            : RepCliente.SearchInstances(context, searchText, 50);
        Customers.Clear();
        foreach (var cliente in clientes)
        {
            Customers.Add(cliente);
        }
    }

    /// <summary>
    /// Empties the results and both stock panes before showing the popup, so the previous search
    /// does not flash back.
    /// </summary>
    public void OpenArticleSearch()
    {
        ArticleResults.Clear();
        StockEnSucursal.Clear();
        StockFueraSucursal.Clear();
        SelectedArticle = null;
        ArticleSearchOpen = true;
    }

    /// <summary>
    /// Stores the text so that toggling SoloConStock can rerun the same search. The inverse of
    /// SoloConStock is passed to the query. Images are requested at size 64 without awaiting, so
    /// rows appear at once and images fill in later.
    /// </summary>
    public void SearchArticles(string text)
    {
        lastArticleSearchText = text ?? string.Empty;
        ArticleResults.Clear();
        foreach (var material in RepStock.SearchArticlesWithStock(sucursalId, lastArticleSearchText, !SoloConStock, 50, context))
        {
            var result = new ArticleSearchResult(material);
            result.LoadImageAsync(clientConfiguration, context, 64);
            ArticleResults.Add(result);
        }
    }

    /// <summary>
    /// A null material is ignored. Otherwise the article goes to returns or to the detail,
    /// depending on AgregarADevolucion, then the totals are rebuilt and the popup closes.
    /// </summary>
    public void AddArticle(Material material)
    {
        if (material == null)
        {
            return;
        }
        if (AgregarADevolucion)
        {
            Devoluciones.AddDevolucion(material);
        }
        else
        {
            Detail.AddProduct(material);
        }
        UpdateOrderObject();
        ArticleSearchOpen = false;
    }

    /// <summary>
    /// Turning salon mode off keeps the loaded catalog, so switching back on does not reload it.
    /// </summary>
    public void SetModo(bool salon)
    {
        SalonMode = salon;
        if (salon)
        {
            LoadCatalogIfNeeded();
        }
    }

    private void LoadCatalogIfNeeded()
    {
        if (catalogLoaded)
        {
            return;
        }
        catalogLoaded = true;
        catalogAll.Clear();
        foreach (var material in RepStock.SearchArticlesWithStock(sucursalId, string.Empty, false, 300, context))
        {
            var result = new ArticleSearchResult(material);
            result.LoadImageAsync(clientConfiguration, context, 240);
            catalogAll.Add(result);
        }
        CatalogRubros.Clear();
        CatalogRubros.Add("Todos");
        foreach (var rubro in catalogAll.Select(r => r.Rubro).Where(r => !string.IsNullOrEmpty(r)).Distinct().OrderBy(r => r))
        {
            CatalogRubros.Add(rubro);
        }
        ApplyRubroFilter();
    }

    private void ApplyRubroFilter()
    {
        Catalog.Clear();
        foreach (var item in catalogAll.Where(r => SelectedRubro == null || SelectedRubro == "Todos" || r.Rubro == SelectedRubro))
        {
            Catalog.Add(item);
        }
    }

    public void SelectCatalogItem(ArticleSearchResult item)
    {
        SelectedCatalogItem = item;
    }

    /// <summary>
    /// Always adds to the ticket detail, whatever AgregarADevolucion says. The selection is kept,
    /// so repeated calls add the same article again.
    /// </summary>
    public void AddSelectedCatalogItemToTicket()
    {
        if (SelectedCatalogItem?.Material == null)
        {
            return;
        }
        Detail.AddProduct(SelectedCatalogItem.Material);
        UpdateOrderObject();
        StatusMessage = $"\"{SelectedCatalogItem.Material.MATE_NOMBRE}\" agregado al ticket.";
    }

    /// <summary>
    /// Without a customer or an IVA condition, the default list is used. Otherwise, the mapping
    /// rows for that condition give the invoice type ids, and those types are loaded. A selector
    /// then combines them with the full list and the permitted types. If the selector falls back,
    /// the default list is used; if not, its types and selection replace the combo.
    /// </summary>
    private void ChooseTIFAFromCoiv()
    {
        if (SelectedCustomer?.COIV_ID_COIV == null)
        {
            CreoListaTipoDeFactura();
            return;
        }

        var facturasSegunCondicion = RepFactSCondic.GetInstances(context, "COIV_ID_COIV=" + SelectedCustomer.COIV_ID_COIV).ToList();
        // Rows without a type id are skipped. Ids 1, null and 6 become the filter " TIFA_ID IN (
        // 1,6)". When no ids are found, no query is run and an empty set is passed instead.
        var tipoIds = facturasSegunCondicion
            .Where(f => f.TIFA_ID_TIFA.HasValue)
            .Select(f => f.TIFA_ID_TIFA.Value)
            .ToList();
        IEnumerable<TipoDeFactura> tiposSegunCondicion = tipoIds.Count != 0
            ? RepTipoDeFactura.GetInstances(context, " TIFA_ID IN ( " + string.Join(",", tipoIds) + ")")
            : Enumerable.Empty<TipoDeFactura>();
        var seleccion = TipoDeFacturaSelector.ResolveTiposDeFactura(
            SelectedCustomer.COIV_ID_COIV,
            facturasSegunCondicion,
            tiposSegunCondicion,
            RepTipoDeFactura.GetInstances(context, ""),
            clientConfiguration.TiposDeFacturasPermitidos);
        if (seleccion.UsedFallback)
        {
            CreoListaTipoDeFactura();
            return;
        }

        TiposDeComprobante.Clear();
        foreach (var tipo in seleccion.Tipos)
        {
            TiposDeComprobante.Add(tipo);
        }
        SelectedTipoDeComprobante = seleccion.SelectedTipo;
    }

    /// <summary>
    /// Fills the combo with all types filtered by the client configuration, then selects the
    /// configured default. If the default id is not in the filtered list, a warning is raised and
    /// SelectedTipoDeComprobante is left as it was.
    /// </summary>
    private void CreoListaTipoDeFactura()
    {
        TiposDeComprobante.Clear();
        foreach (var tipo in AfipLookupService.FiltrarTiposComprobante(RepTipoDeFactura.GetInstances(context, ""), clientConfiguration))
        {
            TiposDeComprobante.Add(tipo);
        }
        var porDefecto = TiposDeComprobante.FirstOrDefault(t => t.id == clientConfiguration.TipoDeFacturaId);
        if (porDefecto == null)
        {
            WarningRaised?.Invoke($"No se encontró el tipo de factura '{clientConfiguration.TipoDeFacturaId}'");
            return;
        }
        SelectedTipoDeComprobante = porDefecto;
    }

    /// <summary>
    /// Both panes are cleared first, so a null article, or an article without an id, leaves them
    /// empty.
    /// </summary>
    partial void OnSelectedArticleChanged(ArticleSearchResult value)
    {
        StockEnSucursal.Clear();
        StockFueraSucursal.Clear();
        var materialId = value?.Material?.id;
        if (materialId == null)
        {
            return;
        }

        foreach (var stock in RepStock.GetStockDetalleEnSucursal(sucursalId, materialId.Value, context))
        {
            StockEnSucursal.Add(stock);
        }
        foreach (var stock in RepStock.GetStockDetalleFueraSucursal(sucursalId, materialId.Value, context))
        {
            StockFueraSucursal.Add(stock);
        }
    }

    partial void OnSelectedVendedorChanged(VendedoresHabituales value)
    {
        UpdateOrderObject();
    }

    /// <summary>
    /// The rates are copied before UpdateOrderObject runs, so it recalculates perceptions and
    /// MostrarPercepcionDevolucion with the new customer's rates. A null customer clears them.
    /// ChooseTIFAFromCoiv may also change the invoice type, whose own hook rebuilds the order too.
    /// </summary>
    partial void OnSelectedCustomerChanged(ClienteModel value)
    {
        this.Detail.SelectedCustomer = value;
        this.Orden.AlicuotasPercepciones = value?.Percepciones;
        ChooseTIFAFromCoiv();
        UpdateOrderObject();
        // Hand the focus back to the ticket so the keystrokes that follow act
        // as shortcuts instead of going to the search box.
        if (value != null)
        {
            FocusDetailGridRequested?.Invoke();
        }
    }

    /// <summary>
    /// Mueve el foco al detalle de la orden. Lo atiende la vista, donde viven
    /// los controles: el VM se mantiene libre de tipos de Avalonia.
    /// </summary>
    public event Action FocusDetailGridRequested;

    partial void OnSelectedTipoDeComprobanteChanged(TipoDeFactura value)
    {
        UpdateOrderObject();
    }

    /// <summary>
    /// Only the detail receives the new list. Totals are not recomputed in this hook.
    /// </summary>
    partial void OnSelectedPriceListChanged(int value)
    {
        this.Detail.SelectedPriceList = value;
    }

    /// <summary>
    /// When the operator edits the value, it is written into the order and the return charges are
    /// reapplied. Only the totals are refreshed, without the full UpdateOrderObject rebuild.
    /// </summary>
    partial void OnPercepcionesDevolucionChanged(decimal? value)
    {
        if (actualizandoPercepcionDevolucion)
        {
            return;
        }

        HelperOrden.SetTotalPercepcionesDevoluciones(Orden, value ?? 0m);
        AplicarCobrosDeDevolucion();
        UpdateTotals();
    }

    partial void OnSelectedRubroChanged(string value)
    {
        ApplyRubroFilter();
    }

    /// <summary>
    /// A failure here is turned into a warning instead of an exception. The callers therefore still
    /// reach UpdateTotals and the screen stays consistent.
    /// </summary>
    private void AplicarCobrosDeDevolucion()
    {
        try
        {
            HelperDevolucion.ActualizarCobrosDeDevolucion(Orden, sucursalId, context);
        }
        catch (Exception ex)
        {
            WarningRaised?.Invoke(ex.Message);
        }
    }

    /// <summary>
    /// Pasa a la orden el detalle, las devoluciones, el cliente, el vendedor y el tipo de
    /// comprobante elegidos, recalcula las percepciones y refresca los totales.
    /// </summary>
    public void UpdateOrderObject()
    {
        // The steps follow a fixed order. Detail and returns come first, then the customer, seller
        // and invoice type. Perceptions are computed next from that updated order, then the return
        // charges, and the totals are read last. Null selections clear the matching order fields.
        Orden.Detalle = Detail.GetDetalleParaOrden();
        Orden.Devoluciones = Devoluciones.GetDevolucionesParaOrden();
        HelperCustomerOrder.SetCustomerToOV(SelectedCustomer, null, Orden);
        Orden.VEHA_ID_VEHA = SelectedVendedor?.id;
        Orden.ORDV_VEHA_NOMBRE = SelectedVendedor?.VEHA_NOMBRE;
        Orden.CodigoVendedor = SelectedVendedor?.VEHA_CODIGO;
        Orden.TIFA_ID_TIFA = SelectedTipoDeComprobante?.id;
        Orden.TIFA_NOMBRE = SelectedTipoDeComprobante?.TIFA_NOMBRE;
        HelperOrden.CalculatePercepciones(Orden, context);
        AplicarCobrosDeDevolucion();
        UpdateTotals();
    }

    /// <summary>
    /// Recalcula los totales visibles de la orden a partir del detalle actual.
    /// </summary>
    private void UpdateTotals()
    {
        // Null order amounts are shown as 0.
        this.NetTotal = this.Orden.ORDV_NETO ?? 0m;
        this.IvaTotal = this.Orden.ORDV_IVA ?? 0m;
        this.TotalTotal = this.Orden.Subtotal ?? 0m;
        this.TotalPagado = this.Orden.ORDV_TOTAL_CANCELADO;
        this.Percepciones = this.Orden.TotalPercepciones;
        this.actualizandoPercepcionDevolucion = true;
        this.PercepcionesDevolucion = this.Orden.TotalPercepcionesDevoluciones;
        this.actualizandoPercepcionDevolucion = false;
        this.MostrarPercepcionDevolucion = this.Orden.Devoluciones != null
            && this.Orden.Devoluciones.Any(d => d.TIPO == "D")
            && this.Orden.AlicuotasPercepciones != null
            && this.Orden.AlicuotasPercepciones.Count > 0;
        this.TotalAPagar = this.Orden.Total ?? 0m;
        this.PendienteDePago = this.Orden.pendienteDePago;
        this.RecargoDescuentoPago = this.Orden.RecargoODescuentoPorFormaCobro;
        this.NroFactura = this.Orden.ORDV_NRO_FACTURA;
        // The payment amount is prefilled with whatever is still owed. A pending amount of 250.50
        // gives 250.50, while 0 or an overpayment of -20 leaves the field empty.
        this.Payment.Importe = this.Orden.pendienteDePago > 0 ? this.Orden.pendienteDePago : (decimal?)null;
    }

    /// <summary>
    /// Anula la orden seleccionada en la lista de abiertas (repone stock y,
    /// si estaba facturada, emite/imprime la NC).
    /// </summary>
    public async Task AnularOrdenSeleccionadaSafeAsync()
    {
        // The order is captured before awaiting the dialog, so a selection change while the dialog
        // is open does not switch the order being cancelled.
        var orden = SelectedOpenOrder;
        if (orden == null)
        {
            return;
        }
        // Without an Interaction, the cancellation proceeds without asking.
        if (Interaction != null && !await Interaction.ConfirmAsync(
                $"¿Confirma anular la orden {orden.ORDV_NRO_ORDEN}? Repone el stock y, si estaba facturada, imprime la Nota de Crédito correspondiente.",
                ""))
        {
            return;
        }

        StatusMessage = "Anulando orden...";
        try
        {
            // The cancellation runs on a worker thread. Its print callback sends any credit-note
            // ticket through the first configured driver from the executable's folder.
            await Task.Run(() => Core.Services.OrdenAnulacionService.Anular(
                orden,
                context,
                clientConfiguration,
                ticket => HelperTicketPrinting.PrintViaExternalDriver(
                    clientConfiguration.Driver1, ticket, progress, clientConfiguration.Driver1Path, AppFolder(), context)));
            StatusMessage = $"Orden {orden.ORDV_NRO_ORDEN} anulada.";
            // After success, the open-order list is reloaded from the repository and its first
            // entry is selected again.
            OpenOrdersPopup();
        }
        catch (Exception ex)
        {
            StatusMessage = "No se pudo anular la orden: " + ex.Message;
        }
    }

    /// <summary>
    /// Texto a buscar en el central: número de comprobante o #id interno.
    /// </summary>
    [ObservableProperty]
    private string comprobanteABuscar;

    [ObservableProperty]
    private string resultadoBusquedaComprobante;

    /// <summary>
    /// Trae desde el central un comprobante facturado pero ausente en este
    /// equipo. Si aparecen varios con el mismo número se muestran todos y se
    /// pide el id interno.
    ///
    /// Con prefijo <c>#</c> se interpreta como el id interno del central.
    /// </summary>
    public async Task BuscarComprobanteEnElCentralAsync()
    {
        // The input rules are as follows. "#123" recovers remote id 123, while "#12a" is rejected.
        // "4501" searches by invoice number, and any other text is rejected. Of the results, none
        // reports not found, and a single cancelled one reports that it is already cancelled. A
        // single active result is recovered. Several results are listed as "#id description"
        // joined by " · ".
        var texto = (ComprobanteABuscar ?? string.Empty).Trim();
        if (texto.Length == 0)
        {
            return;
        }

        ResultadoBusquedaComprobante = "Buscando en el central...";
        try
        {
            if (texto.StartsWith("#"))
            {
                // The internal id is parsed as an int, while invoice numbers are parsed as a long.
                if (!int.TryParse(texto.Substring(1), out var remoteId))
                {
                    ResultadoBusquedaComprobante = "Después del # tiene que ir el id interno, sólo números.";
                    return;
                }
                await RecuperarComprobanteAsync(remoteId);
                return;
            }

            if (!long.TryParse(texto, out var nro))
            {
                ResultadoBusquedaComprobante = "Debe ingresarse un número de comprobante, o #id interno.";
                return;
            }

            var encontrados = await Task.Run(() =>
                Core.Services.RecuperacionDeComprobanteService.BuscarPorNroComprobante(nro, context, clientConfiguration));

            if (encontrados.Count == 0)
            {
                ResultadoBusquedaComprobante = $"No se encontró el comprobante {nro} en el central.";
                return;
            }
            // The cancelled check applies only to a single match. When several are returned, all
            // of them are listed, whatever their state.
            if (encontrados.Count == 1 && encontrados[0].YaAnulada)
            {
                ResultadoBusquedaComprobante = $"El comprobante {nro} ya figura anulado en el central.";
                return;
            }
            if (encontrados.Count == 1)
            {
                await RecuperarComprobanteAsync(encontrados[0].RemoteId);
                return;
            }

            ResultadoBusquedaComprobante =
                $"Hay {encontrados.Count} comprobantes con ese número. Reintentá con el id interno: " +
                string.Join(" · ", encontrados.Select(c => $"#{c.RemoteId} {c.Descripcion}"));
        }
        catch (Exception ex)
        {
            ResultadoBusquedaComprobante = "No se pudo recuperar el comprobante: " + ex.Message;
        }
    }

    /// <summary>
    /// Brings the order into the open-order list, then reopens the popup and selects the order by
    /// its remote id. The message is set last because OpenOrdersPopup clears
    /// ResultadoBusquedaComprobante.
    /// </summary>
    private async Task RecuperarComprobanteAsync(int remoteId)
    {
        var orden = await Task.Run(() =>
            Core.Services.RecuperacionDeComprobanteService.TraerAOrdenesAbiertas(remoteId, context, clientConfiguration));
        ComprobanteABuscar = null;
        OpenOrdersPopup();
        SelectedOpenOrder = OpenOrders.FirstOrDefault(o => o.remoteId == remoteId);
        ResultadoBusquedaComprobante =
            $"Comprobante recuperado (orden {orden.ORDV_NRO_ORDEN}). Ya podés anularlo desde la lista.";
    }

    /// <summary>
    /// Selects the first open order, or null when there are none. It also clears any previous
    /// search message.
    /// </summary>
    public void OpenOrdersPopup()
    {
        OpenOrders.Clear();
        var repo = new RepOrden(context, clientConfiguration);
        foreach (var order in repo.GetOpenOrders())
        {
            OpenOrders.Add(order);
        }
        SelectedOpenOrder = OpenOrders.FirstOrDefault();
        OpenOrdersOpen = true;
        ResultadoBusquedaComprobante = null;
    }

    /// <summary>
    /// Draft orders are refused. Otherwise the currency description is filled in, and Orden is
    /// replaced before the children reload, so their change events rebuild the loaded order. The
    /// customer is resolved in three steps: by id from the repository, else by name from the
    /// current list, else rebuilt from the order's own fields.
    /// </summary>
    public void LoadOrder(OrdenVenta m)
    {
        if (m == null)
        {
            return;
        }
        // Una orden en borrador no se guardó completa: no se retoma desde acá.
        if (m.draft)
        {
            this.StatusMessage = "Esa orden quedó en borrador (no se guardó bien). Completala desde el POS WPF.";
            return;
        }
        HelperCobro.SetDescripcionMoneda(m, context);
        Orden = m;
        this.Detail.LoadFromOrder(m.Detalle);
        Payment.Bind(m);
        this.Devoluciones.LoadFromOrder(m.Devoluciones);
        this.Devoluciones.Orden = this.Orden;
        ClienteModel customer = null;
        if (m.CLIE_ID_CLIE.HasValue)
        {
            customer = (ClienteModel)new RepCliente().GetInstance(context, m.CLIE_ID_CLIE.Value);
        }
        if (customer == null && m.ORDV_CLIE_NOMBRE != null)
        {
            customer = this.Customers.FirstOrDefault(c => c.CLIE_NOMBRE == m.ORDV_CLIE_NOMBRE)
                ?? HelperCustomerOrder.GetCustomerFromOV(m);
        }
        // The customer is added to the list only if no entry has the same id and name; if one has,
        // that entry is selected, so the combo can show it without duplicating it.
        var listed = customer == null ? null : this.Customers.FirstOrDefault(c => c.id == customer.id && c.CLIE_NOMBRE == customer.CLIE_NOMBRE);
        if (customer != null && listed == null)
        {
            this.Customers.Add(customer);
        }
        customer = listed ?? customer;
        // Setting the customer runs UpdateOrderObject, which writes the current selections into the
        // order, so the order's own invoice type and seller are read first.
        var tipoDeFacturaId = m.TIFA_ID_TIFA;
        var vendedorId = m.VEHA_ID_VEHA;
        SelectedCustomer = customer;
        // The saved type is looked up in the list as just rebuilt by the customer change. If it is
        // not there, the selection becomes null and the order's type is cleared. The same applies
        // to the seller below.
        SelectedTipoDeComprobante = this.TiposDeComprobante.FirstOrDefault(t => t.id == tipoDeFacturaId);
        SelectedVendedor = this.Vendedores.FirstOrDefault(v => v.id == vendedorId);
        OpenOrdersOpen = false;
        // Writes the restored selections into the loaded order and refreshes the totals.
        UpdateOrderObject();
        this.StatusMessage = $"Orden {m.ORDV_NRO_ORDEN} retomada.";
    }

    /// <summary>
    /// Null is ignored. A client without an id is always appended. An edited client with an id
    /// replaces the listed entry. Selecting it then runs the customer hook, which sets invoice
    /// types and totals.
    /// </summary>
    public void SetNuevoCliente(ClienteModel cliente)
    {
        if (cliente == null)
        {
            return;
        }
        // Updated client (existing, just edited): replace it by id so we
        // don't end up with two entries of the same CLIE_ID in the combo.
        var existing = cliente.id.HasValue
            ? this.Customers.FirstOrDefault(c => c.id == cliente.id)
            : null;
        if (existing != null)
        {
            this.Customers.Remove(existing);
        }
        this.Customers.Add(cliente);
        SelectedCustomer = cliente;
        StatusMessage = $"Cliente \"{cliente.CLIE_NOMBRE}\" cargado en la orden.";
    }

    /// <summary>
    /// Blocks a second sync while one is running. It is cleared in the finally block on the worker
    /// thread.
    /// </summary>
    private bool sincronizando;

    /// <summary>
    /// Returns immediately. The sync runs on a worker thread, and its results reach the UI only
    /// through Dispatcher.UIThread.Post.
    /// </summary>
    public void Sincronizar()
    {
        if (sincronizando)
        {
            this.StatusMessage = "Ya hay una sincronización en curso.";
            return;
        }

        sincronizando = true;
        this.StatusMessage = "Sincronizando...";
        var progress = new StatusProgress(this);
        Task.Run(() =>
        {
            try
            {
                // Only the error list of the result is used. An empty list reports a complete
                // sync; otherwise the errors are shown, one per line.
                var errores = SincronizeManager.Sincronize(progress, clientConfiguration, context).errors;
                Dispatcher.UIThread.Post(() =>
                {
                    RefrescarVendedoresYClientes();
                    Payment.RefreshTiposDeCobro();
                    this.StatusMessage = errores.Count == 0 ? "Sincronización completa." : "Error al sincronizar:" + Environment.NewLine + string.Join(Environment.NewLine, errores);
                });
                // The image sweep runs after the UI refresh is posted. If it throws, the catch
                // block posts an error message that replaces the success text.
                ArticleImageService.SweepFotoIds(clientConfiguration, context);
            }
            catch (Exception ex)
            {
                Dispatcher.UIThread.Post(() => this.StatusMessage = "Error al sincronizar: " + ex.Message);
            }
            finally
            {
                sincronizando = false;
            }
        });
    }

    /// <summary>
    /// Sends the current order to the Caja and starts a new empty order
    /// afterwards so the operator can keep billing the next client.
    /// </summary>
    public async Task EnviarACajaAsync()
    {
        // Si la estación tiene configurada una caja en la red local, la orden
        // viaja por LAN; si no, por el repositorio común.
        if (!string.IsNullOrWhiteSpace(clientConfiguration.LocalCajaLanUrlDeCaja))
        {
            // A malformed URL makes the Uri constructor throw. Like a failed LAN send, the
            // exception reaches the caller before NuevaOrden, so the current order stays on
            // screen.
            var urlDeCaja = new Uri(clientConfiguration.LocalCajaLanUrlDeCaja);
            var (ok, error) = await cajaLanClient.SendOrderAsync(urlDeCaja, clientConfiguration.LocalCajaLanClave, Orden, default);
            if (!ok)
            {
                throw new InvalidOperationException(error);
            }
        }
        else
        {
            HelperOrden.SendToCashier(Orden, context);
        }
        // A fresh order is created only after a successful send by either path.
        NuevaOrden();
    }

    /// <summary>
    /// Turns any failure from sending into a status message instead of letting it propagate.
    /// </summary>
    public async Task EnviarACajaSafeAsync()
    {
        try
        {
            await EnviarACajaAsync();
            this.StatusMessage = "Orden enviada a caja.";
        }
        catch (Exception ex)
        {
            this.StatusMessage = "No se pudo enviar a caja: " + ex.Message;
        }
    }

    /// <summary>
    /// Emits the day closure (Cierre Z) through the configured fiscal driver.
    /// </summary>
    public async Task HacerCierreZSafeAsync()
    {
        // The closure is skipped while an emission is running. It then raises IsFacturando itself,
        // so no invoice can start during the closure.
        if (IsFacturando)
        {
            return;
        }
        if (Interaction != null && !await Interaction.ConfirmAsync(
                "¿Confirma realizar el Cierre Z? Es una operación fiscal irreversible en la impresora.", ""))
        {
            return;
        }
        IsFacturando = true;
        StatusMessage = "Realizando Cierre Z...";
        try
        {
            // The closure ticket carries only the report code "Z" and the first printer's port and
            // IP from the configuration.
            var ticket = new Ticket
            {
                reporte = "Z",
                port = clientConfiguration.Puerto1,
                IP = clientConfiguration.IP1
            };
            await Task.Run(() => HelperTicketPrinting.PrintViaExternalDriver(
                clientConfiguration.Driver1, ticket, progress,
                clientConfiguration.Driver1Path, AppFolder(), context));
            this.StatusMessage = "Cierre Z realizado correctamente.";
        }
        catch (Exception ex)
        {
            this.StatusMessage = "No se pudo realizar el Cierre Z: " + ex.Message;
        }
        finally
        {
            IsFacturando = false;
        }
    }

    /// <summary>
    /// Ignored while an emission or closure is running. In the finally block, "Facturando..." is
    /// cleared only if nothing replaced it. Success messages and warnings, which also write
    /// StatusMessage, therefore stay visible.
    /// </summary>
    public async Task FacturarSafeAsync(bool manual = false)
    {
        if (IsFacturando)
        {
            return;
        }
        IsFacturando = true;
        StatusMessage = "Facturando...";
        try
        {
            await FacturarAsync(manual);
        }
        catch (Exception ex)
        {
            this.StatusMessage = "No se pudo facturar: " + ex.Message;
        }
        finally
        {
            IsFacturando = false;
            if (StatusMessage == "Facturando...")
            {
                StatusMessage = null;
            }
        }
    }

    /// <summary>
    /// Visible cuando hay punto de venta manual configurado y no es la vista de vendedor.
    /// </summary>
    public bool MostrarFacturaManual => clientConfiguration.PuntoDeVentaManualId is > 0 && !EsVistaVendedor;

    /// <summary>
    /// Devuelve el punto de venta manual configurado para la sucursal, o null si no hay uno configurado.
    /// </summary>
    public PuntoVenta GetPuntoVentaManual()
    {
        // Without a configured id, null is returned and no repository call is made.
        if (clientConfiguration.PuntoDeVentaManualId == null)
        {
            return null;
        }
        return (PuntoVenta)new RepPuntoVenta().GetInstance(context, clientConfiguration.PuntoDeVentaManualId.Value);
    }

    /// <summary>
    /// Emite el comprobante usando el punto de venta manual de la sucursal:
    /// tipo de factura del punto de venta y, si no es electrónico, el número
    /// manual ingresado.
    /// </summary>
    public async Task FacturarManualSafeAsync(int? nroFacturaManual)
    {
        // This path is also ignored while another emission runs. If the configured point of sale
        // cannot be found, a warning is raised before IsFacturando is set.
        if (IsFacturando)
        {
            return;
        }
        var pdv = GetPuntoVentaManual();
        if (pdv == null)
        {
            WarningRaised?.Invoke("No se encontró el punto de venta manual configurado.");
            return;
        }
        IsFacturando = true;
        StatusMessage = "Facturando...";
        try
        {
            // The order is prepared for the manual point of sale before classification. An
            // electronic point of sale ignores the typed number and receives null.
            HelperOrden.PrepareManualInvoice(Orden, pdv, pdv.Electronico ? null : nroFacturaManual);
            await FacturarAsync(manual: true);
        }
        catch (Exception ex)
        {
            StatusMessage = "No se pudo facturar: " + ex.Message;
        }
        finally
        {
            IsFacturando = false;
        }
    }

    /// <summary>
    /// A helper classifies the order from its payments, the manual flag and the CtaCteBoton
    /// setting. Each scenario marks the order or asks the operator, and cancelling returns without
    /// emitting. Every scenario that continues then goes through validation and, if that passes,
    /// through printing and saving.
    /// </summary>
    public async Task FacturarAsync(bool manual = false)
    {
        switch (HelperOrden.ClasificarFacturacion(Orden, manual, clientConfiguration.CtaCteBoton))
        {
            case HelperOrden.FacturacionEscenario.SeñaPorPagoPrevio:
                // Ya estaba totalmente pagada: facturar como seña.
                HelperOrden.MarcarSeñaPorPagoPrevio(Orden);
                break;
            case HelperOrden.FacturacionEscenario.ConfirmarVuelto:
            {
                // Without an Interaction, the decision defaults to Cancelar, so nothing is
                // emitted.
                var decisionVuelto = Interaction != null
                    ? await Interaction.ConfirmVueltoAsync(Orden.pendienteDePago * -1)
                    : VueltoDecision.Cancelar;
                if (decisionVuelto == VueltoDecision.Cancelar)
                {
                    return;
                }
                // DejarAFavor records the change as a payment and rebuilds the order. The other
                // decisions that do not cancel go straight to invoicing everything.
                if (decisionVuelto == VueltoDecision.DejarAFavor)
                {
                    Payment.Cobros.Add(HelperCobro.CrearCobroVuelto(Orden));
                    UpdateOrderObject();
                }
                HelperOrden.MarcarFacturarTodo(Orden);
                break;
            }
            case HelperOrden.FacturacionEscenario.FacturarTodo:
                HelperOrden.MarcarFacturarTodo(Orden);
                break;
            case HelperOrden.FacturacionEscenario.ConfirmarEmitirSinCobros:
                // Emitir sin pagos: confirmación.
                if (Interaction != null && !await Interaction.ConfirmAsync(
                        "No se registraron cobros. ¿Quiere emitir de todos modos?", ""))
                {
                    return;
                }
                HelperOrden.MarcarFacturarTodo(Orden);
                break;
            case HelperOrden.FacturacionEscenario.RechazarSinCobros:
                WarningRaised?.Invoke("No se puede emitir sin cobros.");
                return;
            case HelperOrden.FacturacionEscenario.ConfirmarSeña:
            {
                if (Interaction != null && !await Interaction.ConfirmAsync(
                        "Existe un pendiente de pago. ¿Quiere emitir una seña?", ""))
                {
                    return;
                }
                // Delivery is confirmed only when an Interaction exists and the operator accepts.
                // Otherwise false is passed.
                var entrega = Interaction != null && await Interaction.ConfirmAsync(
                    "Confirma que no se entregan ahora los productos", "");
                HelperOrden.MarcarSeñaConEntrega(Orden, entrega);
                break;
            }
        }

        var validacion = HelperOrden.IsValidToSave(Orden, context);
        var ok = validacion.ok;
        // Most validation failures just stop the emission after the warning. Only
        // DiscountAuthorizationRequired, with an Interaction present, can still reach printing.
        if (!validacion.ok)
        {
            WarningRaised?.Invoke(validacion.message);
            // Descuento de detalle sobre el tope: se pide autorización; sin
            // motivo de rechazo se habilita emitir.
            if (validacion.code == OrderValidationResult.OrderValidationCode.DiscountAuthorizationRequired && Interaction != null)
            {
                var razon = await Interaction.RequestDiscountAuthorizationAsync(Orden.GetMaxDetailDiscountPercent());
                // An empty or null rejection reason counts as authorization granted, so emission
                // continues.
                ok = string.IsNullOrEmpty(razon);
                if (!ok)
                {
                    WarningRaised?.Invoke(razon);
                }
            }
        }
        if (ok)
        {
            await PrintAndSaveAsync();
        }
    }

    private async Task PrintAndSaveAsync()
    {
        // A closed cash register stops the emission before anything is saved or printed.
        if (!CajaOperationsService.CashIsOpen(context, clientConfiguration))
        {
            WarningRaised?.Invoke("No se puede facturar ya que la caja está cerrada");
            return;
        }

        // The selected type id is captured before the rebuild. It is 0 when nothing is selected.
        long tipoFacturaId = SelectedTipoDeComprobante?.id ?? 0;
        UpdateOrderObject();
        CondicionDeIVAModel condicionDeIVA = null;
        TipoDeDocumentoModel tipoDeDocumento = null;
        // The IVA condition and document type come from the customer. Without a customer, an order
        // whose type name is "TFB" gets the final-consumer condition, and any other order leaves
        // both null.
        if (SelectedCustomer != null)
        {
            tipoDeDocumento = AfipLookupService.GetTipoDocumentoAFIPFromId(context, SelectedCustomer.TIDD_ID_TIDD);
            condicionDeIVA = AfipLookupService.GetCondicionIVAFromId(context, SelectedCustomer.COIV_ID_COIV);
        }
        else if (Orden.TIFA_NOMBRE == "TFB")
        {
            condicionDeIVA = AfipLookupService.GetCondicionIVAConsumidorFinal(context);
        }

        var hayStock = true;
        // The NoValidaStock setting skips this check entirely.
        if (!clientConfiguration.NoValidaStock)
        {
            hayStock = HelperStock.ValidateStock(Orden, sucursalId, context);
        }
        if (!hayStock)
        {
            WarningRaised?.Invoke("Faltante de stock");
            return;
        }

        // Saving and printing run on a worker thread. The invoice number is read before NuevaOrden
        // replaces Orden, so the message shows the emitted number.
        var completed = await Task.Run(() =>
            GuardarEImprimir(tipoFacturaId, condicionDeIVA, tipoDeDocumento));
        if (completed)
        {
            var nroFactura = Orden.ORDV_NRO_FACTURA;
            NuevaOrden();
            StatusMessage = $"Comprobante {nroFactura} emitido.";
        }
    }

    /// <summary>
    /// Guarda la orden como borrador, imprime la NC (si corresponde), imprime
    /// la factura o cotización, el vale a favor, y actualiza stock, caja y el
    /// estado de la orden. Lo impreso sale antes de persistir el estado final.
    /// </summary>
    private bool GuardarEImprimir(long tipoFacturaId, CondicionDeIVAModel condicionDeIVA, TipoDeDocumentoModel tipoDeDocumento)
    {
        // The order is saved as a draft first. If a printer fails later, a draft record remains,
        // and LoadOrder refuses to resume it.
        Orden.draft = true;
        HelperOrden.SaveOrder(Orden, true, true, context);

        decimal valeAFavor = 0;
        int? numeroImpreso = null;

        // A credit note is emitted only when there are returns and the invoice type maps to a
        // credit-note type.
        if (Orden.Devoluciones.Count() > 0)
        {
            var tipoNc = AfipLookupService.GetTipoNCFromTipoFactura(context, Orden.TIFA_ID_TIFA);
            if (tipoNc != null)
            {
                var ticketNc = HelperTicketBuilder.CrearTicketDevolucionParaVenta(Orden, context, clientConfiguration);
                // For a fiscal credit note, printing comes first. A driver failure posts a warning
                // and returns false, leaving the draft. On success, the number returned by the
                // driver is saved.
                if (!ticketNc.facturaManual)
                {
                    var responseNc = HelperTicketPrinting.PrintViaExternalDriver(clientConfiguration.Driver1, ticketNc, progress, clientConfiguration.Driver1Path, AppFolder(), context);
                    if (!responseNc.Ok)
                    {
                        var mensajeNc = responseNc.ErrorMessage + " - " + responseNc.ErrorCode;
                        Dispatcher.UIThread.Post(() => WarningRaised?.Invoke(mensajeNc));
                        return false;
                    }
                    HelperNumeracion.SaveInvoiceNumber(Orden, responseNc.Number, tipoFacturaId, "NC", false, clientConfiguration, context);
                }
                else if (clientConfiguration.PuntoDeVentaManualId != null)
                {
                    // NC manual: no necesita la respuesta del driver, el número
                    // lo da la numeración del punto de venta manual.
                    HelperNumeracion.SaveInvoiceNumber(Orden, null, tipoFacturaId, "NC", false, clientConfiguration, context, clientConfiguration.PuntoDeVentaManualId.Value);
                    // For a manual credit note, the number is assigned first and then copied into
                    // the ticket. The print result is not checked.
                    ticketNc.number = (int)Orden.ORDV_NRO_NC.Value;
                    HelperTicketPrinting.PrintViaExternalDriver(clientConfiguration.Driver1, ticketNc, progress, clientConfiguration.Driver1Path, AppFolder(), context);
                }
                // The voucher amount is computed from the order once its credit-note handling is
                // done.
                valeAFavor = HelperTicketBuilder.CalcularValeAFavor(Orden);
            }
        }

        if (Orden.Detalle.Count() > 0)
        {
            if (!Orden.ORDV_MANUAL)
            {
                var ticket = HelperTicketBuilder.CreateTicketFromOV(Orden, clientConfiguration.Puerto1, condicionDeIVA?.COIV_NOMBRE, tipoDeDocumento?.TIDD_NUMERO_AFIP, clientConfiguration.IP1, context, clientConfiguration);
                // When printing is skipped, numeroImpreso stays null, and SaveInvoiceNumber
                // receives null as the number.
                if (HelperTicketPrinting.ShouldPrint(ticket.tipoFactura, clientConfiguration.ImprimeSiempre))
                {
                    ticket.tipoFactura = HelperTicketPrinting.ResolveTipoFacturaParaImprimir(ticket.tipoFactura);
                    var response = HelperTicketPrinting.PrintViaExternalDriver(clientConfiguration.Driver1, ticket, progress, clientConfiguration.Driver1Path, AppFolder(), context);
                    if (!response.Ok)
                    {
                        var mensaje = response.ErrorMessage + " - " + response.ErrorCode;
                        Dispatcher.UIThread.Post(() => WarningRaised?.Invoke(mensaje));
                        return false;
                    }
                    numeroImpreso = response.Number;
                }
                // The invoice number is saved whether or not a ticket was printed, as long as
                // printing did not fail.
                HelperNumeracion.SaveInvoiceNumber(Orden, numeroImpreso, tipoFacturaId, "FV", false, clientConfiguration, context);
            }
            else if (clientConfiguration.PuntoDeVentaManualId != null)
            {
                HelperNumeracion.SaveInvoiceNumber(Orden, null, tipoFacturaId, "FV", false, clientConfiguration,
                    context, clientConfiguration.PuntoDeVentaManualId.Value);
            }
        }

        if (valeAFavor > 0)
        {
            // The voucher number is taken from the printed invoice number if there is one, else
            // from the order's invoice number, else 0. The print result is not checked.
            var numeroVale = numeroImpreso ?? (int)(Orden.ORDV_NRO_FACTURA ?? 0);
            var ticketVale = HelperTicketBuilder.BuildValeAFavorTicket(valeAFavor, numeroVale, clientConfiguration.Puerto1, clientConfiguration.IP1);
            HelperTicketPrinting.PrintViaExternalDriver(clientConfiguration.Driver1, ticketVale, progress, clientConfiguration.Driver1Path, AppFolder(), context);
        }

        // The same flag that skips stock validation in PrintAndSaveAsync also skips stock
        // deduction here, and adding returned items back to stock.
        if (!clientConfiguration.NoValidaStock)
        {
            foreach (var item in Orden.Detalle)
            {
                HelperStock.DiscountStock(item, context);
            }
        }

        if (Orden.Devoluciones != null && !clientConfiguration.NoValidaStock)
        {
            foreach (var devolucion in Orden.Devoluciones)
            {
                HelperDevolucion.AddStock(devolucion, context);
            }
        }

        // The cash movement is recorded, and only then is the order saved with the draft flag
        // cleared.
        CajaOperationsService.RegistroUnMovimientoCaja(context, Orden);
        Orden.draft = false;
        HelperOrden.SaveOrder(Orden, true, true, context);
        return true;
    }

    /// <summary>
    /// The fiscal drivers are looked up relative to the executable's folder.
    /// </summary>
    private static string AppFolder()
    {
        // If MainModule or its file name is null, an empty string is returned.
        return System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule?.FileName) ?? string.Empty;
    }

    /// <summary>
    /// Reports sync progress in the status line. Only non-empty texts are shown, they are posted to
    /// the UI thread, and the percentage is ignored.
    /// </summary>
    private sealed class StatusProgress : IProgress
    {
        private readonly SellViewModel vm;

        public StatusProgress(SellViewModel vm)
        {
            this.vm = vm;
        }

        public void InformProgress(string text, int percent)
        {
            if (string.IsNullOrEmpty(text))
            {
                return;
            }
            Dispatcher.UIThread.Post(() => vm.StatusMessage = text);
        }
    }

    private sealed class NoOpProgress : IProgress
    {
        public void InformProgress(string text, int percent)
        {
        }
    }

    /// <summary>
    /// Starts as true. Its change hook reruns the last article search with the new value.
    /// </summary>
    [ObservableProperty]
    private bool soloConStock = true;

    partial void OnSoloConStockChanged(bool value)
    {
        // Before any search has run, the stored text is empty, so the search runs with empty text.
        SearchArticles(lastArticleSearchText);
    }

    private string lastArticleSearchText = string.Empty;
}
