using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Avalonia.Data.Converters;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Avalonia.ViewModels
{
    /// <summary>
    /// Lógica de la grilla de detalle (artículos) de la Orden de Venta.
    /// Maneja: agregar productos, parsear código de barras, calcular totales/descuentos,
    /// detectar faltantes de stock y aplicar descuentos generales.
    /// </summary>
    public class OrderDetailViewModel : ViewModelBase
    {
        /// <summary>
        /// Number that sizes each batch of spare blank rows; CreateEmptyRows adds one more than
        /// this value.
        /// </summary>
        public const int K_CANT_DETALLES = 24;

        private readonly Interfaces.IContext context;
        private readonly CalmeFen.POS.Model.ClientConfiguration clientConfiguration;
        private readonly long sucursalId;

        /// <summary>Lista actual de líneas de detalle.</summary>
        public ObservableCollection<OrdenVentaDetalle> Rows { get; } = new ObservableCollection<OrdenVentaDetalle>();

        /// <summary>Cliente seleccionado, necesario para el cálculo de descuentos preferentes.</summary>
        public ClienteModel SelectedCustomer { get; set; }

        /// <summary>Lista de precios activa: 1 = PrecioDeVenta, 2 = PrecioDeVenta2.</summary>
        public int SelectedPriceList { get; set; } = 1;

        /// <summary>Se dispara cuando los totales deben recalcularse en la orden.</summary>
        public event Action DetalleChanged;

        /// <summary>Permite a la vista mostrar errores/advertencias al usuario.</summary>
        public event Action<string> WarningRaised;

        public OrderDetailViewModel(Interfaces.IContext context,
                                    CalmeFen.POS.Model.ClientConfiguration clientConfiguration,
                                    long sucursalId)
        {
            this.context = context;
            this.clientConfiguration = clientConfiguration;
            this.sucursalId = sucursalId;

            foreach (var d in CreateEmptyRows())
                Rows.Add(d);
        }

        public static IList<OrdenVentaDetalle> CreateEmptyRows()
        {
            var rows = new List<OrdenVentaDetalle>();
            // The loop runs K_CANT_DETALLES + 1 times because of <=, so each batch of blank rows
            // has 25 entries.
            for (int i = 0; i <= K_CANT_DETALLES; i++)
                rows.Add(new OrdenVentaDetalle());
            return rows;
        }

        /// <summary>
        /// Reemplaza el detalle actual con los datos de una orden existente y luego
        /// agrega las filas vacías finales.
        /// </summary>
        public void LoadFromOrder(IEnumerable<OrdenVentaDetalle> existingDetalle)
        {
            Rows.Clear();
            foreach (var d in existingDetalle)
                Rows.Add(d);
            foreach (var d in CreateEmptyRows())
                Rows.Add(d);
        }

        /// <summary>Devuelve sólo las filas con artículo real (TIPO == "D").</summary>
        public IList<OrdenVentaDetalle> GetDetalleParaOrden()
        {
            var list = new List<OrdenVentaDetalle>();
            foreach (var d in Rows)
            {
                if (d.TIPO == "D")
                    list.Add(d);
            }
            return list;
        }

        /// <summary>Suma total de cantidades de todas las líneas.</summary>
        public decimal TotalArticulos
        {
            get
            {
                decimal total = 0;
                foreach (OrdenVentaDetalle d in Rows)
                    total += d.Cantidad ?? 0;
                return total;
            }
        }

        /// <summary>
        /// Agrega un producto seleccionado en el diálogo a la primera línea libre,
        /// o crea una nueva línea si no existe.
        /// </summary>
        public void AddProduct(Material material)
        {
            if (material == null)
                return;

            OrdenVentaDetalle det = null;
            foreach (OrdenVentaDetalle d in Rows)
            {
                // A row with no TIPO counts as free; filled rows get TIPO "D" in
                // FillGridRowFromArticulo.
                if (string.IsNullOrEmpty(d.TIPO))
                {
                    det = d;
                    break;
                }
            }

            if (det == null)
            {
                det = new OrdenVentaDetalle();
                Rows.Add(det);
            }

            FillGridRowFromArticulo(det, material);
        }

        /// <summary>
        /// Procesa el código de barras ingresado en una línea del detalle.
        /// Si encuentra el artículo, completa la fila; si no, muestra error.
        /// </summary>
        public void OnSkuEntered(OrdenVentaDetalle det, string data)
        {
            string data2 = null;
            var result = CalmeFen.POS.Helpers.HelperBarcode.ParseBarcodeMask(data, clientConfiguration.BarcodeMask);
            if (result.Matched)
            {
                data2 = result.Sku;
                // A matched mask overwrites the row quantity before the product is filled, so
                // FillGridRowFromArticulo keeps it instead of defaulting to 1.
                det.Cantidad = result.Cantidad;
                det.DEDO_ARTICULO_CODIGO_BARR = data2;
            }

            // When the mask does not match, or matches with an empty SKU, the raw scanned text is
            // used as the lookup key.
            if (string.IsNullOrEmpty(data2))
                data2 = data;

            var rep = new RepMaterial();
            var m = rep.GetInstanceBySKUorIdUniversal(context, data2) as Material;

            if (m != null)
            {
                FillGridRowFromArticulo(det, m);
            }
            else
            {
                // TIPO stays as before, so a blank row remains free for AddProduct and excluded
                // from GetDetalleParaOrden; its quantity is cleared so it is not carried over.
                det.MATE_NOMBRE = "Artículo no encontrado";
                if (string.IsNullOrEmpty(det.TIPO))
                {
                    det.Cantidad = null;
                    det.NotifyPropertyChanged(nameof(OrdenVentaDetalle.Cantidad));
                }
            }
        }

        /// <summary>Calcula precio, IVA, stock y demás campos del artículo en la fila.</summary>
        public void FillGridRowFromArticulo(OrdenVentaDetalle det, Material m)
        {
            int cantidad = 1;
            decimal porcentajeIva;
            long? cedi;

            det.MATE_ID_MATE = m.id;
            det.MATE_ES_GENERICO = m.MATE_ES_GENERICO ?? false;
            det.MATE_NOMBRE = m.MATE_NOMBRE;
            det.MATE_PROV_CODIGO = m.MATE_PROV_CODIGO;

            if (SelectedPriceList == 2)
            {
                // Price list 2 falls back to the list 1 price when the second price is null.
                det.PrecioUnitario = m.MATE_PRECIO_DE_VENT2 ?? m.MATE_PRECIO_DE_VENTA;
                det.PrecioUnitarioFinal = m.PAPL_PRECIO_FINAL2 ?? m.PAPL_PRECIO_FINAL;
            }
            else
            {
                det.PrecioUnitario = m.MATE_PRECIO_DE_VENTA;
                det.PrecioUnitarioFinal = m.PAPL_PRECIO_FINAL;
            }
            det.PrecioUnitarioFinalTachado = m.PAPL_PRECIO_TACHADO;

            porcentajeIva = m.PorcentajeIVA ?? 0;
            // Existing discount values are kept so that reloading an article into a row does not
            // reset them; only nulls are set to zero.
            if (det.PorcentajeDto == null) det.PorcentajeDto = 0;
            if (det.TotalDescontado == null) det.TotalDescontado = 0;
            det.porcentajeIva = porcentajeIva;
            det.porcentajeImpuestoInterno = m.IMPUESTO_INTERNO;
            det.TIPO = "D";

            // Quantity defaults to 1 only when unset, which keeps a quantity taken from a barcode
            // mask.
            if (det.Cantidad == null)
                det.Cantidad = cantidad;

            if (det.AsignarARemito == null)
                det.AsignarARemito = true;

            // Stock
            var stockResult = HelperStock.ResolveStockForArticulo(m.CEDI_ID_CEDI, sucursalId, m.id.Value, context);
            cedi = stockResult.CediId;
            det.CEDI_ID_CEDI = cedi;
            det.Stock = stockResult.Stock;
            // The warning is suppressed when the configuration disables stock validation, but the
            // stock values are still stored on the row.
            if (stockResult.ShowNoStockWarning && !clientConfiguration.NoValidaStock)
            {
                WarningRaised?.Invoke("No existe stock en la sucursal del artículo: " + det.MATE_NOMBRE);
            }
            // This replaces any barcode written by OnSkuEntered with the material's own barcode.
            det.DEDO_ARTICULO_CODIGO_BARR = m.MATE_CODIGO_DE_BARRA;
            det.ISREADONLY = HelperOrden.CalcularEsReadOnly(det.MATE_ES_GENERICO);

            // Recalculation runs after all fields are set because it reads prices, tax and
            // quantity; the notifications afterwards refresh grid cells changed without going
            // through their setters.
            RecalculateDetalle(det, false);
            det.NotifyPropertyChanged(nameof(OrdenVentaDetalle.Cantidad));
            det.NotifyPropertyChanged(nameof(OrdenVentaDetalle.PorcentajeDto));
            det.NotifyPropertyChanged(nameof(OrdenVentaDetalle.FaltaStock));
        }

        /// <summary>Recalcula los valores unitarios y el stock cuando cambia la cantidad.</summary>
        public void OnQuantityChanged(OrdenVentaDetalle det)
        {
            RecalculateDetalle(det, false);
            det.NotifyPropertyChanged(nameof(OrdenVentaDetalle.FaltaStock));
        }

        /// <summary>Recalcula cuando cambia el % de descuento sobre el detalle.</summary>
        public void OnDiscountPercentChanged(OrdenVentaDetalle det)
        {
            RecalculateDetalle(det, false);
        }

        /// <summary>Recalcula cuando se ingresa un descuento manual en importe.</summary>
        public void OnDiscountAmountChanged(OrdenVentaDetalle det)
        {
            // True marks a manually entered discount amount; every other recalculation passes
            // false.
            RecalculateDetalle(det, true);
        }

        /// <summary>Recalcula cuando cambia el precio unitario final editado manualmente.</summary>
        public void OnPrecioUnitarioChanged(OrdenVentaDetalle det)
        {
            // The helper completes the counterpart price before recalculation, so the totals use
            // both prices consistently.
            HelperOrden.CompletePrecioFinalFromUnitario(det);
            RecalculateDetalle(det, false);
        }

        /// <summary>Recalcula cuando cambia el precio unitario con impuestos editado manualmente.</summary>
        public void OnPrecioUnitarioFinalChanged(OrdenVentaDetalle det)
        {
            HelperOrden.CompletePrecioUnitarioFromFinal(det);
            RecalculateDetalle(det, false);
        }

        /// <summary>Quita la línea seleccionada y agrega un renglón vacío al final.</summary>
        public void RemoveRow(OrdenVentaDetalle det)
        {
            // Removing a row and adding a blank one keeps the row count constant.
            Rows.Remove(det);
            Rows.Add(new OrdenVentaDetalle());
            DetalleChanged?.Invoke();
        }

        /// <summary>Aplica un descuento general (porcentaje) a todos los artículos.</summary>
        public void ApplyGeneralDiscount(decimal? porcentaje)
        {
            foreach (var det in Rows)
            {
                // Rows without an article are skipped, so blank rows never get a discount
                // percentage.
                if (det.TIPO != "D") continue;
                // A null percentage is assigned as given.
                det.PorcentajeDto = porcentaje;
                RecalculateDetalle(det, false);
            }
        }

        private void RecalculateDetalle(OrdenVentaDetalle det, bool aplicandoDescuentoManual)
        {
            HelperOrden.RecalcularDescuentoDetalle(det, SelectedCustomer, aplicandoDescuentoManual);
            // Checked on every recalculation because filling the last blank row would otherwise
            // leave no free row.
            EnsureTrailingEmptyRow();
            DetalleChanged?.Invoke();
        }

        /// <summary>Mantiene siempre al menos una fila vacía disponible al final.</summary>
        private void EnsureTrailingEmptyRow()
        {
            // With no rows there is no last row to inspect, so no blank row is added here.
            if (Rows.Count == 0) return;
            var last = Rows[Rows.Count - 1];
            // Only the barcode field is checked, so a filled last row whose
            // DEDO_ARTICULO_CODIGO_BARR is null or empty does not trigger a new blank row.
            if (!string.IsNullOrEmpty(last.DEDO_ARTICULO_CODIGO_BARR))
                Rows.Add(new OrdenVentaDetalle());
        }
    }

    /// <summary>Convierte el enum int de lista de precios a bool para los RadioButton.</summary>
    public sealed class PriceListConverter : IValueConverter
    {
        public static readonly PriceListConverter Instance = new PriceListConverter();

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only the int 2 maps to true; anything else, including null, maps to list 1.
            return value is int v && v == 2;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any value that is not a true bool maps back to list 1.
            return value is bool b && b ? 2 : 1;
        }
    }
}
