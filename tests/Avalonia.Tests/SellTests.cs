using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using CalmeFen.POS.Avalonia.ViewModels;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.Tests;
using Xunit;

namespace CalmeFen.POS.Avalonia.Tests;

/// <summary>
/// A POS started, logged in and synced as the program does it, against a fresh central stand-in,
/// with the sell screen's view model the shell builds. Tickets go to the EPSON2G driver through
/// the launcher in stubs/, to a stand-in printer of this test's own (its IP), whose numbers start at 1.
/// </summary>
public abstract class PosTest : IAsyncLifetime, IDisposable
{
    protected readonly CentralServerFixture server = new CentralServerFixture();
    protected LoginViewModel login;
    protected SellViewModel vm;

    public async Task InitializeAsync()
    {
        // Points the XDG data folder at a new temporary directory before App.LocalFolder reads it,
        // so no test sees another's local data.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "pos-" + Guid.NewGuid()));
        string folder = App.LocalFolder();
        App.Start(folder);
        var context = SingletonPOS<Context>.Instance;
        // The bool from TryLoad is ignored; the settings below are written onto whatever
        // configuration it gives back.
        ConfigurationService.TryLoad(context, out ClientConfiguration configuration);
        configuration.Host = server.Url;
        configuration.Driver1 = "EPSON2G";
        configuration.Driver1Path = Path.Combine(CentralServerFixture.Root, "stubs", "DriverLauncher");
        // A random IP gives each test its own printer journal folder, the one Printed reads, so
        // numbering starts at 1 in every test.
        configuration.IP1 = Guid.NewGuid().ToString("N");
        // Subclass overrides run before Save, so they reach the configuration the login reads.
        Configure(configuration);
        ConfigurationService.Save(configuration, context, folder);

        // Logging in must come after the configuration is saved; the view model is then built from
        // the login's context, configuration and branch.
        login = new LoginViewModel { UserName = "cajero", Password = "cajero123" };
        await login.LoginCommand.ExecuteAsync(null);
        Assert.Null(login.ErrorMessage);
        vm = new SellViewModel(login.Context, login.ClientConfiguration, login.SucursalId) { CurrentUserId = login.UserId };
        // A seller is picked up front so the tests never have to choose one.
        vm.SelectedVendedor = vm.Vendedores.First();
    }

    /// <summary>
    /// Nothing to release here; the server is disposed in Dispose.
    /// </summary>
    public Task DisposeAsync() => Task.CompletedTask;

    // Disposed even when InitializeAsync fails, so no stand-in is left running.
    public void Dispose() => server.Dispose();

    /// <summary>
    /// Hook for subclasses to change the configuration before it is saved; empty by default.
    /// </summary>
    protected virtual void Configure(ClientConfiguration configuration)
    {
    }

    /// <summary>
    /// Adds the articles the search finds first for each text, for María González: over 1000 a
    /// type B invoice needs a customer with a document, and she has a 5% discount.
    /// </summary>
    protected void Sell(params string[] articles)
    {
        vm.SelectedCustomer = vm.Customers.Single(c => c.CLIE_NOMBRE == "María González");
        Add(articles);
    }

    /// <summary>
    /// Adds the articles the search finds first for each text, for the customer already chosen.
    /// </summary>
    protected void Add(params string[] articles)
    {
        foreach (var text in articles)
        {
            // The search is opened before each query, as the screen does, and the first result is
            // the one added.
            vm.OpenArticleSearch();
            vm.SearchArticles(text);
            vm.AddArticle(vm.ArticleResults.First().Material);
        }
    }

    /// <summary>
    /// Pays what is pending in cash, as the payments panel does.
    /// </summary>
    protected void PayCash()
    {
        // Cash covers the whole pending amount; a refused payment fails the test with the view
        // model's own error text.
        vm.Payment.SeleccionarEfectivo();
        Assert.True(vm.Payment.TryAddPayment(out string error), error);
        // Refreshes the order object after the payment, as the payments panel does.
        vm.UpdateOrderObject();
    }

    /// <summary>
    /// What the stand-in printer printed.
    /// </summary>
    protected string Printed() =>
        File.ReadAllText(Path.Combine(Path.GetTempPath(), "EPSON2GDLL", login.ClientConfiguration.IP1, "diario.txt"));

    /// <summary>
    /// Finds the order among the locally open ones by its GUID; Single fails if it was not saved or
    /// was saved twice.
    /// </summary>
    protected OrdenVenta Saved(OrdenVenta orden) =>
        new RepOrden(login.Context, login.ClientConfiguration).GetOpenOrders().Single(o => o.ORDV_GUID == orden.ORDV_GUID);
}

