/*
 * Wraps one sale-order line together with its order and exposes them as flat, report-named
 * columns. Every getter reads the wrapped objects at call time, so later changes to the line or
 * the order show up in the report. The order's DiscriminaIVA() decides the money columns. When it
 * is true, subtotal, total and unit price use the net values; otherwise they use the tax-inclusive
 * ones.
 */
using System;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Model
{
    public class OrdenVentaDetalleParaReporte
    {
        private OrdenVentaDetalle detalle;
        private OrdenVenta orden;

        /// <summary>
        /// Neither argument is checked. A null detalle fails on the first property read. A null
        /// orden fails only in the getters that call DiscriminaIVA().
        /// </summary>
        public OrdenVentaDetalleParaReporte(OrdenVentaDetalle detalle, OrdenVenta orden)
        {
            this.detalle = detalle;
            this.orden = orden;
        }

        public decimal? DEDO_CANTIDAD
        {
            get
            {
                return detalle.Cantidad;
            }
        }

        public decimal? DEDO_SUBTOTAL
        {
            get
            {
                // With VAT shown separately, the line amount is the net amount; otherwise it is
                // the tax-inclusive total.
                if (orden.DiscriminaIVA())
                {
                    return detalle.neto;
                }
                else
                {
                    return detalle.Total;
                }
            }
        }

        public decimal? DEDO_PRECIO_UNITARIO
        {
            get
            {
                if (orden.DiscriminaIVA())
                {
                    return detalle.PrecioUnitario;
                }
                else
                {
                    return detalle.PrecioUnitarioFinal;
                }
            }
        }


        public string MATE_NOMBRE
        {
            get {
                // For a generic item, the line's extra text takes the place of the catalogue name.
                // MATE_DESCRIPCION still returns the catalogue name.
                if (detalle.MATE_ES_GENERICO)
                {
                    return detalle.DEDO_TEXTO_ADICIONAL;
                }
                else {
                    return detalle.MATE_NOMBRE;
                }
            }
        }

        public string MATE_DESCRIPCION
        {
            get
            {
                return detalle.MATE_NOMBRE;
            }
        }
        public Int64? MATE_ID_MATE
        {
            get
            {
                return detalle.MATE_ID_MATE;
            }
        }

        /// <summary>
        /// Returns the same value as DEDO_ARTICULO_CODIGO_BARR; the two columns are filled from one
        /// source.
        /// </summary>
        public string MATE_CODIGO_DE_BARRA
        {
            get
            {
                return detalle.DEDO_ARTICULO_CODIGO_BARR;
            }
        }

        public string DEDO_ARTICULO_CODIGO_BARR
        {
            get
            {
                return detalle.DEDO_ARTICULO_CODIGO_BARR;
            }
        }

        public decimal? DEDO_PORCENTAJE_DE_DESCUE
        {
            get
            {
                return detalle.PorcentajeDto;
            }
        }

        public decimal? DEDO_IVA
        {
            get
            {
                return detalle.IVA;
            }
        }

        public decimal? DEDO_TOTAL
        {
            get
            {
                // Makes the same choice as DEDO_SUBTOTAL, so subtotal and total are equal on every
                // line.
                if (orden.DiscriminaIVA())
                {
                    return detalle.neto;
                }
                return detalle.Total;
            }
        }


        /// <summary>
        /// Gives the same result as DEDO_PRECIO_UNITARIO: the net unit price when VAT is shown
        /// separately, otherwise the final unit price.
        /// </summary>
        public decimal? DEDO_PRECIO_UNITARIO_FINA
        {
            get
            {
                if (orden.DiscriminaIVA())
                {
                    return detalle.PrecioUnitario;
                }
                else
                {
                    return detalle.PrecioUnitarioFinal;
                }
            }
        }
    }
}
