/*
 * Cash-balance window. The constructor fills one grid with the payment-method summary from the
 * repository and a second grid with today's sales per article. Those sales are built by loading
 * all non-draft orders and totalling detail quantities by barcode in memory. A button exports the
 * sales grid to a file chosen in a save dialog.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using System.Collections.Generic;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using System.Windows.Forms;

namespace CalmeFen.POS.Windows
{
    /// <summary>
    /// Visor de Saldo de caja: resumen por forma de pago y ventas por artículo del día actual.
    /// </summary>
    public partial class SaldoDeCaja : BasePOSWindow
    {
        public SaldoDeCaja()
        {
            InitializeComponent();

            RepRegistroMovimientoCaja repRegMovCaja = new RepRegistroMovimientoCaja();
            this.grdSaldos.ItemsSource = repRegMovCaja.GetResumenPorMediosDePago();

            // ---- Ventas por artículo (órdenes que no son borrador, fecha de hoy) ----
            var allOrden = new RepOrden(General.GetContext(), General.clientConfiguration)
                .GetInstances(General.GetContext(), "DRAFT = 0", false);
            // The date filter is applied in memory: every non-draft order is loaded, and orders
            // whose ORDV_FECHA falls on another day are skipped.
            var hoy = DateTime.Now.Date;
            var ventasPorActura = new Dictionary<string, VentasPorArticulo>();
            foreach (OrdenVenta orden in allOrden)
            {
                if (orden.ORDV_FECHA.Value.Date != hoy) continue;
                foreach (OrdenVentaDetalle detalle in orden.Detalle)
                {
                    // Details without a barcode are left out of the totals entirely.
                    string sku = detalle.DEDO_ARTICULO_CODIGO_BARR;
                    if (string.IsNullOrEmpty(sku)) continue;

                    // Quantities are summed per barcode across all of today's orders, so lines of
                    // 2 and 3 for the same code give 5. The title comes from the first detail
                    // seen.
                    if (ventasPorActura.ContainsKey(sku))
                        ventasPorActura[sku].Quantity += detalle.Cantidad.Value;
                    else
                        ventasPorActura.Add(sku, new VentasPorArticulo
                        {
                            SKU = sku,
                            Quantity = detalle.Cantidad.Value,
                            Title = detalle.MATE_NOMBRE
                        });
                }
            }
            // Only the aggregated values are bound; the dictionary keys are not shown.
            this.grdVentas.ItemsSource = ventasPorActura.Values.AsQueryable();
        }

        private void butExcelVentas_Click(object sender, RoutedEventArgs e)
        {
            var extension = "xlsx";
            SaveFileDialog dialog = new SaveFileDialog()
            {
                DefaultExt = extension,
                Filter = String.Format("{1} files (*.{0})|*.{0}|All files (.)|.", extension, "Excel"),
                FilterIndex = 1
            };
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Nothing is written if the dialog is not confirmed. The stream is disposed by the
                // using block once Export returns, with column headers and footers included.
                using (Stream stream = dialog.OpenFile())
                {
                    this.grdVentas.Export(stream, new GridViewExportOptions()
                    {
                        Format = ExportFormat.ExcelML,
                        ShowColumnHeaders = true,
                        ShowColumnFooters = true,
                        ShowGroupFooters = false
                    });
                }
            }
        }
    }
}
