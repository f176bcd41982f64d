/*
 * Loads and saves electronic-collection concepts stored in ENT_CONCEPTO_DE_COBRO_EL, mapping each
 * DataRow to a ConceptoCobroElectronico through GetFromDR and LoadAndFillFromDR. Reads go through
 * the static GetInstances with a raw SQL filter or through the id lookups. SaveInstance picks
 * INSERT or UPDATE from the model's id. The context field is set only by the one-argument
 * constructor and is read only by GetInstance(long).
 */
using System;
using System.Collections.Generic;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using System.Data;
using System.Data.Common;
using System.Collections;
using System.Linq;
using CalmeFen.Libs;

namespace CalmeFen.POS.Repository
{
    public class RepConceptoCobroElectronico : IRepository 
    {

        /// <summary>
        /// Null when the object is built with the parameterless constructor.
        /// </summary>
        IContext context;

        public RepConceptoCobroElectronico() { }
        public RepConceptoCobroElectronico(IContext context)
        {
            this.context = context;
  
        }

        

         

        /// <summary>
        /// The filter is appended verbatim after WHERE with no parameters; a null or empty filter
        /// returns every concept.
        /// </summary>
        public static IEnumerable<ConceptoCobroElectronico> GetInstances(IContext context, string filter)
        {
            var sql = "SELECT * FROM ENT_CONCEPTO_DE_COBRO_EL ";
            
            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }                   

        /// <summary>
        /// Selects concepts whose id appears in ENT_DESCUENTOS_RECARGOS_ for the given branch, with
        /// no other condition. For sucursalId 7 the filter ends "DR.SUCU_ID_SUCU = 7)".
        /// </summary>
        public static IEnumerable<ConceptoCobroElectronico> GetActivesForSucursal(long sucursalId, IContext context)
        {
            return GetInstances(context, "CDCE_ID IN(SELECT DR.CDCE_ID_CDCE FROM  ENT_DESCUENTOS_RECARGOS_  DR WHERE DR.SUCU_ID_SUCU = " + sucursalId.ToString() + ")");
        }

        

        static ConceptoCobroElectronico GetFromDR(DataRow dr, IContext context)
        {
            var t = new ConceptoCobroElectronico();
            LoadAndFillFromDR(t, dr, context);

            return t;
        }

        /// <summary>
        /// CDCE_NO_EN_MENU_POS is stored as text and read with String2Bool; a null result is turned
        /// into false, so a missing value reads as false.
        /// </summary>
        static ConceptoCobroElectronico LoadAndFillFromDR(ConceptoCobroElectronico pTipoDeTarjeta, DataRow dr, IContext context, bool recursive = false)
        {
            pTipoDeTarjeta.CDCE_NOMBRE = YUtils.UnboxFromDbString(dr["CDCE_NOMBRE"]);
            pTipoDeTarjeta.id = YUtils.UnboxFromDbInt64(dr["CDCE_ID"]);
            pTipoDeTarjeta.CDCE_DIMINUTIVO = YUtils.UnboxFromDbString(dr["CDCE_DIMINUTIVO"]);
            pTipoDeTarjeta.CDCE_NO_EN_MENU_POS = YUtils.IsNull(YUtils.String2Bool(YUtils.UnboxFromDbString(dr["CDCE_NO_EN_MENU_POS"])),false);

            return pTipoDeTarjeta;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            var m = (ConceptoCobroElectronico)instance;

            string sql;

            List<DbParameter> parameters = new List<DbParameter>();

            parameters.Add(DatabaseAccess.CreateParameterString("@CDCE_NOMBRE", m.CDCE_NOMBRE));
            parameters.Add(DatabaseAccess.CreateParameterString("@CDCE_DIMINUTIVO", m.CDCE_DIMINUTIVO));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            // The flag is written as the string form of YUtils.Bool2Char, the text
            // LoadAndFillFromDR later reads back with String2Bool.
            parameters.Add(DatabaseAccess.CreateParameterString("@CDCE_NO_EN_MENU_POS", YUtils.Bool2Char(m.CDCE_NO_EN_MENU_POS).ToString()));

            // INSERT when there is no id or forceInsert is set, otherwise UPDATE keyed on CDCE_ID;
            // the insert here is a plain INSERT, not the INSERT OR REPLACE used in RepCliente.
            if (!m.id.HasValue | forceInsert)
            {
                sql = @"INSERT INTO ENT_CONCEPTO_DE_COBRO_EL (
                      CDCE_ID,
                      CDCE_NOMBRE,
                      CDCE_DIMINUTIVO,
                      CDCE_NO_EN_MENU_POS
                     
                      ) VALUES (
                      @Id,
                      @CDCE_NOMBRE,
                      @CDCE_DIMINUTIVO,
                      @CDCE_NO_EN_MENU_POS
                      );";
            }
            else
            {
                sql = @"UPDATE ENT_CONCEPTO_DE_COBRO_EL SET

                         CDCE_NOMBRE = @CDCE_NOMBRE,
                         CDCE_DIMINUTIVO = @CDCE_DIMINUTIVO,
                         CDCE_NO_EN_MENU_POS = @CDCE_NO_EN_MENU_POS    

                      WHERE CDCE_ID = @Id";

            }

            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString,context);

        }

        /// <summary>
        /// Largest stored CDCE_ID, with 0 handed to YUtils.IsNull for the NULL that MAX gives on an
        /// empty table.
        /// </summary>
        public long GetMaxLocalId(IContext context)
        {
            return YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(CDCE_ID) FROM ENT_CONCEPTO_DE_COBRO_EL", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }

        /// <summary>
        /// The id is formatted straight into the SQL text; FirstOrDefault returns null when no row
        /// matches.
        /// </summary>
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            var c = DatabaseAccess.GetDataTable(string.Format("SELECT * FROM ENT_CONCEPTO_DE_COBRO_EL WHERE CDCE_ID = {0}", id), DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context)).FirstOrDefault();

            return c;
        }

        /// <summary>
        /// Uses the context captured by the constructor, which is null after the parameterless one,
        /// and passes it on unchanged.
        /// </summary>
        public ConceptoCobroElectronico GetInstance(long id)
        {
            return (ConceptoCobroElectronico)GetInstance(context, id, false);

        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public IInstance GetEmptyInstance()
        {
            return new ConceptoCobroElectronico();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotImplementedException();
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            throw new NotImplementedException();
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Expects a JSON array of concepts and yields ConceptoCobroElectronico objects.
        /// </summary>
        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            return  JSonUtils.DeserializeObject<IEnumerable<ConceptoCobroElectronico>>(res);
        }

        /// <summary>
        /// The raw filter follows WHERE with no parameters; COUNT always yields one row, so .Value
        /// is read directly.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            var filterSql = "SELECT COUNT(1) FROM ENT_CONCEPTO_DE_COBRO_EL ";
            if (!string.IsNullOrEmpty(filter))
            {
                filterSql += " WHERE " + filter;
            }
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(filterSql, null, DatabaseManager.Instance.ConnectionString, context)).Value;


        }

        /// <summary>
        /// Removes every concept row.
        /// </summary>
        public void DeleteAll(IContext context)
        {
            
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_CONCEPTO_DE_COBRO_EL", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
