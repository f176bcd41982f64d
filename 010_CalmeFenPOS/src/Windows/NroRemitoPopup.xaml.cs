/*
 * Dialog that proposes a remito number. The constructor looks up the configured sale point and
 * follows its PUVE_ID_PUNTO_VENTA_REMIT link to another sale point when one is set. It then offers
 * the number after that point's last one. The caller reads NroRemito and cancelar after the window
 * closes.
 */
using System;
using System.Linq;
using System.Windows;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using Telerik.Windows.Controls;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Lógica de interacción para NroRemitoPopup.xaml
    /// </summary>
    public partial class NroRemitoPopup : Window
    {
        public long? NroRemito;
        public bool cancelar = false;

        public NroRemitoPopup()
        {
            InitializeComponent();
            PuntoVenta pointOfSales = new PuntoVenta();

            pointOfSales = RepPuntoVenta.GetInstances(General.GetContext(), "PUVE_ID=" + General.clientConfiguration.PuntoDeVentaId.ToString()).FirstOrDefault();
            // When a link is set, the linked sale point replaces the configured one. If that
            // lookup finds nothing, pointOfSales becomes null and the exception below is thrown.
            if (pointOfSales != null && pointOfSales.PUVE_ID_PUNTO_VENTA_REMIT != null)
            {
                pointOfSales = RepPuntoVenta.GetInstances(General.GetContext(), "PUVE_ID=" + ((long)pointOfSales.PUVE_ID_PUNTO_VENTA_REMIT).ToString()).FirstOrDefault();
            }
            if (pointOfSales != null)
            {
                // The proposed number is one more than the stored last number, for example 41
                // becomes 42; with no stored number it starts at 1.
                if (pointOfSales.PUVE_ULTIMO_NUMERO_REMITO != null)
                {
                    NroRemito = pointOfSales.PUVE_ULTIMO_NUMERO_REMITO + 1;
                }
                else
                {
                    NroRemito = 1;
                }
                Cantidad.Value = (long)NroRemito;
            }
            else
            {
                // A missing sale point throws from the constructor, so the window is never
                // created.
                throw new Exception("Punto de venta con id: "+ General.clientConfiguration.PuntoDeVentaId + " no encontrado") ;
            }
        }

        private void Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            this.Close();
        }

        private void Button_Click_Cancelar(object sender, System.Windows.RoutedEventArgs e)
        {
            cancelar = true;
            this.Close();
        }

        /// <summary>
        /// Each change of the numeric control overwrites NroRemito. The accept button just closes,
        /// leaving the last edited value.
        /// </summary>
        private void CambiarCantidad(object sender, RadRangeBaseValueChangedEventArgs e)
        {
            NroRemito =  Convert.ToInt64(Cantidad.Value);
        }
    }
}
