using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Avalonia.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using DriversPOSCommon;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Avalonia.ViewModels;

/// <summary>
/// Login screen: authenticates online (or offline against the last login), prepares the local
/// database, syncs and validates the configuration, then raises LoggedIn with the sucursal and
/// user the sell screen needs.
/// </summary>
public partial class LoginViewModel : ViewModelBase
{
    private readonly LoginService loginService = new LoginService();
    private readonly IContext context = SingletonPOS<Context>.Instance;
    private readonly ClientConfiguration clientConfiguration;

    [ObservableProperty]
    private string userName;

    [ObservableProperty]
    private string password;

    [ObservableProperty]
    [NotifyPropertyChangedFor(nameof(LoginButtonText))]
    private bool isBusy;

    [ObservableProperty]
    private string errorMessage;

    [ObservableProperty]
    private string statusMessage;

    public string LoginButtonText => IsBusy ? "Ingresando..." : "Ingresar";

    /// <summary>
    /// Asks for the credentials when the server cannot be reached; set by the view.
    /// </summary>
    public IOfflineLoginPrompt OfflineLoginPrompt { get; set; }

    public IContext Context => context;

    public ClientConfiguration ClientConfiguration => clientConfiguration;

    public long SucursalId { get; private set; }

    public long? UserId { get; private set; }

    public event Action LoggedIn;

    public LoginViewModel()
    {
        // Without a configuration nothing else is loaded and login reports it.
        if (!ConfigurationService.TryLoad(context, out clientConfiguration))
        {
            ErrorMessage = "No se encontró la configuración del POS.";
            return;
        }
        SingletonPOS<ClientConfiguration>.SetInstance(clientConfiguration);

        if (LoginCacheService.TryGetLastLogin(context, out LoginCacheService.LoginCacheEntry cachedLogin))
        {
            UserName = cachedLogin.UserName ?? string.Empty;
        }
    }

    [RelayCommand]
    private async Task LoginAsync()
    {
        if (clientConfiguration == null)
        {
            return;
        }

        IsBusy = true;
        ErrorMessage = null;
        StatusMessage = "Verificando usuario y password...";
        string user = UserName, pass = Password;
        try
        {
            var response = await loginService.AuthenticateAsync(user, pass, clientConfiguration, context, true, OfflineLoginPrompt);
            if (!response.result)
            {
                ErrorMessage = string.IsNullOrEmpty(response.error) ? "Usuario o contraseña incorrectos" : response.error;
                return;
            }

            // The database and sync work is blocking and runs off the UI thread.
            string error = await Task.Run(() => CompleteLogin(response, user, pass));
            if (error != null)
            {
                ErrorMessage = error;
                return;
            }
            LoggedIn?.Invoke();
        }
        catch (Exception ex)
        {
            Log.wl("[LoginViewModel.Login] userName=" + user, ex, context);
            ErrorMessage = "Error al autenticarse o al actualizar la base de datos. " + ex.Message;
        }
        finally
        {
            IsBusy = false;
            StatusMessage = null;
        }
    }

    /// <summary>
    /// The steps after a successful authentication; returns the error to show, or null.
    /// </summary>
    private string CompleteLogin(LoginResponse response, string user, string pass)
    {
        // Offline logins keep the previous token and take the user from the cache.
        if (!response.offline)
        {
            ServerConnectionManager.SetToken(response.token);
        }
        context.login = user;

        var identidad = UsuarioActualService.Resolver(response, () => JSonUtils.DeserializeObject<LoginInformation>(
            ServerConnectionManager.CallAuthenticatedRPC("/api/AccountApi/GetLoginInformation",
                new Dictionary<string, string> { { "schemaId", clientConfiguration.SchemaId.ToString() } },
                "GET", clientConfiguration, context).content as string), context);
        if (identidad.SchemaName == null)
        {
            return "No se pudo recuperar la información del usuario para el esquema configurado";
        }
        if (!response.offline)
        {
            LoginCacheService.SaveLastLogin(context, user, pass, identidad.UserId, identidad.SchemaName);
        }

        Inform("Verificando, creando o actualizando DB...");
        // Tables that were given new columns are brought in full by the sync.
        var forceSyncronize = DatabaseSchemaService.EnsureSchema(context);

        // An offline login skips the sync; only a permission error stops the login.
        if (!response.offline)
        {
            Inform("Sincronizando datos... ");
            var result = SincronizeManager.Sincronize(new StatusProgress(this), clientConfiguration, context, forceSyncronize);
            if (result.errors != null && result.errors.Any(e => e.Contains("permisos")))
            {
                return "No puede realizarse la sincronización por falta de permisos. Verifique que el usuario tenga el perfil POS";
            }
            Task.Run(() => ArticleImageService.SweepFotoIds(clientConfiguration, context));
        }

        Inform("Depurando órdenes de ayer...");
        new RepOrden(context, clientConfiguration).DeleteYesterdayInstances(context);

        List<string> errors = ConfigurationService.ValidateConfigurationWithDB(clientConfiguration, context);
        if (errors.Count > 0)
        {
            return string.Join(Environment.NewLine, errors);
        }

        SucursalId = SucursalService.GetSucursalId(context, clientConfiguration);
        UserId = identidad.UserId;
        return null;
    }

    private void Inform(string text)
    {
        Dispatcher.UIThread.Post(() => StatusMessage = text);
    }

    private sealed class StatusProgress : IProgress
    {
        private readonly LoginViewModel vm;

        public StatusProgress(LoginViewModel vm)
        {
            this.vm = vm;
        }

        public void InformProgress(string text, int percent)
        {
            if (!string.IsNullOrEmpty(text))
            {
                vm.Inform(text);
            }
        }
    }
}
