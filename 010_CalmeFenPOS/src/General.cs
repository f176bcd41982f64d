using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Windows.Controls;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using DriversPOSCommon;
using Telerik.Windows.Controls;

namespace CalmeFen.POS
{
    /// <summary>
    /// What the WPF screens reach of the POS core: the shared context and client configuration,
    /// the core services they call, the logged-in user, and the application-wide messages and
    /// status log.
    /// </summary>
    public static class General
    {
        public const double K_DEFAULT_FONT_SIZE = 14;
        // Rows the product search brings at most.
        public const int K_MAX_PRODUCT_COUNT = 300;

        public delegate void LogStatusHandler(string text, int level, int progress);

        /// <summary>
        /// Raised by log, on the thread that logs.
        /// </summary>
        public static event LogStatusHandler LogStatus;

        /// <summary>
        /// The user of this session, from the server or, offline, from the login cache.
        /// </summary>
        public static LoginInformation loginInformation;

        #region Context and configuration

        public static Context GetContext()
        {
            return SingletonPOS<Context>.Instance;
        }

        /// <summary>
        /// The new context becomes the shared one.
        /// </summary>
        public static Context CreateContext(string rootPath)
        {
            return new Context(rootPath);
        }

        public static ClientConfiguration clientConfiguration
        {
            get { return SingletonPOS<ClientConfiguration>.Instance; }
        }

        public static long SchemaId
        {
            get { return clientConfiguration.SchemaId; }
        }

        /// <summary>
        /// Loads the saved configuration and makes it the shared one, with the database engine and
        /// connection string the core reads; false when there is none yet.
        /// </summary>
        public static bool LoadConfiguration()
        {
            ClientConfiguration configuration;
            if (!ConfigurationService.TryLoad(GetContext(), out configuration) || configuration == null)
                return false;

            SingletonPOS<ClientConfiguration>.SetInstance(configuration);
            GetContext().schemaId = configuration.SchemaId;
            CalmeFen.Libs.Application.SetSettings(new CalmeFenAppSettings
            {
                DbEngine = configuration.DbEngine,
                MetaConnectionString = ConfigurationManager.AppSettings["ConnectionString"],
            });
            SucursalService.Reset();
            DatabaseManager.ResetInstance();
            return true;
        }

        /// <summary>
        /// Validates and saves; the configuration becomes the shared one only when the returned list
        /// of errors is empty, and is then loaded as at start, so a first configuration also sets
        /// the database engine before anything reaches the database.
        /// </summary>
        public static List<string> SaveConfiguration(ClientConfiguration configuration)
        {
            List<string> errors = ConfigurationService.Save(configuration, GetContext(), GetContext().MapPath(""));
            if (errors.Count == 0)
                LoadConfiguration();
            return errors;
        }

        public static long? SaveUltimoNumero(long ultimoNumero, long? puntoDeVentaId, long? tipoFacturaId)
        {
            return CajaOperationsService.SaveUltimoNumero(GetContext(), ultimoNumero, puntoDeVentaId, tipoFacturaId);
        }

        public static long GetSucursalId()
        {
            return SucursalService.GetSucursalId(GetContext(), clientConfiguration);
        }

        public static TipoDeDocumentoModel GetTipoDocumentoAFIPFromId(long? tipoDocumentoId)
        {
            return AfipLookupService.GetTipoDocumentoAFIPFromId(GetContext(), tipoDocumentoId);
        }

        #endregion

        #region Core jobs

        /// <summary>
        /// Runs the driver program for the ticket and returns what it answered.
        /// </summary>
        public static DriverResponse PrintTicket(string driver, Ticket ticket, IProgress progress, string driverPath)
        {
            return HelperTicketPrinting.PrintViaExternalDriver(driver, ticket, progress, driverPath, AppFolder(), GetContext());
        }

