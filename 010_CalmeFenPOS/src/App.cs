/*
 * WPF application entry point that sets up the process before any window is used. At startup it
 * fixes the culture to es-AR, initializes a tracker and, outside debug builds, stops if another
 * instance is running unless the first argument is "allowMultiInstances". It then sets a UI font
 * size and encryption flags, prepares a local folder with a logs subfolder and makes it the
 * current directory. Next it logs the storage paths, tries to load the client configuration and
 * copies files into that folder. Unhandled dispatcher exceptions are logged and shown to the user
 * instead of ending the process.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using CalmeFen.POS;
using CalmeFen.POS.Business;
using CalmeFen.POS.Core;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.Libs;
using Log = CalmeFen.Libs.Log;

namespace CalmeFen.POS
{
    public partial class App : System.Windows.Application
    {
        /// <summary>
        /// Keeps the named mutex for the life of the process so later instances find it already
        /// created; it is set to null when another process owns it.
        /// </summary>
        private System.Threading.Mutex _instanceMutex;

        private void App_DispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            PosLogEntry.WriteToLog("UnhandledException", e.Exception, General.GetContext(), 0);
            // Marking the exception handled keeps the application running after it is logged and
            // shown.
            e.Handled = true;
            General.ShowError(e.Exception);
        }

        public App()
        {
            DispatcherUnhandledException += App_DispatcherUnhandledException;
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);

            // Number and date formatting follows es-AR on this thread and, through
            // DefaultThreadCurrentCulture, on threads created later.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-AR");
            System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("es-AR");
            System.Globalization.CultureInfo.DefaultThreadCurrentCulture = new System.Globalization.CultureInfo("es-AR");

            Tracker.Instance.Init(new ScreenCatcher(), CalmeFen.Libs.Application.IsDebug());

            if (!CalmeFen.Libs.Application.IsDebug()) {
                if (e.Args.Count() <= 0 || e.Args[0] != "allowMultiInstances") {
                    bool createdNew;
                    // The Global\ prefix makes the name visible across sessions; createdNew is
                    // false when another process already holds it.
                    _instanceMutex = new System.Threading.Mutex(true, @"Global\ControlPanel", out createdNew);
                    if (!createdNew) {
                        _instanceMutex = null;
                        MessageBox.Show("Ya hay una instancia de 'CalmeFen Pos' ejecutandose.");
                        // Shutdown is requested, and the return skips the remaining startup steps.
                        System.Windows.Application.Current.Shutdown();
                        return;
                    }
                }
            }

            Telerik.Windows.Controls.FluentPalette.Palette.FontSize = General.K_DEFAULT_FONT_SIZE;

            CheckOCXs();

            // These flags are set before any folder, log or configuration work below.
            CalmeFen.Libs.Application.encripted = true;
            Log.OutputConsole = false;
            FileSystemManager.encripted = true;

            // The current directory moves to the local folder before the context and configuration
            // are created, so relative paths resolve there. schemaId is filled only when the
            // configuration loads and clientConfiguration is non-null. Otherwise the database path
            // waits for login.
            string appFolderForLog = General.CheckOrCreateLocalFolder();             string logsFolderForLog = System.IO.Path.Combine(appFolderForLog, "logs");             string contextRootForLog = appFolderForLog;             System.IO.Directory.CreateDirectory(logsFolderForLog);             System.IO.Directory.SetCurrentDirectory(appFolderForLog);             CalmeFen.Interfaces.IContext startupContext = General.CreateContext(appFolderForLog);             Log.wl("[App.OnStartup] Local storage initialized: LocalAppFolder=" + appFolderForLog +                    "; ContextRoot=" + contextRootForLog +                    "; CurrentDirectory=" + System.IO.Directory.GetCurrentDirectory() +                    "; BaseDirectory=" + System.AppDomain.CurrentDomain.BaseDirectory +                    "; ExpectedLogsFolder=" + logsFolderForLog, 1, startupContext, false);             if (General.LoadConfiguration() && General.clientConfiguration != null) {                 startupContext.schemaId = (long)SingletonPOS<CalmeFen.POS.Model.ClientConfiguration>.Instance.SchemaId;                 Log.wl("[App.OnStartup] Effective storage paths: DatabasePath=" + DatabaseManager.Instance.GetDatabasePath() +                        "; CurrentDirectory=" + System.IO.Directory.GetCurrentDirectory() +                        "; LogsFolder=" + logsFolderForLog, 1, startupContext, false);             } else {                 Log.wl("[App.OnStartup] Client configuration not loaded yet; database path deferred until login/configuration. CurrentDirectory=" +                        System.IO.Directory.GetCurrentDirectory() + "; LogsFolder=" + logsFolderForLog, 1, startupContext, false);             }             General.CopyFilesToLocalFolder(appFolderForLog);
        }

        private void CheckOCXs()
        {
        }
    }
}
