/*
 * Asks the user to confirm invoicing an order whose payments do not match its total, and sets
 * facturar to true only when the confirm button closes it. The caller must assign orden before
 * ActivateWhenOpen, which chooses the message.
 */
using System.Windows;
using System.Windows.Controls;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Interaction logic for FacturarSinCobrarPopup.xaml
    /// </summary>
    public partial class FacturarSinCobrarPopup : System.Windows.Window
    {
        public bool facturar;

        public OrdenVenta orden;
        public FacturarSinCobrarPopup()
        {
            InitializeComponent();
        }

        public void ActivateWhenOpen()
        {
            // Checked in order: a total of 100 with 0 paid asks about no payment, 100 with 40 paid
            // about a partial payment, and 100 with 120 paid about an overpayment. When paid
            // equals total, both zero included, no branch matches and the XAML text stays.
            // Total.Value throws if Total is null.
            if (orden.Total.Value != 0 && orden.ORDV_TOTAL_CANCELADO == 0)
            {
                TxtDesc.Text = "¿Está seguro que desea facturar sin haber recibido pagos?";
            }
            else if (orden.Total.Value > orden.ORDV_TOTAL_CANCELADO)
            {
                TxtDesc.Text = "¿Está seguro que desea facturar con un pago parcial recibido?";
            }
            else if (orden.Total.Value < orden.ORDV_TOTAL_CANCELADO)
            {
                TxtDesc.Text = "El pago fue mayor al total de la factura ¿Desea facturar de todas maneras?";
            }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            facturar = true;
            Close();
        }
        private void Button_Click_Cancelar(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
