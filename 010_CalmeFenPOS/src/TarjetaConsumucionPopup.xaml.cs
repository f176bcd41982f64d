/*
 * Popup that reads a consumption card number, typed by a card reader as keystrokes, and charges
 * the given amount to that card. Digit keys accumulate into numeroTarjeta. Return checks the
 * length, asks HelperTarjetaConCarga for the balance check, the discounted total and the discount
 * percentage, and then reveals the accept button. The caller reads CobroOk, GetTotalConDescuento
 * and GetPorcentajeDescuento after the window closes.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

//Librerías añadidas
using CalmeFen.Libs;
using CalmeFen.POS;
using CalmeFen.POS.Business.Helpers;

namespace CalmeFen.POS
{
    /// <summary>
    /// Interaction logic for TarjetaConsumicionPopup.xaml
    /// </summary>
    public partial class TarjetaConsumucionPopup : Window
    {
        public string numeroTarjeta="";
        private CalmeFen.Interfaces.IContext context;
        System.Windows.Forms.KeysConverter kc;
        /// <summary>
        /// Maps only the top-row digit keys to characters; numeric keypad keys and all other keys
        /// are absent and so are ignored.
        /// </summary>
        Dictionary<System.Windows.Input.Key, char> map;

        private CalmeFen.POS.Helpers.HelperTarjetaConCarga helper = new CalmeFen.POS.Helpers.HelperTarjetaConCarga();

        private decimal monto ;
        private decimal totalConDescuento;
        private decimal porcentajeDesc;

        /// <summary>
        /// Becomes true only through btnAceptar_Click, so closing the popup any other way reports
        /// that no charge was made.
        /// </summary>
        private bool cobroOk;

        public TarjetaConsumucionPopup(decimal monto)
        {
            cobroOk = false;
            InitializeComponent();

            map = new Dictionary<System.Windows.Input.Key, char>();
            map.Add(System.Windows.Input.Key.D0, '0');
            map.Add(System.Windows.Input.Key.D1, '1');
            map.Add(System.Windows.Input.Key.D2, '2');
            map.Add(System.Windows.Input.Key.D3, '3');
            map.Add(System.Windows.Input.Key.D4, '4');
            map.Add(System.Windows.Input.Key.D5, '5');
            map.Add(System.Windows.Input.Key.D6, '6');
            map.Add(System.Windows.Input.Key.D7, '7');
            map.Add(System.Windows.Input.Key.D8, '8');
            map.Add(System.Windows.Input.Key.D9, '9');
            
            this.monto = monto;

            // Appends the amount to the label text from the XAML.
            this.lblImporteTotal.Content += " " + monto;
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Exactly ten digits are required; a read of 9 or 11 digits is discarded and the
                // user is asked to present the card again.
                if(this.numeroTarjeta.Length == 10)
                {
                    if (this.GetTarjNumber().Length == 10)
                    {
                        //comprobar si la tarjeta tiene saldo suficiente
                        if (!helper.ValidarSaldo(this.context, this.GetTarjNumber(), this.monto))
                        {
                            MessageBox.Show(this, "La tarjeta no cuenta con saldo suficiente.");
                            // Returning here keeps the number and leaves the accept button hidden,
                            // so the charge cannot be confirmed.
                            return;
                        }
                        this.totalConDescuento = helper.CalcularTotalConDescuento(this.context, this.GetTarjNumber(), this.monto);
                        // The total is appended to the label text rather than replacing it.
                        this.lblTotalPagar.Content += " " + totalConDescuento;

                        this.porcentajeDesc = helper.GetPorcientoDescuento(this.context, this.GetTarjNumber());
                    }
                    else
                        return;

                    this.lblError.Visibility = Visibility.Hidden;
                    this.lblCaption.Content = "Tarjeta procesada correctamente";
                    btnAceptar.Visibility = Visibility.Visible;
                }
                else
                {
                    this.numeroTarjeta = "";
                    this.lblError.Visibility = Visibility.Visible;
                    this.lblCaption.Content = "Acerque la tarjeta al lector nuevamente...";
                }
                return;
            }

            // Append pressed key to string, if it's a digit key
            try { this.numeroTarjeta += map[e.Key]; }
            catch { }
        }
        public string GetTarjNumber()
        {
            return this.numeroTarjeta;
        }

        public bool CobroOk
        {
            get { return this.cobroOk; }
          
        }

        public decimal GetPorcentajeDescuento
        {
            get { return porcentajeDesc; }
        }
        public decimal GetTotalConDescuento
        {
            get { return totalConDescuento; }
        }
       
        private void btnAceptar_Click(object sender, RoutedEventArgs e)
        {
            this.cobroOk = true;
            this.Close();
        }

    }
}
