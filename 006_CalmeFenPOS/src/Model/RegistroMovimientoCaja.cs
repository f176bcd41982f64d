/*
 * Cash-movement record tied to a sale order by REMC_OV_ID, with amount, date, payment method,
 * cashier, seller, items text and a void flag. Only id and REMC_OV_ID carry explicit JSON names.
 * Newtonsoft.Json writes the other public properties under their own names, except COMPROBANTE,
 * which is ignored.
 */
using System;
using Newtonsoft.Json;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
    public class RegistroMovimientoCaja : IInstance
    {
        [JsonProperty("REMC_ID")]
        public Nullable<Int64> id { get; set; }

        [JsonProperty("REMC_OV_ID")]
        public Int64 REMC_OV_ID { get; set; }
        
        public Nullable<Decimal> COBR_TOTAL_A_PAGAR { get; set; }

        /// <summary>
        /// A non-nullable DateTime, so an unset date reads as DateTime.MinValue rather than null.
        /// </summary>
        public DateTime COBR_FECHA { get; set; }
        
        public String COBR_FORMA_DE_PAGO { get; set; }
        
        public  bool REMC_ANULADO { get; set; }

        public String entityName { get { return "REGISTRO_MOVIMIENTO_CAJA"; } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Keyed by the order id, so every movement of one order gets the same key.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, REMC_OV_ID); } }
       
        public String COBR_LOGIN { get; set; }
        public Nullable<Int64> ORDV_ID { get; set; }
        public Nullable<Int64> COBR_VENDEDOR { get; set; }
        public String COBR_ARTICULOS { get; set; }
        public String COBR_VENDEDOR_NOMBRE { get; set; }

        /// <summary>
        /// The order's documents as text, filled by HelperComprobante; not stored.
        /// </summary>
        [JsonIgnore]
        public String COMPROBANTE { get; set; }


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
