/*
 * Stock binds a stock row from JSON through Json.NET attributes and exposes it to the CalmeFen
 * framework as an IInstance keyed by STOC_CODIGO. StockUbicacion is a separate plain pair of a
 * location name and an amount, with no attributes.
 */
using Newtonsoft.Json;
using System;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
  public  class Stock : IInstance
    {  
        /// <summary>
        /// Only this attribute renames anything: the JSON field STOC_ID fills id, and every other
        /// attribute repeats its property's own name.
        /// </summary>
        [JsonProperty("STOC_ID")]
        public Int64? id { get; set; }

        [JsonProperty("STOC_CODIGO")]
        public String STOC_CODIGO { get; set; }

        [JsonProperty("CEDI_ID_CEDI")]
        public Int64? CEDI_ID_CEDI { get; set; }

        [JsonProperty("STOC_CANTIDAD")]
        public decimal? STOC_CANTIDAD { get; set; }

        [JsonProperty("STOC_FACTIBILIDAD_PRODUCC")]
        public decimal? STOC_FACTIBILIDAD_PRODUCC { get; set; }

        [JsonProperty("MATE_ID_MATE")]
        public Int64? MATE_ID_MATE { get; set; }

        [JsonProperty("STOC_UBICACION_NOMBRE")]
        public String STOC_UBICACION_NOMBRE { get; set; }

        [JsonProperty("STOC_RESERVA")]
        public String STOC_RESERVA { get; set; }

        [JsonProperty("STOC_BAJA")]
        public String STOC_BAJA { get; set; }

        public string entityName => "STOCK";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Keyed by the code rather than id and recomputed on each read. EnableLazyLoading, Equals
        /// and FillFromDynamics all throw NotImplementedException.
        /// </summary>
        public InstanceKey key => new InstanceKey(entityName, this.STOC_CODIGO);

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }

    public class StockUbicacion
    {
        public string Ubicacion { get; set; }
        /// <summary>
        /// Non-nullable, so an unset amount reads as 0.
        /// </summary>
        public decimal Cantidad { get; set; }
    }
}
