/*
 * Lets the login screen ask the user for credentials during an offline login. When the view's data
 * context becomes a LoginViewModel, the view gives it a prompt built on the Dialogs host. That
 * prompt shows a credential dialog on the UI thread and turns the dialog's answer into a prompt
 * result.
 */
using System.Threading;
using System.Threading.Tasks;
using Avalonia.Controls;
using Avalonia.Threading;
using CalmeFen.POS.Avalonia.ViewModels;
using CalmeFen.POS.Avalonia.Views.Dialogs;
using CalmeFen.POS.Core.Services;

namespace CalmeFen.POS.Avalonia.Views;

/// <summary>Adjunta el dialog-host del login al prompt de credenciales offline.</summary>
public partial class LoginView : UserControl
{
    public LoginView()
    {
        InitializeComponent();
        // Runs on every data context change, so each new LoginViewModel gets its own prompt; other
        // data contexts are ignored.
        DataContextChanged += (_, _) =>
        {
            if (DataContext is LoginViewModel vm)
                vm.OfflineLoginPrompt = new AvaloniaOfflineLoginPrompt(Dialogs);
        };
    }

    /// <summary>
    /// IOfflineLoginPrompt sobre el dialog-host del login (contenido cargado via CredentialContent).
    /// </summary>
    private sealed class AvaloniaOfflineLoginPrompt : IOfflineLoginPrompt
    {
        private readonly DialogHost dialogs;

        public AvaloniaOfflineLoginPrompt(DialogHost dialogs) => this.dialogs = dialogs;

        public async Task<OfflineLoginPromptResult> RequestCredentialsAsync(
            OfflineLoginPromptRequest request, CancellationToken cancellationToken)
        {
            // Dialog work runs on the UI thread because the dialog host is a control.
            CredentialResult? result = await Dispatcher.UIThread.InvokeAsync(() =>
            {
                // A null request or a null message shows as an empty message.
                CredentialContent content = new(request?.Message ?? string.Empty);
                return dialogs.ShowAsync<CredentialResult>(content);
            });

            // A null dialog result is reported as Cancelled, with no user name or password set.
            return result is not null
                ? new OfflineLoginPromptResult { UserName = result.User, Password = result.Password }
                : new OfflineLoginPromptResult { Cancelled = true };
        }
    }
}
