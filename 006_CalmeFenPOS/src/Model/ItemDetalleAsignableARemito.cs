/*
 * Extends ItemDetalle with a flag for assigning a sale line to a delivery note, a reference id,
 * extra text and a JSON string, raising PropertyChanged on the wrapped ones. subtotalConDto
 * applies the discount to neto, so neto 200 at 10 percent gives 180. It is null when neto is null
 * and serializes as DEDO_SUBTOTAL_CON_DESCUENTO.
 */
namespace CalmeFen.POS.Model
{
    using Microsoft.SqlServer.Server;
    using Newtonsoft.Json;
    using CalmeFen.Libs;

    public abstract class ItemDetalleAsignableARemito : ItemDetalle
    {
        private bool? asignar;
        private string json;
        private string textoAdic;


        public virtual bool? AsignarARemito { get { return asignar; } set { asignar = value; NotifyPropertyChanged("AsignarARemito"); } }

        ///para las ventas
        [JsonPropertyAttribute("DEDO_SUBTOTAL_CON_DESCUENTO")]
        public decimal? subtotalConDto { get { return this.neto * (1 - ((decimal)YUtils.IsNull(this.PorcentajeDto, 0m) / 100));  } }

        public long? REDV_ID_REDV { get; set; }

        public string DEDO_TEXTO_ADICIONAL { get { return textoAdic; } set { textoAdic = value; NotifyPropertyChanged("DEDO_TEXTO_ADICIONAL"); } }


        public string JSON { get { return json; } set { json = value; NotifyPropertyChanged("JSON"); } }

        public virtual string DEDO_ARTICULO_CODIGO_BARR { get; set; }
    }
}
