/*
 * Creates, prices, checks, classifies and saves point-of-sale sales orders (OrdenVenta) through
 * static helpers that hold no state of their own and read defaults from the ClientConfiguration
 * singleton. A new order comes from CreateNewOV and takes its proposed invoice number from the
 * counter row for its invoice type and point of sale. Perceptions are computed from the order's
 * rates, and item prices are converted between net and final using VAT and internal tax.
 * IsValidToSave returns at most one message and code. ClasificarFacturacion picks a billing
 * scenario that the Marcar methods apply by setting ORDV_CODIGO_POS and delivery-note flags, and
 * SaveOrder then persists the order with retries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CalmeFen.POS.Model;
using CalmeFen.POS.Core;
using CalmeFen.POS.Business.Models;
using CalmeFen.Libs;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Helpers
{
    public class HelperOrden
    {
        /// <summary>
        /// Fills a fresh order from the configuration singleton and the given branch. The
        /// configured TipoDeFacturaId must have a value, and the configured point of sale must load
        /// with a PUVE_NUMERO, because both are read with .Value.
        /// </summary>
        public static OrdenVenta CreateNewOV(IContext context, long sucursalId)
        {
            var cc = CalmeFen.POS.Core.SingletonPOS<ClientConfiguration>.Instance;
            OrdenVenta ov = new OrdenVenta();

            var observacionVenta = cc.ObservacionesDefault;
            ov.ORDV_OBSERVACION = observacionVenta;
            ov.TIFA_ID_TIFA = cc.TipoDeFacturaId.Value;

            ov.PUVE_ID_PUVE = cc.PuntoDeVentaId;

            // The point-of-sale record is loaded only to copy its printed number onto the order;
            // the id stays the configured one.
            var puntoDeVenta = (PuntoVenta)new RepPuntoVenta().GetInstance(context, ov.PUVE_ID_PUVE, false);
            ov.PuntoDeVentaNumero = (int)puntoDeVenta.PUVE_NUMERO.Value;

            ov.CAJA_ID_CAJA = Helpers.HelperCobro.GetCajaIdDefault(cc);
            ov.SUCU_ID_SUCU = sucursalId;
            ov.ORDV_POS = true;
            ov.ORDV_DESPACHAR_REMITO = true;
            // The order number is the first four ASCII bytes of the GUID string read as an Int32
            // in the platform's byte order, so the GUID string needs at least four characters.
            ov.ORDV_NRO_ORDEN = BitConverter.ToInt32(Encoding.ASCII.GetBytes(ov.ORDV_GUID), 0);

            return ov;
        }
        /// <summary>
        /// Proposes the next invoice number as the stored last number plus one. The stored counter
        /// is only read here, never advanced, so calling this twice gives the same number.
        /// </summary>
        public static void CompleteNextInvoiceNumber(OrdenVenta orden, IContext context)
        {
            // Without an invoice type or a point of sale (id 0) there is no counter to read, so
            // the invoice number is cleared.
            if(orden.TIFA_ID_TIFA == null || orden.PUVE_ID_PUVE == 0)
            {
                orden.ORDV_NRO_FACTURA = null;
                return;
            }
            var repTiFa = new CalmeFen.POS.Repository.RepNroPorPtoDeVenta();
            // The first numbering row matching the type and point-of-sale pair is used.
            var tFacturas = (NroPorPtoDeVenta)repTiFa.GetInstances(context, "TIFA_ID_TIFA =" +
                orden.TIFA_ID_TIFA + " AND PUVE_ID_PUVE =" + orden.PUVE_ID_PUVE).FirstOrDefault();

            //busco el registro en la tabla de numeracion por tipo de factura y pto de venta
            if (tFacturas == null)
            {
                // A missing counter row is created and saved with last number 0, so the first
                // invoice for a new pair is numbered 1.
                tFacturas = new NroPorPtoDeVenta();
                tFacturas.NPPD_ULTIMO_NUMERO_FV = 0;
                tFacturas.TIFA_ID_TIFA = orden.TIFA_ID_TIFA;
                tFacturas.PUVE_ID_PUVE = orden.PUVE_ID_PUVE;
                repTiFa.SaveInstance(tFacturas, context, true);
            }
            orden.ORDV_NRO_FACTURA = tFacturas.NPPD_ULTIMO_NUMERO_FV + 1;
        }
        public static void CalculatePercepciones(OrdenVenta orden, IContext context)
        {
            // The base is the net with per-item discounts plus the payment-form surcharge or
            // discount, scaled by the factor RelacionNetoTotal returns.
            var neto = orden.netoConDtosPorItem + orden.RecargoODescuentoPorFormaCobro * orden.RelacionNetoTotal();
            // Passing null as the previous list means sales perceptions are always recomputed from
            // the rates, with no hand-edited amount kept.
            orden.Percepciones = CalcularPercepcionesSobre(orden.AlicuotasPercepciones, neto, null);
            // Return perceptions get their current list passed in, so amounts set by
            // SetTotalPercepcionesDevoluciones (marked as hand-edited) survive this recalculation.
            orden.PercepcionesDevoluciones = CalcularPercepcionesSobre(orden.AlicuotasPercepciones, orden.netoDevolucionesConDtos, orden.PercepcionesDevoluciones, esDevolucion: true);
        }

        /// <summary>
        /// Builds one entry per rate, in rate order. A hand-edited previous entry for the same tax
        /// is reused as is, with only its return flag updated. Otherwise the amount is neto × rate
        /// / 100, e.g. 1000 at 3 gives 30. When neto is null or 0, no entry is made for that rate.
        /// Previous entries that are not hand-edited, or whose tax no longer has a rate, are
        /// dropped.
        /// </summary>
        private static List<PercepcionDeOV> CalcularPercepcionesSobre(List<Percepcion> alicuotas, decimal? neto, List<PercepcionDeOV> anteriores, bool esDevolucion = false)
        {
            var percepcionesNuevas = new List<PercepcionDeOV>();
            if (alicuotas == null || alicuotas.Count == 0)
            {
                return percepcionesNuevas;
            }
            foreach (var alicuota in alicuotas)
            {
                var existente = anteriores == null ? null : anteriores.FirstOrDefault(p => p.PEDO_EDITADO_A_MANO && p.PEDO_IMPUESTO == alicuota.Impuesto);
                if (existente != null)
                {
                    existente.PEDO_ES_DEVOLUCION = esDevolucion;
                    percepcionesNuevas.Add(existente);
                }
                else if (neto != null && neto != 0)
                {
                    percepcionesNuevas.Add(new PercepcionDeOV
                    {
                        PEDO_IMPUESTO = alicuota.Impuesto,
                        PEDO_IMPORTE = neto.Value * alicuota.Alicuota / 100,
                        PEDO_ES_DEVOLUCION = esDevolucion,
                    });
                }
            }
            return percepcionesNuevas;
        }

        /// <summary>
        /// Spreads a given return-perception total over the order's rates in proportion to weights.
        /// Each weight is the current nonzero amount for that tax, or the rate itself.
        /// </summary>
        public static void SetTotalPercepcionesDevoluciones(OrdenVenta orden, decimal total)
        {
            var alicuotas = orden.AlicuotasPercepciones;
            if (alicuotas == null || alicuotas.Count == 0)
            {
                return;
            }
            var actuales = orden.PercepcionesDevoluciones ?? new List<PercepcionDeOV>();
            var pesos = alicuotas.Select(alicuota =>
            {
                var existente = actuales.FirstOrDefault(p => p.PEDO_IMPUESTO == alicuota.Impuesto);
                // A zero or missing amount falls back to the rate, so a tax with no current amount
                // still gets a share.
                if (existente == null || existente.PEDO_IMPORTE == 0)
                {
                    return alicuota.Alicuota;
                }
                return existente.PEDO_IMPORTE;
            }).ToList();

            decimal totalPesos = pesos.Sum();
            // With all weights zero there is nothing to split by, and the existing return
            // perceptions are left untouched.
            if (totalPesos == 0)
            {
                return;
            }

            var percepcionesDevolucion = new List<PercepcionDeOV>();
            decimal totalAsignado = 0;
            for (int index = 0; index < alicuotas.Count; index++)
            {
                // Each share is rounded to cents, and the last rate takes the remainder so the
                // parts add up exactly to total. For example, total 100 with weights 3 and 1.5
                // gives 66.67, then 100 − 66.67 = 33.33.
                decimal importe = index == alicuotas.Count - 1 ? total - totalAsignado : Math.Round(total * pesos[index] / totalPesos, 2);
                totalAsignado += importe;

                var nuevaPercepcion = new PercepcionDeOV
                {
                    PEDO_IMPUESTO = alicuotas[index].Impuesto,
                    PEDO_IMPORTE = importe,
                    PEDO_EDITADO_A_MANO = true,
                    PEDO_ES_DEVOLUCION = true
                };
                percepcionesDevolucion.Add(nuevaPercepcion);
            }
            orden.PercepcionesDevoluciones = percepcionesDevolucion;
        }

        /// <summary>
        /// Final price = net × (1 + VAT/100), rounded to 4 decimals, plus net × internal-tax% /
        /// 100, which is added unrounded. For example, net 100 with VAT 21 and internal tax 5 gives
        /// 121 + 5 = 126.
        /// </summary>
        public static void CompletePrecioFinalFromUnitario(ItemDetalle det)
        {
            int cent = 100;
            int uno = 1;
            var internal_val = (det.PrecioUnitario.Value * (decimal)YUtils.IsNull(det.porcentajeImpuestoInterno, 0m) / 100);
            det.PrecioUnitarioFinal = Convert.ToDecimal(Math.Round(Convert.ToDouble(det.PrecioUnitario * (uno + (det.porcentajeIva / cent))), 4)) + internal_val;
        }

        /// <summary>
        /// Inverse of CompletePrecioFinalFromUnitario: net = final / (1 + VAT/100 + internal/100),
        /// so 126 / 1.26 = 100. Results match only up to the 4-decimal rounding used in that
        /// direction. The internal-tax fraction gets 0m as its fallback.
        /// </summary>
        public static void CompletePrecioUnitarioFromFinal(ItemDetalle det)
        {
            int cent = 100;
            int uno = 1;
            var porcentajeIva = det.porcentajeIva / cent;
            var porcentajeImpuestoInterno = (decimal)YUtils.IsNull(det.porcentajeImpuestoInterno / cent, 0m);
            det.PrecioUnitario = det.PrecioUnitarioFinal / (uno + porcentajeIva + porcentajeImpuestoInterno);
        }

        /// <summary>
        /// Customer document checks come first. The later chain runs only if those pass, and within
        /// the chain the first failing check sets the message. The per-item loop always runs
        /// afterwards and can replace any earlier message, while code keeps whatever value the
        /// chain set.
        /// </summary>
        public static OrderValidationResult IsValidToSave(OrdenVenta orden, IContext context)
        {
            var cc = CalmeFen.POS.Core.SingletonPOS<ClientConfiguration>.Instance;
            var code = OrderValidationResult.OrderValidationCode.Generic;

            Log.wl($"[IsValidToSave] orderGuid={orden.ORDV_GUID}, tipoFac={orden.TIFA_NOMBRE}, total={orden.Total}, detailCount={orden.Detalle?.Count ?? 0}", context: context);
            string message = null;
            // Type A invoices always require document data. Type B invoices require it only when
            // the total exceeds MaximoSinCUIT.
            if (orden.TIFA_NOMBRE == "A" || orden.TIFA_NOMBRE == "TFA" ||
                ((orden.Total > cc.MaximoSinCUIT) && (orden.TIFA_NOMBRE == "TFB" || orden.TIFA_NOMBRE == "B")))
            {
                if (string.IsNullOrEmpty(orden.ORDV_CLIE_CUIT))
                {
                    message = "El cliente no tiene Número de documento";
                }
                else if (!orden.TIDD_ID_TIDD.HasValue)
                {
                    message = "El cliente no tiene Tipo de documento";
                }
                else if (!orden.COIV_ID_COIV.HasValue)
                {
                    message = "El cliente no tiene condición frente al IVA";
                }
            }
            // Filled by the discount check with the reason shown to the user.
            string whyNot;
            if (string.IsNullOrEmpty(message))
            {
                if (!orden.VEHA_ID_VEHA.HasValue)
                {
                    message = "Debe completar el vendedor";
                }
                else if (CobroElecSinCupon(orden))
                {
                    message = "Debe completar el Nro. de Cupón en los cobros electrónicos";
                }
                else if(!IsCurrentUserAuthorizedForDiscount(orden, orden.GetMaxDetailDiscountPercent(), context, out whyNot))
                {
                    message = "No está autorizado para este nivel de descuentos: " + whyNot;
                    code = OrderValidationResult.OrderValidationCode.DiscountAuthorizationRequired;
                }

                else if (orden.ORDV_CODIGO_POS == OrdenVenta.CodigoPos.FACTURARTODO && orden.HayPendienteDePago() && orden.ORDV_TOTAL_CANCELADO > 0) // facturar todo
                {
                    message = "Existe un pendiente de pago";
                }
                else if (orden.Cobros.Count == 0 && !cc.CtaCteBoton)
                {
                    message = "No existen cobros y no está habilitada la opción de Cta Cte";
                    code = OrderValidationResult.OrderValidationCode.CtaCteNotAllowed;
                }
                else if ((orden.Detalle.CountOfNullable() + orden.Devoluciones.CountOfNullable()) <= 0)
                {
                    message = "La orden de venta no tiene articulos ni devoluciones.";
                }
                else if ((orden.Detalle == null || orden.Detalle.Count() <= 0) && (orden.Devoluciones == null || orden.Devoluciones.Count() <= 0))
                {
                    message = "Debe seleccionar al menos un artículo";
                }
                else if (orden.Devoluciones.Count() > 0 && Math.Round(orden.Total ?? 0, 2) > Math.Round(orden.ORDV_TOTAL_CANCELADO, 2))
                {
                    message = "El Monto pagado es menor al total a pagar";
                }
                else if (orden.TieneDevolucionesRepetidas)
                {
                    message = "Existen devoluciones repetidas";
                }
            }
            // A later item overwrites the message set by an earlier one, so the reported problem
            // is the last failing item.
            foreach (var det in orden.Detalle)
            {
                if (det.MATE_ES_GENERICO && string.IsNullOrEmpty(det.DEDO_TEXTO_ADICIONAL))
                {
                    message = "El campo 'Texto adicional' es obligatorio para artículos genéricos.";
                }
                if (!det.PrecioUnitario.HasValue)
                    message = "El producto no tiene precio unitario neto " + det.DEDO_ARTICULO_CODIGO_BARR;
                else if (!det.PrecioUnitarioFinal.HasValue)
                    message = "El producto no tiene precio unitario final " + det.DEDO_ARTICULO_CODIGO_BARR;
                else if (!det.porcentajeIva.HasValue)
                    message = "El producto no tiene alícuota de IVA " + det.DEDO_ARTICULO_CODIGO_BARR;
                else
                {

                    // Net × (1 + VAT/100) may differ from the stored final price by at most 1
                    // currency unit. For example, net 100 at 21% passes with a final of 121.50 but
                    // fails with 122.50.
                    if (Math.Abs((det.PrecioUnitario.Value * (1 + (det.porcentajeIva.Value / 100))) - det.PrecioUnitarioFinal.Value) > 1)
                    {
                        message = string.Format("Inconsistencia entre Precio unitario y alícuota de IVA para el artículo {0}. Se recomienda reiniciar el POS. Detalle: Final Calculado={1}, Precio Unitario Neto={2}, Porcentaje IVA={3}%",
                                det.DEDO_ARTICULO_CODIGO_BARR,
                                det.PrecioUnitario.Value * (1 + (det.porcentajeIva.Value / 100)),
                                det.PrecioUnitario.Value,
                                det.porcentajeIva.Value);
                    }
                }
            }

            return new OrderValidationResult()
            {
                ok = string.IsNullOrEmpty(message),
                message = message,
                code = code
            };
        }

        /// <summary>
        /// The escalation record is looked up only when some discount is requested. A zero or null
        /// percentage is authorized without a lookup, because a lifted comparison with null is
        /// false.
        /// </summary>
        private static bool IsCurrentUserAuthorizedForDiscount(OrdenVenta orden, decimal? porcDescuento, IContext context, out string reason)
        {
            if (porcDescuento > 0)
            {
                var escalamiento = RepEscalamientoDeDescu.GetInstanceFromCurrentLogin(context);
                Log.wl(string.Format("[validateDiscount] user={0}, maxDiscount={1}, requested={2}", context.login, escalamiento?.ESDD_PORCENTAJE_MAXIMO, porcDescuento), context: context);
                return CheckDiscountAuthorization(escalamiento, context.login, porcDescuento, out reason);
            }
            else
            {
                reason = "Autorizado";
                return true;
            }
        }

        /// <summary>
        /// Rejects when a positive discount is requested and the user has no escalation record, or
        /// when the record's maximum is below the request. For example, a maximum of 10 with a
        /// request of 15 is rejected. A null request falls to the authorized branch.
        /// </summary>
        public static bool CheckDiscountAuthorization(EscalamientoDeDesc escalamiento, string userLogin, decimal? porcDescuento, out string reason)
        {
            if (porcDescuento > 0)
            {
                if (escalamiento == null)
                {
                    reason = "No se encontró un escalamiento de descuento para " + userLogin;
                    return false;
                }
                else if (escalamiento.ESDD_PORCENTAJE_MAXIMO < porcDescuento)
                {
                    reason = "El porcentaje máximo del escalamiento de ese usuario (" + escalamiento.ESDD_PORCENTAJE_MAXIMO + "%) es menor al descuento de la orden (" + porcDescuento + ")";
                    return false;
                }
                reason = "Autorizado";
                return true;
            }
            else
            {
                reason = "Autorizado";
                return true;
            }
        }

        /// <summary>
        /// A price is editable when the configuration allows price changes, and a generic article's
        /// price is always editable.
        /// </summary>
        public static bool CalcularEsReadOnly(bool esGenerico)
        {
            return !CalmeFen.POS.Core.SingletonPOS<ClientConfiguration>.Instance.ModificaPrecio && !esGenerico;
        }
        /// <summary>
        /// The customer's discount replaces the line percentage only when the customer has one;
        /// otherwise the current percentage stays.
        /// </summary>
        public static void AplicarDescuentoCliente(OrdenVentaDetalle det, ClienteModel cliente)
        {
            if (cliente != null && cliente.DESCUENTO != null)
            {
                det.PorcentajeDto = cliente.DESCUENTO;
            }
        }
        /// <summary>
        /// In manual mode the percentage is derived from the amount already typed. For example, 2 ×
        /// 50 = 100 with 15 off gives 15%. In the other mode the percentage comes from the
        /// customer. Either way, the discounted amount is then recomputed from the percentage.
        /// </summary>
        public static void RecalcularDescuentoDetalle(OrdenVentaDetalle det, ClienteModel cliente, bool aplicandoDescuentoManual)
        {
            int cent = 100;
            decimal? subtotal;
            if (aplicandoDescuentoManual)
            {
                subtotal = det.Cantidad * det.PrecioUnitarioFinal;
                // A zero subtotal gives 0% instead of dividing by zero.
                det.PorcentajeDto = subtotal != 0 ? (det.TotalDescontado * cent) / subtotal : 0;
            }
            else
            {
                AplicarDescuentoCliente(det, cliente);
            }
            det.TotalDescontado = (det.Cantidad * det.PrecioUnitarioFinal) * (det.PorcentajeDto / cent); // esto sirve para la carga por escaner
        }
        /// <summary>
        /// Reports whether any payment has a CDCE_ID_CDCE set but an operation number of 0.
        /// Validation treats this as an electronic payment with no coupon number.
        /// </summary>
        private static bool CobroElecSinCupon(OrdenVenta orden)
        {
            foreach (Cobro c in orden.Cobros)
            {
                if (c.CDCE_ID_CDCE != null && c.COBR_NRO_DE_OPERACION == 0)
                    return true;
            }

            return false;
        }
        // Escenarios del flujo de facturación, decididos a partir de la cobranza
        public enum FacturacionEscenario
        {
            SeñaPorPagoPrevio,     // cobranza previa -> "Seña por pago"
            ConfirmarVuelto,       // sin pendiente pero con vuelto -> confirmar y luego facturar todo
            FacturarTodo,          // sin pendiente y sin vuelto -> facturar todo
            ConfirmarEmitirSinCobros, // sin cobros y con cta cte -> confirmar y emitir sin cobros
            RechazarSinCobros,     // seña sin cobros y sin cta cte -> rechazar
            ConfirmarSeña,         // seña con cobros -> confirmar seña
        }
        /// <summary>
        /// Checks run in a fixed order, and the first match wins. Earlier tickets on a non-manual
        /// order take precedence over any payment state. Only orders still pending with nothing
        /// paid reach the current-account decision.
        /// </summary>
        public static FacturacionEscenario ClasificarFacturacion(OrdenVenta orden, bool manual, bool ctaCteBoton)
        {
            if (orden.ORDV_TOTAL_TICKETS_OV > 0 && !manual)
                return FacturacionEscenario.SeñaPorPagoPrevio;
            if (!orden.HayPendienteDePago())
                return orden.CobrosMayorAlTotal() ? FacturacionEscenario.ConfirmarVuelto : FacturacionEscenario.FacturarTodo;
            if (orden.ORDV_TOTAL_CANCELADO == 0)
                return ctaCteBoton ? FacturacionEscenario.ConfirmarEmitirSinCobros : FacturacionEscenario.RechazarSinCobros;
            return FacturacionEscenario.ConfirmarSeña;
        }
        /// <summary>
        /// Delivery-note assignment is turned on only when nothing is left to pay. Otherwise the
        /// flags on the items stay as they were.
        /// </summary>
        public static void MarcarSeñaPorPagoPrevio(OrdenVenta orden)
        {
            orden.ORDV_CODIGO_POS = OrdenVenta.CodigoPos.SEÑAR;
            if (!orden.HayPendienteDePago())
            {
                // Si se paga completo y tiene pagos anteriores, asignamos los articulos al remito
                foreach (var d in orden.Detalle)
                {
                    d.AsignarARemito = true;
                }
            }
        }
        public static void MarcarFacturarTodo(OrdenVenta orden)
        {
            orden.ORDV_CODIGO_POS = OrdenVenta.CodigoPos.FACTURARTODO;
        }
        /// <summary>
        /// Every item's delivery flag is overwritten: true unless noEntregar is set.
        /// </summary>
        public static void MarcarSeñaConEntrega(OrdenVenta orden, bool noEntregar)
        {
            orden.ORDV_CODIGO_POS = OrdenVenta.CodigoPos.SEÑAR;
            foreach (var item in orden.Detalle)
            {
                item.AsignarARemito = !noEntregar;
            }

        }
        /// <summary>
        /// The order's point of sale is switched to the manual one. Any existing TicketDeOv list is
        /// replaced by a single ticket for the order total. Without nroFacturaManual, the order's
        /// invoice number is left unchanged and the ticket gets none.
        /// </summary>
        public static void PrepareManualInvoice(OrdenVenta orden, PuntoVenta puntoVentaManual, int? nroFacturaManual = null)
        {
            orden.ORDV_MANUAL = true;
            orden.PuntoDeVentaNumero = (int)puntoVentaManual.PUVE_NUMERO.Value;
            orden.PUVE_ID_PUVE = (int)puntoVentaManual.id.Value;

            var ticket = new TicketDeOv
            {
                TIDO_TOTAL = orden.Total
            };

            if (nroFacturaManual != null)
            {
                orden.ORDV_NRO_FACTURA = nroFacturaManual;
                ticket.TIDO_NRO_FACTURA = nroFacturaManual;
            }

            orden.TicketDeOv = new List<TicketDeOv>() { ticket };
        }
        /// <summary>
        /// Saves with processOrder false, so ORDV_POS ends up false, and keep and sincronized true.
        /// The order date is the local time of sending.
        /// </summary>
        public static void SendToCashier(OrdenVenta order, IContext context)
        {
            order.ORDV_CODIGO_POS = OrdenVenta.CodigoPos.RESERVADODESDEVENDEDOR;
            order.ORDV_FECHA = DateTime.Now;
            SaveOrder(order, false, keep: true, context, sincronized: true);
        }
        public static void SaveOrder(OrdenVenta orden, bool processOrder, bool keep, IContext context, bool sincronized = false)
        {
            Log.wl("Guardando orden...", context: context);
            // This overwrites the ORDV_POS value that CreateNewOV set to true.
            orden.ORDV_POS = processOrder;
            orden.keep = keep;
            orden.sincronized = sincronized;

            foreach (var det in orden.Detalle)
            {
                // Items flagged for the delivery note are marked as assigned before saving. Items
                // not flagged keep their stored value, so assignment is never cleared here.
                if (det.AsignarARemito == true)
                {
                    if (!(det.DEDO_ASIGNADA_A_REMITO ?? false))
                        det.DEDO_ASIGNADA_A_REMITO = true;
                }
            }

            // One repository instance is reused across all save attempts.
            RepOrden repOrden = new RepOrden(context, SingletonPOS<ClientConfiguration>.Instance);
            int attempt = 0;
            bool done;

            // DoSave is tried once and then retried up to 60 more times, one second apart; after
            // that an exception is raised.
            while (!(done = DoSave(orden, context, repOrden)) && attempt < 60)
            {
                // The retries block the calling thread for up to about a minute before the
                // exception below.
                System.Threading.Thread.Sleep(1000);
                attempt++;
            }
            if (!done)
                throw new Exception("No se pudo guardar la orden.");
        }

        /// <summary>
        /// Any exception from the repository is logged and turned into false, so SaveOrder's loop
        /// can retry.
        /// </summary>
        private static bool DoSave(OrdenVenta orden, IContext context, RepOrden rep)
        {
            try
            {
                rep.SaveInstance(orden, context, false);
                return true;
            }
            catch (Exception ex)
            {
                Log.wl("Error al guardar la orden: " + ex, context: context);
                return false;
            }
        }
        /// <summary>
        /// Starts from a JSON round-trip copy of the remote order, so the result shares no objects
        /// with ordenRemota. Local items are then appended.
        /// </summary>
        public static OrdenVenta MergeOrden(OrdenVenta ordenLocal, OrdenVenta ordenRemota)
        {
            if (!ordenRemota.remoteId.HasValue)
                throw new Exception("Orden remota sin Id.");

            var ordenNueva = new OrdenVenta();

            ordenNueva = JSonUtils.DeserializeObject<OrdenVenta>(JSonUtils.SerializeObject(ordenRemota));

            // When the notes differ, the local notes win.
            if (ordenLocal.ORDV_OBSERVACION != ordenRemota.ORDV_OBSERVACION)
                ordenNueva.ORDV_OBSERVACION = ordenLocal.ORDV_OBSERVACION;

            foreach (var item in ordenLocal.Detalle)
            {
                // Membership is decided by the element type's Equals, so whether a local item
                // counts as already present depends on how that type defines equality. Local items
                // that are added are the same instances ordenLocal holds.
                if (!ordenNueva.Detalle.Contains(item))
                    ordenNueva.Detalle.Add(item);
            }
            foreach (var tkt in ordenLocal.TicketDeOv)
            {
                if (!ordenNueva.TicketDeOv.Contains(tkt))
                    ordenNueva.TicketDeOv.Add(tkt);
            }
            foreach (var dev in ordenLocal.Devoluciones)
            {
                if (!ordenNueva.Devoluciones.Contains(dev))
                    ordenNueva.Devoluciones.Add(dev);
            }
            foreach (var cob in ordenLocal.Cobros)
            {
                if (!ordenNueva.Cobros.Contains(cob))
                    ordenNueva.Cobros.Add(cob);
            }
            return ordenNueva;
        }
    }
}
