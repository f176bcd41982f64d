/*
 * Reads and writes ENT_ESCALAMIENTO_DE_DESC rows as EscalamientoDeDesc objects. Lookups and the
 * typed save are static, so callers can use them without a repository instance. Login lookups trim
 * and lowercase the login in C# and compare it with lower(trim(ESDD_LOGIN)) in SQL, so matching
 * ignores case and surrounding spaces. The value goes in as a bound parameter. Both lookups feed
 * GetInstances, which takes a raw WHERE fragment plus the parameters that fragment refers to, and
 * maps each row through GetFromDR.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class RepEscalamientoDeDescu : IRepository
    {
        /// <summary>
        /// Returns null without querying when the context has no usable login. Otherwise it returns
        /// the first matching row, or null if none match.
        /// </summary>
        public static EscalamientoDeDesc GetInstanceFromCurrentLogin(IContext context)
        {
            if (string.IsNullOrWhiteSpace(context.login))
                return null;
            List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterString("login", context.login.Trim().ToLower()));
            return RepEscalamientoDeDescu.GetInstances(context, "lower(trim(ESDD_LOGIN))= @login",parameters: parameters).FirstOrDefault();
        }

        /// <summary>
        /// Unlike GetInstanceFromCurrentLogin, it has no blank check. A null login throws on Trim,
        /// and a blank one searches for rows whose trimmed login is empty.
        /// </summary>
        public static EscalamientoDeDesc GetInstanceFromLogin(string login, IContext context)
        {
            List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterString("login", login.Trim().ToLower()));
            return RepEscalamientoDeDescu.GetInstances(context, "lower(trim(ESDD_LOGIN))= @login",parameters: parameters).FirstOrDefault();
        }

        public static IEnumerable<EscalamientoDeDesc> GetInstances(IContext context, string filter, bool recursive = false,List<System.Data.Common.DbParameter> parameters=null)
        {
            //all fields, no needed to set one by one
            string sql = "SELECT * FROM ENT_ESCALAMIENTO_DE_DESC ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }
            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context,parameters).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        private static EscalamientoDeDesc GetFromDR(DataRow dr, IContext context)
        {
            EscalamientoDeDesc escalamientoDeDesc = new EscalamientoDeDesc();
            LoadAndFillFromDR(escalamientoDeDesc, dr, context);
            return escalamientoDeDesc;
        }

        /// <summary>
        /// Each column is read by name, so a result without one of these columns throws. ESDD_ID
        /// becomes the model's id.
        /// </summary>
        private static EscalamientoDeDesc LoadAndFillFromDR(EscalamientoDeDesc pEscalamientoDeDesc, DataRow dr, IContext context, bool recursive = false)
        {
            pEscalamientoDeDesc.ESDD_PORCENTAJE_MAXIMO = YUtils.UnboxFromDbDecimal(dr["ESDD_PORCENTAJE_MAXIMO"]);
            pEscalamientoDeDesc.ESDD_USUARIO = YUtils.UnboxFromDbInt64(dr["ESDD_USUARIO"]);
            pEscalamientoDeDesc.ESDD_LOGIN = YUtils.UnboxFromDbString(dr["ESDD_LOGIN"]);
            pEscalamientoDeDesc.id = YUtils.UnboxFromDbInt64(dr["ESDD_ID"]);
            return pEscalamientoDeDesc;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // Casts the instance and forwards to the static overload. A different IInstance type
            // throws InvalidCastException.
            SaveInstance((EscalamientoDeDesc)instance, context, forceInsert);
        }

        /// <summary>
        /// Inserts when the object has no id or the caller forces it. Otherwise it updates every
        /// column of the row whose ESDD_ID equals the id. Both statements share the one parameter
        /// list built here.
        /// </summary>
        public static void SaveInstance(EscalamientoDeDesc m, IContext context, bool forceInsert = false)
        {
            string sql;
            List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterString("@ESDD_LOGIN", m.ESDD_LOGIN));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@ESDD_PORCENTAJE_MAXIMO", m.ESDD_PORCENTAJE_MAXIMO));
            parameters.Add(DatabaseAccess.CreateParameterLong("@ESDD_USUARIO", m.ESDD_USUARIO));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            if (!m.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_ESCALAMIENTO_DE_DESC (
                      ESDD_ID,
                      ESDD_LOGIN,
                      ESDD_PORCENTAJE_MAXIMO,
                      ESDD_USUARIO
       
                      ) VALUES (
                      @Id,
                      @ESDD_LOGIN,
                      @ESDD_PORCENTAJE_MAXIMO,
                      @ESDD_USUARIO
                      );";
            }
            else
            {
                sql = @"UPDATE ENT_ESCALAMIENTO_DE_DESC SET

                      ESDD_LOGIN= @ESDD_LOGIN,
                      ESDD_PORCENTAJE_MAXIMO = @ESDD_PORCENTAJE_MAXIMO,
                      ESDD_USUARIO = @ESDD_USUARIO
                      WHERE ESDD_ID = @Id";

            }
            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX over an empty table yields NULL, which YUtils.IsNull turns into 0L.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(ESDD_ID) FROM ENT_ESCALAMIENTO_DE_DESC", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }

        public IInstance GetEmptyInstance()
        {
            // A new instance not yet read from or written to the table.
            return new EscalamientoDeDesc();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new System.NotImplementedException();
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            throw new System.NotImplementedException();
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new System.NotImplementedException();
        }

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            // Parses a JSON array of EscalamientoDeDesc, returned as IInstance items through
            // interface covariance.
            return JSonUtils.DeserializeObject<IEnumerable<EscalamientoDeDesc>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            // Uses the same verbatim filter rules as GetInstances, but with no parameters, so the
            // filter cannot rely on placeholders here.
            string sql = "SELECT COUNT(1) FROM ENT_ESCALAMIENTO_DE_DESC ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row of the table, with no condition.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_ESCALAMIENTO_DE_DESC", null, DatabaseManager.Instance.ConnectionString, context);
        }

        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }
    }
}
