/*
 * Cash-close record for one register (CAJA_ID_CAJA). It gathers the counted bills (Billetes), the
 * card vouchers (Tarjetas), the cash and card amounts computed by the system, and the totals.
 * Unlike the other models here, its properties carry no JsonProperty names, so they serialize
 * under their own names; id is excluded.
 */
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace CalmeFen.POS.Model
{
    public class CierreDeCaja : IInstance
    {
        public DateTime? CIDC_FECHA_HORA { get; set; }
        public string CIDC_LOGIN { get; set; }
        public string CIDC_TIPO_DE_ACCION { get; set; }
        public long? CAJA_ID_CAJA { get; set; }
        public IEnumerable<Model.BilletesDeCierre> Billetes { get; set; }
        public IEnumerable<Model.ComprobTarjeta> Tarjetas { get; set; }
        public decimal? CIDC_IMPORTE_EFECTIVO_SIS { get; set; }
        public decimal? CIDC_IMPORTE_TARJETAS_SIS { get; set; }
        /// <summary>
        /// Non-nullable, unlike the other amounts, so it reads 0 when never assigned.
        /// </summary>
        public decimal CIDC_SALDO_EN_MONEDAS { get; set; }
        public decimal? TOTAL_EFECTIVO { get; set; }
        public decimal? TOTAL_COB_ELEC { get; set; }

        [JsonIgnore]
        public long? id { get; set; }
        public bool CIDC_CERRADA { get; set; }

        public string entityName
        {
            get
            {
                return "CIERRE_DE_CAJA";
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
                // The key text is the close timestamp formatted as yyyyMMdd hh:mm:ss, where hh is
                // the 12-hour hour field with no AM/PM marker, or "Nulo" when the timestamp is
                // unset.
                return new InstanceKey(entityName, CIDC_FECHA_HORA == null? "Nulo": CIDC_FECHA_HORA.Value.ToString("yyyyMMdd hh:mm:ss"));
            }
        }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }

}
