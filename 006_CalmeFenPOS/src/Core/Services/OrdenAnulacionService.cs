/*
 * Voids a processed sales order. It refuses a second void and marks the order voided. Unless the
 * order was reserved from the seller, it then returns assigned stock and prints a credit note,
 * plus a returns invoice when there are returns, through the caller's print function. Finally it
 * sets the keep, ORDV_POS and unsynchronised flags, voids the order's cash movements and saves the
 * order. Both printing steps log and skip when no ticket can be built, and the order is still
 * saved.
 */
using System;
using DriversPOSCommon;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core.Helpers;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Anula una orden de venta ya procesada: restaura el stock, emite la nota de crédito (y la factura por
    /// devoluciones, si las hay), anula los movimientos de caja y guarda la orden anulada.
    /// </summary>
    public static class OrdenAnulacionService
    {
        /// <param name="imprimir">La impresora de factura ya resuelta por el llamador.</param>
        public static void Anular(OrdenVenta orden, IContext context, ClientConfiguration clientConfiguration, Func<Ticket, DriverResponse> imprimir)
        {
            // A null ORDV_ANULADA counts as not voided.
            if (orden.ORDV_ANULADA == true)
                throw new InvalidOperationException(string.Format("La orden {0} ya fue anulada anteriormente. No se puede anular una orden dos veces.", orden.ORDV_NRO_ORDEN));

            orden.ORDV_ANULADA = true;

            // Reservado-desde-vendedor: nunca tuvo stock ni factura, asi que no hay nada que emitir ni restaurar.
            if (orden.ORDV_CODIGO_POS != OrdenVenta.CodigoPos.RESERVADODESDEVENDEDOR)
            {
                // Stock is returned before any document is printed.
                RestauraStock(orden, clientConfiguration, context);
                ImprimirNotaDeCreditoAnulacion(orden, context, clientConfiguration, imprimir);
                // The returns invoice is printed only after the credit note, and only when the
                // order has at least one return.
                if (orden.Devoluciones.Count > 0)
                    ImprimirFacturaPorDevoluciones(orden, context, clientConfiguration, imprimir);
            }

            orden.keep = true;
            orden.ORDV_POS = true;
            // These flags are set on the in-memory order so the save below persists them together
            // with ORDV_ANULADA.
            orden.sincronized = false;
            // Cash movements are voided for every order, reserved-from-seller ones included,
            // before the order is saved.
            new RepRegistroMovimientoCaja(context).AnularDesdeOrden(orden);
            new RepOrden(context, clientConfiguration).SaveInstance(orden, context, false);
        }

        /// <summary>
        /// An item's quantity goes back to stock only when stock validation is on and the item was
        /// assigned to a remito. For example, an assigned line with Cantidad 3 adds 3 for its
        /// material and warehouse, while unassigned lines add nothing.
        /// </summary>
        private static void RestauraStock(OrdenVenta orden, ClientConfiguration clientConfiguration, IContext context)
        {
            foreach (OrdenVentaDetalle item in orden.Detalle)
            {
                if (!clientConfiguration.NoValidaStock)
                    if (item.DEDO_ASIGNADA_A_REMITO == true)
                        HelperStock.AddStock(item.MATE_ID_MATE, item.CEDI_ID_CEDI, item.Cantidad, context);
            }
        }

        private static void ImprimirNotaDeCreditoAnulacion(OrdenVenta orden, IContext context, ClientConfiguration clientConfiguration, Func<Ticket, DriverResponse> imprimir)
        {
            Ticket ticket = HelperTicketBuilder.CreateNCTicketFromOrder(orden, context, clientConfiguration);
            // Without a ticket nothing is printed and no credit-note number is saved.
            if (ticket == null)
            {
                Log.wl("[ImprimirNotaDeCreditoAnulacion] No se pudo crear el ticket NC para la orden " + orden.ORDV_GUID, 2, context);
                return;
            }

            DriverResponse res = imprimir(ticket);
            // The number returned by the printer is stored as "NC". This requires TIFA_ID_TIFA to
            // have a value.
            HelperNumeracion.SaveInvoiceNumber(orden, res.Number, orden.TIFA_ID_TIFA.Value, "NC", true, clientConfiguration, context);
        }

        // Factura que representa las devoluciones de la orden.
        private static void ImprimirFacturaPorDevoluciones(OrdenVenta orden, IContext context, ClientConfiguration clientConfiguration, Func<Ticket, DriverResponse> imprimir)
        {
            // The client's document type and VAT condition are looked up from the order's ids to
            // build the returns ticket.
            TipoDeDocumentoModel tipoDocCliente = AfipLookupService.GetTipoDocumentoAFIPFromId(context, orden.TIDD_ID_TIDD);
            CondicionDeIVAModel condicionIVACliente = AfipLookupService.GetCondicionIVAFromId(context, orden.COIV_ID_COIV);

            Ticket ticket = HelperTicketBuilder.CreateTicketDevolucionesFromOVParaAnulacion(orden,
                clientConfiguration.Puerto1, clientConfiguration.IP1,
                condicionIVACliente, tipoDocCliente, context);
            if (ticket == null)
            {
                Log.wl("[ImprimirFacturaPorDevoluciones] No se pudo crear el ticket para la orden " + orden.ORDV_GUID, 2, context);
                return;
            }

            DriverResponse res = imprimir(ticket);
            // Saved as "FV" with the same invoice-type id used for the credit note.
            HelperNumeracion.SaveInvoiceNumber(orden, res.Number, orden.TIFA_ID_TIFA.Value, "FV", true, clientConfiguration, context);
        }
    }
}
