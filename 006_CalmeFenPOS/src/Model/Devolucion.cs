/*
 * Represents one returned item line on top of ItemDetalle, renaming the pricing properties to
 * DEVO_ JSON keys and adding fields specific to returns. The overridden price, discount and
 * quantity setters store through the base and then call recalcular, so neto, IMPUESTO_INTERNO, IVA
 * and Total follow every change. Setters that wrap private fields raise PropertyChanged for data
 * binding. A new object gets a fresh DEVO_GUID.
 */
namespace CalmeFen.POS.Model 
{
    using System;

    using Newtonsoft.Json;

    /// <summary>
    /// MANEJA LA CIERTA DUALIDAD MATERIAL O PRESTACION
    /// </summary>
    public class Devolucion : ItemDetalle
    {
        private string ubicacion;
        private int? stock;
        private string codigobarra;
        private string json;
        private bool RO;

        public Cobro cobro;

        public Devolucion()
        {
            this.DEVO_GUID = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// The stored value and its change notice come from the base setter; this override attaches
        /// the DEVO_PRECIO_UNITARIO JSON name and runs recalcular afterwards.
        /// </summary>
        [JsonPropertyAttribute("DEVO_PRECIO_UNITARIO")]
        public override decimal? PrecioUnitario { get { return base.PrecioUnitario; } set { base.PrecioUnitario = value; recalcular(); } }

        [JsonPropertyAttribute("DEVO_PRECIO_UNITARIO_FINA")]
        public override decimal? PrecioUnitarioFinal { get { return base.PrecioUnitarioFinal; } set { base.PrecioUnitarioFinal = value; recalcular(); NotifyPropertyChanged("PrecioUnitarioFinal"); } }

        [JsonPropertyAttribute("DEVO_PORCENTAJE_DE_DESCUE")]
        public override decimal? PorcentajeDto { get { return base.PorcentajeDto; } set { base.PorcentajeDto = value; recalcular(); } }

        [JsonPropertyAttribute("DEVO_CANTIDAD")]
        public override decimal? Cantidad { get { return base.Cantidad; } set { base.Cantidad = value; recalcular(); } }

        public string DEVO_GUID { get; set; }

        public bool ISREADONLY { get { return RO; } set { RO = value; NotifyPropertyChanged("ISREADONLY"); } }

        public long? CEDI_ID_CEDI { get; set; }


        public long? NOCR_ID_NOCR { get; set; }

        public string Ubicacion { get { return ubicacion; } set { ubicacion = value; NotifyPropertyChanged("Ubicacion"); } }

        public string DEVO_ARTICULO_CODIGO_BARR { get { return codigobarra; } set { codigobarra = value; NotifyPropertyChanged("DEVO_ARTICULO_CODIGO_BARR"); } }

        /// <summary>
        /// recalcular writes neto, so through this override the computed net also serializes as
        /// DEVO_SUBTOTAL and raises its notice.
        /// </summary>
        [JsonPropertyAttribute("DEVO_SUBTOTAL")]
        public override decimal? neto { get { return base.neto; } set { base.neto = value; NotifyPropertyChanged("neto"); } }
        /// <summary>
        /// recalcular also computes this value, and it is emitted as DEVO_IMPUESTO_INTERNO.
        /// </summary>
        [JsonPropertyAttribute("DEVO_IMPUESTO_INTERNO")]
        public override decimal? IMPUESTO_INTERNO { get { return base.IMPUESTO_INTERNO; } set { base.IMPUESTO_INTERNO = value; NotifyPropertyChanged("IMPUESTO_INTERNO"); } }
        public decimal? subtot { get; set; }
        public decimal? ivasinDesc { get; set; }
        public int? Stock { get { return stock; } set { stock = value; NotifyPropertyChanged("Stock"); } }

        public string JSON { get { return json; } set { json = value; NotifyPropertyChanged("JSON"); } }

        public bool stockDescontado { get; set; }
        public decimal? DEVO_TOTAL_DESCONTADO { get; set; }

        /// <summary>
        /// Two returns count as equal when barcode, quantity and discount percentage all match;
        /// object.Equals treats two nulls as a match. Price, GUID and ids are ignored. Because the
        /// exact runtime type is compared, an instance of a subclass never equals a Devolucion.
        /// </summary>
        public override bool Equals(object obj)
        {
            if(obj == null || obj.GetType() != typeof(Devolucion))
            {
                return false;
            }

            Devolucion d = (Devolucion)obj;

            return object.Equals(this.DEVO_ARTICULO_CODIGO_BARR, d.DEVO_ARTICULO_CODIGO_BARR) 
                && object.Equals(this.Cantidad, d.Cantidad)
                && object.Equals(this.PorcentajeDto, d.PorcentajeDto);
        }
    }
}
