/*
 * Reports telemetry to App Center through one shared instance. Init starts the Analytics and
 * Crashes services. SetContext sets the user id attached to reports, plus the database path and
 * seller-view flag used later. The Track methods then send events or errors. Each error report
 * carries a GIF screenshot from the injected screen catcher and, outside the seller view, a zip of
 * the database file; if gathering either one fails, the failure becomes a text property on the
 * same report instead of stopping it.
 */
using Microsoft.AppCenter;
using Microsoft.AppCenter.Analytics;
using Microsoft.AppCenter.Crashes;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Threading;
using CalmeFen.POS.Business.Interfaces;

namespace CalmeFen.POS.Business
{
    /// <summary>
    /// Tracker siempre se encuentra inicializado,
    /// Puede cambiar con posterioridad el contexto utilizando SetContext() y especificando
    /// en los parámetros el ID del Schema y ID del punto de venta de este cliente.
    /// Estos ID estàn en la configuracion de Core.Settings y Settings.Instance.ClientConfiguration
    /// </summary>
    public class Tracker
    {
        static Tracker instance;

        public static Tracker Instance
        {
            get
            {
                // EnsureInitialized stores a single Tracker in the static field. Under a race the
                // factory may run more than once, but every caller gets the one stored instance.
                return LazyInitializer.EnsureInitialized(ref instance, () => new Tracker());
            }
        }
        string idUser;
        IScreenCatcher screenCatcher;
        /// <summary>
        /// The result depends on isDebug, so the debug secret is only chosen after Init has set
        /// that flag.
        /// </summary>
        public string AppCenterKey
        {
            get
            {
                if (isDebug)
                    return "<APP_CENTER_DEBUG_APP_SECRET>";
                return "<APP_CENTER_APP_SECRET>";
            }
        }

        bool isDebug;
        /// <summary>
        /// isDebug is assigned before AppCenter.Start because Start reads AppCenterKey, which
        /// depends on it. The screen catcher must be set before any TrackError call can attach a
        /// screenshot.
        /// </summary>
        public void Init(IScreenCatcher screenCatcher, bool isDebug)
        {
            // Starts with schema 0, a null database path and seller view off, so the user id stays
            // Desconocido until SetContext is called with real ids.
            SetNullContext();
            this.screenCatcher = screenCatcher;
            this.isDebug = isDebug;
            AppCenter.LogLevel = Microsoft.AppCenter.LogLevel.Verbose;
            AppCenter.SetCountryCode("AR");
            AppCenter.Start(AppCenterKey, typeof(Analytics), typeof(Crashes));
        }

        void SetNullContext()
        {
            SetContext(0, 0, null, false);
        }

        string rutaBase;
        bool esVistaVendedor;

        public void SetContext(int schemaId, int puntoDeVentaId, string rutaBase, bool esVistaVendedor)
        {
            this.esVistaVendedor = esVistaVendedor;
            this.rutaBase = rutaBase;

            // A schemaId of 0 gives the user id Desconocido. Otherwise, for example, schema 5 and
            // point of sale 3 give schema_5/pv_3.
            if (schemaId == 0)
                idUser = "Desconocido";
            else
                idUser = string.Format("schema_{0}/pv_{1}", schemaId, puntoDeVentaId);
            AppCenter.SetUserId(idUser);
        }

        public void TrackEvent(string eventText)
        {
            Microsoft.AppCenter.Analytics.Analytics.TrackEvent(eventText);
        }

        /// <summary>
        /// Sends the text twice: once as an analytics event through TrackLog, and once as a
        /// crash-service error built from a new exception carrying that message.
        /// </summary>
        public void TrackIngreso(string logText)
        {
            TrackLog(logText);
            TrackError(new Exception(logText));
        }

        public void TrackLog(string logText)
        {
            string date = DateTime.Now.ToString("yyyyMMdd hh:mm:ss");
            // Prefixes the current user id and the local time, giving text such as "schema_5/pv_3
            // - [time]: message".
            string eventText = string.Format("{0} - [{1}]: {2}", idUser, date, logText);
            TrackEvent(eventText);
        }

