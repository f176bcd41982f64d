using System;
using System.Collections.ObjectModel;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels;

/// <summary>
/// ViewModel de la ventana de Saldo en Caja.
///
///   - Listado de ResumenMetodoPago por medio de pago.
///   - Total al pie = suma de los saldos.
///   - Cerrar → cierra la ventana.
/// </summary>
public class SaldoDeCajaViewModel : ViewModelBase
{
    public ObservableCollection<ResumenMetodoPago> Resumen { get; } = new();

    /// <summary>
    /// This is recomputed on every read and is 0 when there are no rows. It raises no change
    /// notification; Resumen is filled only in the constructor.
    /// </summary>
    public decimal TotalGeneral => Resumen.Sum(r => r.SaldoActual);

    public event Action? RequestClose;

    /// <summary>
    /// Rows are loaded once here and are not refreshed later.
    /// </summary>
    public SaldoDeCajaViewModel(IContext context)
    {
        var repMov = new RepRegistroMovimientoCaja(context);
        foreach (var fila in repMov.GetResumenPorMediosDePago())
            Resumen.Add(fila);
    }

    /// <summary>
    /// Cierra la ventana de saldo en caja.
    /// </summary>
    public void Cerrar() => RequestClose?.Invoke();
}