/// <summary>
/// Tests on the sell screen with the default configuration.
/// </summary>
public class SellTests : PosTest
{
    [Fact]
    public async Task CashSaleOfTwoArticlesIsPrintedAndSavedWithItsNumber()
    {
        Sell("Galletitas", "Yerba");
        // Galletitas 1210 plus Yerba 4840 is 6050, and her 5% discount makes 5747.50.
        Assert.Equal((1210m + 4840m) * 0.95m, vm.TotalAPagar);
        PayCash();
        var orden = vm.Orden;

        await vm.FacturarSafeAsync();

        var saved = Saved(orden);
        Assert.Equal(1, saved.ORDV_NRO_FACTURA);
        Assert.False(saved.draft);
        Assert.Equal(2, saved.Detalle.Count);
        // The customer's locality and province go with the order.
        Assert.Equal("CABA", saved.ORDV_LOCALIDAD);
        Assert.Equal(1, saved.PROV_ID_PROV);
        Assert.Equal("Comprobante 1 emitido.", vm.StatusMessage);
        Assert.Contains("Yerba mate 1 kg", Printed());
        // After invoicing, the view model holds a new order.
        Assert.NotSame(orden, vm.Orden);
    }

    [Fact]
    public async Task GenericArticleIsPrintedWithItsAdditionalText()
    {
        Sell("genérico");
        // As the detail grid's "Texto adicional" column sets it.
        vm.Detail.Rows[0].DEDO_TEXTO_ADICIONAL = "Funda a medida";
        PayCash();

        await vm.FacturarSafeAsync();

        Assert.Equal("Comprobante 1 emitido.", vm.StatusMessage);
        Assert.Contains("Funda a medida", Printed());
    }

    [Fact]
    public async Task CardPaymentInInstalmentsGetsItsSurcharge()
    {
        Sell("Galletitas");
        vm.Payment.SelectedTipoDeCobro = vm.Payment.TiposDeCobro.Single(t => t.CDCE_NOMBRE == "Tarjeta de crédito");
        vm.Payment.SelectedBanco = vm.Payment.Bancos.Single(b => b.BANC_NOMBRE == "Banco Nación");
        vm.Payment.SelectedCuotas = 3;
        Assert.True(vm.Payment.TryAddPayment(out string error), error);
        vm.UpdateOrderObject();

        // Galletitas at 1210 less 5% is 1149.50. Three instalments with this card and bank add
        // 10%, 114.95, so the single card payment covers 1264.45 and nothing stays pending.
        Assert.Equal(1149.50m * 0.10m, vm.RecargoDescuentoPago);
        Assert.Equal(1149.50m * 1.10m, vm.TotalAPagar);
        Assert.Equal(0m, vm.PendienteDePago);
        var orden = vm.Orden;
        await vm.FacturarSafeAsync();
        Assert.Equal(3, Saved(orden).Cobros.Single().COBR_CUOTAS);
    }

    [Fact]
    public async Task ReturnIsPrintedAsACreditNoteBeforeTheInvoice()
    {
        Sell("Yerba");
        // From here on, added articles go into the return list instead of the sale.
        vm.AgregarADevolucion = true;
        Sell("Galletitas");
        // The customer discount is not applied to returns.
        Assert.Equal(1210m, vm.TotalPagado);
        PayCash();
        var orden = vm.Orden;

        await vm.FacturarSafeAsync();

        var saved = Saved(orden);
        Assert.Equal(1, saved.ORDV_NRO_NC);
        Assert.Equal(1, saved.ORDV_NRO_FACTURA);
        // The printer's first journal entry is the B credit note (type 8).
        Assert.Contains(" 8 1\n", Printed().Split("\n\n")[0]);
        Assert.Single(saved.Devoluciones);
    }

    [Fact]
    public void ReturnPaymentCarriesTheReturnsPerception()
    {
        ReturnGalletitasAndSellYerbaToJuanPerez();

        // BA 1.5% on the return's net of 1000.
        Assert.Equal(15m, vm.PercepcionesDevolucion);
        // The return's payment carries the 1210 plus its 15 of perception.
        Assert.Equal(1225m, vm.Orden.Cobros.Single().Subtotal);
        // The total of 4900 matches Yerba's 4840 plus 1.5% on a net of 4000, so 3675 stays
        // pending.
        Assert.Equal(4900m - 1225m, vm.PendienteDePago);

        // A return whose quantity is set to 0 leaves its payment with no amount.
        var devolucion = vm.Devoluciones.Rows.Single();
        devolucion.Cantidad = 0m;
        // The quantity change has to be reported to the grid for the return payment to be
        // recomputed.
        vm.Devoluciones.OnQuantityChanged(devolucion);
        Assert.Equal(0m, vm.Orden.Cobros.Single().Subtotal);
        Assert.Equal(vm.TotalAPagar, vm.PendienteDePago);
    }

