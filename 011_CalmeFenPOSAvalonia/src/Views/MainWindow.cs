using Avalonia.Controls;
using CalmeFen.POS.Avalonia.ViewModels;

namespace CalmeFen.POS.Avalonia.Views;

/// <summary>
/// The shell: shows the login and, once logged in, the sell screen.
/// </summary>
public class MainWindow : Window
{
    public MainWindow()
    {
        Title = "CalmeFen POS";
        Width = 1280;
        Height = 720;
        WindowState = WindowState.Maximized;
        var login = new LoginViewModel();
        login.LoggedIn += () => ShowSellView(login);
        Content = new LoginView { DataContext = login };
    }

    private void ShowSellView(LoginViewModel login)
    {
        var sellView = new SellView();
        var vm = new SellViewModel(login.Context, login.ClientConfiguration, login.SucursalId) { CurrentUserId = login.UserId };
        vm.Interaction = new SellInteraction(sellView.Dialogs, login.Context, login.ClientConfiguration);
        // The first order was made before the user was known; a new one preselects the user's seller.
        vm.NuevaOrden();
        sellView.DataContext = vm;
        Content = sellView;
    }
}
