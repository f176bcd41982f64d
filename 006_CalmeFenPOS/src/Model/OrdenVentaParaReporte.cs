/*
 * Flattens one sale order into report header columns: number, dates, amounts, client, issuer, sale
 * condition and seller. Each getter reads the wrapped order when called, so nothing is copied at
 * construction. EMISOR_ISOLOGO is the only value held here rather than on the order. The caller
 * must assign it before the report reads it, or it stays null. The tax-mode column turns the
 * order's DiscriminaIVA() result into a one-letter flag.
 */
using System;

namespace CalmeFen.POS.Model
{
    public class OrdenVentaParaReporte
    {
        private OrdenVenta orden;

        /// <summary>
        /// The order is not checked for null; a null one fails on the first property read.
        /// </summary>
        public OrdenVentaParaReporte(OrdenVenta orden)
        {
            this.orden = orden;
        }

        public int ORDV_NRO_ORDEN
        {
            get
            {
                return orden.ORDV_NRO_ORDEN;
            }
        }

        /// <summary>
        /// Not backed by the order; it is set from outside and stays null until then.
        /// </summary>
        public string EMISOR_ISOLOGO { get; set; }

        public DateTime? ORDV_FECHA
        {
            get
            {
                return orden.ORDV_FECHA;
            }
        }

        public decimal? ORDV_NETO
        {
            get
            {
                return orden.ORDV_NETO;
            }
        }

        public decimal? ORDV_IVA
        {
            get
            {
                return orden.ORDV_IVA;
            }
        }

        public decimal? ORDV_TOTAL
        {
            get
            {
                // Reads the order's Total property, not an ORDV_TOTAL field, so the report shows
                // whatever Total computes.
                return orden.Total;
            }
        }

        public Int64? FACT_NUMERO
        {
            get
            {
                return orden.ORDV_NRO_FACTURA;
            }
        }

        public DateTime? FACT_FECHA_EMISION
        {
            get
            {
                // The issue date is the order date, so this column always equals ORDV_FECHA.
                return orden.ORDV_FECHA;
            }
        }

        public int PUVE_NUMERO
        {
            get
            {
                return orden.PuntoDeVentaNumero;
            }
        }

        public string TIFA_NOMBRE
        {
            get
            {
                return orden.TIFA_NOMBRE;
            }
        }

        public string CLIE_RAZON_SOCIAL
        {
            get
            {
                // The client's business-name column is filled from the name stored on the order
                // itself.
                return orden.ORDV_CLIE_NOMBRE;
            }
        }

        public string CLIE_CUIT
        {
            get
            {
                return orden.ORDV_CLIE_CUIT;
            }
        }

        public string CLIE_LOCALIDAD
        {
            get
            {
                return orden.ORDV_LOCALIDAD;
            }
        }

        public string CLIE_DOMICILIO
        {
            get
            {
                return orden.ORDV_CLIE_DOMICILIO;
            }
        }

        public string COVE_DESCRIPCION
        {
            get
            {
                return orden.ORDV_COVE_DESCRIPCION;
            }
        }

        public string EMISOR_RAZON_SOCIAL
        {
            get
            {
                return orden.ORDV_EMISOR;
            }
        }

        public string EMISOR_DOMICILIO
        {
            get
            {
                return orden.ORDV_EMISOR_DOMICILIO;
            }
        }

        public string TIFA_DISCRIMINA_IVA
        {
            get
            {
                // Gives "S" when the order shows VAT separately and "N" otherwise; no other value
                // is produced.
                if (orden.DiscriminaIVA())
                {
                    return "S";
                }
                else
                {
                    return "N";
                }
            }
        }

        public string ORDV_OBSERVACION
        {
            get
            {
                return orden.ORDV_OBSERVACION;
            }
        }

        public string VENDEDOR
        {
            get
            {
                return orden.ORDV_VEHA_NOMBRE;
            }
        }
    }
}
