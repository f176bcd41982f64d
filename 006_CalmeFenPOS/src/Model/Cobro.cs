/*
 * Payment line of a sale, either cash or electronic; it is electronic whenever CDCE_ID_CDCE is
 * set, and then COBR_TARJETA is its amount. Cash uses COBR_EFECTIVO, optionally in another
 * currency with the rate COBR_COTIZACION. Amounts are derived on each read: subtotals add the R_D
 * amounts, ImportePesos converts cash by the rate, and Subtotal and TOTAL_A_PAGAR pick the card
 * subtotal or the converted cash subtotal. Equals compares date, operation number, amounts and
 * bank, concept and currency ids.
 */
using System;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;
using CalmeFen.POS.Repository;
using CalmeFen.Libs;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace CalmeFen.POS.Model
{
    public class Cobro : INotifyPropertyChanged
    {
        public Cobro()
        {
            // Each instance gets a fresh GUID string. COBR_GUID has no JsonIgnore, so
            // deserialization replaces this GUID when the JSON carries one.
            this.COBR_GUID = Guid.NewGuid().ToString();
        }

        [JsonProperty("id")]
        public int? remoteId { get; set; }

		[JsonIgnore]
		public long? id { get; set; }

        [JsonProperty("CAJA_ID_CAJA")]
        public long? CAJA_ID_CAJA { get; set; }

        [JsonProperty("CDCE_ID_CDCE")]
        public long? CDCE_ID_CDCE { get; set; }

        [JsonProperty("MONE_ID_MONE")]
        public long? MONE_ID_MONE { get; set; }

        [JsonProperty("SUCU_ID_SUCU")]
        public long? SUCU_ID_SUCU { get; set; }

        [JsonProperty("BANC_ID_BANC")]
        public long? BANC_ID_BANC { get; set; }

        [JsonProperty("COBR_CUOTAS")]
        public int? COBR_CUOTAS { get; set; }

        [JsonProperty("COBR_EFECTIVO")]
        public decimal? COBR_EFECTIVO { get; set; }

        [JsonProperty("COBR_R_D_EFECTIVO")]
        public decimal? COBR_R_D_EFECTIVO { get; set; }

        [JsonProperty("COBR_SUBTOTAL_EFECTIVO")]
        public decimal? COBR_SUBTOTAL_EFECTIVO
        {
            get
            {
                // A null COBR_EFECTIVO makes the sum null, while a null R_D amount counts as 0;
                // for example, 100 plus a null R_D gives 100.
                return this.COBR_EFECTIVO + (this.COBR_R_D_EFECTIVO ?? 0);
            }
        }

        [JsonProperty("COBR_TARJETA")]
        public decimal? COBR_TARJETA { get; set; }

        [JsonProperty("COBR_R_D_TARJETA")]
        public decimal? COBR_R_D_TARJETA { get; set; }

        [JsonProperty("COBR_SUBTOTAL_TARJETA")]
        public decimal? COBR_SUBTOTAL_TARJETA
        {
            get
            {
                // Same rule as the cash subtotal: a null card amount yields null, and a null R_D
                // amount counts as 0.
                return this.COBR_TARJETA + (this.COBR_R_D_TARJETA ?? 0);
            }
        }

        [JsonIgnore]
        public decimal? TotalRecargoODescuento
        {
            get
            {
                // Subtotal minus ImportePesos. For example, cash 100 at rate 2 with R_D 10 gives a
                // Subtotal of 210 and an ImportePesos of 200, so the result is 10. It is null when
                // ImportePesos is null.
                return this.Subtotal - this.ImportePesos;
            }
        }

        [JsonProperty("COBR_FECHA")]
        public DateTime? COBR_FECHA { get; set; }

        [JsonProperty("COBR_NRO_DE_OPERACION")]
        public long? COBR_NRO_DE_OPERACION { get; set; }

        [JsonProperty("COBR_NRO_RECIBO")]
        public long? COBR_NRO_RECIBO { get; set; }

        [JsonProperty("FORMA_DE_PAGO")]
        public string FORMA_DE_PAGO { get; set; }
        public string FORMA_DE_PAGO2 { get; set; }
        public string CDCE_CODIGO { get; set; }

        public string COBR_GUID { get; set; }

        public decimal? COBR_COTIZACION { get; set; }
        [JsonProperty("RECARGO_DESCUENTO")]
        public string RECARGO_DESCUENTO { get; set; }
        [JsonProperty("CUOTAS")]
        public string CUOTAS { get; set; }

        [JsonProperty("IMPORTE")]
        public decimal? IMPORTE
        {
            get
            {
                // The raw amount in the payment's own currency; unlike ImportePesos, the rate is
                // not applied.
                if (this.CDCE_ID_CDCE != null)
                    return this.COBR_TARJETA;
                else
                    return this.COBR_EFECTIVO;
            }
        }

        public decimal? ImportePesos
        {
            get
            {
                // Card amounts are taken as already in pesos. Cash is multiplied by GetCotizacion,
                // which is 1 when no rate is set.
                if (this.CDCE_ID_CDCE != null)
                    return this.COBR_TARJETA;
                else
                    return this.COBR_EFECTIVO * this.GetCotizacion();
            }
        }

        public decimal? Subtotal
        {
            get
            {
                // Null subtotals become 0 here, so Subtotal and TOTAL_A_PAGAR never return null.
                if (this.CDCE_ID_CDCE != null)
                    return this.COBR_SUBTOTAL_TARJETA ?? 0;
                else
                    return this.GetSubtotalPesos() ?? 0;
            }
        }

        public decimal GetCotizacion()
        {
            // With no rate, the amount is treated as already in pesos.
            if (this.COBR_COTIZACION == null)
                return 1;
            else
                return this.COBR_COTIZACION.Value;
        }

        public decimal? GetSubtotalPesos()
        {
            // Only the cash amount is converted, and the R_D amount is added unconverted; for
            // example, 50 at rate 4 plus R_D 5 gives 205.
            return (this.COBR_EFECTIVO * this.GetCotizacion()) + (this.COBR_R_D_EFECTIVO ?? 0);
        }

        public decimal AlicuotaPercepcion
        {
            get
            {
                decimal retorno = 0;

                // Adds the Alicuota of every Percepcion on the linked order; the result is 0 when
                // there is no order or no list.
                if (orden != null && orden.AlicuotasPercepciones != null)
                {
                    foreach (Percepcion ap in orden.AlicuotasPercepciones)
                    {
                        retorno += ap.Alicuota;
                    }
                }

                return retorno;
            }
        }

        [JsonProperty("TOTAL_A_PAGAR")]
        public decimal? TOTAL_A_PAGAR
        {
            get
            {
                return this.Subtotal;
            }
        }

        public bool Saved { get; set; }

        public string entityName
        {
            get
            {
                return "COBROS";
            }
        }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public InstanceKey key
        {
            get
            {
                // The key text prefers the register id, then the concept id, then the bank id, and
                // otherwise stays "Nulo". Only the register form has a space before the number:
                // "CAJA_ID_CAJA 3" versus "CDCE_ID_CDCE7".
                var ret = "Nulo";
                if (this.CAJA_ID_CAJA != null)
                    ret = "CAJA_ID_CAJA " + this.CAJA_ID_CAJA.ToString();

                else if (this.CDCE_ID_CDCE != null)
                    ret = "CDCE_ID_CDCE" + (this.CDCE_ID_CDCE.ToString());

                else if (this.BANC_ID_BANC != null)
                    ret = "BANC_ID_BANC" + this.BANC_ID_BANC.ToString();

                return new InstanceKey(entityName, ret);
            }
        }

        [JsonIgnore]
        public OrdenVenta orden { get; set; }
        public bool impreso { get; set; }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Public so callers can raise change notifications; the auto-properties in this class
        /// don't call it.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName]String propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public override bool Equals(object obj)
        {
            // Types must match exactly, so a subclass instance compares unequal. A null obj makes
            // GetType throw NullReferenceException.
            if (obj.GetType() != typeof(Cobro))
                return false;

            var another = (Cobro)obj;
            // Ignores GUID, ids, register, branch, installments and rate, so two cash lines with
            // the same date, amount and currency, and no operation number, bank or concept, are
            // equal.
            return Nullable.Equals(this.COBR_FECHA, another.COBR_FECHA)
                && Nullable.Equals(this.COBR_NRO_DE_OPERACION, another.COBR_NRO_DE_OPERACION)
                && Nullable.Equals(this.COBR_EFECTIVO, another.COBR_EFECTIVO)
                && Nullable.Equals(this.COBR_TARJETA, another.COBR_TARJETA)
                && Nullable.Equals(this.BANC_ID_BANC, another.BANC_ID_BANC)
                && Nullable.Equals(this.CDCE_ID_CDCE, another.CDCE_ID_CDCE)
                && Nullable.Equals(this.MONE_ID_MONE, another.MONE_ID_MONE);
        }
    }

}
