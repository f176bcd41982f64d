/*
 * Describes one query filter in one of two forms. The first is a column, display name, data type,
 * operator and comparison value; the second is a raw condition string marked with the ADHOC
 * operator. The parameterless constructor leaves every property unset so callers can fill them in
 * one by one.
 */
namespace CalmeFen.POS.Model
{
    using System;
    using System.Security.Cryptography.X509Certificates;

    using CalmeFen.Interfaces;
    using Libs;
    using Microsoft.Data.SqlClient;

    public class Filtro : IFilter
    {
        public string columnName { get; set; }

        public string Nombre { get; set; }
        public EnumIdTipoDato TipoDato { get; set; }
        public EnumOperador @operator { get; set; }
        public object operating { get; set; }

        public string CondicionAdHoc { get; set; }
        public int? id { get; set; }

        public Filtro(string strCampo, string strNombre, EnumIdTipoDato udtTipoDato, EnumOperador udtTipoOperador, Object oComparacion)
        {
            this.@operator = udtTipoOperador;
            this.columnName = strCampo;
            this.Nombre = strNombre;
            this.TipoDato = udtTipoDato;

            // String comparison values are upper-cased before they are stored, so "abc" becomes
            // "ABC". Values of other types, including null, are kept as passed.
            if (oComparacion is string)
            {
                oComparacion = Convert.ToString(oComparacion).ToUpper();
            }
            this.operating = oComparacion;
        }

        /// <summary>
        /// An ad hoc filter sets only the condition text and the operator; column, name, data type
        /// and value stay at their defaults.
        /// </summary>
        public Filtro(string condicion)
        {
            this.CondicionAdHoc = condicion;
            this.@operator = EnumOperador.ADHOC;
        }

        public Filtro()
        {

        }
    }
}
