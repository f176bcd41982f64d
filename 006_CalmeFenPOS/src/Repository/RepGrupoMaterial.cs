/*
 * Loads and stores material groups in ENT_GRUPO_MATERIAL, each an id with a description. Reading
 * follows the usual path: an optional raw condition, a DataTable from DatabaseAccess, and per-row
 * mapping through GetFromDR and LoadAndFillFromDR. Writing is split into small helpers, one
 * parameter builder plus one SQL text per statement. Single saves and the bulk MasiveInserts and
 * MasiveUpdates therefore share identical statement text and parameter names.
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
    internal class RepGrupoMaterial : IRepository, IRepositoryMasive
    {
        /// <summary>
        /// The filter is appended unchanged after WHERE, and null or empty returns all rows. No
        /// ORDER BY is added, so row order is left to the database, and rows are mapped only as the
        /// result is enumerated.
        /// </summary>
        public static IEnumerable<GrupoMaterial> GetInstances(IContext context, string filter)
        {
            //SQL Query   
            string sql = "SELECT * FROM ENT_Grupo_Material ";
            //Is there a filter?
            if (!String.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }
            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetFromDR(dr, context);
            });
        }

        private static GrupoMaterial GetFromDR(DataRow dr, IContext context)
        {
            GrupoMaterial reg = new GrupoMaterial();
            LoadAndFillFromDR(reg, dr, context);
            return reg;
        }

        /// <summary>
        /// Sets the description from GRMA_DESCRIPCION and the id from GRMA_ID, then returns the
        /// same object passed in. The recursive flag is not read.
        /// </summary>
        private static GrupoMaterial LoadAndFillFromDR(GrupoMaterial gruMaterial, DataRow dr, IContext context, bool recursive = false)
        {
            gruMaterial.GRMA_DESCRIPCION = YUtils.UnboxFromDbString(dr["GRMA_DESCRIPCION"]);
            gruMaterial.id = YUtils.UnboxFromDbInt64(dr["GRMA_ID"]);
            return gruMaterial;
        }


        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            SaveInstance((GrupoMaterial)instance, context, forceInsert);
        }

        /// <summary>
        /// A null id or forceInsert selects the insert text, otherwise the update by GRMA_ID. Both
        /// statements take the same parameter list.
        /// </summary>
        public static void SaveInstance(GrupoMaterial m, IContext context, bool forceInsert = false)
        {
            string sql;
            List<DbParameter> parList = GetInsertUpdateParameters(m);
            //Insert
            if (!m.id.HasValue || forceInsert)
            {
                sql = GetInsertSQL();
            }
            else//Update
            {
                sql = GetUpdateSQL();
            }
            DatabaseAccess.ExecuteSQL(sql, parList, DatabaseManager.Instance.ConnectionString, context);
        }

        private static List<DbParameter> GetInsertUpdateParameters(GrupoMaterial m)
        {
            List<DbParameter> parList = new List<DbParameter>
            {
                DatabaseAccess.CreateParameterString("@GRMA_DESCRIPCION", m.GRMA_DESCRIPCION),
                DatabaseAccess.CreateParameterLong("@Id", m.id)
            };
            return parList;
        }

        private static string GetUpdateSQL()
        {
            return @"UPDATE ENT_GRUPO_MATERIAL SET
                         GRMA_DESCRIPCION = @GRMA_DESCRIPCION
            
                      WHERE  GRMA_ID = @Id";
        }

        /// <summary>
        /// The statement is INSERT OR REPLACE, so on an engine that runs it as written, a row whose
        /// GRMA_ID already exists is replaced instead of raising a key error. The text passes
        /// through DatabaseManager.AddaptToDbEngine before being returned.
        /// </summary>
        private static string GetInsertSQL()
        {
            return DatabaseManager.AddaptToDbEngine(@"INSERT OR REPLACE INTO ENT_GRUPO_MATERIAL (
                      GRMA_ID,
                      GRMA_DESCRIPCION
                      ) VALUES (
                      @Id,
                      @GRMA_DESCRIPCION 
                      );");
        }

        public long GetMaxLocalId(IContext context)
        {
            try
            {
                object obj = DatabaseAccess.ExecuteScalar("SELECT MAX(GRMA_ID) FROM ENT_GRUPO_MATERIAL", null, DatabaseManager.Instance.ConnectionString, context);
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
            return new GrupoMaterial();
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
            return JSonUtils.DeserializeObject<IEnumerable<GrupoMaterial>>(res);
        }

        /// <summary>
        /// Uses the same raw filter rule as GetInstances. COUNT always returns one non-null row, so
        /// reading Value does not meet a null, and an empty table gives 0.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            string sql = "SELECT COUNT(1) FROM ENT_GRUPO_MATERIAL ";

            //Is there a filter?
            if (!String.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public void DeleteAll(IContext context)
        {
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_GRUPO_MATERIAL", null, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Runs one insert text against many parameter sets, one list per instance, in the order
        /// the sequence yields them. Each element is cast to GrupoMaterial in the foreach, so any
        /// other IInstance type throws InvalidCastException before anything executes. Example:
        /// three groups give a parList of three two-parameter lists.
        /// </summary>
        public void MasiveInserts(IEnumerable<IInstance> ms, IContext context)
        {
            string sql = GetInsertSQL();
            var parList = new List<List<DbParameter>>();
            foreach (GrupoMaterial m in ms)
            {
                parList.Add(GetInsertUpdateParameters(m));
            }
            DatabaseAccess.ExecuteMultivaluedSQL(sql, parList, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Batches the same way as MasiveInserts but with the update text. A group whose GRMA_ID
        /// matches no row updates zero rows and is not inserted.
        /// </summary>
        public void MasiveUpdates(IEnumerable<IInstance> ms, IContext context)
        {
            string sql = GetUpdateSQL(); 
            var parList = new List<List<DbParameter>>();
            foreach (GrupoMaterial m in ms)
            {
                parList.Add(GetInsertUpdateParameters(m));
            }
            DatabaseAccess.ExecuteMultivaluedSQL(sql, parList, DatabaseManager.Instance.ConnectionString, context);
        }

    }
}
