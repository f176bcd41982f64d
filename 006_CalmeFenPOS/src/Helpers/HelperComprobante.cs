using System;
using System.Collections.Generic;
using System.Globalization;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Helpers
{
    /// <summary>
    /// E13-P5 — Resuelve el "comprobante" de un movimiento de caja.
    ///
    /// Los movimientos referencian la orden por <see cref="RegistroMovimientoCaja.ORDV_ID"/>.
    /// Acá se arma, por ejemplo, "Factura B 0001-00000170 · NC Factura B 0001-00000081"
    /// a partir de la orden real.
    /// </summary>
    /// <remarks>
    /// El número sale en formato "punto de venta - número".
    /// </remarks>
    public static class HelperComprobante
    {
        private const string K_SEPARADOR = " · ";

        /// <summary>
        /// "Factura B 0001-00000170 · NC Factura B 0001-00000081". Vacío si la orden no
        /// tiene comprobante.
        /// </summary>
        public static string Describir(OrdenVenta orden)
        {
            if (orden == null)
                return string.Empty;

            // The invoice and the credit note are formatted with the same type name and point of
            // sale; only the number differs.
            var factura = Formatear(orden.TIFA_NOMBRE, orden.PuntoDeVentaNumero, orden.ORDV_NRO_FACTURA);
            var notaCredito = Formatear(orden.TIFA_NOMBRE, orden.PuntoDeVentaNumero, orden.ORDV_NRO_NC);

            if (notaCredito.Length > 0)
                notaCredito = "NC " + notaCredito;

            // With both numbers set the result is, for example, "Factura B 0001-00000170 · NC
            // Factura B 0001-00000081". With only one set, that one is returned alone, and with
            // neither the result is empty.
            if (factura.Length > 0 && notaCredito.Length > 0)
                return factura + K_SEPARADOR + notaCredito;

            return factura.Length > 0 ? factura : notaCredito;
        }

        /// <summary>
        /// Completa el comprobante de los movimientos de caja que referencian una orden.
        /// </summary>
        /// <param name="buscarOrden">Resolutor de órdenes por id.</param>
        public static void CompletarMovimientos(IEnumerable<RegistroMovimientoCaja> movimientos,
                                                Func<long, OrdenVenta> buscarOrden)
        {
            if (movimientos == null || buscarOrden == null)
                return;

            // Resuelve cada orden una sola vez: la caja del día repite el mismo ORDV_ID en
            // varios pagos de la misma comanda.
            var resueltas = new Dictionary<long, string>();

            foreach (var m in movimientos)
            {
                // Movements that do not reference an order keep whatever COMPROBANTE they already
                // had.
                if (m.ORDV_ID == null)
                    continue;

                long id = m.ORDV_ID.Value;
                if (!resueltas.TryGetValue(id, out string comprobante))
                {
                    // An order the resolver cannot find becomes an empty string. That empty result
                    // is cached too, so a missing id is looked up only once.
                    comprobante = Describir(buscarOrden(id));
                    resueltas[id] = comprobante;
                }

                m.COMPROBANTE = comprobante;
            }
        }

        private static string Formatear(string tipo, int puntoDeVenta, long? numero)
        {
            // A null, zero or negative number means the document was not issued, and no text is
            // produced for it.
            if (numero == null || numero.Value <= 0)
                return string.Empty;

            // With point of sale 1 and number 170 the result is "0001-00000170". When the point of
            // sale is zero or less, the bare number "170" is used.
            var numeracion = puntoDeVenta > 0
                ? puntoDeVenta.ToString("D4", CultureInfo.InvariantCulture) + "-" + numero.Value.ToString("D8", CultureInfo.InvariantCulture)
                : numero.Value.ToString(CultureInfo.InvariantCulture);

            return string.IsNullOrWhiteSpace(tipo) ? numeracion : tipo.Trim() + " " + numeracion;
        }
    }
}
