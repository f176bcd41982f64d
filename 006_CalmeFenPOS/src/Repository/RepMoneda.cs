/*
 * Maps ENT_MONEDA rows to Moneda objects and saves them back. Reads append an optional filter
 * verbatim after WHERE and map each DataRow through GetFromDR and LoadAndFillFromDR. Saves pick
 * either a plain INSERT or an UPDATE by id, and both use one shared parameter list.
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
    public class RepMoneda : IRepository
    {
        /// <summary>
        /// The query runs when this method is called, and rows become Moneda objects only as the
        /// result is enumerated; a null or empty filter returns every currency.
        /// </summary>
        public static IEnumerable<Moneda> GetInstances(IContext context, string filter)
        {
            string strSQL = "SELECT * FROM ENT_MONEDA ";
            if (!string.IsNullOrEmpty(filter))
                strSQL += " WHERE " + filter;

            return DatabaseAccess.GetDataTable(strSQL, DatabaseManager.Instance.ConnectionString, context).AsEnumerable()
                .Select(dr => GetFromDR(dr, context));
        }

        private static Moneda GetFromDR(DataRow dr, IContext context)
        {
            Moneda moneda = new Moneda();

            LoadAndFillFromDR(moneda, dr, context);

            return moneda;
        }

        /// <summary>
        /// Reads all four columns directly by name, so a result set missing any of them throws.
        /// </summary>
        private static Moneda LoadAndFillFromDR(Moneda pMoneda, DataRow dr, IContext context, bool recursive = false)
        {
            pMoneda.MONE_NOMBRE = YUtils.UnboxFromDbString(dr["MONE_NOMBRE"]);
            pMoneda.id = YUtils.UnboxFromDbInt64(dr["MONE_ID"]);
            pMoneda.MONE_CODIGO = YUtils.UnboxFromDbString(dr["MONE_CODIGO"]);
            pMoneda.MONE_COTIZACION = YUtils.UnboxFromDbDecimal(dr["MONE_COTIZACION"]);

            return pMoneda;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            SaveInstance((Moneda)instance, context, forceInsert);
        }

        /// <summary>
        /// With no id, or with forceInsert, the row is inserted using the given id; otherwise the
        /// row with that id is updated. The update has no fallback insert, so saving a Moneda with
        /// id 3 when no row has id 3 changes nothing.
        /// </summary>
        public static void SaveInstance(Moneda m, IContext context, bool forceInsert = false)
        {
            string strSQL;
            List<DbParameter> _parameters = new List<DbParameter>();

            _parameters.Add(DatabaseAccess.CreateParameterString("@MONE_NOMBRE", m.MONE_NOMBRE));
            // The id is bound as @Id, the placeholder that both statements use for MONE_ID.
            _parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            _parameters.Add(DatabaseAccess.CreateParameterString("@MONE_CODIGO", m.MONE_CODIGO));
            _parameters.Add(DatabaseAccess.CreateParameterDecimal("@MONE_COTIZACION", m.MONE_COTIZACION));

            if (!m.id.HasValue || forceInsert)
            {
                strSQL = @"INSERT INTO ENT_MONEDA (
                      MONE_ID,
                      MONE_NOMBRE,
                      MONE_CODIGO,
                      MONE_COTIZACION
                      ) VALUES (
                      @Id,
                      @MONE_NOMBRE,
                      @MONE_CODIGO,
                      @MONE_COTIZACION
                      );";
            }
            else
            {
                strSQL = @"UPDATE ENT_MONEDA SET

                         MONE_NOMBRE = @MONE_NOMBRE,
                         MONE_CODIGO = @MONE_CODIGO,
                         MONE_COTIZACION = @MONE_COTIZACION
                      WHERE MONE_ID = @Id";
            }

            DatabaseAccess.ExecuteSQL(strSQL, _parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX over an empty table yields NULL, which is passed to YUtils.IsNull with 0 as the
            // fallback.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(MONE_ID) FROM ENT_MONEDA", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            // Returns null when no currency has that id.
            return GetInstances(context, "MONE_ID=" + id).FirstOrDefault();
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
            return new Moneda();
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
            // Parses a JSON array of Moneda objects and exposes them as IInstance items.
            return JSonUtils.DeserializeObject<IEnumerable<Moneda>>(res);
        }

        /// <summary>
        /// Uses the same verbatim filter rule as the static GetInstances; COUNT returns one value
        /// even when no rows match.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            string strSQL = "SELECT COUNT(1) FROM ENT_MONEDA ";
            if (!string.IsNullOrEmpty(filter))
                strSQL += " WHERE " + filter;

            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(strSQL, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every currency row in one statement.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_MONEDA", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
