using Avalonia.Controls;
using Avalonia.Interactivity;
using CalmeFen.POS.Avalonia.ViewModels;

namespace CalmeFen.POS.Avalonia.Views;

/// <summary>
/// Ventana de Saldo en Caja: la cierra el RequestClose del view model.
/// </summary>
public partial class SaldoDeCajaWindow : Window
{
    public SaldoDeCajaWindow()
    {
        InitializeComponent();
    }

    public SaldoDeCajaWindow(SaldoDeCajaViewModel vm) : this()
    {
        DataContext = vm;
        vm.RequestClose += Close;
    }

    private void Cerrar_Click(object sender, RoutedEventArgs e) => ((SaldoDeCajaViewModel)DataContext).Cerrar();
}
