/*
 * Reads and writes bank rows in ENT_BANCO through DatabaseAccess and the shared connection string,
 * mapping each row to a Banco with its id and name. The static GetInstances and GetAllForCard take
 * a SQL condition appended after WHERE. Instance methods pass the given IContext to every database
 * call, while GetInstance(long) uses the context stored by the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.Interfaces;
using System.Data;
using System.Data.Common;

using CalmeFen.POS.Model;
using CalmeFen.POS.Core;
using CalmeFen.Libs;

namespace CalmeFen.POS.Repository
{
    public class RepBanco : IRepository
    {
        IContext context;

        public RepBanco()
        {
        }
        public RepBanco(IContext context)
        {
            this.context = context;
        }

        /// <summary>
        /// The filter is raw SQL appended as it is, and a null or empty filter returns every bank.
        /// The table is read at call time, while rows become Banco objects only as the result is
        /// enumerated.
        /// </summary>
        public static IEnumerable<Banco> GetInstances(IContext context, string filter)
        {
            string strSql = $@"SELECT * FROM ENT_BANCO ";

            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            return DatabaseAccess.GetDataTable(strSql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        private static Banco GetFromDR(DataRow dr, IContext context)
        {
            Banco banco = new Banco();
            LoadAndFillFromDR(banco, dr, context);
            return banco;
        }

        /// <summary>
        /// Copies only the BANC_NOMBRE and BANC_ID columns into the given Banco and returns that
        /// same object.
        /// </summary>
        private static Banco LoadAndFillFromDR(Banco pBanco, DataRow dr, IContext context, bool recursive = false)
        {
            pBanco.BANC_NOMBRE = YUtils.UnboxFromDbString(dr["BANC_NOMBRE"]);
            pBanco.id = YUtils.UnboxFromDbInt64(dr["BANC_ID"]);

            return pBanco;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            Banco banco = (instance as Banco);
            string strSql;
            List<DbParameter> prms = new List<DbParameter>();
            prms.Add(DatabaseAccess.CreateParameterString("@BANC_NOMBRE", banco.BANC_NOMBRE));
            prms.Add(DatabaseAccess.CreateParameterLong("@Id", banco.id));

            // Inserts when the bank has no id or forceInsert is set, in which case the existing id
            // is written as BANC_ID. Otherwise it updates the name of the row with that id.
            if (!banco.id.HasValue | forceInsert)
            {
                strSql = $@"INSERT INTO ENT_BANCO (
                      BANC_ID,
                      BANC_NOMBRE
       
                      ) VALUES (
                      @Id,
                      @BANC_NOMBRE

                      );";
            }
            else
            {
                strSql = $@"UPDATE ENT_BANCO SET

                         BANC_NOMBRE = @BANC_NOMBRE
                      WHERE BANC_ID = @Id";
            }
            DatabaseAccess.ExecuteSQL(strSql, prms, DatabaseManager.Instance.ConnectionString, context);
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            // Returns the first matching row as a Banco, or null when no row has that id.
            string strSql = $"SELECT * FROM ENT_BANCO WHERE BANC_ID = {id}";
            return DatabaseAccess.GetDataTable(strSql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context)).FirstOrDefault();
        }

        public Banco GetInstance(long id)
        {
            // Passes the context stored by the constructor, which the parameterless constructor
            // leaves null.
            return (Banco)GetInstance(context, id);
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotSupportedException();
        }

        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            throw new NotSupportedException();
        }

        public IInstance GetEmptyInstance()
        {
            return new Banco();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotSupportedException();
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            throw new NotSupportedException();
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotSupportedException();
        }

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            // Expects a JSON array of Banco objects.
            return JSonUtils.DeserializeObject<IEnumerable<Model.Banco>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            // Uses the same optional raw WHERE condition as GetInstances, and COUNT always yields
            // one row, so the value is read directly.
            string strSql = $@"SELECT COUNT(1) FROM ENT_BANCO ";

            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(strSql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public static IEnumerable<Banco> GetAllForCard(long tarjetaId, long sucursalId, IContext context)
        {
            // Selects the banks referenced in ENT_DESCUENTOS_RECARGOS_ for the given sucursalId
            // and tarjetaId, through the static GetInstances.
            string filter = $@"BANC_ID IN(SELECT DR.BANC_ID_BANC FROM ENT_DESCUENTOS_RECARGOS_ DR WHERE DR.SUCU_ID_SUCU = {sucursalId} AND DR.CDCE_ID_CDCE = {tarjetaId} )";
            return GetInstances(context, filter);
        }

        public void DeleteAll(IContext context)
        {
            // Removes every bank row, with no condition.
            string strSql = $"DELETE FROM ENT_BANCO";
            DatabaseAccess.ExecuteSQL(strSql, null, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            string sql = "SELECT MAX(BANC_ID) FROM ENT_BANCO";
            // MAX over an empty table gives NULL, which is mapped to 0, so an empty table reports
            // 0.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)), 0L);
        }
    }
}
