using System;
using System.Collections.ObjectModel;
using System.Linq;
using CommunityToolkit.Mvvm.ComponentModel;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels;

/// <summary>
/// ViewModel de la ventana de Retiro.
///
///   - ComboBox de cajas destino (RepCaja.GetInstancesNoCajaDefault(cliconf) +
///     preselección del CajaDestinoDefaultId de la configuración del cliente).
///   - TextBox monto numérico.
///   - TextBox observaciones.
///   - CheckBox "retiro de tickets".
///   - Grabar: validar que monto > 0 y que haya caja destino seleccionada;
///     ejecutar CajaManager.RealizarRetiro; cerrar con resultado true.
///     Si falla: mostrar ErrorMessage y mantener la ventana abierta.
///   - Cancelar: cerrar sin grabar (resultado null).
/// </summary>
public partial class RetiroViewModel : ViewModelBase
{
    private readonly IContext context;

    public RetiroViewModel(IContext context, ClientConfiguration clientConfiguration)
    {
        this.context = context;

        foreach (var caja in new RepCaja(context).GetInstancesNoCajaDefault(clientConfiguration))
            CajasDestino.Add(caja);

        // CajaDestinoDefaultId goes through ToString before parsing, so any value that prints as a
        // whole number can match. An unparsable value or an id not in the list leaves no
        // destination selected.
        if (clientConfiguration.CajaDestinoDefaultId != null &&
            long.TryParse(clientConfiguration.CajaDestinoDefaultId.ToString(), out var defaultId))
        {
            SelectedCajaDestino = CajasDestino.FirstOrDefault(c => c.id == defaultId);
        }
    }

    public ObservableCollection<Caja> CajasDestino { get; } = new();

    [ObservableProperty] private Caja? selectedCajaDestino;
    [ObservableProperty] private decimal? monto;
    [ObservableProperty] private string observaciones = string.Empty;
    [ObservableProperty] private bool retiroDeTickets = true;
    [ObservableProperty] private string? errorMessage;

    public event Action<bool?>? RequestClose;

    /// <summary>
    /// Valida y registra el retiro. Devuelve true si se grabó correctamente, false
    /// si hubo error de validación o si CajaManager.RealizarRetiro lanzó excepción
    /// (en cuyo caso la ventana permanece abierta y ErrorMessage se completa).
    /// </summary>
    public bool Grabar()
    {
        // A null amount and any amount at or below zero are rejected.
        if (Monto == null || Monto <= 0)
        {
            ErrorMessage = "El monto no puede ser cero.";
            return false;
        }

        if (SelectedCajaDestino == null || SelectedCajaDestino.id == null)
        {
            ErrorMessage = "Se debe completar la caja destino.";
            return false;
        }

        try
        {
            long cajaDestinoId = SelectedCajaDestino.id!.Value;
            CajaManager.RealizarRetiro(cajaDestinoId, Monto!.Value, Observaciones, RetiroDeTickets, context);
            // The close request is raised only after the withdrawal is recorded. Any exception
            // keeps the window open with ErrorMessage set.
            RequestClose?.Invoke(true);
            return true;
        }
        catch (Exception ex)
        {
            ErrorMessage = $"No se pudo registrar el retiro: {ex.Message}";
            return false;
        }
    }

    /// <summary>
    /// Null, not false, tells the caller the window was cancelled rather than saved.
    /// </summary>
    public void Cancelar() => RequestClose?.Invoke(null);
}
