/*
 * Shows the client configuration as editable JSON, the local data folder and the last invoice
 * numbers for the two configured invoice types, and saves them back. On open, each last-number
 * input is loaded from the numbering record for its invoice type at this point of sale, and a
 * missing record is created, or an empty number set, at 0. On accept, the JSON is parsed and saved
 * and the invoice numbers are written. The login window replaces this one only if saving the
 * configuration returned no errors. Other buttons start printer utility programs that sit next to
 * the executable.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for ConfigWindow.xaml
    /// </summary>
    public partial class ConfigWindow : System.Windows.Window
    {
        /// <summary>
        /// Folder of the running assembly; the printer utility executables are looked up there.
        /// </summary>
        String path = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        
        public ConfigWindow()
        {
            this.InitializeComponent();

            this.txtConfig.Text = JSonUtils.SerializeObject(General.clientConfiguration, new Newtonsoft.Json.JsonSerializerSettings(), true);
            // Serializing a null configuration yields the text null, which is blanked so the
            // editor starts empty.
            if (txtConfig.Text == "null")
                txtConfig.Text = "";

            this.txtLocalFolder.Content = General.GetContext().MapPath("");
            // Failures loading either invoice number are swallowed and leave the inputs at their
            // defaults, so the window still opens.
            try
            {
                CompletaUltimoNumeroFactura(General.clientConfiguration.TipoDeFacturaId, ultimoNroEmitPorImpr);
                CompletaUltimoNumeroFactura(General.clientConfiguration.TipoDeFacturaId2, ultimoNroEmitManual);
            } catch (Exception)
            {
            }
        }

        private void OpenExplorerInFolder(string folderPath)
        {
            try
            {
                // Open explorer with the specified folder
                Process.Start("explorer.exe", folderPath);
            }
            catch (Exception ex)
            {
                // Handle any exceptions
                System.Windows.MessageBox.Show(ex.ToString());
            }
        }

        /// <summary>
        /// Fills one input with the last invoice number for the given invoice type at the
        /// configured point of sale; a null type leaves the input untouched. Opening the window
        /// therefore writes to the database when the record is missing (a new one is saved with 0)
        /// or when its number is null (it is set to 0 and saved).
        /// </summary>
        private void CompletaUltimoNumeroFactura(long? tipoFacturaId, Telerik.Windows.Controls.RadMaskedNumericInput input)
        {
            if (tipoFacturaId != null)
            {
                RepNroPorPtoDeVenta rep = new RepNroPorPtoDeVenta();
                // The filter text is built by concatenating the invoice type and point of sale
                // ids; only the first matching record is used.
                NroPorPtoDeVenta nppv = (NroPorPtoDeVenta)rep.GetInstances(General.GetContext(), "TIFA_ID_TIFA =" + (tipoFacturaId) + " AND PUVE_ID_PUVE =" + General.clientConfiguration.PuntoDeVentaId).FirstOrDefault();
                if (nppv != null)
                {
                    if (nppv.NPPD_ULTIMO_NUMERO_FV != null)
                    {
                        input.Value = (nppv.NPPD_ULTIMO_NUMERO_FV == null) ? null : (double?)nppv.NPPD_ULTIMO_NUMERO_FV;
                    }
                    else
                    {
                        input.Value = 0;
                        nppv.NPPD_ULTIMO_NUMERO_FV = 0;
                        rep.SaveInstance(nppv, General.GetContext());
                    }
                }
                else
                {
                    input.Value = 0;
                    nppv = new NroPorPtoDeVenta();
                    nppv.TIFA_ID_TIFA = tipoFacturaId;
                    nppv.PUVE_ID_PUVE = General.clientConfiguration.PuntoDeVentaId;
                    nppv.NPPD_ULTIMO_NUMERO_FV = 0;
                    rep.SaveInstance(nppv, General.GetContext());
                }
            }
        }
        private void butAccept_Click(object sender, RoutedEventArgs e)
        {
            ClientConfiguration cf;
            List<String> error;

            // Carga de JSON
            try
            {
                // On a parse failure nothing is saved: the error is logged and shown, and the
                // window stays open.
                cf = JSonUtils.DeserializeObject<ClientConfiguration>(this.txtConfig.Text);
            }
            catch (Exception ex)
            {
                Log.wl("[ConfigWindow] Configuration parsing failed: " + ex.Message, 2, General.GetContext());
                General.ShowError(new Exception("Configuración inválida\n\n" + ex.Message, ex));
                return;
            }

            // Guardado de los archivos de configuración
            error = General.SaveConfiguration(cf);

            /* Guarda los últimos números de factura */
            try
            {
                // Value.Value throws when an input is empty; that exception, like any other
                // failure saving the numbers, is only logged and does not stop the login from
                // opening.
                if (General.clientConfiguration.TipoDeFacturaId != null)
                    General.SaveUltimoNumero((long)ultimoNroEmitPorImpr.Value.Value, General.clientConfiguration.PuntoDeVentaId, General.clientConfiguration.TipoDeFacturaId);

                if (General.clientConfiguration.TipoDeFacturaId2 != null)
                    General.SaveUltimoNumero((long)ultimoNroEmitManual.Value.Value, General.clientConfiguration.PuntoDeVentaId, General.clientConfiguration.TipoDeFacturaId2);
            }
            catch (Exception ex)
            {
                try
                {
                    Log.wl("[ConfigWindow] Error saving invoice number: " + ex.Message, 2, General.GetContext());
                }
                catch (Exception)
                {
                    // Ignore logging errors
                }
            }

            /* ------------------------------------ Si no hubo errores, lanza el Login --------------------------------- */
            if (error.Count == 0)
            {
                Login loginScreen = new Login();
                // The login is made the application's main window before this one closes, so
                // closing this window does not close the application's main window.
                System.Windows.Application.Current.MainWindow = loginScreen;

                /* ---------------- Cierra la ventana de configuración ------------------ */
                Close();

                loginScreen.Show();

            }
            else //Muestra un mensaje de error
            {
                // On errors the window stays open with the entered JSON so it can be corrected.
                General.ShowError(error);
            }
        }

        private void butEPSON_Click(object sender, RoutedEventArgs e)

        {
            // Each utility button starts a helper program from the assembly folder and shows the
            // full exception text if it cannot start.
            try
            {
                Process.Start(path + "\\TMU220.exe");
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.ToString());
            }
        }

        private void butHASAR_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Process.Start(path + "\\HASAR.exe");
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.ToString());
            }
        }

        private void butHASAR2G_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Process.Start(path + "\\HAS2G.exe");
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.ToString());
            }
        }

        private void butEpson2G_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Process.Start(path + "\\EPSON2G.exe");
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.ToString());
            }
        }

        private void txtLocalFolder_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            // Clicking the folder label opens Explorer at the path it displays.
            OpenExplorerInFolder(txtLocalFolder.Content.ToString());
        }
    }
}
