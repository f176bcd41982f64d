/*
 * Refreshes an order's derived display and pricing fields after it is loaded, changing the order
 * in place and returning the same instance. Procesar walks three lists in turn. Detail lines and
 * returns are refilled from their material in the repository. Payments get their payment-method
 * text, instalment text and surcharge or discount label. The repository and the branch id come
 * from process-wide singletons, while the client configuration given to the constructor decides
 * which lines are read-only.
 */
using System.Collections.Generic;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using System;
using System.Linq;
using CalmeFen.POS.Helpers;
using CalmeFen.Interfaces.Exceptions;

namespace CalmeFen.POS.Business.Helpers
{
    public class ActualizadorDeOrden
    {
        /// <summary>
        /// Only ModificaPrecio is read from it, to decide whether lines are editable.
        /// </summary>
        private ClientConfiguration _clientConfiguration;
        /// <summary>
        /// Read from the singleton context on each access rather than captured at construction, so
        /// every lookup uses the context's current branch.
        /// </summary>
        private long sucursalId => SingletonPOS<Context>.Instance.SucursalId;
        public ActualizadorDeOrden(ClientConfiguration clientConfiguration)
        {
            this._clientConfiguration = clientConfiguration;
        }
        /// <summary>
        /// Each list may be null and is then skipped. Lists are processed in the fixed order
        /// details, payments, returns, so an exception in a later step leaves earlier lists already
        /// updated.
        /// </summary>
        public OrdenVenta Procesar(OrdenVenta orden)
        {
            this.RecalculateAttributesDetalles(orden.Detalle);
            this.RecalculateAttributesCobros(orden.Cobros);
            this.RecalculateAttributesDevoluciones(orden.Devoluciones);

            return orden;
        }
        private void RecalculateAttributesDetalles(IEnumerable<OrdenVentaDetalle> lista)
        {
            if (lista != null)
            {
                // ToList copies the sequence so that List.ForEach can be used; the items
                // themselves are still updated in place.
                lista.ToList().ForEach(i => this.RecalculateAttributesDetalle(i));
            }
        }
        private void RecalculateAttributesDetalle(OrdenVentaDetalle detalle)
        {
            var p = 100;
            // Must run first, because the ISREADONLY line below reads MATE_ES_GENERICO, which this
            // call refreshes from the material.
            this.RecalculateAttributesItemDetalle(detalle);
            // A line is editable when the configuration allows price changes or the material is
            // generic; with ModificaPrecio false and a non-generic material the line is read-only.
            detalle.ISREADONLY = !this._clientConfiguration.ModificaPrecio && !detalle.MATE_ES_GENERICO;
            // Discount amount for the whole line: quantity times final unit price times
            // PorcentajeDto divided by p.
            detalle.TotalDescontado = detalle.Cantidad * detalle.PrecioUnitarioFinal * (detalle.PorcentajeDto / p);
        }
        private void RecalculateAttributesItemDetalle(ItemDetalle itemDetalle)
        {
            // A line without a material id cannot be refreshed, so processing stops; the message
            // carries the line's remoteId.
            if (itemDetalle.MATE_ID_MATE == null)
            {
                throw new NullReferenceException(string.Format("El detalle de orden no tiene material({0})", itemDetalle.remoteId));
            }
            var material = SingletonPOS<Repository.Repository>.Instance.Material.GetInstance(itemDetalle.MATE_ID_MATE.Value);
            itemDetalle.MATE_NOMBRE = material.MATE_NOMBRE;
            itemDetalle.MATE_ES_GENERICO = material.MATE_ES_GENERICO.Value;
            itemDetalle.MATE_PROV_CODIGO = material.MATE_PROV_CODIGO;
            // Missing IVA or internal-tax rates become 0 instead of staying null.
            itemDetalle.porcentajeIva = material.PorcentajeIVA == null ? 0 : material.PorcentajeIVA;
            itemDetalle.porcentajeImpuestoInterno = material.IMPUESTO_INTERNO == null ? 0 : material.IMPUESTO_INTERNO;
            // Set to "D" for every item passed here, returns included.
            itemDetalle.TIPO = "D";
        }
        private void RecalculateAttributesCobros(IEnumerable<Cobro> lista)
        {
            if (lista != null)
            {
                lista.ToList().ForEach(i => this.RecalculateAttributesCobro(i));
            }
        }
        /// <summary>
        /// Order matters: the card step reads CDCE_ID_CDCE and BANC_ID_BANC, and the cash step runs
        /// last, for payments without an electronic concept.
        /// </summary>
        private void RecalculateAttributesCobro(Cobro cobro)
        {
            this.RecalculateAttributesCobroFormasDePago(cobro);
            this.RecalculateAttributesCobroDescuentosTarjeta(cobro);
            this.RecalculateAttributesCobroDescuentosEfectivo(cobro);
        }
        /// <summary>
        /// With an electronic concept, both method names come from the concept. With a bank as
        /// well, FORMA_DE_PAGO2 becomes "&lt;bank name&gt; &lt;concept name&gt;"; without a bank,
        /// CDCE_CODIGO gets the concept's short name. Payments with no concept are labelled with
        /// the cash constant.
        /// </summary>
        private void RecalculateAttributesCobroFormasDePago(Cobro cobro)
        {
            ConceptoCobroElectronico cce;
            Banco banco;
            if (cobro.CDCE_ID_CDCE != null)
            {
                cce = SingletonPOS<Repository.Repository>.Instance.ConceptoCobroElectronico.GetInstance(cobro.CDCE_ID_CDCE.Value);
                if (cce == null)
                {
                    throw new InstanceNotFoundException("No se pudo recuperar la orden ya que no se encontró un concepto de cobro electrónico con id " + cobro.CDCE_ID_CDCE.Value);
                }
                cobro.FORMA_DE_PAGO = cce.CDCE_NOMBRE;
                cobro.FORMA_DE_PAGO2 = cce.CDCE_NOMBRE;
                if (cobro.BANC_ID_BANC != null)
                {
                    banco = SingletonPOS<Repository.Repository>.Instance.Banco.GetInstance(cobro.BANC_ID_BANC.Value);
                    cobro.FORMA_DE_PAGO2 = banco.BANC_NOMBRE + " " + cobro.FORMA_DE_PAGO2;
                }
                else
                {
                    cobro.CDCE_CODIGO = cce.CDCE_DIMINUTIVO;
                }
            }
            else
            {
                cobro.FORMA_DE_PAGO = HelperCobro.K_PAGO_EFECTIVO;
                cobro.FORMA_DE_PAGO2 = HelperCobro.K_PAGO_EFECTIVO;
            }
        }
        private void RecalculateAttributesCobroDescuentosTarjeta(Cobro cobro)
        {
            // A null or zero COBR_CUOTAS leaves CUOTAS and RECARGO_DESCUENTO untouched.
            if (cobro.COBR_CUOTAS > 0)
            {
                if (cobro.CDCE_ID_CDCE != null)
                {
                    // For example, 3 instalments on a card subtotal of 100 give "3 cuotas de
                    // $33.33", with the decimal separator taken from the current culture.
                    cobro.CUOTAS = $"{cobro.COBR_CUOTAS} cuotas de ${Math.Round((double)cobro.COBR_SUBTOTAL_TARJETA.Value / (double)cobro.COBR_CUOTAS.Value, 2)}";
                    // The bank id may be null here; the rule is looked up by bank, current branch
                    // and concept.
                    var dyr = SingletonPOS<Repository.Repository>.Instance.DescuentosYRecargosTarjeta.GetFromBancoSucursalConcepto(cobro.BANC_ID_BANC, this.sucursalId, cobro.CDCE_ID_CDCE.Value);
                    if (dyr != null)
                    {
                        // The rate for n instalments is read by reflection from a property named
                        // DETA_n, so 3 instalments read DETA_3. If no such property exists, value
                        // is null and is still passed to TextoDescuentoRecargo.
                        var p = dyr.GetType().GetProperty($"DETA_{cobro.COBR_CUOTAS}");
                        var value = (decimal?)p?.GetValue(dyr, null);
                        cobro.RECARGO_DESCUENTO = HelperCobro.TextoDescuentoRecargo(value);
                    }
                }
                else
                {
                    // Instalments without an electronic concept get no instalment text.
                    cobro.CUOTAS = null;
                }
            }
        }
        private void RecalculateAttributesCobroDescuentosEfectivo(Cobro cobro)
        {
            // Multiplier that turns a negative percentage into the positive figure shown in the
            // discount label.
            decimal p = -1;
            // Uses the branch's cash rule, for payments without an electronic concept only.
            var dyre = SingletonPOS<Repository.Repository>.Instance.DescuentosYRecargosEfectivo.GetFromSucursal(this.sucursalId);
            // The branch rule is fetched for every payment, card ones included, before the concept
            // check.
            if (dyre != null && cobro.CDCE_ID_CDCE == null)
            {
                // A percentage of 0 writes no label. A DYRE_PORCENTAJE of 5 gives "Recargo de 5
                // %", and -5 is multiplied by p to give "Descuento de 5 %".
                if (dyre.DYRE_PORCENTAJE > 0)
                {
                    cobro.RECARGO_DESCUENTO = "Recargo de " + dyre.DYRE_PORCENTAJE + " %";
                }
                else if (dyre.DYRE_PORCENTAJE < 0)
                {
                    var total = p * dyre.DYRE_PORCENTAJE;
                    cobro.RECARGO_DESCUENTO = "Descuento de " + total + " %";
                }
            }
        }
        private void RecalculateAttributesDevoluciones(IEnumerable<Devolucion> lista)
        {
            if (lista != null)
            {
                lista.ToList().ForEach(i => this.RecalculateAttributesDevoluciones(i));
            }
        }
        private void RecalculateAttributesDevoluciones(Devolucion devolucion)
        {
            // Same material refresh as detail lines, so the same missing-material exception
            // applies to returns.
            this.RecalculateAttributesItemDetalle(devolucion);
            devolucion.ISREADONLY = !this._clientConfiguration.ModificaPrecio && !devolucion.MATE_ES_GENERICO;
            // The return subtotal takes no discount into account: 2 units at a final price of 15
            // give 30.
            devolucion.subtot = devolucion.Cantidad * devolucion.PrecioUnitarioFinal;
        }
    }
}