        public void TrackError(Exception exception, Dictionary<string, string> propertiesAdicionales)
        {
            var properties = new Dictionary<string, string>();


            // The caller's dictionary itself is used, not a copy, so any error keys added below
            // also appear in the caller's dictionary.
            if (propertiesAdicionales != null)
            {
                properties = propertiesAdicionales;
            }
            var attachs = new List<ErrorAttachmentLog>();
            // The screenshot is always attempted; the database zip is only added when the seller
            // view is off.
            AgregarCapturaDePantalla(attachs,properties);
            if (!esVistaVendedor)
                AgregarBase(attachs, properties);

            Crashes.TrackError(exception, properties, attachs.ToArray());

        }

        private void AgregarCapturaDePantalla(List<ErrorAttachmentLog> attachs, Dictionary<string, string> properties)
        {
            try
            {
                //TOMO CAPTURUA
                var img = screenCatcher.Capture();
                ErrorAttachmentLog attachmenCaptura = ErrorAttachmentLog.AttachmentWithBinary(ImageToByteArray(img),"screenshot.gif", "image/gif");
                attachs.Add(attachmenCaptura);
            }
            catch (Exception ex)
            {
                // The catch lets the error still be reported when capture fails, for example when
                // the screen catcher is still null before Init; the failure message is recorded as
                // a property instead.
                properties.Add("CapturaDePantallaError", ex.Message);
            }
        }

        private void AgregarBase(List<ErrorAttachmentLog> attachs,Dictionary<string,string> properties)
        {
            try
            {
                //ARMAR DB.ZIP
                FileInfo info = new FileInfo(rutaBase);
                // The DBZIP staging folder and the zip file are both placed next to the database
                // file.
                string pathDirRoot = info.Directory.FullName;
                string pathDir = Path.Combine(pathDirRoot, "DBZIP");
                string nombreDB = "base.db.zip";
                string pathZip = Path.Combine(pathDirRoot, nombreDB);
                // When DBZIP already exists, a zip left from an earlier run is deleted before a
                // new one is created. Every file already in DBZIP goes into the archive, not only
                // the copy made below.
                if (Directory.Exists(pathDir))
                {
                    if (File.Exists(pathZip))
                        File.Delete(pathZip);
                }
                else
                {
                    Directory.CreateDirectory(pathDir);
                }

                // Overwrites any earlier copy with the same file name inside DBZIP.
                File.Copy(rutaBase, pathDir + "//" + info.Name, true);
                ZipFile.CreateFromDirectory(pathDir, pathZip);
                Microsoft.AppCenter.Crashes.ErrorAttachmentLog attachmenDB = ErrorAttachmentLog.AttachmentWithBinary(FileToByteArray(pathZip), nombreDB, "application/octet-stream");
                attachs.Add(attachmenDB);
            }
            catch (Exception ex)
            {
                // With no context set, rutaBase is null, so new FileInfo throws
                // ArgumentNullException; that exception is caught here and recorded as
                // CapturaDeBaseError.
                properties.Add("CapturaDeBaseError", ex.Message);
            }
        }

        public void TrackError(string message)
        {
            var exception = new Exception(message);
            TrackError(exception, null);
        }

        public void TrackError(Exception exception)
        {
            TrackError(exception, null);
        }

        private byte[] ImageToByteArray(System.Drawing.Image imageIn)
        {
            using (var ms = new MemoryStream())
            {
                // Encodes as GIF to match the image/gif type declared on the attachment.
                imageIn.Save(ms, ImageFormat.Gif);
                return ms.ToArray();
            }
        }

        private byte[] FileToByteArray(string ruta)
        {
            using (FileStream fs = new FileStream(ruta, FileMode.Open, FileAccess.Read))
            {
                var arr = File.ReadAllBytes(ruta);
                fs.Read(arr, 0, Convert.ToInt32(fs.Length));
                fs.Close();
                return arr;
            }
        }
    }
}
