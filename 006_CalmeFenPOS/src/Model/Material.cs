/*
 * Maps a material record from JSON, mostly through upper-case column names given in JsonProperty
 * attributes. It also holds stock data that has no attribute. Two yes/no columns are each stored
 * once in a private bool. Each bool is shown twice: as a JSON string property and as a Boolean?
 * property that the serializer ignores. The instance key is built from the name, not the id. The
 * interface's loading, comparison and filling methods throw NotSupportedException.
 */
using System;
using CalmeFen.Libs;
using Newtonsoft.Json;
using CalmeFen.Interfaces;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Newtonsoft.Json.Linq;

namespace CalmeFen.POS.Model
{
    public class Material : IInstance
    {
        //MATE_ID
        [JsonProperty("MATE_ID")]
        public long? id { get; set; }

        //MATE_NOMBRE
        [JsonProperty("MATE_NOMBRE")]
        public string MATE_NOMBRE { get; set; }

        //MATE_CODIGO_DE_BARRA
        [JsonProperty("MATE_CODIGO_DE_BARRA")]
        public string MATE_CODIGO_DE_BARRA { get; set; }

        //ID_UNIVERSAL
        [JsonProperty("ID_UNIVERSAL")]
        public string IdUniversal { get; set; }

        //MATE_PROV_CODIGO
        [JsonProperty("MATE_PROV_CODIGO")]
        public string MATE_PROV_CODIGO { get; set; }

        //MATE_COD_PROV_2
        [JsonProperty("MATE_COD_PROV_2")]
        public string MATE_COD_PROV_2 { get; set; }

        //MARC_ID_MARC
        [JsonProperty("MARC_ID_MARC")]
        public string MARC_ID_MARC { get; set; }

        //MATE_PRECIO_DE_VENTA
        [JsonProperty("MATE_PRECIO_DE_VENTA")]
        public decimal? MATE_PRECIO_DE_VENTA { get; set; }

        //MATE_PRECIO_DE_VENT2
        [JsonProperty("MATE_PRECIO_DE_VENT2")]
        public decimal? MATE_PRECIO_DE_VENT2 { get; set; }

        /// <summary>
        /// These stock members have no JsonProperty attribute, so by default Json.NET reads and
        /// writes them under their own property names.
        /// </summary>
        public decimal? Stock { get; set; }

        public IEnumerable<Stock> Stocks { get; set; }

        public ObservableCollection<Stock> StockEnSucursal { get; set; }

        public ObservableCollection<Stock> StockExterno { get; set; }

        public long? CEDI_ID_CEDI { get; set; }

        public long? StockMaximoEnUbicacion { get; set; }

        //SUMA_ID_SUMA
        [JsonProperty("SUMA_ID_SUMA")]
        public long? SUMA_ID_SUMA { get; set; }

        //GRMA_ID_GRMA
        [JsonProperty("GRMA_ID_GRMA")]
        public long? GRMA_ID_GRMA { get; set; }

        //ALIV_ID_ALIV
        [JsonProperty("ALIV_ID_ALIV")]
        public decimal? PorcentajeIVA { get; set; }

        //PAPL_PRECIO_FINAL
        [JsonProperty("PAPL_PRECIO_FINAL")]
        public decimal? PAPL_PRECIO_FINAL { get; set; }

        //PAPL_PRECIO_FINAL2
        [JsonProperty("PAPL_PRECIO_FINAL2")]
        public decimal? PAPL_PRECIO_FINAL2 { get; set; }

        //PAPL_PRECIO_TACHADO
        [JsonProperty("PAPL_PRECIO_TACHADO")]
        public decimal? PAPL_PRECIO_TACHADO { get; set; }

        private bool noSeIncluye = false;
        /// <summary>
        /// Backs the JSON string for MATE_ES_GENERICO. It goes through the Bool2Char, IsNull and
        /// String2Bool helpers and shares the generico field with the Boolean? view, so the two can
        /// never disagree.
        /// </summary>
        [JsonProperty("MATE_ES_GENERICO")]
        public string MATE_ES_GENERICO_SERIALIZE { get => (generico).Bool2Char().IsNull("N").ToString(); set => generico = ((Boolean)(value.String2Bool().IsNull(false))); }

        /// <summary>
        /// The getter never returns null because it reads a plain bool. A null that is set goes
        /// through IsNull(false) before the cast to Boolean.
        /// </summary>
        [JsonIgnore]
        public Boolean? MATE_ES_GENERICO { get => generico; set => generico = (Boolean)value.IsNull(false); }

        private Boolean generico = false;
        /// <summary>
        /// Works the same way as the generico pair above, but on the noSeIncluye field declared
        /// earlier.
        /// </summary>
        [JsonProperty("MATE_NO_SE_INCLUYE")]
        public string MATE_NO_SE_INCLUYE_SERIALIZE { get => (noSeIncluye).Bool2Char().IsNull("N").ToString(); set => noSeIncluye = ((Boolean)(value.String2Bool().IsNull(false))); }

        [JsonIgnore]
        public Boolean? MATE_NO_SE_INCLUYE { get => noSeIncluye; set => noSeIncluye = (Boolean)value.IsNull(false); }

        public decimal? IMPUESTO_INTERNO { get; set; }

        public string MATE_AGRUPACION { get; set; }

        public string entityName => "MATERIAL";

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Keyed by entity name and MATE_NOMBRE, so two records with the same name give the same
        /// key values whatever their ids.
        /// </summary>
        public InstanceKey key => new InstanceKey(entityName, MATE_NOMBRE);

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotSupportedException();
        }

        public void FillFromDynamics(IContext context, object data, RepoInstanceBag repoInstances)
        {
            throw new NotSupportedException();
        }
    }
}
