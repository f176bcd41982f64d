/*
 * Maps a TARJETA_CON_CARGA row from the central's JSON into an IInstance keyed by its code rather
 * than by its id.
 */
namespace CalmeFen.POS.Model
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    /// <summary>
    /// Prepaid card: TACC_MONTO is its balance and TACC_DESCUENTO a percentage.
    /// </summary>
    public class TarjetaConCarga : IInstance
    {
        /// <summary>
        /// Nullable: JSON without TACC_ID leaves id null.
        /// </summary>
        [JsonProperty("TACC_ID")]
        public long? id { get; set; }

        [JsonProperty("TACC_CODIGO")]
        public string TACC_CODIGO { get; set; }

        [JsonProperty("TACC_DESCRIPCION")]
        public string TACC_DESCRIPCION { get; set; }

        /// <summary>
        /// Not nullable: an absent property leaves 0 rather than null.
        /// </summary>
        [JsonProperty("TACC_MONTO")]
        public decimal TACC_MONTO { get; set; }

        /// <summary>
        /// Also non-nullable, so an absent discount reads as 0.
        /// </summary>
        [JsonProperty("TACC_DESCUENTO")]
        public decimal TACC_DESCUENTO { get; set; }

        public string entityName => "TARJETA_CON_CARGA";

        /// <summary>
        /// Built on each read from entityName and TACC_CODIGO, so it follows any change to the
        /// code.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, TACC_CODIGO); } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, object data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }
}
