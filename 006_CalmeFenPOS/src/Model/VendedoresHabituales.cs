/*
 * Maps a VENDEDORES_HABITUALE row into an IInstance holding a seller's name, code and linked user
 * id, keyed by the seller's name.
 */
namespace CalmeFen.POS.Model
{
    using System;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    /// <summary>
    /// Regular seller; VEHA_USUARIO_DE_CALMEFEN is the id of the user it stands for.
    /// </summary>
    public class VendedoresHabituales : IInstance
    {
        /// <summary>
        /// Nullable: JSON without VEHA_ID leaves id null.
        /// </summary>
        [JsonProperty("VEHA_ID")]
        public long? id { get; set; }

        [JsonProperty("VEHA_NOMBRE")]
        public string VEHA_NOMBRE { get; set; }

        /// <summary>
        /// Nullable: a seller without a linked user keeps null.
        /// </summary>
        [JsonProperty("VEHA_USUARIO_DE_CALMEFEN")]
        public long? VEHA_USUARIO_DE_CALMEFEN { get; set; }

        [JsonProperty("VEHA_CODIGO")]
        public string VEHA_CODIGO { get; set; }

        /// <summary>
        /// Kept as received text; nothing here turns it into a bool.
        /// </summary>
        [JsonProperty("VEHA_DESHABILITADO")]
        public string VEHA_DESHABILITADO { get; set; }

        /// <summary>
        /// Same truncated name as the table key used for download.
        /// </summary>
        public string entityName => "VENDEDORES_HABITUALE";

        /// <summary>
        /// Keyed by VEHA_NOMBRE and rebuilt on each read, so it follows name changes.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, VEHA_NOMBRE); } }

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
