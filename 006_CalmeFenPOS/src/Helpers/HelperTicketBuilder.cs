/*
 * Builds Ticket objects for the fiscal print drivers from a sales order: a sale ticket,
 * credit-note tickets, return tickets and a single-line credit-voucher ticket. Lookups of invoice
 * type, document type and VAT condition go through AfipLookupService with the caller's IContext.
 * The context-less credit-note builder takes those values already resolved, and
 * CreateNCTicketFromOrder resolves them and then delegates to it. Item and perception amounts are
 * scaled by ratios taken from the order totals, so that partly paid orders and promotion pricing
 * are billed in proportion. The sale builder also writes back into the order it receives.
 */
using DriversPOSCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Helpers
{
    /// <summary>
    /// Construye DTOs Ticket (DriversPOSCommon.Ticket) a partir de modelos del NEGOCIO
    /// (CalmeFen.POS.Model.OrdenVenta, ConfiguracionFacturacion) para alimentar drivers de impresión fiscal.
    /// Algunos métodos requieren lookup en DB vía IContext — usan AfipLookupService.
    /// </summary>
    public static class HelperTicketBuilder
    {
        /// <summary>
        /// Item lines are added only when ORDV_CODIGO_POS is FACTURARTODO or SEÑAR; for any other
        /// code the ticket has an empty item list but still carries perceptions and payments. It
        /// changes the order passed in: it strips semicolons from the customer name and fills null
        /// VAT rates on details.
        /// </summary>
        public static Ticket CreateTicketFromOV(OrdenVenta ov, int puerto, string tipoResponsabilidadIVA, EnumTipoDocumento? tipoDocumento, string ip, IContext context, ClientConfiguration clientConfiguration)
        {
            // Fallback VAT percentage for details whose rate is null.
            int IVA = 21;
            string companyName = clientConfiguration != null ? YUtils.IsNull(clientConfiguration.RazonSocial, "Completar Razon Social") : "";

            Ticket t = new Ticket();
            // An invoice type with no AFIP match is printed as VALE.
            t.tipoFactura = AfipLookupService.GetTipoFacturaAFIP(context, ov.TIFA_ID_TIFA) ?? EnumTipoFactura.VALE;
            t.companyName = companyName;
            t.date = (DateTime)YUtils.IsNull(ov.ORDV_FECHA, DateTime.Now);

            if (ov.ORDV_CLIE_NOMBRE != null)
            {
                // Assigned back to the order, so the caller sees the name without semicolons after
                // this call.
                ov.ORDV_CLIE_NOMBRE = ov.ORDV_CLIE_NOMBRE.Replace(";", "");
            }
            // Names are cut to 40 characters. A 55-character name keeps its first 40 and a short
            // name is kept whole.
            t.customerName = ov.ORDV_CLIE_NOMBRE == null ? null : ov.ORDV_CLIE_NOMBRE.Substring(0, Math.Min(ov.ORDV_CLIE_NOMBRE.Length, 40));
            // Non-digits are removed first, so a number typed with dashes still parses. If nothing
            // parses, customerDocumentNumber is left unset.
            if (long.TryParse(StringUtils.RemoveNonNumericCharacters(ov.ORDV_CLIE_CUIT), out long clienteCuitLong))
            {
                t.customerDocumentNumber = clienteCuitLong;
            }
            t.customerDocumentType = tipoDocumento;
            t.customerTipoResponsabilidadIVA = GetCondicionIVAFromString(tipoResponsabilidadIVA);
            t.customerAddress = ov.ORDV_CLIE_DOMICILIO;
            t.port = puerto;
            t.IP = ip;
            t.sellerCode = ov.CodigoVendedor;
            t.sellerName = ov.ORDV_VEHA_NOMBRE;
            t.pointOfSaleNumber = ov.PuntoDeVentaNumero;

            RepPuntoVenta repPuntoVenta = new RepPuntoVenta();
            // The point of sale is loaded only to copy its observations onto the ticket; a missing
            // one leaves observaciones unset.
            PuntoVenta pv = (PuntoVenta)repPuntoVenta.GetInstance(context, (long)ov.PUVE_ID_PUVE, false);

            if (pv != null)
            {
                t.observaciones = pv.PUVE_OBSERVACIONES;
            }

            // Only ever set to true here, never cleared.
            if (ov.HayPendienteDePago())
            {
                t.esSeña = true;
            }

            if (ov.ORDV_MANUAL)
            {
                t.facturaManual = true;
                // A manual invoice with no stored number gets 0.
                t.number = (int)(ov.ORDV_NRO_FACTURA ?? 0);
            }

            t.items = new List<TicketItem>();

            //Lo siguiente se hace para evitar un error con el driver HASAR cuando se la imprime a clientes que compran a precio cero por la aplicación de promos
            decimal relacion = ov.Subtotal == 0 ? 1 : ((ov.Total - ov.TotalPercepciones) / ov.Subtotal).Value;
            // Amount paid that earlier tickets of this order have not yet covered.
            decimal senia = ov.ORDV_TOTAL_CANCELADO - Convert.ToDecimal(YUtils.IsNull(ov.ORDV_TOTAL_TICKETS_OV, 0));
            decimal relacionDePago;
            // Share of the order billed by this ticket. Example: Total 200, paid 80, nothing
            // ticketed gives 80/200 = 0.4. If the uncovered payment exceeds the total, it bills
            // what earlier tickets have not covered: paid 300, ticketed 50 gives 250 > 200, so
            // (200 - 50)/200 = 0.75. A zero total gives 0. Orders that are not deposits are billed
            // in full with 1.
            if (ov.ORDV_CODIGO_POS == OrdenVenta.CodigoPos.SEÑAR)
            {
                if (ov.Total == 0) relacionDePago = 0;
                else
                if (senia <= ov.Total)
                    relacionDePago = senia / ov.Total.Value;
                else
                    relacionDePago = (ov.Total.Value - Convert.ToDecimal(YUtils.IsNull(ov.ORDV_TOTAL_TICKETS_OV, 0))) / ov.Total.Value;
            }
            else
                relacionDePago = 1;

            foreach (var item in ov.TodosLosDetalles())
            {
                if (ov.ORDV_CODIGO_POS == OrdenVenta.CodigoPos.FACTURARTODO || ov.ORDV_CODIGO_POS == OrdenVenta.CodigoPos.SEÑAR)
                {
                    TicketItem ti = new TicketItem();

                    // With relacion 0.9 and relacionDePago 0.4, a 50 detail yields 50 * 0.9 * 0.4
                    // = 18.
                    ti.total = item.totalSinImpuestosInternos * relacion * relacionDePago;

                    // When relacion is above 1 the printed line shows no discount. Otherwise the
                    // undiscounted amount uses the struck-through price total if one exists.
                    // Either way it is scaled only by the payment share, so the driver sees the
                    // promotion difference as a discount.
                    if (relacion > 1) ti.totalWithoutDiscount = ti.total;
                    else
                        ti.totalWithoutDiscount = (item.PrecioUnitarioFinalTachado ?? 0) > 0 ? item.totalSinImpuestosInternosTachado * relacionDePago : item.totalSinImpuestosInternos * relacionDePago;

                    // agregamos total descontado
                    if ((item.TotalDescontado ?? 0) > 0)
                        ti.totalWithoutDiscount = ti.totalWithoutDiscount + item.TotalDescontado ?? 0;

                    // The cast requires each detail to be an OrdenVentaDetalle; any other type
                    // throws InvalidCastException.
                    ti.sku = ((OrdenVentaDetalle)item).DEDO_ARTICULO_CODIGO_BARR;
                    if (item.Cantidad != null) ti.quantity = item.Cantidad.Value; else ti.quantity = 0;
                    // Generic materials get no title from their name. Their title becomes only the
                    // extra text, with a leading space, because null concatenates as an empty
                    // string.
                    if (!item.MATE_ES_GENERICO) ti.title = item.MATE_NOMBRE;
                    if (!string.IsNullOrEmpty(item.DEDO_TEXTO_ADICIONAL)) ti.title += " " + item.DEDO_TEXTO_ADICIONAL;

                    // This writes the default rate back into the order detail, not only into the
                    // ticket.
                    if (item.porcentajeIva == null)
                        item.porcentajeIva = IVA; //Si es null le asigno el IVA gral. Puede ser null porque son mercaderias de promociones que usan el precio del articulo original

                    ti.alicIVA = item.porcentajeIva.Value;
                    ti.impuestoInterno = item.porcentajeImpuestoInterno ?? 0;
                    t.items.Add(ti);
                }
            }

            // Perceptions are scaled by the payment share only, not by relacion.
            t.perceptions = BuildPerceptions(ov.Percepciones, relacionDePago);

            t.payments = new List<TicketPayment>();

            // Only payments not yet printed and with no remoteId are sent. A null amount becomes 0
            // and null installments become 1.
            foreach (Cobro ent in ov.Cobros)
            {
                if (!ent.impreso)
                {
                    if (ent.remoteId == null)
                    {
                        TicketPayment pa = new TicketPayment();
                        pa.amount = ent.TOTAL_A_PAGAR ?? 0;
                        if (!string.IsNullOrEmpty(ent.CDCE_CODIGO))
                        {
                            pa.conceptCode = ent.CDCE_CODIGO;
                        }
                        pa.concept = ent.FORMA_DE_PAGO;
                        pa.dues = (int)YUtils.IsNull(ent.COBR_CUOTAS, 1);
                        t.payments.Add(pa);
                    }
                }
            }

            if (ov.ORDV_IMPUESTO_INTERNO != null) t.impuestosInternos = ov.ORDV_IMPUESTO_INTERNO.Value;

            return t;
        }

        /// <summary>
        /// Matching is exact and case-sensitive. Null or empty means final consumer.
        /// "Monotributista-RI" maps to RI and "RS" to M, and any other text throws.
        /// </summary>
        public static EnumCondicionIVA GetCondicionIVAFromString(string condicion)
        {
            if (string.IsNullOrEmpty(condicion))
                return EnumCondicionIVA.CF;
            switch (condicion)
            {
                case "EX": return EnumCondicionIVA.EX;
                case "Consumidor Final": return EnumCondicionIVA.CF;
                case "CF": return EnumCondicionIVA.CF;
                case "RI": return EnumCondicionIVA.RI;
                case "Monotributista": return EnumCondicionIVA.M;
                case "Monotributista-RI": return EnumCondicionIVA.RI;
                case "RS": return EnumCondicionIVA.M;
                case "RNI": return EnumCondicionIVA.RNI;
                default: throw new Exception("Condición de IVA desconocida. " + condicion);
            }
        }

        /// <summary>
        /// Returns null when the order has no details or nothing has been ticketed yet. Otherwise
        /// it reverses only the ticketed share: Total 200 with 80 already ticketed gives
        /// relacionDePago 0.4. Here relacion divides Total by Subtotal plus perceptions, unlike the
        /// sale builder.
        /// </summary>
        public static Ticket CreateNCTicketFromOrderContextLess(OrdenVenta orden, EnumTipoFactura tipoFacturaNC, EnumTipoDocumento tipoDocumento, EnumCondicionIVA condicionIVA, string IP, int port)
        {
            decimal relacion = (orden.Total / (orden.Subtotal + orden.TotalPercepciones)).Value;
            decimal totalTickets = Convert.ToDecimal(YUtils.IsNull(orden.ORDV_TOTAL_TICKETS_OV, 0));
            decimal relacionDePago = orden.Total == 0 ? 0 : totalTickets / orden.Total.Value;
            Ticket t = null;

            if (orden.Detalle.Count() > 0 && totalTickets > 0)
            {
                t = new Ticket();
                t.tipoFactura = tipoFacturaNC;
                t.customerName = orden.ORDV_CLIE_NOMBRE;
                // The CUIT is parsed without stripping non-digits, so a value containing dashes
                // leaves the document number unset.
                if (long.TryParse(orden.ORDV_CLIE_CUIT, out long clienteCuitLong))
                {
                    t.customerDocumentNumber = clienteCuitLong;
                }

                t.customerDocumentType = tipoDocumento;
                t.customerTipoResponsabilidadIVA = condicionIVA;
                t.IP = IP;
                t.port = port;
                t.items = new List<TicketItem>();
                t.ventaAnulada = (bool)YUtils.IsNull(orden.ORDV_ANULADA, false);
                t.date = orden.ORDV_FECHA.Value; //Importante - se usa para facturas manuales
                t.sellerCode = orden.CodigoVendedor;
                foreach (var detalle in orden.Detalle)
                {
                    // A null VAT rate defaults to 21 here. A null quantity throws when .Value is
                    // read.
                    t.items.Add(new TicketItem { title = detalle.MATE_NOMBRE, quantity = detalle.Cantidad.Value, total = detalle.totalSinImpuestosInternos * relacion * relacionDePago, alicIVA = detalle.porcentajeIva ?? 21 });
                }

                t.perceptions = BuildPerceptions(orden.Percepciones, relacionDePago);

                t.payments = new List<TicketPayment>();
                foreach (Cobro ent in orden.Cobros)
                {
                    // Every payment of the order is copied using IMPORTE, with no filter on
                    // printed or remote state.
                    t.payments.Add(new TicketPayment { amount = ent.IMPORTE.Value, concept = ent.FORMA_DE_PAGO, conceptCode = ent.CDCE_CODIGO, dues = (int)YUtils.IsNull(ent.COBR_CUOTAS, 1) });
                }
            }

            return t;
        }

        /// <summary>
        /// Returns null when the order's invoice type has no matching credit-note type. Document
        /// type and VAT condition are resolved from the database before the ticket is built. The
        /// printer address comes from the first IP and port of the configuration.
        /// </summary>
        public static Ticket CreateNCTicketFromOrder(OrdenVenta orden, IContext context, ClientConfiguration clientConfiguration)
        {
            EnumTipoFactura? tipoFacturaNC = AfipLookupService.GetTipoNCFromTipoFactura(context, orden.TIFA_ID_TIFA);
            if (tipoFacturaNC == null) return null;

            EnumTipoDocumento tipoDocumento = AfipLookupService.GetTipoDocumentoAFIPFromId(context, orden.TIDD_ID_TIDD).TIDD_NUMERO_AFIP.Value;
            EnumCondicionIVA condicionIVA = GetCondicionIVAFromString(AfipLookupService.GetCondicionIVAFromId(context, orden.COIV_ID_COIV).COIV_NOMBRE);

            return CreateNCTicketFromOrderContextLess(orden, tipoFacturaNC.Value, tipoDocumento, condicionIVA, clientConfiguration.IP1, clientConfiguration.Puerto1);
        }

        /// <summary>
        /// Builds a return ticket from the order's returns, under the original invoice type. Each
        /// return must have a quantity, total and VAT rate, or it throws naming the material.
        /// Return perceptions are copied unscaled, the date is the current time, and no payments
        /// list is set.
        /// </summary>
        public static Ticket CreateTicketDevolucionesFromOVParaAnulacion(OrdenVenta ov, int puerto, string ip, CondicionDeIVAModel con, TipoDeDocumentoModel tD, IContext context)
        {
            Ticket t = new Ticket();
            t.tipoFactura = AfipLookupService.GetTipoFacturaAFIP(context, ov.TIFA_ID_TIFA) ?? EnumTipoFactura.VALE;
            // Semicolons are removed and the name is cut to 40 characters without changing the
            // order.
            t.customerName = ov.ORDV_CLIE_NOMBRE == null ? null : ov.ORDV_CLIE_NOMBRE.Replace(";", "").Substring(0, Math.Min(ov.ORDV_CLIE_NOMBRE.Replace(";", "").Length, 40));
            if (long.TryParse(ov.ORDV_CLIE_CUIT, out long clienteCuitLong))
            {
                t.customerDocumentNumber = clienteCuitLong;
            }
            // The order itself must carry a VAT condition id, even though the printed condition
            // comes from the con argument.
            if (ov.COIV_ID_COIV == null)
            {
                throw new Exception("Error: la orden de venta no tiene condición de IVA.");
            }
            t.port = puerto;
            t.items = new List<TicketItem>();
            t.IP = ip;
            t.sellerCode = ov.CodigoVendedor;
            t.sellerName = ov.ORDV_VEHA_NOMBRE;
            t.pointOfSaleNumber = ov.PuntoDeVentaNumero;
            t.date = DateTime.Now;

            if (tD != null)
            {
                t.customerDocumentType = tD.TIDD_NUMERO_AFIP.Value;
            }
            if (con != null)
            {
                t.customerTipoResponsabilidadIVA = GetCondicionIVAFromString(con.COIV_NOMBRE);
            }

            foreach (Devolucion dev in ov.Devoluciones)
            {
                if (dev.Cantidad == null)
                {
                    throw new Exception("Error en la devolución de " + dev.MATE_NOMBRE + ": la cantidad es nula.");
                }
                if (dev.Total == null)
                {
                    throw new Exception("Error en la devolución de " + dev.MATE_NOMBRE + ": el total es nulo.");
                }
                if (dev.porcentajeIva == null)
                {
                    throw new Exception("Error en la devolución de " + dev.MATE_NOMBRE + ": el porcentaje de IVA es nulo.");
                }

                t.items.Add(new TicketItem
                {
                    title = dev.MATE_NOMBRE,
                    quantity = dev.Cantidad.Value,
                    total = dev.Total.Value,
                    alicIVA = dev.porcentajeIva.Value,
                    impuestoInterno = dev.porcentajeImpuestoInterno ?? 0
                });
            }
            t.perceptions = BuildPerceptions(ov.PercepcionesDevoluciones);
            t.facturaManual = ov.ORDV_MANUAL;
            return t;
        }

        /// <summary>
        /// A null source gives an empty list. Each amount is multiplied by relacion, and return
        /// tickets use the default of 1.
        /// </summary>
        private static List<TicketPerception> BuildPerceptions(IEnumerable<PercepcionDeOV> percepciones, decimal relacion = 1)
        {
            List<TicketPerception> perceptions = new List<TicketPerception>();

            if (percepciones != null)
            {
                foreach (var p in percepciones)
                {
                    perceptions.Add(new TicketPerception
                    {
                        title = p.PEDO_IMPUESTO,
                        amount = p.PEDO_IMPORTE * relacion
                    });
                }
            }
            return perceptions;
        }

        /// <summary>
        /// Credit-note variant of the return ticket that does its own lookups. A missing VAT
        /// condition falls back to final consumer and a missing document type leaves it null.
        /// Return values are read with .Value unchecked, so a null quantity, total or rate throws
        /// InvalidOperationException.
        /// </summary>
        public static Ticket CrearTicketDevolucionParaVenta(OrdenVenta orden, IContext context, ClientConfiguration clientConfiguration)
        {
            CondicionDeIVAModel condIVA = AfipLookupService.GetCondicionIVAFromId(context, orden.COIV_ID_COIV);
            TipoDeDocumentoModel tipoDoc = AfipLookupService.GetTipoDocumentoAFIPFromId(context, orden.TIDD_ID_TIDD);

            EnumTipoFactura? tipoFacturaNC = AfipLookupService.GetTipoNCFromTipoFactura(context, orden.TIFA_ID_TIFA);

            Ticket t = new Ticket();
            // If no credit-note type matches, the ticket is printed as VALE.
            t.tipoFactura = tipoFacturaNC ?? EnumTipoFactura.VALE;
            t.customerName = orden.ORDV_CLIE_NOMBRE == null ? null : orden.ORDV_CLIE_NOMBRE.Replace(";", "").Substring(0, Math.Min(orden.ORDV_CLIE_NOMBRE.Replace(";", "").Length, 40));
            if (long.TryParse(orden.ORDV_CLIE_CUIT, out long clienteCuitLong))
            {
                t.customerDocumentNumber = clienteCuitLong;
            }
            t.customerDocumentType = tipoDoc?.TIDD_NUMERO_AFIP;
            t.customerTipoResponsabilidadIVA = GetCondicionIVAFromString(condIVA?.COIV_NOMBRE);
            t.port = clientConfiguration.Puerto1;
            t.items = new List<TicketItem>();
            t.IP = clientConfiguration.IP1;
            t.sellerCode = orden.CodigoVendedor;
            t.sellerName = orden.ORDV_VEHA_NOMBRE;
            t.pointOfSaleNumber = orden.PuntoDeVentaNumero;
            t.date = DateTime.Now;

            foreach (Devolucion dev in orden.Devoluciones)
            {
                t.items.Add(new TicketItem
                {
                    title = dev.MATE_NOMBRE,
                    quantity = dev.Cantidad.Value,
                    total = dev.Total.Value,
                    alicIVA = dev.porcentajeIva.Value,
                    impuestoInterno = dev.porcentajeImpuestoInterno ?? 0
                });
            }
            t.perceptions = BuildPerceptions(orden.PercepcionesDevoluciones);

            t.payments = new List<TicketPayment>();
            foreach (Cobro ent in orden.Cobros)
            {
                // Only negative payments that are not the return concept itself are listed. A null
                // TOTAL_A_PAGAR compares as false and is skipped.
                if (ent.TOTAL_A_PAGAR < 0 && ent.FORMA_DE_PAGO != CobroManager.K_DEVOLUCION)
                {
                    t.payments.Add(new TicketPayment
                    {
                        amount = (decimal)YUtils.IsNull(ent.TOTAL_A_PAGAR, 0),
                        conceptCode = !string.IsNullOrEmpty(ent.CDCE_CODIGO) ? ent.CDCE_CODIGO : null,
                        concept = ent.FORMA_DE_PAGO
                    });
                }
            }

            t.facturaManual = orden.ORDV_MANUAL;

            return t;
        }

        /// <summary>
        /// Both values are rounded to two decimals before subtracting: paid 150.004 and Total
        /// 120.456 give 150.00 - 120.46 = 29.54. The result is negative when the order is
        /// underpaid.
        /// </summary>
        public static decimal CalcularValeAFavor(OrdenVenta orden)
        {
            return Math.Round(orden.ORDV_TOTAL_CANCELADO, 2) - Math.Round(orden.Total.Value, 2);
        }

        /// <summary>
        /// Produces a VALE ticket with one zero-VAT line for the given amount. No customer or date
        /// is set.
        /// </summary>
        public static Ticket BuildValeAFavorTicket(decimal afavor, int nroTicket, int puerto, string ip)
        {
            var t = new Ticket();
            t.tipoFactura = EnumTipoFactura.VALE;
            t.port = puerto;
            t.IP = ip;
            t.items = new List<TicketItem>
            {
                new TicketItem
                {
                    title = "Vale a favor - ticket " + nroTicket.ToString(),
                    total = afavor,
                    quantity = 1,
                    alicIVA = 0,
                }
            };
            return t;
        }
    }
}
