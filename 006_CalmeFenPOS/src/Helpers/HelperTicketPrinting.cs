using DriversPOSCommon;
using System;
using System.Diagnostics;
using System.IO;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Helpers
{
    /// <summary>
    /// Helpers de impresión fiscal para plugins .NET Standard:
    /// lanza el driver externo (.exe out-of-proc) con el Ticket serializado y
    /// parsea el output estructurado vía DriverOutputParser.
    /// </summary>
    public static class HelperTicketPrinting
    {
        /// <summary>
        /// Vouchers print only when imprimeSiempre is set; every other type always prints.
        /// </summary>
        public static bool ShouldPrint(EnumTipoFactura tipoFactura, bool imprimeSiempre) => tipoFactura != EnumTipoFactura.VALE || imprimeSiempre;

        public static EnumTipoFactura ResolveTipoFacturaParaImprimir(EnumTipoFactura tipoFactura)
        {
            // Vouchers are sent to the printer as a non-fiscal X document.
            if (tipoFactura == EnumTipoFactura.VALE) return EnumTipoFactura.X;
            return tipoFactura;
        }


        /// <summary>
        /// Arma la configuración de proceso a partir del nombre del driver. Separado de la
        /// obtención del exe (que depende del filesystem) para poder testear el mapeo solo.
        /// </summary>
        public static (string fileName, string arguments) BuildDriverStartInfo(string driver, Ticket ticket, string driverPath, string appFolder)
        {
            // With no configured driver path, the driver is looked up in the application folder.
            if (string.IsNullOrEmpty(driverPath))
            {
                driverPath = appFolder;
            }

            // Comparison ignores case, so "tmt88vb.dll" is rejected as well.
            if (driver.ToUpper() == "TMT88VB.DLL")
            {
                throw new Exception("Driver TMT88VB.DLL no soportado en este frontend (sin equivalente fuera de proceso verificado)");
            }
            else
            {
                // Los drivers HASAR se ejecutan a través de HASAR.EXE, que recibe el nombre del driver como primer argumento.
                string exe = driver.ToUpper().EndsWith(".DLL") ? driver.Substring(0, driver.Length - 4) : driver;

                // Any driver whose name contains "hasar" runs through HASAR.EXE; others run an exe
                // named after the driver with the .DLL suffix removed.
                string driverEXE = driver.ToLower().Contains("hasar")
                    ? Path.Combine(driverPath, "HASAR.EXE")
                    : Path.Combine(driverPath, $"{exe}.EXE");

                // The JSON is URI-escaped so that it passes as a single argument with no spaces or
                // quotes; HASAR gets the driver name first.
                string args = driver.ToLower().Contains("hasar")
                    ? $"{driver} {Uri.EscapeDataString(JSonUtils.SerializeObject(ticket, false))}"
                    : Uri.EscapeDataString(JSonUtils.SerializeObject(ticket, false));

                return (driverEXE, args);
            }
        }

        /// <summary>
        /// Lanza el driver (.exe en el modelo nuevo) y parsea su output estructurado.
        /// </summary>
        public static DriverResponse PrintViaExternalDriver(string driver, Ticket ticket, IProgress progress, string driverPath, string appFolder, IContext context)
        {
            (string fileName, string arguments) = BuildDriverStartInfo(driver, ticket, driverPath, appFolder);
            string driverEXE = fileName;

            ProcessStartInfo startInfo = new ProcessStartInfo
            {
                FileName = driverEXE,
                Arguments = arguments,
            };

            // The full serialized ticket, including customer data, is written to the log.
            Log.wl("[PrintViaExternalDriver] FileName=" + startInfo.FileName + ", Arguments=" + startInfo.Arguments, 0, context, false);

            Process p = new Process();
            startInfo.RedirectStandardOutput = true;
            startInfo.StandardOutputEncoding = System.Text.Encoding.UTF8;
            startInfo.UseShellExecute = false;
            startInfo.CreateNoWindow = true;
            p.StartInfo = startInfo;

            progress.InformProgress("Imprimiendo...", 10);
            try
            {
                p.Start();
            }
            catch (Exception ex)
            {
                throw new Exception($"Error al iniciar Driver: {ex.Message} ({startInfo.FileName})", ex);
            }

            // Reading stdout to the end before WaitForExit keeps the driver from blocking on a
            // full output pipe.
            string outputFromDriver = p.StandardOutput.ReadToEnd();
            p.WaitForExit();

            Log.wl($"[PrintViaExternalDriver] ExitCode={p.ExitCode}, Output: {outputFromDriver}", 0, context, false);

            // A non-zero exit code throws before any parsing, leaving the ticket number and
            // cancelled flag as they were.
            if (p.ExitCode != 0)
                throw new Exception($"El driver {driverEXE} terminó con código de error {p.ExitCode}. Salida: {outputFromDriver}");

            CalmeFen.POS.Repository.DriverOutputParser drvOutputParser = new CalmeFen.POS.Repository.DriverOutputParser(progress);

            DriverResponse response = drvOutputParser.Process(outputFromDriver);
            // The ticket is updated in place: it gets the printed number and is marked cancelled
            // when the driver reports failure.
            ticket.number = response.Number;
            ticket.cancelled = !response.Ok;
            return response;
        }
    }
}
