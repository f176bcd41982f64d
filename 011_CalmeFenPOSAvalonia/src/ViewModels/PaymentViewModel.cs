/*
 * Drives a payment entry form for a sales order. It loads the branch's payment types, narrows
 * banks and instalments as each choice is made, shows a surcharge or discount text, and adds
 * validated payments to the order. Choosing a type clears and refills the banks, and choosing a
 * bank clears and refills the instalments. Each step ends by recomputing the preview. The
 * generated setters call the On...Changed hooks, so setting one selection inside another hook
 * cascades down the chain. Bind must run before any payment can be added.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using Avalonia.Data.Converters;
using CommunityToolkit.Mvvm.ComponentModel;
using CalmeFen.Interfaces;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels;

public partial class PaymentViewModel : ViewModelBase
{
    private readonly IContext context;
    private readonly ClientConfiguration clientConfiguration;
    private readonly long sucursalId;
    /// <summary>
    /// Set only by Bind; while it is null, TryAddPayment refuses every payment.
    /// </summary>
    private OrdenVenta orden;

    [ObservableProperty]
    private ObservableCollection<Cobro> cobros = new();

    [ObservableProperty]
    private ConceptoCobroElectronico selectedTipoDeCobro;

    [ObservableProperty]
    private Banco selectedBanco;

    [ObservableProperty]
    private int? selectedCuotas;

    [ObservableProperty]
    private decimal? importe;

    [ObservableProperty]
    private string recargoDescuentoPreview;

    public ObservableCollection<ConceptoCobroElectronico> TiposDeCobro { get; } = new();
    public ObservableCollection<Banco> Bancos { get; } = new();
    public ObservableCollection<int> Cuotas { get; } = new();
    /// <summary>
    /// These two flags are computed, so the generator raises no change notice for them; the
    /// selection hooks raise it by hand.
    /// </summary>
    public bool ShowBancoSelector => SelectedTipoDeCobro != null && SelectedTipoDeCobro.id != 0;
    public bool ShowCuotasSelector => ShowBancoSelector && SelectedBanco != null;

    public PaymentViewModel(IContext context, ClientConfiguration clientConfiguration, long sucursalId)
    {
        this.context = context;
        this.clientConfiguration = clientConfiguration;
        this.sucursalId = sucursalId;
        // Loading the types also preselects one through SeleccionarEfectivo, which can fire the
        // selection hooks and fill the preview.
        RefreshTiposDeCobro();
    }

    public void RefreshTiposDeCobro()
    {
        TiposDeCobro.Clear();
        foreach (var tipo in HelperCobro.GetTiposDeCobro(sucursalId, context, clientConfiguration))
        {
            TiposDeCobro.Add(tipo);
        }

        SeleccionarEfectivo();
    }

    public void SeleccionarEfectivo()
    {
        // Matched by name against the helper's constant; if no type carries that name, the
        // selection becomes null and the bank selector stays hidden.
        SelectedTipoDeCobro = TiposDeCobro.FirstOrDefault(c => c.CDCE_NOMBRE == HelperCobro.K_PAGO_EFECTIVO);
    }

    public void Bind(OrdenVenta ordenActual)
    {
        orden = ordenActual;
        // RemovePayment works on whatever collection the order hands over here.
        Cobros = ordenActual.Cobros;
    }

    partial void OnSelectedTipoDeCobroChanged(ConceptoCobroElectronico value)
    {
        Bancos.Clear();
        Cuotas.Clear();
        // When a bank was set, clearing it also runs OnSelectedBancoChanged, which clears the
        // instalments a second time and recomputes the preview.
        SelectedBanco = null;
        SelectedCuotas = null;

        if (value != null && value.id != 0)
        {
            foreach (var banco in RepBanco.GetAllForCard(value.id.Value, sucursalId, context))
            {
                Bancos.Add(banco);
            }

            // Si hay un unico banco, se preselecciona automaticamente.
            if (Bancos.Count == 1)
            {
                SelectedBanco = Bancos[0];
            }
        }

        // Raised after the lists change so the view shows or hides the selectors for the new type.
        OnPropertyChanged(nameof(ShowBancoSelector));
        OnPropertyChanged(nameof(ShowCuotasSelector));
        ActualizarRecargoDescuentoPreview();
    }

    partial void OnSelectedBancoChanged(Banco value)
    {
        Cuotas.Clear();
        SelectedCuotas = null;

        // A null bank, as when the type changes, leaves the instalment list empty.
        if (value != null && SelectedTipoDeCobro != null)
        {
            var repDescuentoRecargo = new RepDescuentosYRecargosTarjeta();
            foreach (var cuota in repDescuentoRecargo.GetActiveCuotas(value.id.Value, sucursalId, SelectedTipoDeCobro.id.Value, context))
            {
                Cuotas.Add(cuota);
            }

            // As with a single bank, a lone instalment option is preselected, and that refreshes
            // the preview again through OnSelectedCuotasChanged.
            if (Cuotas.Count == 1)
            {
                SelectedCuotas = Cuotas[0];
            }
        }

        OnPropertyChanged(nameof(ShowCuotasSelector));
        ActualizarRecargoDescuentoPreview();
    }

    partial void OnSelectedCuotasChanged(int? value)
    {
        ActualizarRecargoDescuentoPreview();
    }

    /// <summary>
    /// Type id 0 takes its percentage from the branch alone. Any other type needs both a bank and
    /// instalments, and until both are chosen the percentage stays null and the helper formats that
    /// null.
    /// </summary>
    private void ActualizarRecargoDescuentoPreview()
    {
        decimal? porcentaje = null;
        if (SelectedTipoDeCobro != null)
        {
            if (SelectedTipoDeCobro.id == 0)
            {
                porcentaje = HelperCobro.GetPorcentajeRecargoDescuentoEfectivo(sucursalId, context);
            }
            else if (SelectedBanco != null && SelectedCuotas.HasValue)
            {
                porcentaje = HelperCobro.GetPorcentajeRecargoDescuentoTarjeta(
                    SelectedBanco, SelectedCuotas.Value, SelectedTipoDeCobro, sucursalId, context);
            }
        }

        RecargoDescuentoPreview = HelperCobro.TextoDescuentoRecargo(porcentaje);
    }

    public bool TryAddPayment()
    {
        // For callers that only need the result; the message is discarded.
        return TryAddPayment(out _);
    }

    /// <summary>
    /// Valida y agrega el cobro ingresado a la orden. Devuelve true si se agrego,
    /// false si la validacion fallo (mensaje en <paramref name="error"/>).
    /// </summary>
    public bool TryAddPayment(out string error)
    {
        error = string.Empty;
        if (orden == null || SelectedTipoDeCobro == null)
        {
            error = "Seleccioná un medio de pago.";
            return false;
        }

        // An emptied amount arrives as null and is treated as 0, so it fails the same check as 0
        // or a negative value.
        var importeActual = Importe ?? 0m;
        if (importeActual <= 0)
        {
            error = "Ingresá un importe mayor a 0.";
            return false;
        }

        // Type id 0 is added at once, without the bank or instalment checks.
        if (SelectedTipoDeCobro.id == 0)
        {
            orden.AddCobro(HelperCobro.CrearCobro(importeActual, SelectedTipoDeCobro, sucursalId, context, clientConfiguration));
            return true;
        }

        if (SelectedBanco == null)
        {
            error = "Seleccioná el banco de la tarjeta.";
            return false;
        }

        if (SelectedCuotas == null)
        {
            error = "Seleccioná las cuotas.";
            return false;
        }

        // Card payments go through the instalment calculation with the chosen bank, type and
        // instalment count.
        orden.AddCobro(HelperCobro.CalculoCuotasYRecargosDescuentos(
            0, importeActual, SelectedCuotas.Value, SelectedBanco, SelectedTipoDeCobro, sucursalId, context));
        return true;
    }

    public void RemovePayment(Cobro cobro)
    {
        Cobros.Remove(cobro);
    }
}

/// <summary>
/// Hands an emptied amount box on as no amount (null), which the binding can't convert to a
/// decimal? by itself; other text goes on to the binding's own conversion.
/// </summary>
public sealed class EmptyAsNullConverter : IValueConverter
{
    /// <summary>
    /// Holds no state, so one shared instance serves every binding.
    /// </summary>
    public static readonly EmptyAsNullConverter Instance = new EmptyAsNullConverter();

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) => value;

    /// <summary>
    /// Only the exact empty string becomes null; text such as " " or "12" passes through unchanged
    /// for the binding to convert.
    /// </summary>
    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) => value as string == "" ? null : value;
}