        /// <summary>
        /// Creates the missing tables and columns of the local database; returns the entities
        /// whose columns were added, which the next sync brings in full.
        /// </summary>
        public static IList<string> VerifyCreateOrUpdateDB()
        {
            return DatabaseSchemaService.EnsureSchema(GetContext());
        }

        public static SincronizeResult Sincronize(IProgress progress, IList<string> forceSyncronize = null)
        {
            return SincronizeManager.Sincronize(progress, clientConfiguration, GetContext(), forceSyncronize);
        }

        public static void SincronizarClientes(IProgress progress, bool force)
        {
            SincronizeManager.SincronizarClientes(progress, clientConfiguration, GetContext(), force);
        }

        public static void SincronizarProductos(IProgress progress)
        {
            SincronizeManager.SincronizarProductos(progress, clientConfiguration, GetContext());
        }

        /// <summary>
        /// Saves the point of sale's logo from the server as logo.png in the local folder. A logo
        /// that cannot be had is logged and does not stop the login.
        /// </summary>
        public static void DownLoadLogo()
        {
            try
            {
                byte[] logo = ServerConnectionManager.DownloadAuthenticatedBinary(
                    "/api/public/PUNTO_VENTA/file?attributeName=LOGO&instanceId=" + clientConfiguration.PuntoDeVentaId + "&schemaId=" + SchemaId,
                    clientConfiguration);
                File.WriteAllBytes(GetContext().MapPath("logo.png"), logo);
            }
            catch (Exception ex)
            {
                Log.wl("[General.DownLoadLogo]", ex, GetContext());
            }
        }

        #endregion

        #region Local folder

        /// <summary>
        /// The POS's own folder (configuration, caches, logs, database), created when missing.
        /// </summary>
        public static string CheckOrCreateLocalFolder()
        {
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CalmeFen", "POS");
            Directory.CreateDirectory(folder);
            return folder;
        }

        /// <summary>
        /// A client configuration shipped next to the program (client_configuration.json) is
        /// copied to the local folder when there is none there yet; Login then loads it.
        /// </summary>
        public static void CopyFilesToLocalFolder(string folder)
        {
            string shipped = Path.Combine(AppFolder(), "client_configuration.json");
            string configurationFile = FileSystemManager.GetCacheFileName(ConfigurationService.CacheKey, GetContext());
            if (File.Exists(shipped) && !File.Exists(configurationFile))
            {
                File.Copy(shipped, configurationFile);
            }
        }

        private static string AppFolder()
        {
            return AppDomain.CurrentDomain.BaseDirectory;
        }

        #endregion

        #region Messages and log

        public static void ShowError(Exception exception)
        {
            Log.wl("[General.ShowError]", exception, GetContext());
            ShowMessage(exception.Message, "Error");
        }

        public static void ShowError(string mensaje)
        {
            ShowMessage(mensaje, "Error");
        }

        public static void ShowError(List<string> mensajes)
        {
            ShowMessage(string.Join(Environment.NewLine, mensajes), "Error");
        }

        public static void ShowAlert(string mensaje)
        {
            ShowMessage(mensaje, "Alerta");
        }

        /// <summary>
        /// Shown over the main window; callable from any thread, it returns once the dialog
        /// closes.
        /// </summary>
        private static void ShowMessage(string message, string title)
        {
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                RadWindow.Alert(new DialogParameters()
                {
                    Header = title,
                    Content = new TextBlock() { Text = message, TextWrapping = System.Windows.TextWrapping.Wrap, Width = 250 },
                    Owner = System.Windows.Application.Current.MainWindow,
                });
            });
        }

        /// <summary>
        /// Writes the line to the log and hands it to the LogStatus listeners.
        /// </summary>
        public static void log(string text, int level = 0, int progress = 0, string origin = null)
        {
            Log.wl(string.IsNullOrEmpty(origin) ? text : "[" + origin + "] " + text, level, GetContext(), false);
            LogStatus?.Invoke(text, level, progress);
        }

        #endregion
    }
}
