/*
 * Maps an UBICACION_STOCK row into an IInstance, keeping its flag columns as the strings the JSON
 * gives and keying it by the location's name.
 */
namespace CalmeFen.POS.Model
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    /// <summary>
    /// Stock location, read from the UBICACION_STOCK columns.
    /// </summary>
    public class UbicacionStock : IInstance
    {
        /// <summary>
        /// Nullable: JSON without CEDI_ID leaves id null.
        /// </summary>
        [JsonProperty("CEDI_ID")]
        public long? id { get; set; }

        [JsonProperty("CEDI_CODIGO")]
        public string CEDI_CODIGO { get; set; }

        /// <summary>
        /// Nullable id of a related customer row, empty when absent.
        /// </summary>
        [JsonProperty("CLIE_ID_CLIE")]
        public long? CLIE_ID_CLIE { get; set; }

        [JsonProperty("CEDI_NOMBRE")]
        public string CEDI_NOMBRE { get; set; }

        [JsonProperty("CEDI_UBICACION_EXTERNA")]
        public string CEDI_UBICACION_EXTERNA { get; set; }

        /// <summary>
        /// Kept as received text; nothing here turns it into a bool.
        /// </summary>
        [JsonProperty("CEDI_BAJA")]
        public string CEDI_BAJA { get; set; }

        /// <summary>
        /// Nullable, so a location without priority is distinguishable from priority 0.
        /// </summary>
        [JsonProperty("CEDI_PRIORIDAD")]
        public long? CEDI_PRIORIDAD { get; set; }

        /// <summary>
        /// Flag kept as a string, as are CEDI_BAJA and CEDI_UBICACION_DE_RESERVA.
        /// </summary>
        [JsonProperty("CEDI_ES_HOJA")]
        public string CEDI_ES_HOJA { get; set; }

        [JsonProperty("CEDI_COMENTARIO")]
        public string CEDI_COMENTARIO { get; set; }

        [JsonProperty("CEDI_UBICACION_DE_RESERVA")]
        public string CEDI_UBICACION_DE_RESERVA { get; set; }

        [JsonProperty("CEDI_DIRECCION")]
        public string CEDI_DIRECCION { get; set; }

        public string entityName => "UBICACION_STOCK";

        /// <summary>
        /// Keyed by CEDI_NOMBRE, not by CEDI_CODIGO, and rebuilt on each read.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, CEDI_NOMBRE); } }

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
