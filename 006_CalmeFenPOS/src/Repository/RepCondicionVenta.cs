/*
 * Reads and writes sale conditions stored in ENT_CONDICION_VENTA, where each row's COVE_ID and
 * COVE_DESCRIPCION are mapped onto a CondicionVenta. The lookup by id and the interface
 * GetInstances both end up in the static GetInstances, which appends an optional SQL filter, loads
 * a DataTable and maps its rows lazily. Saving picks INSERT or UPDATE from the model's id and the
 * forceInsert flag. Each call uses DatabaseManager.Instance's connection string plus the context
 * passed in, and the class holds no fields.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    /// <summary>
    /// Repositorios de Condiciones de venta 
    /// </summary>
    public class RepCondicionVenta : IRepository
    {
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            // Builds the filter "COVE_ID=<id>", so id 4 gives "COVE_ID=4"; FirstOrDefault maps
            // only the first matching row and yields null when no row matches.
            return GetInstances(context, "COVE_ID=" + id.ToString(), recursive).FirstOrDefault();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public static IEnumerable<CondicionVenta> GetInstances(IContext context, string filter)
        {
            // The filter is appended verbatim after WHERE; e.g. "COVE_ID=1" gives "SELECT * FROM
            // ENT_CONDICION_VENTA  WHERE COVE_ID=1", and a null or empty filter returns all rows.
            var strSql = "SELECT * FROM ENT_CONDICION_VENTA ";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // The DataTable is loaded now, while the Select mapping runs only as the caller
            // enumerates, once per enumeration.
            return DatabaseAccess.GetDataTable(strSql,
                  DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            // The typed sequence is returned as IEnumerable<IInstance> through interface
            // covariance; the recursive flag is not forwarded to the static overload.
            return GetInstances(context, filter);
        }
        private static CondicionVenta GetFromDR(DataRow dr, IContext context)
        {
            var e = new CondicionVenta();
            LoadAndFillFromDR(e, dr, context);
            return e;
        }
        private static CondicionVenta LoadAndFillFromDR(CondicionVenta pCondicionVenta, DataRow dr, IContext context, bool recursive = false)
        {
            // Only two columns are mapped, and COVE_ID becomes the id property.
            pCondicionVenta.COVE_DESCRIPCION = YUtils.UnboxFromDbString(dr["COVE_DESCRIPCION"]);
            pCondicionVenta.id = YUtils.UnboxFromDbInt64(dr["COVE_ID"]);
            return pCondicionVenta;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // The cast throws InvalidCastException when the instance is not a CondicionVenta.
            SaveInstance((CondicionVenta)instance, context, forceInsert);
        }

        public static void SaveInstance(CondicionVenta m, IContext context, bool forceInsert = false)
        {
            var sql = "";
            var parameters = new List<DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterString("@COVE_DESCRIPCION", m.COVE_DESCRIPCION));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));

            // No id means INSERT; forceInsert also inserts and writes the model's id into COVE_ID,
            // so id 9 with forceInsert creates row 9 instead of updating it.
            if (!m.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_CONDICION_VENTA (
                      COVE_ID,
                      COVE_DESCRIPCION
                      ) VALUES (
                      @Id,
                      @COVE_DESCRIPCION
                      );";

            }
            else
            {
                sql = @"UPDATE ENT_CONDICION_VENTA SET
                         COVE_DESCRIPCION = @COVE_DESCRIPCION
                      WHERE COVE_ID = @Id";
            }

            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX yields SQL NULL on an empty table; the unboxed value goes to IsNull with 0 as
            // the second argument before the cast to long.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(COVE_ID) FROM ENT_CONDICION_VENTA", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }
        public IInstance GetEmptyInstance()
        {
            return new CondicionVenta();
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
            // Parses JSON text holding an array of CondicionVenta objects.
            return JSonUtils.DeserializeObject<IEnumerable<CondicionVenta>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            var strSql = "SELECT COUNT(1) FROM ENT_CONDICION_VENTA ";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // COUNT always yields a single number, even when nothing matches the filter.
            return DatabaseAccess.ExecuteScalar(strSql, null,
                 DatabaseManager.Instance.ConnectionString, context).UnboxFromDbInt64().Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row of the table, with no filter.
            DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_CONDICION_VENTA", null, DatabaseManager.Instance.ConnectionString, context);
        }

    }
}
