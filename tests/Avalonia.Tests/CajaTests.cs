using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Headless;
using Avalonia.Interactivity;
using CalmeFen.POS.Avalonia.ViewModels;
using CalmeFen.POS.Avalonia.Views.Dialogs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using Xunit;

namespace CalmeFen.POS.Avalonia.Tests;

public class CajaTests : PosTest
{
    [Fact]
    public async Task WithdrawalToAnotherCajaIsRecordedAndShownInMovementsAndBalance()
    {
        Sell("Yerba");
        PayCash();
        await vm.FacturarSafeAsync();
        var retiro = new RetiroViewModel(login.Context, login.ClientConfiguration);
        bool? cerrada = null;
        retiro.RequestClose += result => cerrada = result;
        retiro.SelectedCajaDestino = retiro.CajasDestino.Single(c => c.CAJA_DESCRIPCION == "Tesorería");
        retiro.Monto = 1000m;
        retiro.Observaciones = "Cambio para la tarde";
        retiro.RetiroDeTickets = false;

        Assert.True(retiro.Grabar());

        Assert.True(cerrada);
        var registro = new RepDepositoORetiro(login.Context).GetInstances(login.Context, "").Cast<DepositoORetiro>().Single();
        Assert.Equal(2, registro.CAJA_ID_CADE);
        Assert.Equal("Cambio para la tarde", registro.DEOR_OBSERVACIONES);
        Assert.Contains(new UltimosMovimientosViewModel(login.Context).Movimientos, m => m.COBR_TOTAL_A_PAGAR == -1000m && m.COBR_ARTICULOS == "Retiro");
        var efectivo = new SaldoDeCajaViewModel(login.Context).Resumen.Single(r => r.MetodoDePago == "Efectivo");
        Assert.Equal(-1000m, efectivo.Retiros);
        Assert.Equal(4598m - 1000m, efectivo.SaldoActual);
    }

    [Fact]
    public void WithdrawalWithoutAnAmountIsRefused()
    {
        var retiro = new RetiroViewModel(login.Context, login.ClientConfiguration);
        retiro.SelectedCajaDestino = retiro.CajasDestino.First();

        Assert.False(retiro.Grabar());
        Assert.Equal("El monto no puede ser cero.", retiro.ErrorMessage);
        retiro.Monto = 0m;
        Assert.False(retiro.Grabar());
        Assert.Empty(new UltimosMovimientosViewModel(login.Context).Movimientos);
    }

    [Fact]
    public async Task BalanceByPaymentMethodSumsACashAndACardSale()
    {
        Sell("Yerba");
        PayCash();
        await vm.FacturarSafeAsync();
        Sell("Galletitas");
        vm.Payment.SelectedTipoDeCobro = vm.Payment.TiposDeCobro.Single(t => t.CDCE_NOMBRE == "Tarjeta de débito");
        vm.Payment.SelectedBanco = vm.Payment.Bancos.First();
        Assert.True(vm.Payment.TryAddPayment(out string error), error);
        vm.UpdateOrderObject();
        await vm.FacturarSafeAsync();
        Assert.Equal("Comprobante 2 emitido.", vm.StatusMessage);

        var saldo = new SaldoDeCajaViewModel(login.Context);

        Assert.Equal(4598m, saldo.Resumen.Single(r => r.MetodoDePago == "Efectivo").Ingresos);
        Assert.Equal(1149.50m, saldo.Resumen.Single(r => r.MetodoDePago != "Efectivo").Ingresos);
        Assert.Equal(4598m + 1149.50m, saldo.TotalGeneral);
    }
}

/// <summary>
/// The customer dialog, run on a headless Avalonia UI thread as the sell screen opens it (F8).
/// </summary>
public class CustomerDialogTests : PosTest
{
    private static readonly HeadlessUnitTestSession session = HeadlessUnitTestSession.StartNew(typeof(global::Avalonia.Application));

    private Task<ClienteModel> Accept(string nombre, string documento) => session.Dispatch(() =>
    {
        var dialog = new CustomerContent(login.Context, login.ClientConfiguration);
        var closed = new TaskCompletionSource<ClienteModel>();
        ((IDialogContent)dialog).RequestClose += result => closed.TrySetResult((ClienteModel)result);
        dialog.FindControl<TextBox>("NombreBox").Text = nombre;
        dialog.FindControl<TextBox>("NroDocBox").Text = documento;
        dialog.FindControl<Button>("AcceptButton").RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
        if (dialog.FindControl<Panel>("OfflineConfirmPanel") is { } offline)
        {
            // Offline, the dialog asks before keeping the customer only locally.
            offline.PropertyChanged += (_, e) =>
            {
                if (e.Property == Visual.IsVisibleProperty && offline.IsVisible)
                    ((Button)((Panel)offline.Children[1]).Children[1]).RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
            };
        }
        return closed.Task;
    }, CancellationToken.None);

    [Fact]
    public async Task NewCustomerIsSavedRemotelyAndLocallyAndTheSaleUsesIt()
    {
        var cliente = await Accept("Ferretería Los Andes", "30-71234567-9");

        Assert.NotNull(cliente.id);
        Assert.Equal(cliente.id, ClienteApiService.FindClientePOSByDocument("30712345679", login.ClientConfiguration, login.Context).id);
        Assert.Contains(RepCliente.SearchInstances(login.Context, "Los Andes", 50), c => c.id == cliente.id);
        vm.SetNuevoCliente(cliente);
        Assert.Equal("Ferretería Los Andes", vm.Orden.ORDV_CLIE_NOMBRE);
    }

    [Fact]
    public async Task ExistingCustomerIsReusedByDocument()
    {
        var cliente = await Accept("Otro nombre", "20-30123456-3");

        Assert.Equal(2, cliente.id);
        Assert.Equal("Juan Pérez", cliente.CLIE_NOMBRE);
    }

    [Fact]
    public async Task WithTheCentralStoppedTheCustomerIsSavedOffline()
    {
        server.Stop();

        var cliente = await Accept("Cliente sin conexión", "27111111113");

        Assert.Null(cliente.id);
        Assert.Contains(RepCliente.SearchInstances(login.Context, "sin conexión", 50), c => c.CLIE_NOMBRE == "Cliente sin conexión");
    }
}
