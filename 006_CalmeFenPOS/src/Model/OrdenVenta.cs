/*
 * Models a point-of-sale order. OrdenVenta holds header fields plus collections of lines
 * (Detalle), payments (Cobros), returns, tickets and perceptions, and computes most money figures
 * from those collections each time they are read. The totals build on each other: line totals add
 * up to Subtotal; Subtotal plus payment surcharges or discounts plus sale perceptions gives Total;
 * Total minus the collected payments gives pendienteDePago, which drives HayPendienteDePago and
 * estadoResumen. Every payment keeps a link back to its order, both when it is added and after
 * deserialization. OrdenVentaDetalle overrides the price, quantity and discount setters so each
 * assignment calls recalcular, and it maps the line's properties to DEDO_ JSON names.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Model
{
	public class OrdenVenta : BaseModel, IWithKeep , INotifyPropertyChanged
	{
        /// <summary>
        /// Backing field for AlicuotasPercepciones, whose setter also makes every payment
        /// re-announce TOTAL_A_PAGAR.
        /// </summary>
        List<Percepcion> aliper;
		/// <summary>
		/// Every collection is created here so the computed totals never start from a null
		/// collection. Cobros has only a private setter, so this instance, with its handler
		/// attached, is the one AddCobro fills.
		/// </summary>
		public OrdenVenta()
		{
			Detalle = new ObservableCollection<OrdenVentaDetalle>();
			Cobros = new ObservableCollection<Cobro>();
            Cobros.CollectionChanged += Cobros_CollectionChanged;
            TicketDeOv = new List<TicketDeOv>();

            Percepciones = new List<PercepcionDeOV>();
            PercepcionesDevoluciones = new List<PercepcionDeOV>();

            // New orders start as FACTURARTODO, so with no lines estadoResumen reports "Creada".
            ORDV_CODIGO_POS = CodigoPos.FACTURARTODO;

			// The GUID is the order's identity: key wraps it, and OnDeserialized matches payments
			// by their own GUIDs.
			ORDV_GUID = Guid.NewGuid().ToString();
			Devoluciones = new ObservableCollection<Devolucion>();
			ORDV_FECHA = DateTime.Now;
		}


        /// <summary>
        /// Sets the back reference on each newly added payment; events with no NewItems, such as
        /// removals, change nothing.
        /// </summary>
        private void Cobros_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Cobro c in e.NewItems)
                {
                    c.orden = this;
                }
            }
        }

        // Each return's cobro is written to the JSON beside Cobros, so it is read back as a copy;
        // it is pointed back at the order's own payment with the same GUID.
        [System.Runtime.Serialization.OnDeserialized]
        private void OnDeserialized(System.Runtime.Serialization.StreamingContext context)
        {
            foreach (var d in Devoluciones.Where(d => d.cobro != null))
            {
                // If no payment of the order has a matching GUID, ?? keeps the deserialized copy.
                d.cobro = Cobros.FirstOrDefault(c => c.COBR_GUID == d.cobro.COBR_GUID) ?? d.cobro;
            }
        }

        public string ORDV_GUID { get; set; }
		public int ORDV_NRO_ORDEN { get; set; }

		/// <summary>
		/// ParaRecuperar shares value 5 with RESERVADODESDEVENDEDOR, so the estadoResumen switch
		/// treats both the same way.
		/// </summary>
		public enum CodigoPos
		{
			SEÑAR = 1,
			FACTURARTODO = 2,
            RESERVADODESDEVENDEDOR = 5,
            ParaRecuperar = RESERVADODESDEVENDEDOR,
		}

		public bool? ORDV_POS { get; set; }

		public long? TIFA_ID_TIFA { get; set; }

		public int PUVE_ID_PUVE { get; set; }

		public int PuntoDeVentaNumero { get; set; }

		public long? CLIE_ID_CLIE { get; set; }

		public long? OBSO_ID_OBSO { get; set; }

		public long? ORDV_NRO_FACTURA { get; set; }
		public long? ORDV_NRO_FACTURA_ANUL { get; set; }
		public long? ORDV_NRO_REMITO { get; set; }
		public long? ORDV_NRO_NC { get; set; }
		public long? ORDV_NRO_NC_ANUL { get; set; }
		public DateTime? ORDV_ENTREGA { get; set; }
		public DateTime? ORDV_FECHA_DE_ENTREGA { get; set; }
		public string ORDV_RANGO_HORARIO { get; set; }
		public DateTime? ORDV_FECHA { get; set; }

		public string ORDV_VEHA_NOMBRE { get; set; }

		public string CodigoVendedor { get; set; }

		public string TIFA_NOMBRE { get; set; }

		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
		public bool? ORDV_ANULADA { get; set; }
		public long? VEHA_ID_VEHA { get; set; }

		public long? PROF_ID_PROF { get; set; }

		public long? COVE_ID_COVE { get; set; }

		public string ORDV_COVE_DESCRIPCION { get; set; }

		public long? CAJA_ID_CAJA { get; set; }

		public long? PAIS_ID_PAIS { get; set; }

		public long? PROV_ID_PROV { get; set; }

		public long? COIV_ID_COIV { get; set; }

		public bool ORDV_MANUAL { get; set; }
		public CodigoPos ORDV_CODIGO_POS { get; set; }

		public long? SUCU_ID_SUCU { get; set; }
		public decimal? ORDV_OS_COBERTURA { get; set; }
		public decimal? ORDV_TOTAL_CON_OBRA_SOCIA { get; set; }
		public string ORDV_EMISOR { get; set; }

		public ICollection<OrdenVentaDetalle> Detalle { get; set; }
		public ICollection<Devolucion> Devoluciones { get; set; }

		/// <summary>
		/// True when at least two returns share article, quantity, unit price and final unit price.
		/// For example, two returns of article 10, quantity 1, price 50 give true.
		/// </summary>
		public bool TieneDevolucionesRepetidas
		{
			get
			{
				return Devoluciones.GroupBy(d => new { d.MATE_ID_MATE, d.Cantidad, d.PrecioUnitario, d.PrecioUnitarioFinal })
					.Where(g => g.Count() > 1)
					.Select(g => new { g.Key }).Any();
			}
		}


		public ObservableCollection<Cobro> Cobros { get; private set; }


		[JsonProperty("Ticket")]
		public IList<TicketDeOv> TicketDeOv { get; set; }



		/// <summary>
		/// Sum over decimal? skips null line values and gives 0 for an empty Detalle, so this value
		/// is never null.
		/// </summary>
		public decimal? ORDV_NETO => Detalle.Sum(d => d.neto);

		internal decimal? netoConDtosPorItem => Detalle.Sum(d => d.subtotalConDto);
		/// <summary>
		/// Each return's neto is reduced by its discount, and a null PorcentajeDto counts as 0:
		/// neto 200 at 10% gives 200 × 0.9 = 180. A return with null neto yields null, which Sum
		/// skips.
		/// </summary>
		internal decimal? netoDevolucionesConDtos => Devoluciones.Sum(d =>
				{
					var dec = d.neto;
					var resto = (Decimal.One - (YUtils.IsNull(d.PorcentajeDto, 0m) / 100));
					if (!dec.HasValue)
						return null;
					else
						return dec * resto;
				});
		/// <summary>
		/// Neto-to-subtotal ratio, used as 1 when Subtotal is null or 0 so it never divides by
		/// zero. Neto 100 over subtotal 121 gives about 0.826.
		/// </summary>
		public decimal RelacionNetoTotal()
		{
			if (Subtotal == null || Subtotal == 0)
				return 1;
			return (ORDV_NETO.Value / Subtotal.Value);
		}

		public decimal? ORDV_IVA => Detalle.Sum(d => d.IVA);
		public decimal? ORDV_IMPUESTO_INTERNO => Detalle.Sum(d => d.IMPUESTO_INTERNO);

		[JsonProperty("ORDV_SUBTOTAL")]
		public decimal? Subtotal => Detalle.Sum(d => (YUtils.IsNull(d.Total, 0m)));

		/// <summary>
		/// Subtotal 1000, surcharge 50 and perceptions 30 give 1080. Return perceptions are not
		/// included.
		/// </summary>
		[JsonProperty("ORDV_TOTAL")]
		public decimal? Total => (YUtils.IsNull(this.Subtotal, 0m)) + this.RecargoODescuentoPorFormaCobro + TotalPercepciones;

		/// <summary>
		/// Counts a payment with a null TOTAL_A_PAGAR as 0. TotalCobrado, by contrast, reads
		/// .Value.
		/// </summary>
		public decimal ORDV_TOTAL_CANCELADO => Cobros.Sum(c => YUtils.IsNull(c.TOTAL_A_PAGAR, 0m));

		public decimal? ORDV_TOTAL_TICKETS_OV => TicketDeOv.Sum(c => YUtils.IsNull(c.TIDO_TOTAL, 0m));
		/// <summary>
		/// Stored value; it is not derived from pendienteDePago.
		/// </summary>
		public decimal? ORDV_PENDIENTE_DE_COBRO { get; set; }




		/// <summary>
		/// Serialized as ORDV_RECARGOS_DESCUENTOS. Each payment's surcharge or discount is added as
		/// is, with nulls as 0.
		/// </summary>
		[JsonProperty("ORDV_RECARGOS_DESCUENTOS")]
		public decimal RecargoODescuentoPorFormaCobro => Cobros.Sum(c => YUtils.IsNull(c.TotalRecargoODescuento, 0m));

		public long? ORDV_CLIE_ID { get; set; }
		public string ORDV_CLIE_NOMBRE { get; set; }
		public string ORDV_CLIE_CODIGO { get; set; }
		public string ORDV_CODIGO_POSTAL { get; set; }
		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
		public bool? ORDV_ACTUALIZA_DATOS_CLIE { get; set; }
		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
		public bool? ORDV_DESPACHAR_REMITO { get; set; }
		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
		public bool? ORDV_IMPRIME_REMITO { get; set; }
		public string ORDV_CLIE_CUIT { get; set; }
		public string ORDV_LOCALIDAD { get; set; }
		public string ORDV_CLIE_DOMICILIO { get; set; }
		public string ORDV_CLIE_TE1 { get; set; }
		public string ORDV_CLIE_MAIL { get; set; }
		public long? TIDD_ID_TIDD { get; set; }
		public string ORDV_OBSERVACION { get; set; }

		public long? ORDV_PROF_ID { get; set; }
		public string ORDV_PROF_NOMBRE { get; set; }
		public string ORDV_PROF_OBSERVACION { get; set; }



		public int? ORDV_PENDIENTES_REMITIR { get; set; }

		public decimal? ORDV_MONTO_PENDIENTE_DE_F { get; set; }
		public decimal? ORDV_TOTAL_FACTURADO { get; set; }
		public decimal? ORDV_TOTAL_FACT { get; set; }

		public string ORDV_EMISOR_DOMICILIO { get; set; }
		public string ORDV_EMISOR_TELEFONO { get; set; }

		public string ORDV_IMAGE_PATH { get; set; }

		/// <summary>
		/// The local id stays out of the JSON. The JSON "id" is mapped to remoteId instead.
		/// </summary>
		[JsonIgnore]
		public override long? id { get; set; }
		[JsonProperty("id")]
		public long? remoteId { get; set; }

		/// <summary>
		/// keep, sincronized and draft are local flags excluded from JSON. draft alone makes
		/// estadoResumen report "Incompleta".
		/// </summary>
		[JsonIgnore]
		public bool keep { get; set; }

		[JsonIgnore]
		public bool sincronized { get; set; }

		[JsonIgnore]
		public bool draft { get; set; }

		public override string entityName => "ORDEN_DE_VENTA";

		/// <summary>
		/// Total minus TotalCobrado, rounded to 2 decimals: 1080 − 1000 gives 80.00. A negative
		/// result means the order is overpaid.
		/// </summary>
		public decimal pendienteDePago => Math.Round(Convert.ToDecimal(Total - TotalCobrado()), 2);


		/// <summary>
		/// Requires every payment to have a TOTAL_A_PAGAR value, since .Value throws
		/// InvalidOperationException when it is null.
		/// </summary>
		public decimal TotalCobrado()
		{
			decimal totalCobrado = 0;
			foreach (var cob in Cobros)
			{
				totalCobrado += cob.TOTAL_A_PAGAR.Value;
			}
			return totalCobrado;
		}

		/// <summary>
		/// A missing ORDV_TOTAL_FACT is replaced by 0 through YUtils.IsNull.
		/// </summary>
		public decimal pendienteFacturacion => (decimal)Total - Convert.ToDecimal(YUtils.IsNull(ORDV_TOTAL_FACT, 0));

		public string estadoResumen
		{
			get
			{
				// The order of these checks matters: draft first, then an empty FACTURARTODO
				// order, then a fully paid order that is not a seller reservation. For example, a
				// SEÑAR order with total 1000 and 400 paid is "Señada", and with 1000 paid it is
				// "Cerrada". A reserved order shows "Enviado a la Caja" even when fully paid.
				if (draft)
					return "Incompleta";
				else if (Total == 0 && ORDV_CODIGO_POS == CodigoPos.FACTURARTODO)
					return "Creada";
				else if (!HayPendienteDePago() && ORDV_CODIGO_POS != CodigoPos.RESERVADODESDEVENDEDOR)
					return "Cerrada";
				else
					switch (ORDV_CODIGO_POS)
					{
						case OrdenVenta.CodigoPos.RESERVADODESDEVENDEDOR:
							return "Enviado a la Caja";
						case OrdenVenta.CodigoPos.SEÑAR:
							return "Señada";
						case OrdenVenta.CodigoPos.FACTURARTODO:
							return "Pendiente de cobro";
						default:
							return "";
					}
			}
		}


		/// <summary>
		/// Exact, case-sensitive match on "A" or "TFA" only.
		/// </summary>
		internal bool DiscriminaIVA()
		{
			return	this.TIFA_NOMBRE == "A" || this.TIFA_NOMBRE == "TFA" ;
		}

		public bool HayPendienteDePago()
		{
			// Tolerance of 0.1: a pending 0.10 does not count as owed, while 0.11 does.
			return pendienteDePago > new decimal(0.1);
		}
		public bool CobrosMayorAlTotal()
		{
			// Any overpayment, even 0.01, returns true.
			return pendienteDePago < 0.0m;
		}

		/// <summary>
		/// Lines with a null PorcentajeDto fail the comparison and are skipped. An empty order, or
		/// one with only negative discounts, returns 0.
		/// </summary>
		public decimal GetMaxDetailDiscountPercent()
		{
			decimal res = 0;
			foreach (var det in Detalle)
			{
				if (res < det.PorcentajeDto)
				{
					res = det.PorcentajeDto.Value;
				}
			}
			return res;
		}

		public override InstanceKey key
		{
			get
			{
				return new InstanceKey(this.ORDV_GUID);
			}
		}

		/// <summary>
		/// Sale perceptions only, serialized as "PercepcionesDeVenta". Return perceptions live in
		/// PercepcionesDevoluciones.
		/// </summary>
		[JsonProperty("PercepcionesDeVenta")]
		public List<PercepcionDeOV> Percepciones { get; set; }
		public decimal TotalPercepciones => Percepciones.Sum(p => p.PEDO_IMPORTE);
		public List<PercepcionDeOV> PercepcionesDevoluciones { get; set; }
        public decimal TotalPercepcionesDevoluciones => PercepcionesDevoluciones?.Sum(p => p.PEDO_IMPORTE) ?? 0;

        /// <summary>
        /// Written to JSON as "Percepciones": a new list holding sale perceptions followed by
        /// return perceptions. The setter splits incoming items by PEDO_ES_DEVOLUCION, and a null
        /// flag counts as a sale perception.
        /// </summary>
        [JsonProperty("Percepciones")]
        public List<PercepcionDeOV> PercepcionesParaSincronizar
        {
            get
            {
                var res = new List<PercepcionDeOV>(Percepciones ?? new List<PercepcionDeOV>());
                res.AddRange(this.PercepcionesDevoluciones ?? new List<PercepcionDeOV>());
                return res;
            }
            set
            {
                List<PercepcionDeOV> percs = value ?? new List<PercepcionDeOV>();
                this.Percepciones = percs.Where(p => !p.PEDO_ES_DEVOLUCION.GetValueOrDefault()).ToList();
                this.PercepcionesDevoluciones = percs.Where(p => p.PEDO_ES_DEVOLUCION.GetValueOrDefault()).ToList();
            }
        }
        /// <summary>
        /// Setting the rates tells every current payment that TOTAL_A_PAGAR changed, so bound views
        /// read it again.
        /// </summary>
        public List<Percepcion> AlicuotasPercepciones { 
            get => aliper; 
            set {
                aliper = value;
                foreach(var cob in this.Cobros)
                {
                    cob.NotifyPropertyChanged("TOTAL_A_PAGAR");
                }
            } 
        }

        /// <summary>
        /// Returns a new list, so changes to it don't touch Detalle. A null Detalle yields an empty
        /// list.
        /// </summary>
        public IEnumerable<ItemDetalleAsignableARemito> TodosLosDetalles()
        {
            List<ItemDetalleAsignableARemito> lista = new List<ItemDetalleAsignableARemito>();
            if (Detalle != null)
                lista.AddRange(Detalle);
 
            return lista;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the calling property's name when no name is passed.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            if (PropertyChanged != null)
                PropertyChanged.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Adding through the collection fires Cobros_CollectionChanged, which sets the payment's
        /// orden.
        /// </summary>
        public void AddCobro(Cobro cob)
        {
            Cobros.Add(cob);
        }
    }




	public class OrdenVentaDetalle : ItemDetalleAsignableARemito
	{
        private decimal stock;
        private string codigobarra;
        private long? _CEDI_ID_CEDI;
        private Boolean RO;

		public OrdenVentaDetalle()
		{
			// Each line gets its own GUID, which Equals and GetHashCode rely on. Two lines with
			// identical data but different GUIDs are unequal, so DEDO_GUID must stay unchanged
			// while a line sits in a hash-based collection.
			DEDO_GUID = Guid.NewGuid().ToString();
		}

		public override bool Equals(object obj) => obj is OrdenVentaDetalle other && this.DEDO_GUID.Equals(other.DEDO_GUID);

		public override int GetHashCode() => this.DEDO_GUID.GetHashCode();

		/// <summary>
		/// Each overridden setter stores the value in the base first and then calls recalcular, so
		/// the derived amounts use the new value.
		/// </summary>
		[JsonProperty("DEDO_PRECIO_UNITARIO")]
		public override decimal? PrecioUnitario
		{
			get => base.PrecioUnitario;
			set
			{
				base.PrecioUnitario = value;
				recalcular();
			}
		}
		[JsonProperty("DEDO_PRECIO_UNITARIO_FINA")]
		public override decimal? PrecioUnitarioFinal
		{
			get => base.PrecioUnitarioFinal;
			set
			{
				base.PrecioUnitarioFinal = value;
				recalcular();
                NotifyPropertyChanged("PrecioUnitarioFinal");
			}
		}

		[JsonProperty("DEDO_PORCENTAJE_DE_DESCUE")]
		public override decimal? PorcentajeDto
		{
			get => base.PorcentajeDto;
			set
			{
				base.PorcentajeDto = value;
				recalcular();
			}
		}

		[JsonProperty("DEDO_TOTAL_DESCONTADO")]
		public override decimal? TotalDescontado
		{
			get => base.TotalDescontado;
			set
			{
				base.TotalDescontado = value;
				recalcular();
			}
		}

		[JsonProperty("DEDO_CANTIDAD")]
		public override decimal? Cantidad
		{
			get => base.Cantidad;
			set
			{
				base.Cantidad = value;
				recalcular();
			}
		}


		/// <summary>
		/// neto and Total have no setter here. They are written to JSON as DEDO_SUBTOTAL and
		/// DEDO_TOTAL, but incoming values cannot be assigned through these properties.
		/// </summary>
		[JsonProperty("DEDO_SUBTOTAL")]
		public override decimal? neto
		{
			get => base.neto;
		}

		[JsonProperty("DEDO_TOTAL")]
		public override decimal? Total
		{
			get => base.Total;
		}


		public long? CEDI_ID_CEDI
		{
			get => _CEDI_ID_CEDI;
			set
			{
				_CEDI_ID_CEDI = value;
			}
		}
        
		[JsonProperty("DEDO_IMPUESTO_INTERNO")]
		public override decimal? IMPUESTO_INTERNO
		{
			get => base.IMPUESTO_INTERNO;
			set
			{
				base.IMPUESTO_INTERNO = value;
                NotifyPropertyChanged("IMPUESTO_INTERNO");
			}
		}


		[JsonProperty("DEDO_IVA")]
		public override decimal? IVA
		{
			get => base.IVA;
			set
			{
				base.IVA = value;
                NotifyPropertyChanged("IVA");
			}
		}
        public Boolean ISREADONLY
        {
            get => RO;
            set
            {
                this.RO = value;
                NotifyPropertyChanged("ISREADONLY");
            }
        }

        /// <summary>
        /// The barcode is kept in this class's own field, not in the base.
        /// </summary>
        public override string DEDO_ARTICULO_CODIGO_BARR { get => this.codigobarra; 
            set
            {
                this.codigobarra = value;
                NotifyPropertyChanged("DEDO_ARTICULO_CODIGO_BARR");
            }
        }

        [JsonProperty("DEDO_ASIGNAR_A_REMITO")]
		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
	    public override bool? AsignarARemito { 
            get => base.AsignarARemito; 
            set { base.AsignarARemito = value;
                this.NotifyPropertyChanged("AsignarARemito");
            } }

		[JsonProperty("DEDO_ASIGNADA_A_REMITO")]
		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
		public bool? DEDO_ASIGNADA_A_REMITO { get; set; }

		[JsonConverter(typeof(LegacyNullableBooleanJsonConverter))]
		public bool? DEDO_FACTURAR { get; set; }
		public long? FACT_ID_FACT { get; set; }

		public string DEDO_GUID { get; set; }
		public decimal? ivasinDesc { get; set; }

        /// <summary>
        /// A null assignment is stored as 0, so the getter never returns null.
        /// </summary>
        public decimal? Stock {
            get =>  new decimal?(this.stock);
            set {
                if (value.HasValue) 
                { this.stock = value.Value; } 
                else { this.stock = 0; }
                NotifyPropertyChanged("Stock");
            }        }
        public Boolean stockDescontado { get; set; }

        /// <summary>
        /// Only lines with TIPO "D" can lack stock: quantity 5 against stock 3 gives true. Every
        /// other type gives false, and this property raises no change notification itself.
        /// </summary>
        public Boolean FaltaStock {
            get {
                if (this.TIPO == "D")
                {
                    return (this.Cantidad.GetValueOrDefault() > this.Stock.GetValueOrDefault());
                }
                else
                { return false; }
            
            }
        }
	}
}
