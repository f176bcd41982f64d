/*
 * Static cash-register operations over repositories: they keep the last voucher number per invoice
 * type and point of sale, open and close the caja, record deposits, and turn an order's pending
 * payments into cash-movement rows. Most methods resolve the working caja through
 * HelperCobro.GetCajaIdDefault, so they act on the caja set in ClientConfiguration. Opening writes
 * a CierreDeCaja row and updates the caja flag, while closing only flips the flag on the Caja row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Operaciones de caja sin UI: numeración de comprobantes, apertura y cierre de caja,
    /// depósitos y registro de movimientos.
    /// </summary>
    public static class CajaOperationsService
    {
        // Guarda el ultimo comprobante registrado
        public static long? SaveUltimoNumero(IContext context, long ultimoNumero, long? puntoDeVentaId, long? tipoFacturaId)
        {
            // Looks up the counter row for this invoice type and point-of-sale pair; if several
            // match, the first one is used.
            var nroPptoRep = new RepNroPorPtoDeVenta();
            var nroPptoDeVenta = (NroPorPtoDeVenta)nroPptoRep.GetInstances(context,
                "TIFA_ID_TIFA =" + tipoFacturaId + " AND PUVE_ID_PUVE =" + puntoDeVentaId).FirstOrDefault();

            // Si no existe... crear uno nuevo
            if (nroPptoDeVenta == null)
            {
                // With no existing row, a new one keyed by both ids is created, so the save below
                // inserts rather than updates.
                nroPptoDeVenta = new NroPorPtoDeVenta();
                nroPptoDeVenta.TIFA_ID_TIFA = tipoFacturaId;
                nroPptoDeVenta.PUVE_ID_PUVE = puntoDeVentaId;
            }

            // The stored value is overwritten without comparison, so a lower number replaces a
            // higher one; the method returns the same number it received.
            nroPptoDeVenta.NPPD_ULTIMO_NUMERO_FV = ultimoNumero;
            nroPptoRep.SaveInstance(nroPptoDeVenta, context, false);

            return ultimoNumero;
        }

        public static void CreoCierreDeCajaAbierta(IContext context, ClientConfiguration clientConfiguration, Caja caja)
        {
            var cierreDeCaja = new CierreDeCaja();

            cierreDeCaja.CIDC_FECHA_HORA = DateTime.Now;

            // A null caja falls back to the default caja id from the configuration, but in that
            // case no Caja row is marked open below.
            cierreDeCaja.CAJA_ID_CAJA = caja != null ? (long)caja.id : (long)HelperCobro.GetCajaIdDefault(clientConfiguration);
            cierreDeCaja.CIDC_LOGIN = context.login;
            cierreDeCaja.CIDC_CERRADA = false;
            cierreDeCaja.CIDC_TIPO_DE_ACCION = "Abrir Caja";

            var cierreDeCajaRep = new RepCierreDeCaja();
            cierreDeCajaRep.SaveInstance(cierreDeCaja, context, false);

            if (caja != null)
            {
                caja.CAJA_CERRADA = false;
                RepCaja.SaveInstance(caja, context, false);
            }
        }

        /// <summary>
        /// Returns null when the configured default caja id matches no row.
        /// </summary>
        public static Caja GetCajaActual(IContext context, ClientConfiguration clientConfiguration)
        {
            var cajaAFondear = HelperCobro.GetCajaIdDefault(clientConfiguration);
            return RepCaja.GetInstances(context, "CAJA_ID =" + cajaAFondear).FirstOrDefault();
        }

        public static bool IsCashOpen(Caja caja)
        {
            // A missing caja counts as closed; otherwise the caja is open when CAJA_CERRADA is
            // false.
            return caja == null ? false : !(bool)caja.CAJA_CERRADA;
        }

        public static bool CashIsOpen(IContext context, ClientConfiguration clientConfiguration)
        {
            return IsCashOpen(GetCajaActual(context, clientConfiguration));
        }

        /// <summary>
        /// Closing only sets CAJA_CERRADA and saves, and no CierreDeCaja record is written. Returns
        /// false when the default caja is not found.
        /// </summary>
        public static bool CerrarCaja(IContext context, ClientConfiguration clientConfiguration)
        {
            var caja = GetCajaActual(context, clientConfiguration);
            if (caja == null) return false;

            caja.CAJA_CERRADA = true;
            RepCaja.SaveInstance(caja, context, false);
            return true;
        }

        public static List<TipoDeDepositoModel> GetTiposDeDeposito(IContext context, ClientConfiguration clientConfiguration)
        {
            // The first option is a fixed entry with id 1 and description Fondeo; RealizarDeposito
            // recognises it by that description, not by its id.
            var tipos = new List<TipoDeDepositoModel>
            {
                new TipoDeDepositoModel(1, "Fondeo")
            };

            var cajaAFondear = HelperCobro.GetCajaIdDefault(clientConfiguration);
            // Every other caja becomes a deposit target under its own id. For example, default
            // caja 3 with cajas 1, 3 and 5 gives Fondeo, caja 1 and caja 5.
            var cajas = RepCaja.GetInstances(context, "CAJA_ID <> " + cajaAFondear);
            foreach (Caja caja in cajas)
            {
                tipos.Add(new TipoDeDepositoModel((long)caja.id, caja.CAJA_DESCRIPCION));
            }

            return tipos;
        }

        public static void RealizarDeposito(TipoDeDepositoModel tipo, Decimal monto, string observaciones, IContext context, ClientConfiguration clientConfiguration)
        {
            var depoRetiro = new DepositoORetiro
            {
                DEOR_FECHA = DateTime.Now,
                DEOR_MONTO = monto,
                DEOR_OBSERVACIONES = observaciones
            };

            // Fondeo puts the money into the default caja. Any other option moves it to the chosen
            // caja and records the default caja in CAJA_ID_CADE.
            if (tipo.Descripcion == "Fondeo")
            {
                depoRetiro.CAJA_ID_CAJA = HelperCobro.GetCajaIdDefault(clientConfiguration);
                depoRetiro.DEOR_TIPO = "Fondeo";
            }
            else
            {
                depoRetiro.CAJA_ID_CAJA = tipo.id;
                depoRetiro.CAJA_ID_CADE = HelperCobro.GetCajaIdDefault(clientConfiguration);
                depoRetiro.DEOR_TIPO = "Deposito";
            }

            var deoRep = new RepDepositoORetiro(context);
            deoRep.SaveInstance(depoRetiro, context, false);

            // Both kinds also write a cash movement for the same amount, as a cash payment
            // labelled Depósito.
            var rmc = new RegistroMovimientoCaja
            {
                COBR_TOTAL_A_PAGAR = monto,
                COBR_FECHA = DateTime.Now,
                COBR_FORMA_DE_PAGO = HelperCobro.K_PAGO_EFECTIVO,
                COBR_LOGIN = context.login,
                COBR_ARTICULOS = "Depósito"
            };

            var rmcRep = new RepRegistroMovimientoCaja(context);
            rmcRep.SaveInstance(rmc, context, false);
        }

        // Registra un movimiento de caja por cada cobro todavía no guardado de la orden
        public static void RegistroUnMovimientoCaja(IContext context, OrdenVenta ov)
        {
            //concatenar articulos en un string
            var articulos = string.Join(",", (from d in ov.Detalle select d.MATE_NOMBRE));

            // A null Cobros list writes nothing. Every movement row shares the item names from all
            // detail lines, joined with commas.
            if (ov.Cobros != null)
            {
                foreach (var cobro in ov.Cobros)
                {
                    // Payments that are already saved are skipped, so calling this again for the
                    // same order does not duplicate rows.
                    if (!cobro.Saved)
                    {
                        // Payments with a remoteId are skipped and stay unsaved. The amount is
                        // TOTAL_A_PAGAR when the payment has no currency or uses the default
                        // currency, and IMPORTE otherwise.
                        if (cobro.remoteId == null)
                        {
                            // Marked as saved only after SaveInstance succeeds, so a failed save
                            // is retried.

                            var rmc = new RegistroMovimientoCaja
                            {
                                COBR_FECHA = (DateTime)cobro.COBR_FECHA,
                                COBR_FORMA_DE_PAGO = cobro.FORMA_DE_PAGO,
                                COBR_TOTAL_A_PAGAR = cobro.MONE_ID_MONE == null || cobro.MONE_ID_MONE == (long)RepMoneda.GetInstances(context, "MONE_CODIGO = '" + HelperCobro.K_MONEDA_DEFAULT + "'").FirstOrDefault().id
                                    ? cobro.TOTAL_A_PAGAR : cobro.IMPORTE,
                                COBR_ARTICULOS = articulos,
                                COBR_VENDEDOR = ov.VEHA_ID_VEHA,
                                COBR_LOGIN = context.login,
                                ORDV_ID = (long)ov.id
                            };

                            var rmcRep = new RepRegistroMovimientoCaja();
                            rmcRep.SaveInstance(rmc, context, false);
                            cobro.Saved = true;
                        }
                    }
                }
            }
        }
    }
}
