/*
 * Reads and writes rows of ENT_FACTURA_SEGUN_CONDIC, each tying a COIV_ID_COIV value to a
 * TIFA_ID_TIFA value under a priority. GetInstances builds a SELECT with an optional
 * caller-supplied condition, runs it through DatabaseAccess on the shared DatabaseManager
 * connection string, and maps each DataRow to a FacturaSegunCondicion via GetFromDR and
 * LoadAndFillFromDR. SaveInstance picks an INSERT or an UPDATE keyed on FASC_ID. GetMaxLocalId,
 * GetInstancesCount and DeleteAll each run one statement against the same table.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data; //-->DataRow
using CalmeFen.POS.Model;
using System.Data.Common; //-->DbParameter
using CalmeFen.Interfaces; //-->IInstance
using CalmeFen.Libs;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Repository
{
    public class RepFactSCondic : IRepository
    {
        /// <summary>
        /// The filter is appended verbatim after WHERE, so it must be a valid SQL condition over
        /// this table's columns; null or empty returns every row. The table is read when this
        /// method is called, but rows become objects only as the result is enumerated, and each
        /// enumeration builds new instances.
        /// </summary>
        public static IEnumerable<FacturaSegunCondicion> GetInstances(IContext context, string filter)
        {
            //SQL Query   
            string sql = "SELECT * FROM ENT_FACTURA_SEGUN_CONDIC ";
            //Is there a filter?
            if (!String.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            // Ascending FASC_PRIORIDAD, so callers walking the sequence meet the lowest priority
            // value first; rows with equal priority come in whatever order the database returns.
            sql += " ORDER BY FASC_PRIORIDAD";

            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetFromDR(dr, context);
            });
        }

        private static FacturaSegunCondicion GetFromDR(DataRow dr, IContext context)
        {
            FacturaSegunCondicion FacturaSegunCondicion = new FacturaSegunCondicion();
            LoadAndFillFromDR(FacturaSegunCondicion, dr, context);
            return FacturaSegunCondicion;
        }

        /// <summary>
        /// Copies the four columns into the given instance and returns that same object, with
        /// FASC_ID becoming id. The recursive flag is not read. Each column must exist in the row,
        /// or the DataRow indexer throws.
        /// </summary>
        private static FacturaSegunCondicion LoadAndFillFromDR(FacturaSegunCondicion pFacturaSegunCondicion, DataRow dr, IContext context, bool recursive = false)
        {
            pFacturaSegunCondicion.COIV_ID_COIV = YUtils.UnboxFromDbInt64(dr["COIV_ID_COIV"]);
            pFacturaSegunCondicion.id = YUtils.UnboxFromDbInt64(dr["FASC_ID"]);
            pFacturaSegunCondicion.TIFA_ID_TIFA = YUtils.UnboxFromDbInt64(dr["TIFA_ID_TIFA"]);
            pFacturaSegunCondicion.FASC_PRIORIDAD = YUtils.UnboxFromDbInt64(dr["FASC_PRIORIDAD"]);



            return pFacturaSegunCondicion;
        }


        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            SaveInstance((FacturaSegunCondicion)instance, context, forceInsert);
        }

        /// <summary>
        /// Chooses INSERT when id has no value or forceInsert is true, otherwise UPDATE by FASC_ID.
        /// One parameter list serves both statements because they use the same names, and the
        /// UPDATE never rewrites FASC_ID. Example: id 7 with forceInsert false updates the row
        /// whose FASC_ID is 7, while the same object with forceInsert true inserts a row with
        /// FASC_ID 7.
        /// </summary>
        public static void SaveInstance(FacturaSegunCondicion m, IContext context, bool forceInsert = false)
        {
            string sql;
            List<DbParameter> parList = new List<DbParameter>();
            parList.Add(DatabaseAccess.CreateParameterLong("@COIV_ID_COIV", m.COIV_ID_COIV));
            parList.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            parList.Add(DatabaseAccess.CreateParameterLong("@TIFA_ID_TIFA", m.TIFA_ID_TIFA));
            parList.Add(DatabaseAccess.CreateParameterLong("@FASC_PRIORIDAD", m.FASC_PRIORIDAD));
            //Insert
            if (!m.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_FACTURA_SEGUN_CONDIC (FASC_ID, COIV_ID_COIV, TIFA_ID_TIFA, FASC_PRIORIDAD)
                        VALUES (@Id, @COIV_ID_COIV, @TIFA_ID_TIFA, @FASC_PRIORIDAD);";
            }
            else//Update
            {
                sql = @"UPDATE ENT_FACTURA_SEGUN_CONDIC
                        SET COIV_ID_COIV = @COIV_ID_COIV,
                            TIFA_ID_TIFA = @TIFA_ID_TIFA,
                            FASC_PRIORIDAD = @FASC_PRIORIDAD
                        WHERE FASC_ID = @Id";
            }
            DatabaseAccess.ExecuteSQL(sql, parList, DatabaseManager.Instance.ConnectionString, context);
        }


        public long GetMaxLocalId(IContext context)
        {
            try
            {
                object obj = DatabaseAccess.ExecuteScalar("SELECT MAX(FASC_ID) FROM ENT_FACTURA_SEGUN_CONDIC", null, DatabaseManager.Instance.ConnectionString, context);
                // MAX over an empty table yields NULL, so the unboxed nullable result is passed to
                // YUtils.IsNull with 0 as the fallback value.
                return YUtils.IsNull(YUtils.UnboxFromDbInt64(obj), 0);
            }
            catch
            {
                throw;
            }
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
            return new FacturaSegunCondicion();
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
            return JSonUtils.DeserializeObject<IEnumerable<FacturaSegunCondicion>>(res);
        }

        /// <summary>
        /// Applies the same filter rule as GetInstances but adds no ordering. COUNT always returns
        /// one non-null row, so reading Value does not meet a null, and an empty table gives 0.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            string sql = "SELECT COUNT(1) FROM ENT_FACTURA_SEGUN_CONDIC ";

            //Is there a filter?
            if (!String.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        /// <summary>
        /// Removes every row in the table with no condition.
        /// </summary>
        public void DeleteAll(IContext context)
        {
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_FACTURA_SEGUN_CONDIC", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