    [Fact]
    public async Task ResumedOrdersReturnPaymentFollowsTheCustomerAndGoesWithTheReturn()
    {
        ReturnGalletitasAndSellYerbaToJuanPerez();
        var enviada = vm.Orden;
        // Sending to caja stores the order as open, so it can be loaded back below.
        await vm.EnviarACajaSafeAsync();

        vm.OpenOrdersPopup();
        vm.LoadOrder(vm.OpenOrders.Single(o => o.ORDV_GUID == enviada.ORDV_GUID));
        // The loaded order's customer is one of the screen's own customer objects, so switching
        // customers works on it.
        Assert.Contains(vm.SelectedCustomer, vm.Customers);
        vm.SelectedCustomer = vm.Customers.Single(c => c.CLIE_NOMBRE == "María González");
        // With María González, the return payment drops back to 1210, with no perception.
        Assert.Equal(1210m, vm.Orden.Cobros.Single().Subtotal);

        vm.Devoluciones.RemoveRow(vm.Devoluciones.Rows.Single());
        // Removing the only return also removes its payment, leaving the whole total pending.
        Assert.Empty(vm.Orden.Cobros);
        Assert.Equal(vm.TotalAPagar, vm.PendienteDePago);
    }

    [Fact]
    public async Task OpenOrderIsResumedAndAnInvoicedOneVoided()
    {
        Sell("Yerba");
        var enviada = vm.Orden;
        await vm.EnviarACajaSafeAsync();
        Sell("Galletitas");
        PayCash();
        var facturada = vm.Orden;
        await vm.FacturarSafeAsync();
        Assert.Equal("Comprobante 1 emitido.", vm.StatusMessage);

        vm.OpenOrdersPopup();
        // Both the order sent to caja and the invoiced one are listed as open.
        Assert.Equal(2, vm.OpenOrders.Count);
        vm.LoadOrder(vm.OpenOrders.Single(o => o.ORDV_GUID == enviada.ORDV_GUID));
        Assert.Equal(enviada.ORDV_GUID, vm.Orden.ORDV_GUID);
        Assert.Equal("Yerba mate 1 kg", vm.Detail.Rows[0].MATE_NOMBRE);
        // Yerba's 4840 less the 5% discount.
        Assert.Equal(4598m, vm.TotalAPagar);

        vm.OpenOrdersPopup();
        vm.SelectedOpenOrder = vm.OpenOrders.Single(o => o.ORDV_GUID == facturada.ORDV_GUID);
        await vm.AnularOrdenSeleccionadaSafeAsync();
        Assert.DoesNotContain(vm.OpenOrders, o => o.ORDV_GUID == facturada.ORDV_GUID);
        // The voided order is read straight from the local repository, since the open list no
        // longer shows it.
        var anulada = (OrdenVenta)new RepOrden(login.Context, login.ClientConfiguration).GetInstance(login.Context, facturada.id.Value);
        Assert.True(anulada.ORDV_ANULADA);
    }

    [Fact]
    public async Task ReceiptIsRecoveredFromTheCentralByNumber()
    {
        Sell("Galletitas");
        PayCash();
        var orden = vm.Orden;
        await vm.FacturarSafeAsync();
        // The sync sends the invoice to the central; deleting it locally afterwards means the
        // search below can only find it there.
        SincronizeManager.Sincronize(new NoProgress(), login.ClientConfiguration, login.Context);
        new RepOrden(login.Context, login.ClientConfiguration).DeleteInstance(login.Context, Saved(orden));

        vm.ComprobanteABuscar = "1";
        await vm.BuscarComprobanteEnElCentralAsync();

        Assert.StartsWith("Comprobante recuperado", vm.ResultadoBusquedaComprobante);
        // The recovered order is selected, so the void that follows applies to it.
        Assert.Equal(orden.ORDV_GUID, vm.SelectedOpenOrder.ORDV_GUID);

        // Voiding the recovered invoice prints its credit note.
        await vm.AnularOrdenSeleccionadaSafeAsync();
        // The credit note is the printer's first type 8 document, so it gets number 1.
        Assert.Contains(" 8 1\n", Printed());
    }

    [Fact]
    public async Task OrderInvoicedHereIsVoidedWithItsCreditNoteAfterTheSync()
    {
        Sell("Galletitas");
        PayCash();
        var orden = vm.Orden;
        await vm.FacturarSafeAsync();
        // The void runs after the invoice has been synced to the central.
        SincronizeManager.Sincronize(new NoProgress(), login.ClientConfiguration, login.Context);

        vm.OpenOrdersPopup();
        vm.SelectedOpenOrder = vm.OpenOrders.Single(o => o.ORDV_GUID == orden.ORDV_GUID);
        await vm.AnularOrdenSeleccionadaSafeAsync();
        Assert.Contains(" 8 1\n", Printed());
    }

