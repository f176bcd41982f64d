/*
 * Binds the window to a RetiroViewModel: the buttons only forward to Grabar or Cancelar, and the
 * window closes with the view model's result when it raises RequestClose.
 */
using Avalonia.Controls;
using Avalonia.Interactivity;
using CalmeFen.POS.Avalonia.ViewModels;

namespace CalmeFen.POS.Avalonia.Views;

/// <summary>
/// Ventana de Retiro: la cierra el RequestClose del view model.
/// </summary>
public partial class RetiroWindow : Window
{
    public RetiroWindow()
    {
        InitializeComponent();
    }

    public RetiroWindow(RetiroViewModel vm) : this()
    {
        DataContext = vm;
        vm.RequestClose += result => Close(result);
    }

    /// <summary>
    /// This needs the DataContext set through the second constructor.
    /// </summary>
    private void Grabar_Click(object sender, RoutedEventArgs e) => ((RetiroViewModel)DataContext).Grabar();

    private void Cancelar_Click(object sender, RoutedEventArgs e) => ((RetiroViewModel)DataContext).Cancelar();
}
