/*
 * JSON-mapped point of sale: name, number, branch and account ids, last delivery-note number,
 * contact data, and an electronic flag. The flag lives in one Boolean field. Three properties
 * share it: PUVE_ELECTRONICO_SERIALIZE is its text form in JSON, PUVE_ELECTRONICO is the Boolean
 * kept out of JSON, and Electronico is a plain alias. The key is built from PUVE_NOMBRE.
 */
using System;
using CalmeFen.Interfaces;
using Newtonsoft.Json;
using CalmeFen.Libs;

namespace CalmeFen.POS.Model
{
    public class PuntoVenta : IInstance
    {
        [JsonProperty("PUVE_ID")]
        public Nullable<Int64> id { get; set; }

        [JsonProperty("PUVE_NOMBRE")] 
        public String PUVE_NOMBRE { get; set; }
        
        [JsonProperty("PUVE_NUMERO")]
        public Nullable<Int64> PUVE_NUMERO { get; set; }
        
        [JsonProperty("SUCU_ID_SUCU")]
        public Nullable<Int64> SUCU_ID_SUCU { get; set; }

        [JsonProperty("CUCO_ID_VENT")]
        public Nullable<Int64> CUCO_ID_VENT { get; set; }
        [JsonProperty("PUVE_ULTIMO_NUMERO_REMITO")]
        public Nullable<Int64> PUVE_ULTIMO_NUMERO_REMITO { get; set; }
        [JsonProperty("PUVE_DOMICILIO")]
        public String PUVE_DOMICILIO { get; set; }
        [JsonProperty("PUVE_TELEFONO")]
        public String PUVE_TELEFONO { get; set; }

        [JsonProperty("PUVE_ELECTRONICO")]
        public String PUVE_ELECTRONICO_SERIALIZE
        {
            get { 
                // Turns the flag into text through YUtils.Bool2Char, with "N" as the fallback when
                // that gives null.
                return (YUtils.IsNull(YUtils.Bool2Char(electronico), "N")).ToString(); }
            // When YUtils.String2Bool yields null for the incoming text, the flag becomes false.
            set { electronico = (Boolean)YUtils.String2Bool(value).IsNull(false); }
        }

        [JsonIgnore]
        public Boolean PUVE_ELECTRONICO { 
            get { 
                return electronico; }
            set { 
                electronico = (Boolean)value.IsNull(false); }
        }


        /// <summary>
        /// Starts false, so a point of sale whose JSON lacks the flag reads as not electronic.
        /// </summary>
        private Boolean electronico = false;



        [JsonProperty("PUVE_ID_PUNTO_VENTA_REMIT")]
        public Nullable<Int64> PUVE_ID_PUNTO_VENTA_REMIT { get; set; }
        [JsonProperty("PUVE_OBSERVACIONES")]
        public String PUVE_OBSERVACIONES { get; set; }


        public String entityName { get { return "PUNTO_VENTA"; } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Keyed by name, so two points of sale with the same name get equal keys.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, PUVE_NOMBRE); } }

        /// <summary>
        /// Alias of PUVE_ELECTRONICO; both read and write the same field.
        /// </summary>
        public Boolean Electronico { get { return PUVE_ELECTRONICO; } set { PUVE_ELECTRONICO = value; } }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }
}
