/*
 * Handles goods returned at the point of sale: it fills a return row from a material, recomputes
 * the row's discount and subtotal, adds the returned quantity back to stock, and links the return
 * to a payment on the sale order. CreateDevolucion prepares a row and RecalcularPercepcion keeps
 * its amounts consistent when the price or discount changes. AddStock writes the quantity to the
 * stock repository, and CrearOModificoCobroDevolucion mirrors the row total into one Cobro
 * attached to the OrdenVenta. Every method is static and works on the objects it is given or on
 * the shared context from General.GetContext().
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.POS.Business;
using CalmeFen.POS.Helpers.Finders;
using CalmeFen.Libs;
using System.Collections.ObjectModel;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Helpers
{
    public class HelperDevolucion
    {
        /// <summary>
        /// With action "desc" the percentage is derived from the discounted amount; with any other
        /// action the stored percentage is kept and the amount is recomputed. For example, with
        /// quantity 2, price 50 and 10 discounted, "desc" gives 10 * 100 / 100 = 10%. If the price
        /// later becomes 60, a call with another action keeps 10% and gives subtot 120 and
        /// discounted 12.
        /// </summary>
        public static void RecalcularPercepcion(Devolucion det, String action)
        {
            decimal HUNDRED = 100;

            PosLogEntry.WriteToLog(
                String.Format("[RecalcularPercepcion] materialId={0}, cantidad={1}, precioUnitario={2}, action={3}",
                det.MATE_ID_MATE, det.Cantidad, det.PrecioUnitarioFinal, action));

            // calculo el Porcentaje de Dto en base a lo que recibio de vuelto
            if (action == "desc")
            {
                det.PorcentajeDto = det.DEVO_TOTAL_DESCONTADO * HUNDRED / (det.Cantidad * det.PrecioUnitarioFinal);
            }
            // calculo el total de la devolucion para el nuevo Precio unitario final
            det.subtot = det.Cantidad * det.PrecioUnitarioFinal;
            det.DEVO_TOTAL_DESCONTADO = det.Cantidad * det.PrecioUnitarioFinal * (det.PorcentajeDto / HUNDRED);
            PosLogEntry.WriteToLog(
                String.Format("[RecalcularPercepcion] Recalculado: subtot={0}, totalDescontado={1}, porcentajeDto={2}",
                det.subtot, det.DEVO_TOTAL_DESCONTADO, det.PorcentajeDto));

        }

        /// <summary>
        /// Finds the stock row for the material at the return's location and adds Cantidad to it.
        /// If no row exists, a new one starts at 0, so the saved quantity equals the returned
        /// amount. If several rows match, only the first is updated.
        /// </summary>
        public static void AddStock(Devolucion d)
        {
            Stock stock;
            var stocks = RepStock.GetInstances(CalmeFen.POS.General.GetContext(), "MATE_ID_MATE=" + d.MATE_ID_MATE.ToString() + " AND CEDI_ID_CEDI=" + d.CEDI_ID_CEDI.ToString());
            if (stocks.Count() == 0)
            {
                stock = new Stock();
                stock.MATE_ID_MATE = d.MATE_ID_MATE;
                stock.CEDI_ID_CEDI = d.CEDI_ID_CEDI;
                stock.STOC_CANTIDAD = (decimal)0;
            }
            else
            {
                stock = stocks.First();
            }

            stock.STOC_CANTIDAD = stock.STOC_CANTIDAD + d.Cantidad;
            RepStock.SaveInstance(stock, CalmeFen.POS.General.GetContext(), false);
        }


        public static IList<Devolucion> GetEmptyDevolucionesRows(int cantRows)
        {
            IList<Devolucion> list = new List<Devolucion>();
            // The loop runs from 0 through cantRows inclusive, so it returns cantRows + 1 blank
            // rows (3 gives 4).
            for (int i = 0; i <= cantRows; i++)
            {
                list.Add(new Devolucion());
            }

            return list;
        }


        /// <summary>
        /// Fills the given Devolucion in place and returns that same instance. It copies code,
        /// name, taxes and prices from the material and marks the row with type "D".
        /// MATE_ES_GENERICO must have a value, because .Value is read directly.
        /// </summary>
        public static Devolucion CreateDevolucion(Material m, Devolucion devolucion, ObservableCollection<UbicacionStock> UbicacionesPorSucursal)
        {
            decimal defaultCantidad = 1;
            
            Devolucion detalle = devolucion;
            detalle.DEVO_ARTICULO_CODIGO_BARR = m.MATE_CODIGO_DE_BARRA;
            detalle.MATE_ID_MATE = m.id;
            detalle.MATE_ES_GENERICO = m.MATE_ES_GENERICO.Value;
            detalle.MATE_NOMBRE = m.MATE_NOMBRE;
            detalle.porcentajeImpuestoInterno = m.IMPUESTO_INTERNO;
            detalle.PrecioUnitario = m.MATE_PRECIO_DE_VENTA;
            detalle.porcentajeIva = m.PorcentajeIVA.HasValue ? m.PorcentajeIVA : (decimal)0;
            detalle.PrecioUnitarioFinal = m.PAPL_PRECIO_FINAL;

            detalle.TIPO = "D";

            PosLogEntry.WriteToLog(
                String.Format("[CreateDevolucion] materialId={0}, materialName={1}, sku={2}, precioFinal={3}",
                    m.id, m.MATE_NOMBRE, m.MATE_CODIGO_DE_BARRA, m.PAPL_PRECIO_FINAL));

            // Defaults apply only to unset fields, so a discount or quantity already entered on
            // the row is kept when the material is reassigned.
            if (!detalle.PorcentajeDto.HasValue)
                detalle.PorcentajeDto = (decimal)0;

            if (!detalle.TotalDescontado.HasValue)
                detalle.TotalDescontado = (decimal)0;

            if (!detalle.Cantidad.HasValue)
                detalle.Cantidad = defaultCantidad;

            // Uses the first location of the branch; an empty collection leaves the location null.
            detalle.CEDI_ID_CEDI = UbicacionesPorSucursal.FirstOrDefault()?.id;

            if (CalmeFen.POS.General.clientConfiguration.ModificaPrecio)
            {
                // deja modificar el precio siempre
                detalle.ISREADONLY = false;
            }
            else
            {
                // si no, solo deja modificar el precio cuando es generico
                detalle.ISREADONLY = !detalle.MATE_ES_GENERICO;
            }

            return detalle;
        }


        // Se inicia o continua un cobro de devolucion
        // Si la devolucion ya tiene un cobro se reutiliza, si no se crea y se agrega a la orden.
        public static void CrearOModificoCobroDevolucion(Devolucion dev, OrdenVenta orden)
        {
            // The concept is looked up by name, and the method stops with an error before touching
            // the Cobro if it does not exist.
            ConceptoCobroElectronico concepto = RepConceptoCobroElectronico.GetInstances(CalmeFen.POS.General.GetContext(),
            "CDCE_NOMBRE='" + CobroManager.K_DEVOLUCION + "'").FirstOrDefault();
            if (concepto == null)
                throw new Exception("Para poder trabajar con devoluciones es necesario crear un 'Concepto de cobro por sucursal' para esta sucursal, llamado 'Devolución'");

            Cobro cob = dev.cobro;
            if (dev.cobro == null)
            {
                cob = new Cobro();
                cob.COBR_FECHA = DateTime.Now;
                cob.SUCU_ID_SUCU = CalmeFen.POS.General.GetSucursalId();
                cob.Saved = false;
                cob.FORMA_DE_PAGO = CobroManager.K_DEVOLUCION;
                cob.FORMA_DE_PAGO2 = CobroManager.K_DEVOLUCION;
                dev.cobro = cob;

                orden.AddCobro(cob);
            }

            // The amount is set on every call, including calls that reuse an existing Cobro, so
            // repeated calls update the total instead of adding another payment to the order. A
            // null Total becomes zero.
            cob.COBR_TARJETA = Convert.ToDecimal(YUtils.IsNull(dev.Total, decimal.Zero));
            cob.CDCE_ID_CDCE = concepto.id;
            cob.COBR_R_D_TARJETA = 0;
        }
    }

}
