/*
 * Client record exchanged as JSON, mapping CLIE_* names to properties. The CABA and BA perception
 * rates are not stored as fields: their write-only setters add, update or remove matching entries
 * in Percepciones, which the constructor starts as an empty list. Display text and the instance
 * key are derived from the name.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Business.Models
{
    public class ClienteModel : BaseModel
    {
        public ClienteModel()
        {
            Percepciones = new List<Percepcion>();
        }

        [JsonProperty("CLIE_ID")]
        public override long? id { get; set; }
        /// <summary>
        /// The id can be read or written under both the "CLIE_ID" and "id" JSON names, because id2
        /// simply forwards to id.
        /// </summary>
        [JsonProperty("id")]
        public long? id2 { get { return this.id; } set { this.id = value; } }

        [JsonProperty("CLIE_NOMBRE")]
        public string CLIE_NOMBRE { get; set; }

        [JsonProperty("CLIE_CUIT")]
        public string CLIE_CUIT { get; set; }

        [JsonProperty("CLIE_DOMICILIO")]
        public string CLIE_DOMICILIO { get; set; }

        [JsonProperty("CLIE_TE1")]
        public string CLIE_TE1 { get; set; }

        [JsonProperty("CLIE_MAIL")]
        public string CLIE_MAIL { get; set; }

        [JsonProperty("TIDD_ID_TIDD")]
        public long? TIDD_ID_TIDD { get; set; }

        [JsonProperty("PAIS_ID_PAIS")]
        public long? PAIS_ID_PAIS { get; set; }

        [JsonProperty("PROV_ID_PROV")]
        public long? PROV_ID_PROV { get; set; }

        [JsonProperty("CLIE_CP")]
        public string CLIE_CP { get; set; }

        [JsonProperty("CLIE_LOCALIDAD")]
        public string CLIE_LOCALIDAD { get; set; }

        [JsonProperty("COIV_ID_COIV")]
        public long? COIV_ID_COIV { get; set; }

        [JsonProperty("CLIE_CODIGO")]
        public string CLIE_CODIGO { get; set; }

        /// <summary>
        /// This has no JsonProperty attribute, so Newtonsoft uses the property name itself; the
        /// same holds for COVE_ID_COVE.
        /// </summary>
        public decimal? DESCUENTO { get; set; }

        /// <summary>
        /// Write-only. A non-null, non-zero value creates the CABA entry if it is missing and sets
        /// its Alicuota; null or 0 removes the entry. Only the first CABA entry is ever touched.
        /// </summary>
        public decimal? CLIE_ALIC_PER_CABA
        {
            set
            {
                var p = this.Percepciones.Where(p2 => p2.Impuesto == "CABA").FirstOrDefault();
                if (value != null && value != 0)
                {
                    if (p == null)
                    {
                        p = new Percepcion();
                        p.Impuesto = "CABA";
                        this.Percepciones.Add(p);
                    }
                    p.Alicuota = value.Value;
                }
                else
                {
                    if (p != null)
                    {
                        this.Percepciones.Remove(p);
                    }
                }

            }
        }

        /// <summary>
        /// Same rule as CLIE_ALIC_PER_CABA, applied to the "BA" entry.
        /// </summary>
        public decimal? CLIE_ALIC_PER_BA
        {
            set
            {
                var p = this.Percepciones.Where(p2 => p2.Impuesto == "BA").FirstOrDefault();
                if (value != null && value != 0)
                {
                    if (p == null)
                    {
                        p = new Percepcion();
                        p.Impuesto = "BA";
                        this.Percepciones.Add(p);
                    }
                    p.Alicuota = value.Value;
                }
                else
                {
                    if (p != null)
                    {
                        this.Percepciones.Remove(p);
                    }
                }

            }
        }

        public override string entityName { get { return "CLIENTE_POS"; } }

        /// <summary>
        /// Name "N", code "C1" and CUIT "20-1" give "N(C1) - 20-1". An empty code or CUIT drops
        /// that part, and no space goes before the parenthesis.
        /// </summary>
        public string Descripcion => CLIE_NOMBRE 
            + (string.IsNullOrEmpty(CLIE_CODIGO) ? string.Empty : $"({CLIE_CODIGO})")
            + (string.IsNullOrEmpty(CLIE_CUIT) ? string.Empty : $" - {CLIE_CUIT}");

        /// <summary>
        /// Always mirrors CLIE_NOMBRE; no separate business name is stored.
        /// </summary>
        public string CLIE_RAZON_SOCIAL { get { return this.CLIE_NOMBRE; } }

        /// <summary>
        /// Every client reports itself as active with "S".
        /// </summary>
        public string CLIE_ACTIVO { get { return "S"; } }
        public long? COVE_ID_COVE { get; set; }

        /// <summary>
        /// Keyed by name alone, so two clients with the same name share a key.
        /// </summary>
        public override InstanceKey key => new InstanceKey(this.entityName, this.CLIE_NOMBRE);
        /// <summary>
        /// Must stay non-null, since both rate setters search and change this list.
        /// </summary>
        public List<Percepcion> Percepciones { get; set; }
    }
}
