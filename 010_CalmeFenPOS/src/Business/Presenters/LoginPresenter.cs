/*
 * Runs the POS login screen. Initial loading reads key=value command-line arguments, loads the
 * client configuration and prefills the user name from the command line or the login cache; it
 * logs in automatically when both username and password are given. DoLogin authenticates on a
 * background task, online or offline, and on success DoLoginOK prepares the database before
 * LoginOk is marshalled to the UI thread. LoginOk fetches the user's login information, may switch
 * to a server-given host once, synchronizes, deletes yesterday's orders, validates the
 * configuration and opens the main window. The offline credential prompt is a modal window shown
 * through the dispatcher from that background work.
 */
using DriversPOSCommon;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.POS.Windows;
using CalmeFen.Libs;
using System;
using System.Collections.Generic;
using Microsoft.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace CalmeFen.POS.Business.Presenters
{
    /// <summary>
    /// Orquestador de login: delega autenticación (online/offline) e impresión a
    /// servicios reutilizables, y resuelve en la UI el prompt de credenciales
    /// offline mediante un Dispatcher.Invoke por ventana modal.
    /// </summary>
    public class LoginPresenter : Presenter
    {
        /// <summary>
        /// Performs the online or offline authentication that VerifyUserAndPassword waits on.
        /// </summary>
        private readonly LoginService loginService;
        /// <summary>
        /// Passed to the login service so that offline login can ask for credentials through a WPF
        /// modal window.
        /// </summary>
        private readonly IOfflineLoginPrompt offlineLoginPrompt;

        public LoginPresenter(ILoginView view) : base(view)
        {
            loginService = new LoginService();
            offlineLoginPrompt = new WpfOfflineLoginPrompt();
        }
        public ILoginView View
        {
            get { return (ILoginView)base.View; }
        }

        /// <summary>
        /// Command-line arguments keyed by the text before '='. It is filled in
        /// CargarDatosIniciales, and DoLogin later reads it to check for "skipSync".
        /// </summary>
        Dictionary<string, string> dicArgs;
        /// <summary>
        /// Guards against a redirect loop. LoginOk only switches to a new host while this is false,
        /// and once it switches, the next LoginOk run stops with an error if the host still
        /// differs.
        /// </summary>
        bool isRedirectingToNewHost;

        protected override void Traducir()
        {
            View.BotonIngresar.Text = CalmeFen.POS.App_GlobalResources.GlobalizationDictionary.Ingresar;
        }

        protected override void CargarDatosIniciales()
        {
            var argumentos = System.Environment.GetCommandLineArgs();

            // Each argument is split on '='. For example, "username=ana" maps "username" to "ana",
            // while "skipSync" or "a=b=c" map to null because the split does not give exactly two
            // parts. A repeated key makes ToDictionary throw.
            dicArgs = argumentos.Select(a => a.Split('='))
                .ToDictionary(a => a[0], a => { if (a.Length ==2) { return a[1]; } else { return null; } });

            if (dicArgs.ContainsKey("username"))
            {
                View.Usuario.Text = dicArgs["username"];
            }

            if (dicArgs.ContainsKey("password"))
            {
                View.Clave.Text = dicArgs["password"];
            }

            // Clears any busy state before the configuration check, so the config window or the
            // login form can be used.
            View.BusyIndicator.IsBusy = false;

            // If the configuration cannot be loaded, the config window is shown and tracking setup
            // and cache prefill are skipped.
            if (!General.LoadConfiguration())
            {
                View.ShowConfigWindow();
            }
            else
            {
                Tracker.Instance.SetContext(General.clientConfiguration.SchemaId, General.clientConfiguration.PuntoDeVentaId, DatabaseManager.Instance.GetDatabasePath(), General.clientConfiguration.EsVistaVendedor());
                Tracker.Instance.TrackIngreso($"Ingreso al POS({Version})");

                LoginCacheService.LoginCacheEntry cachedLogin;
                // The cached user name is used only when the command line supplied none. Focus
                // then moves to the password box, because the user name is already known.
                if (string.IsNullOrEmpty(View.Usuario.Text) &&
                    LoginCacheService.TryGetLastLogin(General.GetContext(), out cachedLogin))
                {
                    View.Usuario.Text = cachedLogin.UserName ?? string.Empty;
                    View.Clave.Focus();
                }

            }

            // An automatic login needs both keys. A key with no '=' still counts, and its value is
            // null.
            if (dicArgs.ContainsKey("username") && dicArgs.ContainsKey("password"))
            {
                DoLogin();
            }
        }

        // Aquí se ejecutan las acciones después de clickear el botón "Ingresar"
        public void DoLogin()
        {
            // Resets the redirect guard for a user-started login. The redirect path in LoginOk
            // sets it back to true right after calling this method.
            isRedirectingToNewHost = false;
            View.BusyIndicator.BeginBusy("Verificando usuario y password...");

            // The credentials are read on the calling thread, before the background task starts,
            // so the task never touches the text boxes for them.
            var userName = View.Usuario.Text;
            var password = View.Clave.Text;

            // Authentication and the database work in DoLoginOK run off the UI thread. The busy
            // indicator and error messages are driven from inside this task.
            Task.Run(() =>
            {
                try
                {
                    var response = VerifyUserAndPassword(userName, password);

                    // En login offline o con el argumento "skipSync" se omite la sincronización
                    bool skipSincro = response.offline || dicArgs.ContainsKey("skipSync");

                    if (response.result)
                    {
                        // Failure with no error text shows the generic wrong-credentials message,
                        // and any other failure shows the service's error. On success the busy
                        // indicator stays active, and LoginOk ends it later.
                        DoLoginOK(skipSincro);
                    }
                    else
                    {
                        View.BusyIndicator.EndBusy();
                        if (string.IsNullOrEmpty(response.error))
                        {
                            View.ShowError("Usuario o contraseña incorrectos");
                        }
                        else
                        {
                            View.ShowError(response.error);
                        }
                    }
                }
                catch (AggregateException aggr)
                {
                    View.BusyIndicator.EndBusy();
                    var inner = aggr.InnerException;
                    Log.wl($"[DoLogin] AggregateException during login: {inner?.Message}, userName={userName}", 2, General.GetContext(), false);
                    // Verificar si es un SqlException directamente o dentro del AggregateException
                    if (inner is SqlException sqlEx)
                    {
                        if (sqlEx.Number == 262) // CREATE DATABASE permission denied
                        {
                            General.ShowError("El login de SQL Server 'yiqipos' no tiene permisos suficientes para crear una nueva base. Otorgar al login yiqipos el rol 'dbcreator'. " + inner.Message);
                        }
                        else if (IsSqlServerConnectionError(sqlEx))
                        {
                            General.ShowError(GetSqlServerConnectionFriendlyMessage());
                        }
                        else
                        {
                            General.ShowError("Error al autenticarse o al actualizar la base de datos. " + inner.Message);
                        }
                    }
                    else
                    {
                        General.ShowError("Error al autenticarse o al actualizar la base de datos. " + inner.Message);
                    }
                }
                catch (Exception ex)
                {
                    Log.wl($"[DoLogin] Error during login: {ex.Message}, userName={userName}", 2, General.GetContext(), false);
                    View.BusyIndicator.EndBusy();
                    General.ShowError("Error al autenticarse o al actualizar la base de datos. " + ex.Message);
                }
            });
        }

        /// <summary>
        /// Treats the listed error numbers, or any of the listed message fragments, as a failure to
        /// reach the SQL Server instance. A null message counts as no match for the fragment
        /// checks.
        /// </summary>
        private static bool IsSqlServerConnectionError(SqlException sqlEx)
        {
            // Números de SqlException y textos asociados a fallas de conexión
            return sqlEx.Number == 26 ||
                   sqlEx.Number == -2 ||
                   sqlEx.Number == 2 ||
                   (sqlEx.Message?.Contains("provider: SQL Network Interfaces") == true ||
                    sqlEx.Message?.Contains("server was not found") == true ||
                    sqlEx.Message?.Contains("network-related") == true ||
                    sqlEx.Message?.Contains("Error Locating Server") == true);
        }

        /// <summary>
        /// User-facing text that suggests switching the engine to SQLite or checking the server
        /// name and instance.
        /// </summary>
        private static string GetSqlServerConnectionFriendlyMessage()
        {
            return "No se pudo conectar al servidor SQL Server configurado.\n\n" +
                   "Posiblemente la configuración del motor de base de datos está en 'SQL Server' pero no hay un servidor disponible.\n\n" +
                   "Si no estás usando SQL Server, accedé a la configuración del POS y cambiá el motor a 'SQLite' (recomendado para uso local).\n\n" +
                   "Si sí usás SQL Server, verificá que el servidor esté en línea y que el nombre/instancia sean correctos.";
        }

        private void DoLoginOK(bool skipSincro)
        {
            General.log("Verificando, creando o actualizando DB...", 0, 0, "DoLoginOK");
            // The returned list is later passed to General.Sincronize. LoginOk also checks it for
            // "CLIENTE_POS" to decide whether the background customer sync is forced.
            var forceSyncronize = General.VerifyCreateOrUpdateDB();

            // Invoke blocks this background thread until LoginOk returns on the UI thread. LoginOk
            // reads the text boxes there and then starts its own task.
            System.Windows.Application.Current.Dispatcher.Invoke(new Action<IList<string>, bool>(LoginOk), forceSyncronize, skipSincro);
        }

        /// <summary>
        /// Completa el login: obtiene la información del usuario y, si el servidor indica un host distinto
        /// al configurado, actualiza la configuración y reinicia el login (una sola vez, para no loopear).
        /// Luego sincroniza, depura las órdenes de ayer y abre la ventana principal.
        /// </summary>
        private void LoginOk(IList<string> forceSyncronize, bool skipSincro)
        {
            var username = View.Usuario.Text;
            var password = View.Clave.Text;
            // The context's login is set before context is captured, so every later call made with
            // it carries the user name.
            General.GetContext().login = username;
            var context = General.GetContext();

            View.BusyIndicator.InformProgress("Login exitoso...", 0);

            Task.Run(() =>
            {
                try
                {
                    var getLoginUserRequest = new Dictionary<string, string>
                    {
                        { "schemaId", General.SchemaId.ToString() }
                    };

                    // Server login information is fetched only for online logins. For offline
                    // logins, VerifyUserAndPassword has already filled General.loginInformation
                    // from the cache entry.
                    if (General.loginInformation == null || !General.loginInformation.offLineLogin)
                    {
                        var loginInformation = JSonUtils.DeserializeObject<LoginInformation>
                            (ServerConnectionManager.CallAuthenticatedRPC("/api/AccountApi/GetLoginInformation", getLoginUserRequest, "GET", General.clientConfiguration, context).content as string);

                        // Si el servidor indica otro host, se actualiza la configuración y se reinicia el login
                        if (!string.IsNullOrEmpty(loginInformation.host) && loginInformation.host != General.clientConfiguration.Host)
                        {
                            // Si ya redireccionamos, abortar para no loopear infinitamente
                            if (isRedirectingToNewHost)
                            {
                                View.BusyIndicator.EndBusy();
                                General.ShowError($"No se pudo redirigir al host {loginInformation.host}. Por favor, actualice la configuración manualmente.");
                                return;
                            }

                            isRedirectingToNewHost = true;

                            var newConfiguration = General.clientConfiguration;
                            newConfiguration.Host = loginInformation.host;
                            General.SaveConfiguration(newConfiguration);

                            // Re-ejecutar DoLogin (ahora con el nuevo host) en el dispatcher para que la UI y la sincronización se reinicien correctamente
                            System.Windows.Application.Current.Dispatcher.Invoke(() =>
                            {
                                DoLogin();
                                isRedirectingToNewHost = true;
                            });
                            return;
                        }

                        // Stored before the schemaName check, so a failed check still leaves this
                        // object in place.
                        General.loginInformation = loginInformation;

                        if (General.loginInformation.schemaName == null)
                        {
                            View.BusyIndicator.EndBusy();
                            General.ShowError("No se pudo recuperar la información del usuario para el esquema configurado");
                            return;
                        }

                        // Guardar cache siempre, incluso si skipSincro está activo
                        LoginCacheService.SaveLastLogin(
                            General.GetContext(),
                            username,
                            password,
                            General.loginInformation.userId,
                            General.loginInformation.schemaName);
                    }

                    View.BusyIndicator.InformProgress($"¡Bienvenido {General.loginInformation.userName}!", 0);
                    // Holds the welcome message on screen for one second before the progress text
                    // changes.
                    System.Threading.Thread.Sleep(1000);

                    View.BusyIndicator.InformProgress("Sincronizando datos... ", 0);

                    // Descargar logo
                    General.DownLoadLogo();

                    if (!skipSincro)
                    {
                        // Se usa la vista como IProgress si lo implementa; si no, el indicador de ocupado
                        var progress = View as IProgress ?? View.BusyIndicator;
                        // Only errors that mention "permisos" stop the login. Other
                        // synchronization errors are ignored, and the flow goes on to the order
                        // cleanup.
                        var result = General.Sincronize(progress, forceSyncronize);

                        if (result.errors != null)
                        {
                            if (result.errors.Any(e => e.Contains("permisos")))
                            {
                                View.BusyIndicator.EndBusy();
                                General.ShowError("No puede realizarse la sincronización por falta de permisos. Verifique que el usuario tenga el perfil POS");
                                return;
                            }
                        }
                    }

                    View.BusyIndicator.InformProgress("Depurando órdenes de ayer...", 0);
                    // Runs whether or not synchronization was skipped.
                    new RepOrden(General.GetContext(), General.clientConfiguration).DeleteYesterdayInstances(General.GetContext());

                    View.BusyIndicator.EndBusy();

                    // Validar configuración de la base recien descargada
                    var configurationValidationResult = CalmeFen.POS.Helpers.HelperConfiguration.ValidateConfigurationWithDB(General.clientConfiguration, General.GetContext());
                    // Any validation message stops the login with the messages shown, and the main
                    // window is not opened.
                    if (configurationValidationResult.Count > 0)
                    {
                        General.ShowError(configurationValidationResult);
                    }
                    else
                    {
                        View.ShowMainWindow();

                        // Descargar clientes en background para no bloquear el login
                        Task.Run(() =>
                        {
                            try
                            {
                                // MainWindow is read on the UI thread. If there is no application,
                                // or the main window is not a SellWindow, progress falls back to
                                // NoProgress.
                                var sellWindow = System.Windows.Application.Current?.Dispatcher.Invoke(() =>
                                    System.Windows.Application.Current.MainWindow as SellWindow);
                                IProgress progress = sellWindow?.CreateBackgroundCustomerSyncProgress()
                                    ?? new NoProgress();
                                General.SincronizarClientes(
                                    progress,
                                    forceSyncronize != null && forceSyncronize.Contains("CLIENTE_POS"));
                            }
                            catch (Exception ex)
                            {
                                // Failures of the background customer sync are only logged,
                                // because the main window is already open.
                                Log.wl("[LoginPresenter.LoginOk] Background CLIENTE_POS sync", ex, General.GetContext());
                            }
                        });
                    }
                }
                catch (Exception ex)
                {
                    View.BusyIndicator.EndBusy();
                    General.ShowError(ex);
                }
            });
        }

        /// <summary>
        /// Blocks the calling background thread until the async authentication completes. It then
        /// records the session: the token for online logins, or user details from the cache entry
        /// for offline ones.
        /// </summary>
        private LoginResponse VerifyUserAndPassword(string username, string password)
        {
            var context = General.GetContext();

            var response = loginService.AuthenticateAsync(
                username,
                password,
                General.clientConfiguration,
                context,
                allowOfflineLogin: true,
                offlineLoginPrompt: offlineLoginPrompt).GetAwaiter().GetResult();

            if (response.result && !response.offline)
            {
                ServerConnectionManager.SetToken(response.token);
            }
            else if (response.result && response.offline && response.cacheEntry != null)
            {
                // Keeps an existing LoginInformation and overwrites its fields. The user id
                // changes only when the cache entry has one, so otherwise the previous id remains.
                General.loginInformation = General.loginInformation ?? new LoginInformation();
                General.loginInformation.offLineLogin = true;
                General.loginInformation.userName = response.cacheEntry.UserName;
                if (response.cacheEntry.UserId.HasValue)
                {
                    General.loginInformation.userId = response.cacheEntry.UserId.Value;
                }
                General.loginInformation.schemaName = response.cacheEntry.SchemaName;
            }

            return response;
        }

        protected override void CargarModelDesdeView()
        {
        }

        protected override void CargarViewDesdeModel()
        {
        }

        /// <summary>
        /// Adapter WPF: muestra la ventana modal `PasswordPopup` adaptado al
        /// contrato framework-agnóstico del core. Se invoca desde un hilo en
        /// background dentro del `LoginPresenter.DoLogin.Task.Run`.
        /// </summary>
        private class WpfOfflineLoginPrompt : IOfflineLoginPrompt
        {
            /// <summary>
            /// Dispatcher.Invoke runs synchronously, so the dialog has already closed and the task
            /// is completed by the time it is returned.
            /// </summary>
            public Task<OfflineLoginPromptResult> RequestCredentialsAsync(OfflineLoginPromptRequest request, System.Threading.CancellationToken cancellationToken)
            {
                var tcs = new TaskCompletionSource<OfflineLoginPromptResult>();

                System.Windows.Application.Current.Dispatcher.Invoke(() =>
                {
                    var passwordPopup = new PasswordPopup(request?.Title ?? string.Empty, request?.Message ?? string.Empty)
                    {
                        Owner = System.Windows.Application.Current?.MainWindow
                    };
                    // ShowDialog blocks the UI-thread callback until the popup closes, and only
                    // then are cancelar and the typed credentials read.
                    passwordPopup.ShowDialog();

                    if (passwordPopup.cancelar)
                    {
                        tcs.TrySetResult(new OfflineLoginPromptResult { Cancelled = true });
                        return;
                    }

                    tcs.TrySetResult(new OfflineLoginPromptResult
                    {
                        Cancelled = false,
                        UserName = passwordPopup.userName,
                        Password = passwordPopup.password
                    });
                });

                return tcs.Task;
            }
        }

        /// <summary>
        /// Esta propiedad llena la propiedad Content de el box que dice la version del software,
        /// la version de el assembly.
        /// </summary>
        public string Version
        {
            get
            {
                // Version of the executing assembly in its four-part ToString form, shown in the
                // version box and in the login tracking event.
                return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            }
        }
    }
}
