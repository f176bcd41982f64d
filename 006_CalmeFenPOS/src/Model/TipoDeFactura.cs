/*
 * Maps a TIPODEFACTURA row into an IInstance whose three AFIP codes are read as EnumTipoFactura
 * values, keyed by the invoice type's name.
 */
namespace CalmeFen.POS.Model
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    /// <summary>
    /// Invoice type, read from the TIPODEFACTURA columns; the AFIP codes are those of its invoice, credit note and debit note.
    /// </summary>
    public class TipoDeFactura : IInstance
    {
        /// <summary>
        /// Nullable: JSON without TIFA_ID leaves id null.
        /// </summary>
        [JsonProperty("TIFA_ID")]
        public long? id { get; set; }

        [JsonProperty("TIFA_NOMBRE")]
        public string TIFA_NOMBRE { get; set; }

        /// <summary>
        /// Nullable enum: a null or absent value stays null instead of taking the enum's zero
        /// value.
        /// </summary>
        [JsonProperty("TIFA_CODIGO_AFIP_FA")]
        public EnumTipoFactura? TIFA_CODIGO_AFIP_FA { get; set; }

        [JsonProperty("TIFA_CODIGO_AFIP_NC")]
        public EnumTipoFactura? TIFA_CODIGO_AFIP_NC { get; set; }

        [JsonProperty("TIFA_CODIGO_AFIP_ND")]
        public EnumTipoFactura? TIFA_CODIGO_AFIP_ND { get; set; }

        /// <summary>
        /// Matches the table name listed for download in SincronizeManager.
        /// </summary>
        public string entityName => "TIPODEFACTURA";

        /// <summary>
        /// Built on each read from TIFA_NOMBRE, so it follows any change to the name.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, TIFA_NOMBRE); } }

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
