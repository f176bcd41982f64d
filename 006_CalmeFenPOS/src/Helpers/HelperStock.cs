using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;
using CalmeFen.Libs;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Helpers
{
    public class HelperStock
    {
        /// <summary>
        /// Resolves which CEDI (location) to use for an article, based on the cascade logic.
        /// </summary>
        /// <param name="cediId">Current CEDI from the row (null when row has no location)</param>
        /// <param name="sucursalId">Sucursal of the sale document</param>
        /// <param name="mateId">Product ID</param>
        /// <param name="context">DB context</param>
        /// <returns>AUTO-RESOLVED CEDI ID and whether a warning should be shown</returns>
        public static StockResolution ResolveStockForArticulo(long? cediId, long sucursalId, long mateId, IContext context)
        {
            // CASO 1: El artículo ya tiene CEDI asignado → usar ese CEDI
            if (cediId != null)
            {
                // A location already on the row is kept as is, with no warning, even when its
                // stock is zero or it has no stock record for this product.
                Stock stock = RepStock.GetStockAtUbicacionByMateId(cediId.Value, mateId, context);
                // A missing record or a null quantity both count as zero stock.
                decimal stockAmount = stock != null ? YUtils.IsNull<decimal>(stock.STOC_CANTIDAD, 0, stock.STOC_CANTIDAD.GetValueOrDefault()) : 0;
                return new StockResolution { CediId = cediId, Stock = stockAmount, ShowNoStockWarning = false };
            }

            // CASO 2 y 3: No hay CEDI en la row → resolución automática
            DataTable stockDT = RepStock.GetDetailedStockInSucursal(sucursalId, mateId, context);
            // Only the first row is used, so which location is picked depends on the row order
            // returned by GetDetailedStockInSucursal.
            if (stockDT.Rows.Count > 0)
            {
                // SUCURSALES CON STOCK REAL: el stock está en CEDIs, auto-resolvemos al primero que tenga stock
                Stock s = RepStock.GetFromDR(stockDT.Rows[0], context);
                long? resolvedCediId = s.CEDI_ID_CEDI;
                decimal stockAmount = YUtils.IsNull<decimal>(s.STOC_CANTIDAD, 0, s.STOC_CANTIDAD.GetValueOrDefault());
                return new StockResolution { CediId = resolvedCediId, Stock = stockAmount, ShowNoStockWarning = false };
            }

            // VIRTUALES: no hay stock en CEDIs (y tampoco estaríamos en este punto si hubiera CEDI con stock)
            // NO hay fallback a CEDI vinculado → CEDI null, Stock 0, mostrar advertencia
            return new StockResolution { CediId = null, Stock = 0, ShowNoStockWarning = true };
        }

        /// <summary>
        /// Descuenta stock a las instancias de stock relacionadas con este articulo y ubicacion
        /// </summary>
        /// <param name="d">Producto a descontar en stock instancia</param>
        /// <param name="context">Instancia de contexto</param>
        public static void DiscountStock(OrdenVentaDetalle d, IContext context)
        {
            CalmeFen.Libs.Log.wl("[sell.DiscountStock] ", 0, context, false);
            //Consigo los stocks correspondientes al articulo que quiero descontar
            List<Stock> Stocks = RepStock.GetInstances(context, "MATE_ID_MATE=" + d.MATE_ID_MATE.ToString() + " AND CEDI_ID_CEDI=" + d.CEDI_ID_CEDI.ToString()).ToList();
            //Corro la rutina para descontar el stock
            DiscountStock(d, context, Stocks);
        }

        /// <summary>
        /// Deducts across the given records in list order, emptying each one before moving on.
        /// Example: records holding 3 and 5 with a sale of 6 leave 0 and 2. If the records together
        /// hold less than the quantity, all are set to 0 and the rest of the quantity is not
        /// carried anywhere. If d.stockDescontado is already true on entry, nothing is deducted.
        /// </summary>
        public static void DiscountStock(OrdenVentaDetalle d, IContext context, List<Stock> Stocks)
        {
            // Cantidad must have a value here. The running amount shrinks as each record is
            // emptied.
            decimal cantidad = d.Cantidad.Value;
            int n = 0;
            // The loop ends only when the flag is set, either by a record that covers the
            // remaining quantity or by running out of records.
            while (!d.stockDescontado)
            {
                // The index moves forward once per pass, so each record is touched at most once.
                if (n < Stocks.Count)
                {
                    //Si la cantidad a descontar es menor o igual que la cantidad en este stock
                    if (Stocks[n].STOC_CANTIDAD >= cantidad && !d.stockDescontado)
                    {
                        //Aquí resto la cantidad a este Stock
                        Stocks[n].STOC_CANTIDAD -= cantidad;
                        //Indico que ya fue hecho el descuento
                        d.stockDescontado = true;
                        CalmeFen.Libs.Log.wl("[sell.DiscountStock] entro al if. articulo: " + d.MATE_ID_MATE.ToString() + ", cantidad: " + cantidad.ToString()+ "ubicacion"+ d.CEDI_ID_CEDI.ToString(), 0, context, false);
                        //Y guardo
                        RepStock.SaveInstance(Stocks[n], context, false);
                    }
                    else
                    { //Si la cantidad que quiero descontar es mayor que el stock
                        //Aquí descuento toda la cantidad en Stock
                        cantidad -= Stocks[n].STOC_CANTIDAD.GetValueOrDefault();
                        //y coloco en 0 el stock instancia
                        Stocks[n].STOC_CANTIDAD = 0;
                        CalmeFen.Libs.Log.wl("[sell.DiscountStock]" + "entro al else." + "articulo: " + d.MATE_ID_MATE.ToString() + ", cantidad: " + Stocks[n].STOC_CANTIDAD.ToString()+ "ubicacion"+ d.CEDI_ID_CEDI.ToString(), 0, context, false);
                        //guardamos el Stock
                        RepStock.SaveInstance(Stocks[n], context, false);
                    }
                    //Incrementamos el indice
                    n++;
                }
                else
                {
                    // This branch is also reached after every record has been emptied, not only
                    // when the list is empty. The flag is set so the loop can end.
                    CalmeFen.Libs.Log.wl("No existía instancia en stock", 0, context, false);
                    // After this the line is marked as deducted, even if only part of the
                    // quantity, or none of it, was taken from stock.
                    d.stockDescontado = true;
                }
            }
        }


        /// <summary>
        /// Añade Stock a la base de datos
        /// </summary>
        /// <param name="mateId">Id del artículo</param>
        /// <param name="cediId">Id de la ubicacion en Stock de este artículo</param>
        /// <param name="cantidad">Cantidad de artículos en stock a añadir</param>
        /// <param name="context">Contexto donde se realiza la operacion</param>
        public static void AddStock(long? mateId, long? cediId, decimal? cantidad, IContext context)
        {
            //Obtenemos los stocks (en esta versión del TPV sólo habrá un Stock a la vez)
            Stock s = RepStock.GetInstances(context, "MATE_ID_MATE=" + mateId.ToString() + " AND CEDI_ID_CEDI=" + cediId.ToString()).FirstOrDefault();
            // When there is no record for this product and location, a new one starting at 0 is
            // created, so the addition below begins from zero.
            if (s == null)
                s = new Stock() { MATE_ID_MATE = mateId, CEDI_ID_CEDI = cediId, STOC_CANTIDAD = 0 };
            // When several records match, only the first is increased.
            s.STOC_CANTIDAD += cantidad;
            RepStock.SaveInstance(s, context, false);
        }

        /// <summary>
        /// Returns true only when every product in the order has enough stock in the branch.
        /// Quantities from repeated lines for the same product are added together before the check.
        /// An order with no lines returns true.
        /// </summary>
        public static bool ValidateStock(OrdenVenta orden, long sucursalId, IContext context)
        {
            // Get all unique product IDs from order
            var productIds = orden.Detalle.Select(d => d.MATE_ID_MATE.Value).Distinct().ToList();
            
            // Calculate total stock by product ID
            var stockByProd = new Dictionary<long, decimal>();
            foreach (var mateId in productIds)
            {
                decimal stockAmount = RepStock.GetStockInSucursalByMateId(sucursalId, mateId, context);
                stockByProd.Add(mateId, stockAmount);
            }

            // Check for insufficient stock
            var invalidProducts = GetMateIdWithoutEnoughtStock(stockByProd, orden);
            return invalidProducts.Count == 0;
        }

        public static List<long> GetMateIdWithoutEnoughtStock(Dictionary<long, decimal> stockByProd, OrdenVenta orden)
        {
            var quantityByProd = GetQuantityByProd(orden);

            // Find products with insufficient stock
            var invalidProducts = new List<long>();
            foreach (var prodId in quantityByProd.Keys)
            {
                // A product with no entry in stockByProd counts as having too little stock.
                if (!stockByProd.ContainsKey(prodId) || stockByProd[prodId] < quantityByProd[prodId])
                {
                    invalidProducts.Add(prodId);
                }
            }

            return invalidProducts;
        }

        /// <summary>
        /// Adds up quantities per product across all lines. Example: two lines of 2 and 3 for the
        /// same product give 5. MATE_ID_MATE and Cantidad must both have values on every line.
        /// </summary>
        private static Dictionary<long, decimal> GetQuantityByProd(OrdenVenta orden)
        {
            // Calculate order quantities by product ID
            var quantityByProd = new Dictionary<long, decimal>();
            foreach (var detalle in orden.Detalle)
            {
                if (quantityByProd.ContainsKey(detalle.MATE_ID_MATE.Value))
                {
                    quantityByProd[detalle.MATE_ID_MATE.Value] += detalle.Cantidad.Value;
                }
                else
                {
                    quantityByProd[detalle.MATE_ID_MATE.Value] = detalle.Cantidad.Value;
                }
            }

            return quantityByProd;
        }

        /// <summary>
        /// Adds up STOC_CANTIDAD per product across the given records. Both values must be set on
        /// every record.
        /// </summary>
        private static Dictionary<long, decimal> GetQuantityInStock(List<Stock> stocks)
        {
            var stockByProd = new Dictionary<long, decimal>();
            foreach (var stock in stocks)
            {
                if (stockByProd.ContainsKey(stock.MATE_ID_MATE.Value))
                {
                    stockByProd[stock.MATE_ID_MATE.Value] += stock.STOC_CANTIDAD.Value;
                }
                else
                {
                    stockByProd[stock.MATE_ID_MATE.Value] = stock.STOC_CANTIDAD.Value;
                }
            }
            return stockByProd;
        }
    }

    /// <summary>
    /// CediId is null only when no location could be resolved. In that case Stock is 0 and
    /// ShowNoStockWarning is true.
    /// </summary>
    public class StockResolution
    {
        public long? CediId { get; set; }
        public decimal Stock { get; set; }
        public bool ShowNoStockWarning { get; set; }
    }
}
