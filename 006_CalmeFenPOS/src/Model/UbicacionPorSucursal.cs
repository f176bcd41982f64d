/*
 * Maps an UBICACION_POR_SUCURS row into an IInstance that joins a stock location id to a branch
 * id, keyed by the branch name it carries.
 */
namespace CalmeFen.POS.Model
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    /// <summary>
    /// Link between a stock location (CEDI_ID_CEDI) and a branch (SUCU_ID_SUCU).
    /// </summary>
    public class UbicacionPorSucursal : IInstance
    {
        /// <summary>
        /// Nullable: JSON without UBPS_ID leaves id null.
        /// </summary>
        [JsonProperty("UBPS_ID")]
        public long? id { get; set; }

        [JsonProperty("UBPS_SUCURSAL_NOMBRE")]
        public string UBPS_SUCURSAL_NOMBRE { get; set; }

        /// <summary>
        /// Nullable ids: either side of the link may arrive empty.
        /// </summary>
        [JsonProperty("CEDI_ID_CEDI")]
        public long? CEDI_ID_CEDI { get; set; }

        [JsonProperty("SUCU_ID_SUCU")]
        public long? SUCU_ID_SUCU { get; set; }

        /// <summary>
        /// Same truncated name as the table key used for download.
        /// </summary>
        public string entityName => "UBICACION_POR_SUCURS";

        /// <summary>
        /// Keyed by the branch name, not by either linked id.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, UBPS_SUCURSAL_NOMBRE); } }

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
