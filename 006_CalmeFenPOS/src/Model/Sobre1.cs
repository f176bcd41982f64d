/*
 * Sobre1 is a flat record of nullable columns that the CalmeFen framework sees as an IInstance
 * under the fixed entity name SOBRE1. Its identity comes only from entityName and CLIE_NOMBRE
 * through key, and id takes no part in it. The other three interface members throw
 * NotImplementedException on every call. The object can therefore only be filled and read through
 * its property setters and getters, not through FillFromDynamics, lazy loading or the two-argument
 * Equals.
 */
using System;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
    public class Sobre1 : IInstance
    {
        /// <summary>
        /// This constant is placed first in every InstanceKey this class builds, so changing it
        /// changes every key.
        /// </summary>
        public String entityName => "SOBRE1";
        /// <summary>
        /// Always throws, so no coordinator or context is kept and nothing is loaded on demand.
        /// </summary>
        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The key is built anew on each read from the current CLIE_NOMBRE, so setting that
        /// property later changes the key. A null name is passed to InstanceKey as it is. Because
        /// id is ignored, two records with the same CLIE_NOMBRE get keys built from identical
        /// inputs.
        /// </summary>
        public InstanceKey key => new InstanceKey(entityName, this.CLIE_NOMBRE);
        /// <summary>
        /// Throws whatever o and recursive are, so comparisons through this overload cannot be made
        /// on this type.
        /// </summary>
        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Throws before reading data or repoInstances, so instances must be populated by setting
        /// properties directly.
        /// </summary>
        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Every value-type column is nullable, so a missing value stays null instead of becoming 0
        /// or DateTime.MinValue. Money amounts use decimal, while the MULT_, LEDC_ and MONO_
        /// measurements use double.
        /// </summary>
        public DateTime? ORDV_ENTREGA { get; set; }
        public DateTime? ORDV_ENTRADA { get; set; }
        public decimal? ORDV_TOTAL_FACT { get; set; }
        public decimal? ORDV_TOTAL_COBRADO { get; set; }
        public decimal? ORDV_PENDIENTE_COBRO { get; set; }
        public int? ORDV_NRO_ORDEN { get; set; }
        public string CLIE_NOMBRE { get; set; }
        public string CLIE_LOCALIDAD { get; set; }
        public string CLIE_DOMICILIO { get; set; }
        public string CLIE_TE1 { get; set; }
        public string PROF_NOMBRE { get; set; }
        public string VEHA_NOMBRE { get; set; }
        public string MULT_BIFOCAL { get; set; }
        public string MULT_MULTIFOCAL { get; set; }
        public string MULT_LEJOS { get; set; }
        public double? MULT_ESF { get; set; }
        public double? MULT_CIL { get; set; }
        public double? MULT_GRA { get; set; }
        public double? MULT_PRIS { get; set; }
        public double? MULT_ADI { get; set; }
        public double? MULT_ALT { get; set; }
        public double? MULT_DI { get; set; }
        public string MULT_CERCA { get; set; }
        /// <summary>
        /// The seven double columns starting at MULT_ESF repeat with suffixes 1, 3 and 4, and each
        /// set has the same shape as the unsuffixed one.
        /// </summary>
        public double? MULT_ESF1 { get; set; }
        public double? MULT_CIL1 { get; set; }
        public double? MULT_GRA1 { get; set; }
        public double? MULT_PRIS1 { get; set; }
        public double? MULT_ADI1 { get; set; }
        public double? MULT_ALT1 { get; set; }
        public double? MULT_DI1 { get; set; }
        public string MULT_LEJOS1 { get; set; }
        public double? MULT_ESF3 { get; set; }
        public double? MULT_CIL3 { get; set; }
        public double? MULT_GRA3 { get; set; }
        public double? MULT_PRIS3 { get; set; }
        public double? MULT_ADI3 { get; set; }
        public double? MULT_ALT3 { get; set; }
        public double? MULT_DI3 { get; set; }
        public string MULT_CERCA1 { get; set; }
        public double? MULT_ESF4 { get; set; }
        public double? MULT_CIL4 { get; set; }
        public double? MULT_GRA4 { get; set; }
        public double? MULT_PRIS4 { get; set; }
        public double? MULT_ADI4 { get; set; }
        public double? MULT_ALT4 { get; set; }
        public double? MULT_DI4 { get; set; }
        public double? MULT_DIA { get; set; }
        public int? MULT_CANTIDAD { get; set; }
        public decimal? MULT_PRECIO_UNITARIO { get; set; }
        public string MULT_NOTAS { get; set; }
        public string LEDC_CERCA { get; set; }
        public string LEDC_LEJOS { get; set; }
        public string LEDC_OK { get; set; }
        /// <summary>
        /// The LEDC_ numeric columns come in two sets, unsuffixed and suffix 1, and each set is
        /// preceded by its own string column.
        /// </summary>
        public double? LEDC_ESF { get; set; }
        public double? LEDC_CIL { get; set; }
        public double? LEDC_GRA { get; set; }
        public double? LEDC_DIA { get; set; }
        public double? LEDC_CB { get; set; }
        public double? LEDC_AV { get; set; }
        public double? LEDC_ADI { get; set; }
        public string LEDC_OK1 { get; set; }
        public double? LEDC_ESF1 { get; set; }
        public double? LEDC_CIL1 { get; set; }
        public double? LEDC_GRA1 { get; set; }
        public double? LEDC_DIA1 { get; set; }
        public double? LEDC_CB1 { get; set; }
        public double? LEDC_AV1 { get; set; }
        public double? LEDC_ADI1 { get; set; }
        public int? LEDC_CAN1 { get; set; }
        public decimal? LEDC_PRECIO_UNITARIO { get; set; }
        public string MONO_LEJOS { get; set; }
        public string MONO_CERCA { get; set; }
        public string MONO_OK { get; set; }
        public double? MONO_ESF { get; set; }
        public double? MONO_CIL { get; set; }
        public double? MONO_GRA { get; set; }
        public double? MONO_PRIS { get; set; }
        public double? MONO_ADI { get; set; }
        public double? MONO_ALT { get; set; }
        public double? MONO_DI { get; set; }
        public string MONO_OK2 { get; set; }
        public double? MONO_ESF1 { get; set; }
        public double? MONO_CIL1 { get; set; }
        public double? MONO_GRA1 { get; set; }
        public double? MONO_PRIS1 { get; set; }
        public double? MONO_ADI1 { get; set; }
        public double? MONO_ALT1 { get; set; }
        public double? MONO_DI1 { get; set; }
        public int? MONO_CANTIDAD { get; set; }
        public decimal? MONO_PRECIO_UNITARIO { get; set; }
        public string MONO_NOTAS { get; set; }
        public string DEDO_NOMBRE { get; set; }
        public decimal? DEDO_SUBTOTAL { get; set; }
        public string MONO_NOMBRE { get; set; }
        public string MULTI_NOMBRE { get; set; }
        public string LEDC_NOMBRE { get; set; }
        public int? MONO { get; set; }
        public int? MULT { get; set; }
        public int? LEDC { get; set; }
        /// <summary>
        /// Stored separately from key, which ignores it.
        /// </summary>
        public Int64? id { get; set; }
    }
}
