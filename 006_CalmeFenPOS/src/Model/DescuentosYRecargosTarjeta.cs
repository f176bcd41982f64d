/*
 * Maps one card discount or surcharge row for JSON, made of ids for SUCU, CDCE and BANC plus a set
 * of numbered nullable decimal columns. Each column is bound by a JsonProperty attribute to a JSON
 * key of the same name. Deserialization fills the properties directly, and entityName and key are
 * computed from them. EnableLazyLoading, Equals and FillFromDynamics throw
 * NotImplementedException.
 */
namespace CalmeFen.POS.Model
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using CalmeFen.Interfaces;
    using Newtonsoft.Json;

    public class DescuentosYRecargosTarjeta : IInstance
    {
        /// <summary>
        /// The id is read from and written to the JSON key DETA_ID, not id.
        /// </summary>
        [JsonPropertyAttribute("DETA_ID")]
        public long? id { get; set; }

        [JsonPropertyAttribute("SUCU_ID_SUCU")]
        public long? SUCU_ID_SUCU { get; set; }
        [JsonPropertyAttribute("CDCE_ID_CDCE")]
        public long? CDCE_ID_CDCE { get; set; }
        [JsonPropertyAttribute("BANC_ID_BANC")]
        public long? BANC_ID_BANC { get; set; }
        /// <summary>
        /// DETA_1 through DETA_24 run in sequence and are followed only by DETA_50. A JSON key with
        /// any other DETA number has no property to land in, and Newtonsoft's default settings skip
        /// it.
        /// </summary>
        [JsonPropertyAttribute("DETA_1")]
        public decimal? DETA_1 { get; set; }
        [JsonPropertyAttribute("DETA_2")]
        public decimal? DETA_2 { get; set; }
        [JsonPropertyAttribute("DETA_3")]
        public decimal? DETA_3 { get; set; }
        [JsonPropertyAttribute("DETA_4")]
        public decimal? DETA_4 { get; set; }
        [JsonPropertyAttribute("DETA_5")]
        public decimal? DETA_5 { get; set; }
        [JsonPropertyAttribute("DETA_6")]
        public decimal? DETA_6 { get; set; }
        [JsonPropertyAttribute("DETA_7")]
        public decimal? DETA_7 { get; set; }
        [JsonPropertyAttribute("DETA_8")]
        public decimal? DETA_8 { get; set; }
        [JsonPropertyAttribute("DETA_9")]
        public decimal? DETA_9 { get; set; }
        [JsonPropertyAttribute("DETA_10")]
        public decimal? DETA_10 { get; set; }
        [JsonPropertyAttribute("DETA_11")]
        public decimal? DETA_11 { get; set; }
        [JsonPropertyAttribute("DETA_12")]
        public decimal? DETA_12 { get; set; }
        [JsonPropertyAttribute("DETA_13")]
        public decimal? DETA_13 { get; set; }
        [JsonPropertyAttribute("DETA_14")]
        public decimal? DETA_14 { get; set; }
        [JsonPropertyAttribute("DETA_15")]
        public decimal? DETA_15 { get; set; }
        [JsonPropertyAttribute("DETA_16")]
        public decimal? DETA_16 { get; set; }
        [JsonPropertyAttribute("DETA_17")]
        public decimal? DETA_17 { get; set; }
        [JsonPropertyAttribute("DETA_18")]
        public decimal? DETA_18 { get; set; }
        [JsonPropertyAttribute("DETA_19")]
        public decimal? DETA_19 { get; set; }
        [JsonPropertyAttribute("DETA_20")]
        public decimal? DETA_20 { get; set; }
        [JsonPropertyAttribute("DETA_21")]
        public decimal? DETA_21 { get; set; }
        [JsonPropertyAttribute("DETA_22")]
        public decimal? DETA_22 { get; set; }
        [JsonPropertyAttribute("DETA_23")]
        public decimal? DETA_23 { get; set; }
        [JsonPropertyAttribute("DETA_24")]
        public decimal? DETA_24 { get; set; }
        [JsonPropertyAttribute("DETA_50")]
        public decimal? DETA_50 { get; set; }

        /// <summary>
        /// This exact text, including its trailing underscore, is the first part of every key this
        /// class builds.
        /// </summary>
        public string entityName => "DESCUENTOS_RECARGOS_";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Only DETA_1 feeds the key, as its text, with null giving 0. Rows with matching DETA_1
        /// values therefore get equal key text, whatever their other columns hold.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, string.Concat(DETA_1.GetValueOrDefault().ToString())); } }

        /// <summary>
        /// Comparison through this interface method throws every time it is called on this type.
        /// </summary>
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
