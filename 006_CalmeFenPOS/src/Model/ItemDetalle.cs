/*
 * Base class for a line item that can be either a material or a service. It holds quantity, unit
 * prices, discount percentage and internal tax rate, and derives neto, IMPUESTO_INTERNO, IVA and
 * Total from them. Each input setter calls recalcular, which writes the four outputs through their
 * own setters so PropertyChanged fires for each one. Subclasses override the virtual inputs to
 * rename JSON keys, and the outputs follow only while the base setter still runs.
 */
namespace CalmeFen.POS.Model 
{
    using System;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;
    using Microsoft.SqlServer.Server;
    using CalmeFen.Libs;
    using Newtonsoft.Json;

    /// <summary>
    /// MANEJA LA CIERTA DUALIDAD MATERIAL O PRESTACION
    /// </summary>
    public abstract class ItemDetalle : INotifyPropertyChanged
    {

        private string tipo;
        private string description;
        private bool generico;

        private decimal? total;

        private decimal? _precioUnitario;
        private decimal? _precioUnitarioFinal;
        private decimal? _porcentajeDto;
        private decimal? _cantidad;
        private decimal? _neto;
        private decimal? _totalDescontado;
        private decimal? _porcentajeImpuestoInterno;
        private decimal? impuestoInterno;
        private decimal? iva;

        /// <summary>
        /// remoteId is serialized under the plain JSON key id.
        /// </summary>
        [JsonPropertyAttribute("id")]
        public int remoteId { get; set; }
        
        public long? MATE_ID_MATE { get; set; }

        public bool MATE_ES_GENERICO { get { return generico; } set { generico = value; NotifyPropertyChanged("MATE_ES_GENERICO"); } }

        public string MATE_NOMBRE { get { return description; } set { description = value; NotifyPropertyChanged("MATE_NOMBRE"); } }

        public string MATE_PROV_CODIGO { get; set; }

        public virtual decimal? PrecioUnitario { get { return _precioUnitario; } set { _precioUnitario = value; NotifyPropertyChanged("PrecioUnitario"); recalcular(); } }

        public virtual decimal? PrecioUnitarioFinal { get { return _precioUnitarioFinal;} set { _precioUnitarioFinal = value; recalcular(); NotifyPropertyChanged("PrecioUnitarioFinal"); } }

        public decimal? PrecioUnitarioFinalTachado { get; set; }



        public decimal? porcentajeIva { get; set; }

        public decimal? porcentajeImpuestoInterno { get { return _porcentajeImpuestoInterno; } set {
                _porcentajeImpuestoInterno = value; recalcular();

        } }

        public virtual decimal? PorcentajeDto { get { return _porcentajeDto; } set { _porcentajeDto = value; recalcular(); } }

        public virtual decimal? TotalDescontado { get { return _totalDescontado; } set { _totalDescontado = value; recalcular(); } }


        public string TIPO { get { return tipo; } set { tipo = value; NotifyPropertyChanged("TIPO"); } }

        public virtual decimal? Cantidad { get { return _cantidad; } set { _cantidad = value; recalcular(); } }

        /// <summary>
        /// por artículo por ejemplo si se compran 4 artículos y el impuesto interno es de 5 el impuesto interno es de 20
        /// </summary>
        public virtual decimal? IMPUESTO_INTERNO { get { return impuestoInterno; } set { impuestoInterno = value; NotifyPropertyChanged("IMPUESTO_INTERNO"); } }

        public virtual decimal? IVA { get { return iva; } set { iva = value; NotifyPropertyChanged("IVA"); } }

        public virtual decimal? Total { get { return total; } set { total = value; NotifyPropertyChanged("Total"); } }
        public decimal totalSinImpuestosInternos { 

            get{
                // Nulls count as zero here, so this getter always returns a number. It reads the
                // impuestoInterno field directly, which holds the value last stored by recalcular
                // or a setter.
                decimal ii = (decimal)YUtils.IsNull(impuestoInterno, 0m);
                decimal c = (decimal)YUtils.IsNull(Cantidad, 0m);
                decimal pUF = (decimal)YUtils.IsNull(PrecioUnitarioFinal, 0m);
                decimal desc = (decimal)YUtils.IsNull(PorcentajeDto, 0m);

                // With PorcentajeDto 10, right is 0.9. With Cantidad 2 and PrecioUnitarioFinal
                // 121, the discounted gross is 217.8, and the stored internal tax is then
                // subtracted from it.
                decimal right = 1-  (desc / 100);

                return (c * pUF * right) - ii;
            }
        } 

        public decimal totalSinImpuestosInternosTachado
        {

            get
            {
                decimal d1 = (decimal)YUtils.IsNull(Cantidad, 0m);
                // This uses the same discounted formula but on PrecioUnitarioFinalTachado and with
                // no tax subtracted, for example 2 × 150 × 0.9 = 270.
                decimal d2 = (decimal)YUtils.IsNull(PrecioUnitarioFinalTachado, 0m);
                decimal d3 = (decimal)YUtils.IsNull(PorcentajeDto, 0m);
                return (d1 * d2 * (1 - (d3 / 100)));
            }
        }

        public virtual decimal? neto { get { return _neto; } set { _neto = value; NotifyPropertyChanged("neto"); } }

        public decimal? subtotalFinal
        {
            get
            {
                // Unlike the totals above, nulls carry through here: a null quantity or a null
                // final price gives a null result.
                var can = this.Cantidad;
                var pU = this.PrecioUnitarioFinal;

                return can * pU;
            }
        }


        public void recalcular()
        {

           // Nullable arithmetic applies, so a null Cantidad or PrecioUnitario makes neto null. No
           // discount is applied to neto.
           this.neto = this.Cantidad * this.PrecioUnitario;
           // Internal tax is quantity × unit price × (1 − discount/100) × rate/100, for example 2
           // × 100 × 0.9 × 5/100 = 9.
           this.IMPUESTO_INTERNO = this.Cantidad * this.PrecioUnitario * (1 - ((decimal)YUtils.IsNull(this.PorcentajeDto, 0m) / 100)) * ((decimal)YUtils.IsNull(porcentajeImpuestoInterno, 0m) / 100);
           // IVA is the gap between final and base price on the discounted quantity, minus the
           // internal tax just computed, so this line has to come after the previous one: 2 × 21 ×
           // 0.9 − 9 = 28.8.
           this.IVA = (this.PrecioUnitarioFinal - this.PrecioUnitario) * this.Cantidad * (1 - ((decimal)YUtils.IsNull(this.PorcentajeDto, 0m) / 100)) - this.IMPUESTO_INTERNO;
           // Total adds the internal tax back. With the numbers above, totalSinImpuestosInternos
           // is 217.8 − 9 = 208.8, and adding 9 gives 217.8.
           this.Total = this.totalSinImpuestosInternos + (decimal)YUtils.IsNull(this.IMPUESTO_INTERNO, 0m);
        }


        

        public event PropertyChangedEventHandler PropertyChanged;


        /// <summary>
        /// This is public so subclasses can raise notices for properties they name; when no name is
        /// passed, the caller's member name is used.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
