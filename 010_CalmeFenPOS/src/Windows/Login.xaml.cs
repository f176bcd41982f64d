/*
 * Login window that serves as the view for LoginPresenter. The presenter reads and drives its
 * controls through wrappers that are created on first access. A login click first checks the local
 * database path and then hands off to the presenter. The window then swaps the application's main
 * window for the sale window, or for the config window after an admin prompt. The static
 * VerifyUserAndPassword runs LoginService authentication synchronously, can ask for offline
 * credentials through a nested dialog adapter, and records the session. Sync progress callbacks
 * share the syncStarted flag: the first BeginEntity of a sync clears and shows the overlay, and an
 * empty InformProgress call hides it and resets the flag.
 */
using System;
using System.Security;
using System.Threading;
using System.Windows.Forms;
using Telerik.Windows.Controls;
using CalmeFen.POS.Business.Interfaces.IViews;
using CalmeFen.POS.Business.Presenters;
using CalmeFen.POS.ControlWrappers;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using DriversPOSCommon;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for Login.xaml
    /// </summary>
    /// 
    public partial class Login : BasePOSWindow, ILoginView, IProgressSincro
    {
        /// <summary>
        /// These wrapper fields stay null until their property is first read; LazyInitializer then
        /// stores one instance, so the presenter gets the same wrapper on every read.
        /// </summary>
        TextBoxWrapper textUsurio;
        PasswordBoxWrapper textClave;
        ButtonWrapper botonIngresar;
        RadBusyIndicatorWrapper busyIndicator;

        private const string K_ADMIN_PASSWORD = "ADMIN_PASSWORD_PLACEHOLDER";

        // Indica si ya comenzó una sincronización, para resetear la barra entre syncs.
        private bool syncStarted = false;

        public Login() : base()
        {
            InitializeComponent();
            // The presenter is created only after InitializeComponent, because every view property
            // wraps a control from the XAML that must already exist when InitializeView runs.
            Presenter = new LoginPresenter(this);

            Presenter.InitializeView();
        }

        /// <summary>
        /// Hides the base Presenter with a typed one that stores into the base property, so both
        /// share one instance. The cast throws if the base holds a presenter of another type.
        /// </summary>
        public new LoginPresenter Presenter
        {
            get { return (LoginPresenter)base.Presenter; }
            set { base.Presenter = value; }
        }

        /// <summary>
        /// Username
        /// </summary>
        public ITextBox Usuario
        {
            get { return LazyInitializer.EnsureInitialized(ref textUsurio, () => new TextBoxWrapper(txtUser)); }
        }

        /// <summary>
        /// Password
        /// </summary>
        public ITextBox Clave
        {
            // The password box is exposed through the same ITextBox interface as the user name,
            // with PasswordBoxWrapper doing the adapting.
            get { return LazyInitializer.EnsureInitialized(ref textClave, () => new PasswordBoxWrapper(txtPassword)); }
        }

        /// <summary>
        /// Busy Indicator
        /// </summary>
        public IBusyIndicator BusyIndicator
        {
            get { return LazyInitializer.EnsureInitialized(ref busyIndicator, () => new RadBusyIndicatorWrapper(radBusyIndicator)); }
        }

        public IButton BotonIngresar
        { 
            get { return LazyInitializer.EnsureInitialized(ref botonIngresar, () => new ButtonWrapper(butLogin)); }
        }

        public void ShowConfigWindow()
        {
            ConfigWindow configWindow = new ConfigWindow();
            // MainWindow is reassigned before this window closes, so the closed login window is no
            // longer the application's main window, and the config window is shown last.
            System.Windows.Application.Current.MainWindow = configWindow;
            this.Close();
			configWindow.Show();
        }

        private void butLogin_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Verifica la ruta de la base de datos local antes de acceder a ella.
            if (!HelperConfiguration.CheckDbPath(General.clientConfiguration))
            {
                System.Windows.MessageBox.Show(
                    "La ruta de la base de datos local es incorrecta " +
                    $"(DatabasePath = {General.clientConfiguration.DatabasePath}).");
                return;
            }

            Presenter.DoLogin();
        }

        public void ShowMainWindow()
        {
            // Dispatcher.Invoke marshals the swap onto the UI thread, so this can be called from a
            // background thread. On the UI thread it runs synchronously.
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                System.Windows.Window sellWindow = new SellWindow();
                System.Windows.Application.Current.MainWindow = sellWindow;
                this.Close();
                sellWindow.Show();
            });
        }

        /// <summary>
        /// Blocks the caller with GetAwaiter().GetResult() until LoginService finishes. The offline
        /// prompt is built only when tryOfflineLogin is true, and the call cannot be cancelled. The
        /// response is returned whether or not it succeeded; on failure no session state is
        /// touched.
        /// </summary>
        internal static LoginResponse VerifyUserAndPassword(
            string username, string password,
            System.Windows.Window owner, bool tryOfflineLogin)
        {
            var service = new LoginService();
            var offlinePrompt = tryOfflineLogin ? new WindowOfflineLoginPrompt(owner) : null;

            LoginResponse response = service.AuthenticateAsync(
                    username, password,
                    General.clientConfiguration,
                    General.GetContext(),
                    tryOfflineLogin,
                    offlinePrompt,
                    System.Threading.CancellationToken.None)
                .GetAwaiter()
                .GetResult();

            // An online success stores the server token. An offline success with a cache entry
            // creates General.loginInformation if it is null and fills it from the cache. userId
            // is overwritten only when the cache holds one; otherwise the previous value stays.
            if (response.result && !response.offline)
            {
                CalmeFen.POS.Core.ServerConnectionManager.SetToken(response.token);
            }
            else if (response.result && response.offline && response.cacheEntry != null)
            {
                General.loginInformation = General.loginInformation ?? new CalmeFen.Interfaces.LoginInformation();
                General.loginInformation.offLineLogin = true;
                General.loginInformation.userName = response.cacheEntry.UserName;
                if (response.cacheEntry.UserId.HasValue)
                    General.loginInformation.userId = response.cacheEntry.UserId.Value;
                General.loginInformation.schemaName = response.cacheEntry.SchemaName;
            }

            // Only when the owner is a Login window and a cache entry exists are the boxes
            // refilled from that entry, through the window's dispatcher.
            if (response.result && owner is Login lw && response.cacheEntry != null)
            {
                lw.Dispatcher.Invoke(() =>
                {
                    lw.txtUser.Text = response.cacheEntry.UserName;
                    lw.txtPassword.Password = response.cacheEntry.Password;
                });
            }

            return response;
        }

        private void butConfig_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // RadWindow.Prompt reports its result through the callback, so the config window opens
            // from OnClosedPasswordAdmin and not here.
            RadWindow.Prompt($"Contraseña de administrador",  OnClosedPasswordAdmin);
        }

        private void OnClosedPasswordAdmin(object sender, WindowClosedEventArgs e)
        {
            // An exact, case-sensitive match against K_ADMIN_PASSWORD opens the config window; any
            // other result leaves the login window as it is.
            if (e.PromptResult == K_ADMIN_PASSWORD)
            {
                ShowConfigWindow();
            }
        }

        private void txtPassword_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Reads the live keyboard state through WinForms on each key down in the password box.
            // Hidden, unlike Collapsed, keeps the label's layout space.
            if (Control.IsKeyLocked(Keys.CapsLock))
            {
                lblCapsLock.Visibility = System.Windows.Visibility.Visible;
            }
            else
            {
                lblCapsLock.Visibility = System.Windows.Visibility.Hidden;
            }
        }

        /// <summary>
        /// Adapts LoginService's offline credential request to the modal PasswordPopup, owned by
        /// the given window.
        /// </summary>
        private class WindowOfflineLoginPrompt : IOfflineLoginPrompt
        {
            private readonly System.Windows.Window owner;

            public WindowOfflineLoginPrompt(System.Windows.Window owner)
            {
                this.owner = owner;
            }

            public System.Threading.Tasks.Task<OfflineLoginPromptResult> RequestCredentialsAsync(OfflineLoginPromptRequest request, System.Threading.CancellationToken cancellationToken)
            {
                // The popup runs modally inside Dispatcher.Invoke, so the task is completed before
                // it is returned. The cancellation token is never observed.
                var tcs = new System.Threading.Tasks.TaskCompletionSource<OfflineLoginPromptResult>();

                System.Windows.Application.Current.Dispatcher.Invoke(() =>
                {
                    // A null request, title or message becomes an empty string, so the popup
                    // always receives non-null texts.
                    var popup = new CalmeFen.POS.Windows.PasswordPopup(request?.Title ?? string.Empty, request?.Message ?? string.Empty)
                    {
                        Owner = owner
                    };

                    popup.ShowDialog();

                    // The popup's cancel button yields Cancelled = true and no credentials.
                    // Otherwise the user name and password come back as the popup stored them,
                    // with single quotes removed.
                    if (popup.cancelar)
                    {
                        tcs.TrySetResult(new OfflineLoginPromptResult
                        {
                            Cancelled = true
                        });
                        return;
                    }

                    tcs.TrySetResult(new OfflineLoginPromptResult
                    {
                        Cancelled = false,
                        UserName = popup.userName,
                        Password = popup.password
                    });
                });

                return tcs.Task;
            }
        }

        /// <summary>IProgress – updates the busy indicator; hides the bar when text is empty and percent is 0.</summary>
        public void InformProgress(string text, int percent)
        {
            // Text and value are always updated. Only the pair of 0 percent and empty or null text
            // ends the display: ("", 0) hides the overlay, stops the indicator and clears
            // syncStarted, while ("", 5) just sets the value.
            Dispatcher.Invoke(() =>
            {
                radBusyIndicator.BusyContent    = text;
                radBusyIndicator.ProgressValue  = percent;
                if (percent == 0 && string.IsNullOrEmpty(text))
                {
                    syncProgressOverlay.Visibility = System.Windows.Visibility.Hidden;
                    radBusyIndicator.IsBusy         = false;
                    syncStarted                     = false;
                }
            });
        }

        /// <summary>IProgressSincro – called before syncing an entity.</summary>
        public void BeginEntity(string entityName)
        {
            // The first call after a reset clears the progress control and shows the overlay and
            // busy indicator. Later calls in the same sync only add the entity.
            Dispatcher.Invoke(() =>
            {
                // Resetea la barra al comenzar la primera tabla de cada sincronización.
                if (!syncStarted)
                {
                    syncProgressControl.Clear();
                    syncStarted = true;
                    syncProgressOverlay.Visibility = System.Windows.Visibility.Visible;
                    radBusyIndicator.IsBusy        = true;
                }
                syncProgressControl.BeginEntity(entityName);
            });
        }

        /// <summary>IProgressSincro – called repeatedly while syncing an entity.</summary>
        public void UpdateEntityProgress(string entityName, long totalProcessed, long totalRemote, int percent)
        {
            // Invoke blocks the syncing thread until the UI has applied each update.
            Dispatcher.Invoke(() =>
            {
                syncProgressControl.UpdateEntity(entityName, totalProcessed, totalRemote, percent);
            });
        }

        /// <summary>IProgressSincro – called when an entity has finished syncing.</summary>
        public void CompleteEntity(string entityName)
        {
            Dispatcher.Invoke(() =>
            {
                syncProgressControl.CompleteEntity(entityName);
            });
        }

        #region IView Members
        
        /// <summary>
        /// The explicit interface member lets the presenter close the window through IView by
        /// forwarding to Window.Close.
        /// </summary>
        void IView.Close()
        {
            this.Close();
        }

        #endregion

        private void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // Appends the presenter's version to whatever content the label already has in the
            // XAML.
            lblVersion.Content += Presenter.Version;
        }
    }
}
