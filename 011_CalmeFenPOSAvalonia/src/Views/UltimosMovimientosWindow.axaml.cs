using Avalonia.Controls;
using Avalonia.Interactivity;

namespace CalmeFen.POS.Avalonia.Views;

/// <summary>
/// Ventana de Últimos movimientos de caja.
/// </summary>
public partial class UltimosMovimientosWindow : Window
{
    public UltimosMovimientosWindow()
    {
        InitializeComponent();
    }

    private void Cerrar_Click(object sender, RoutedEventArgs e) => Close();
}
