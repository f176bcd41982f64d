/*
 * Handles return lines on a sales order: discount recalculation, restocking, filling a line from a
 * material, and the payments that refund each return. ActualizarCobrosDeDevolucion drives the
 * payment side. It zeroes payments of lines without an amount, then calls
 * CrearOModificoCobroDevolucion for each line with a non-zero total, which creates or reuses that
 * line's payment. Finally it adds a share of the order's return perception taxes to each payment,
 * split in proportion to the line totals.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.Libs;

namespace CalmeFen.POS.Helpers
{
    public static class HelperDevolucion
    {
        /// <summary>
        /// With action "desc" the percentage is first derived from the discount amount, then both
        /// subtotal and discount are rebuilt from it. Example: Cantidad 2, PrecioUnitarioFinal 50,
        /// DEVO_TOTAL_DESCONTADO 10 gives PorcentajeDto 1000 / 100 = 10, subtot 100 and a discount
        /// of 100 × (10 / 100) = 10.
        /// </summary>
        public static void RecalcularPercepcion(Devolucion det, string action)
        {
            int porcDecimal = 100;

            if (action == "desc")
            {
                det.PorcentajeDto = (det.DEVO_TOTAL_DESCONTADO * porcDecimal) / (det.Cantidad * det.PrecioUnitarioFinal);
            }

            det.subtot = det.Cantidad * det.PrecioUnitarioFinal;
            // Any other action keeps the stored percentage and only recomputes the amount from it.
            det.DEVO_TOTAL_DESCONTADO = (det.Cantidad * det.PrecioUnitarioFinal) * (det.PorcentajeDto / porcDecimal);
        }

        public static void AddStock(Devolucion d, IContext context)
        {
            HelperStock.AddStock(d.MATE_ID_MATE, d.CEDI_ID_CEDI, d.Cantidad, context);
        }

        public static IList<Devolucion> GetEmptyDevolucionesRows(int cantRows)
        {
            IList<Devolucion> result = new List<Devolucion>();
            // The bound is inclusive, so cantRows + 1 rows are returned, for example 4 rows for
            // cantRows 3.
            for (int i = 0; i <= cantRows; i++)
            {
                result.Add(new Devolucion());
            }
            return result;
        }

        /// <summary>
        /// The passed instance is changed in place and returned. Material data is always
        /// overwritten, but discount, total discounted and quantity are set only when null, so
        /// values entered earlier are kept.
        /// </summary>
        public static Devolucion CreateDevolucion(Material m, Devolucion devolucion, IEnumerable<UbicacionStock> ubicacionesPorSucursal)
        {
            int cantidadInicio = 1;
            Devolucion d = devolucion;

            d.DEVO_ARTICULO_CODIGO_BARR = m.MATE_CODIGO_DE_BARRA;
            d.MATE_ID_MATE = m.id;
            d.MATE_ES_GENERICO = m.MATE_ES_GENERICO.GetValueOrDefault();
            d.MATE_NOMBRE = m.MATE_NOMBRE;
            d.porcentajeImpuestoInterno = m.IMPUESTO_INTERNO;
            d.PrecioUnitario = m.MATE_PRECIO_DE_VENTA;

            d.porcentajeIva = m.PorcentajeIVA.GetValueOrDefault();

            d.PrecioUnitarioFinal = m.PAPL_PRECIO_FINAL;

            d.TIPO = "D";

            if (d.PorcentajeDto == null)
                d.PorcentajeDto = 0;
            if (d.TotalDescontado == null)
                d.TotalDescontado = 0;
            if (d.Cantidad == null)
                d.Cantidad = cantidadInicio;

            // The first location of the branch becomes the stock center; with no locations
            // CEDI_ID_CEDI ends up null.
            UbicacionStock ubicacionDefault = ubicacionesPorSucursal.FirstOrDefault();
            d.CEDI_ID_CEDI = ubicacionDefault?.id;

            d.ISREADONLY = HelperOrden.CalcularEsReadOnly(d.MATE_ES_GENERICO);
            
            return d;
        }

        public static void CrearOModificoCobroDevolucion(Devolucion dev, OrdenVenta orden, long sucursalId, IContext context)
        {
            // The concept is looked up by its name. Without it no refund payment can be built, so
            // the method throws before touching the return.
            ConceptoCobroElectronico concepto = RepConceptoCobroElectronico.GetInstances(context, "CDCE_NOMBRE='" + CobroManager.K_DEVOLUCION + "'").FirstOrDefault();
            if (concepto == null)
            {
                throw new Exception("Para poder trabajar con devoluciones es necesario crear un 'Concepto de cobro por sucursal' para esta sucursal, llamado 'Devolución'");
            }

           
            Cobro cobroDev= dev.cobro;
            // A new payment is made only when the return has none, and it is attached to both the
            // return and the order. Later calls reuse it, so repeated updates change amounts
            // instead of adding payments.
            if(dev.cobro==null)
            {
                cobroDev = new Cobro()
                {
                    COBR_FECHA = DateTime.Now,
                    SUCU_ID_SUCU = sucursalId,
                    Saved = false,
                    FORMA_DE_PAGO = CobroManager.K_DEVOLUCION,
                    FORMA_DE_PAGO2 = CobroManager.K_DEVOLUCION
                };
                dev.cobro = cobroDev;
                orden.AddCobro(cobroDev);
            }
            // A null return total becomes a zero payment amount.
            cobroDev.COBR_TARJETA = Convert.ToDecimal(YUtils.IsNull(dev.Total, 0.0m));
            cobroDev.CDCE_ID_CDCE = concepto.id;
            cobroDev.COBR_R_D_TARJETA = 0.0m;
        }
        /// <summary>
        /// Actualiza los cobros de devolución de la orden
        /// </summary>
        /// <param name="orden"></param>
        public static void ActualizarCobrosDeDevolucion(OrdenVenta orden, long sucursalId, IContext context)
        {
            // Rows with a null or zero total get no new payment and no share of the perception
            // taxes; a payment they already have is set to zero.
            foreach (Devolucion sinImporte in orden.Devoluciones.Where(d => d.cobro != null && (!d.Total.HasValue || d.Total.Value == 0m)))
            {
                sinImporte.cobro.COBR_TARJETA = 0m;
                sinImporte.cobro.NotifyPropertyChanged(nameof(Cobro.Subtotal));
                sinImporte.cobro.NotifyPropertyChanged(nameof(Cobro.TOTAL_A_PAGAR));
            }

            // Totals may be negative, since only zero and null are filtered out, so the sum below
            // can cancel to zero.
            List<Devolucion> devoluciones = orden.Devoluciones
                        .Where(d => d.Total.HasValue && d.Total.Value != 0m).ToList();

            if (devoluciones.Count == 0)
            {
                return;
            }

            decimal totalCobros = devoluciones.Sum(d => d.Total.Value);
            decimal totalPercepcionesDevoluciones = orden.TotalPercepcionesDevoluciones;
            decimal additionCuotaPercepcion = 0;

            for (int i = 0; i < devoluciones.Count; i++)
            {
                Devolucion d = devoluciones[i];
                CrearOModificoCobroDevolucion(d, orden, sucursalId, context);

                decimal additionAlCobro;
                if (totalCobros == 0)
                {
                    additionAlCobro = 0m; //Seria mucho más raro que totalCobros==0 y sea una devolucion con importe, pero no por ello invalido.
                }
                else
                {
                    // The last line takes the remainder, so the shares add up exactly to the
                    // perception total despite rounding. Example: perceptions 10.00 over totals 1,
                    // 1, 1 gives 3.33, 3.33 and 10.00 − 6.66 = 3.34.
                    if (i == devoluciones.Count - 1)
                    {
                        additionAlCobro = totalPercepcionesDevoluciones - additionCuotaPercepcion;
                    }
                    else
                    {
                        additionAlCobro = Math.Round((totalPercepcionesDevoluciones * d.Total.Value) / totalCobros, 2);
                    }
                }

                additionCuotaPercepcion += additionAlCobro;

                // The payment refunds the return total plus its perception share, and the change
                // notices let bound views refresh their totals.
                d.cobro.COBR_TARJETA = (d.Total.Value + additionAlCobro);
                d.cobro.NotifyPropertyChanged(nameof(Cobro.Subtotal));
                d.cobro.NotifyPropertyChanged(nameof(Cobro.TOTAL_A_PAGAR));
            }
        }
    }
}
