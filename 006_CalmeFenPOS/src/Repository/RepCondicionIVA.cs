/*
 * Reads and writes IVA condition rows of table ENT_CONDICION_IVA, mapping each row's COIV_ID,
 * COIV_NOMBRE and COIV_DESCRIPCION columns onto a CondicionDeIVAModel. Reads go through the static
 * GetInstances, which builds a SELECT, fetches a DataTable and turns rows into models through
 * GetFromDR and LoadAndFillFromDR. Writes go through the static SaveInstance, which the interface
 * overload reaches after a cast, and which chooses INSERT or UPDATE from the model's id. Every
 * query uses the connection string of DatabaseManager.Instance together with the context the
 * caller passes in, and the class keeps no fields of its own.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Repository
{
    /// <summary>
    /// Repositorios de Condiciones de IVA 
    /// </summary>
    public class RepCondicionIVA : IRepository
    {
        /// <summary>
        /// Retorna las condiciones de iva filtradas
        /// </summary>
        public static IEnumerable<CondicionDeIVAModel> GetInstances(IContext context, string filter)
        {
            // The filter is appended verbatim as a SQL predicate after WHERE, so it must be valid
            // SQL for this table; e.g. "COIV_ID=2" gives "SELECT * FROM ENT_CONDICION_IVA  WHERE
            // COIV_ID=2". A null or empty filter returns every row.
            var strSql = "SELECT * FROM ENT_CONDICION_IVA ";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // The table is fetched at this call, but Select is deferred: a row becomes a model
            // only when the result is enumerated, and enumerating twice maps the rows again into
            // new objects.
            return DatabaseAccess.GetDataTable(strSql,
                  DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        private static CondicionDeIVAModel GetFromDR(DataRow dr, IContext context)
        {
            var e = new CondicionDeIVAModel();
            LoadAndFillFromDR(e, dr, context);
            return e;
        }
        /// <summary>
        /// Copies the three columns onto the model it is given and returns that same object; column
        /// COIV_ID goes into the id property.
        /// </summary>
        private static CondicionDeIVAModel LoadAndFillFromDR(CondicionDeIVAModel pCondicionDeImpuesto, DataRow dr, IContext context, bool recursive = false)
        {
            pCondicionDeImpuesto.COIV_DESCRIPCION = YUtils.UnboxFromDbString(dr["COIV_DESCRIPCION"]);
            pCondicionDeImpuesto.id = YUtils.UnboxFromDbInt64(dr["COIV_ID"]);
            pCondicionDeImpuesto.COIV_NOMBRE = YUtils.UnboxFromDbString(dr["COIV_NOMBRE"]);
            return pCondicionDeImpuesto;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // The cast throws InvalidCastException when the instance is not a CondicionDeIVAModel.
            SaveInstance((CondicionDeIVAModel)instance, context, forceInsert);
        }

        public static void SaveInstance(CondicionDeIVAModel m, IContext context, bool forceInsert = false)
        {
            var sql = "";
            // All three parameters are built up front because both statements below reference the
            // full set.
            var parameters = new List<DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterString("@COIV_DESCRIPCION", m.COIV_DESCRIPCION));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            parameters.Add(DatabaseAccess.CreateParameterString("@COIV_NOMBRE", m.COIV_NOMBRE));

            // A model without an id is inserted. With forceInsert it is inserted even when it has
            // an id, and that id is written into COIV_ID: id 7 with forceInsert adds a row with
            // COIV_ID 7 instead of updating row 7.
            if (!m.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_CONDICION_IVA (
                      COIV_ID,
                      COIV_DESCRIPCION,
                      COIV_NOMBRE

                      ) VALUES (
                      @Id,
                      @COIV_DESCRIPCION,
                      @COIV_NOMBRE
                      );";

            }
            else
            {
                sql = @"UPDATE ENT_CONDICION_IVA SET

                         COIV_NOMBRE = @COIV_NOMBRE,
                         COIV_DESCRIPCION = @COIV_DESCRIPCION
                      WHERE COIV_ID = @Id";
            }

            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX yields SQL NULL on an empty table; the unboxed value is handed to IsNull with 0
            // as the second argument before the cast to long.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(COIV_ID) FROM ENT_CONDICION_IVA", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new NotImplementedException();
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
            return new CondicionDeIVAModel();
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

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            // Parses JSON text holding an array of IVA condition models.
            return JSonUtils.DeserializeObject<IEnumerable<CondicionDeIVAModel>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            var strSql = "SELECT COUNT(1) FROM ENT_CONDICION_IVA ";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // COUNT returns exactly one numeric value even when no row matches, so the unboxed
            // result here always comes from a number.
            return DatabaseAccess.ExecuteScalar(strSql, null,
                 DatabaseManager.Instance.ConnectionString, context).UnboxFromDbInt64().Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row of the table, with no filter.
            DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_CONDICION_IVA", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