    [Fact]
    public void BarcodeWithAnEmbeddedQuantityAddsTheLine()
    {
        // Thirteen characters of article code, then the quantity as 2 integer and 3 decimal digits.
        login.ClientConfiguration.BarcodeMask = "SSSSSSSSSSSSSCCDDD";

        // The first 13 characters are the article code; "02" and "500" give quantity 2.500.
        vm.Detail.OnSkuEntered(vm.Detail.Rows[0], "779000100001902500");

        Assert.Equal("Galletitas de agua 300 g", vm.Detail.Rows[0].MATE_NOMBRE);
        Assert.Equal(2.5m, vm.Detail.Rows[0].Cantidad);
        // Galletitas at 1210 each, with no customer chosen and so no discount.
        Assert.Equal(2.5m * 1210m, vm.TotalAPagar);

        // A code that fits the mask but finds no article leaves its row free, and the article
        // added next into that row gets quantity 1, not the scanned one.
        var libre = vm.Detail.Rows[1];
        vm.Detail.OnSkuEntered(libre, "779999999999901500");
        Add("Yerba");
        Assert.Equal("Yerba mate 1 kg", libre.MATE_NOMBRE);
        Assert.Equal(1m, libre.Cantidad);
    }

    [Fact]
    public async Task EmptyOrderIsRefusedWithItsMessage()
    {
        await vm.FacturarSafeAsync();

        Assert.Equal("No existen cobros y no está habilitada la opción de Cta Cte", vm.StatusMessage);
        // The refused order is not saved.
        Assert.Empty(new RepOrden(login.Context, login.ClientConfiguration).GetOpenOrders());
    }

    /// <summary>
    /// Juan Pérez (BA 1.5%) returns Galletitas (1210) and buys Yerba (4840).
    /// </summary>
    private void ReturnGalletitasAndSellYerbaToJuanPerez()
    {
        // Juan Pérez is set before adding, so the return's perception is computed for him.
        vm.SelectedCustomer = vm.Customers.Single(c => c.CLIE_NOMBRE == "Juan Pérez");
        vm.AgregarADevolucion = true;
        Add("Galletitas");
        // Switched back so Yerba is sold, not returned.
        vm.AgregarADevolucion = false;
        Add("Yerba");
    }

    /// <summary>
    /// Sincronize takes a progress sink; this one discards every report.
    /// </summary>
    private sealed class NoProgress : DriversPOSCommon.IProgress
    {
        public void InformProgress(string text, int percent)
        {
        }
    }
}

public class SendToCajaTests : PosTest
{
    protected override void Configure(ClientConfiguration configuration)
    {
        configuration.LocalCajaLanUrlDeCaja = server.Url;
        configuration.LocalCajaLanClave = CentralServerFixture.PairingKey;
    }

    [Fact]
    public async Task OrderReachesTheCajaWithItsKeyAndIsRefusedWithAnother()
    {
        Sell("Galletitas");
        var orden = vm.Orden;
        await vm.EnviarACajaSafeAsync();
        Assert.Equal("Orden enviada a caja.", vm.StatusMessage);
        Assert.Contains(orden.ORDV_GUID, File.ReadAllText(Path.Combine(server.DataFolder, "caja", "ordenes.json")));

        // A wrong key makes the caja refuse the next order.
        login.ClientConfiguration.LocalCajaLanClave = "otra";
        Sell("Yerba");
        var rechazada = vm.Orden;
        await vm.EnviarACajaSafeAsync();
        Assert.StartsWith("No se pudo enviar a caja: ", vm.StatusMessage);
        // A refused order stays on screen, so nothing is lost.
        Assert.Same(rechazada, vm.Orden);
    }
}

/// <summary>
/// Runs with NoValidaStock set.
/// </summary>
public class NoStockValidationTests : PosTest
{
    protected override void Configure(ClientConfiguration configuration)
    {
        configuration.NoValidaStock = true;
    }

    [Fact]
    public async Task ReturnLeavesTheStockAsTheSaleDoes()
    {
        Sell("Yerba");
        vm.AgregarADevolucion = true;
        Sell("Galletitas");
        long[] articulos = { vm.Orden.Detalle.Single().MATE_ID_MATE.Value, vm.Orden.Devoluciones.Single().MATE_ID_MATE.Value };
        // Branch stock of the sold and the returned article, read before invoicing.
        var antes = articulos.Select(a => RepStock.GetStockInSucursalByMateId(login.SucursalId, a, login.Context)).ToList();
        PayCash();

        await vm.FacturarSafeAsync();

        Assert.Equal("Comprobante 1 emitido.", vm.StatusMessage);
        // Invoicing leaves both stock figures as they were.
        Assert.Equal(antes, articulos.Select(a => RepStock.GetStockInSucursalByMateId(login.SucursalId, a, login.Context)));
    }
}
