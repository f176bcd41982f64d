/*
 * Holds one cash deposit or withdrawal record under the entity name DEPOSITO_O_RETIRO and takes
 * the rest of its instance behaviour from BaseModel. Each new object gets a fresh GUID string when
 * it is constructed, and the instance key is built from the amount.
 */
namespace CalmeFen.POS.Model 
{
    using System;
    using System.Collections.Generic;
    using Microsoft.Data.SqlClient;

    using Business.Models;
    using Interfaces;
    using Newtonsoft.Json;

    public class DepositoORetiro : BaseModel
    {
        /// <summary>
        /// The key text is the amount's ToString, so a null amount gives the same key text as zero,
        /// and records with equal amounts get equal key text.
        /// </summary>
        public override InstanceKey key => new InstanceKey(entityName , DEOR_MONTO.GetValueOrDefault().ToString());
    
        public DateTime? DEOR_FECHA { get; set; }

        public long? CAJA_ID_CAJA { get; set; }

        public long? CAJA_ID_CADE { get; set; }

        public decimal? DEOR_MONTO { get; set; }

        public string DEOR_TIPO { get; set; }

        public string DEOR_OBSERVACIONES { get; set; }


        public bool? DEOR_RETIRO_DE_TICKETS { get; set; }        

        public string DEOR_GUID { get; set; }

        [JsonIgnore]
        public override long? id { get; set; }

        public DepositoORetiro()
        {
            this.DEOR_GUID = Guid.NewGuid().ToString();
        }


        public override string entityName => "DEPOSITO_O_RETIRO";
    }
}
