/*
 * Maps rows of the ENT_SUBGRUPO_MATERIAL table to SubgrupoMaterial objects and writes them back,
 * either one at a time or in batches. Reads go through the static GetInstances, which appends an
 * optional raw WHERE clause, loads a DataTable and turns each row into a model through GetFromDR
 * and LoadAndFillFromDR. Writes share one parameter builder, GetInsertUpdateParameters, whose @Id
 * and @SUMA_DESCRIPCION names serve both the insert and the update statement. As a result, single
 * saves and the batch methods bind values the same way. Count, max-id and delete-all helpers run
 * plain statements against the same table.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Repository
{
	class RepSubgrupoMaterial : IRepository, IRepositoryMasive
	{
		public static IEnumerable<SubgrupoMaterial> GetInstances(IContext context, string filter)
		{
			string sql = @"SELECT * FROM ENT_Subgrupo_Material ";
			if (!string.IsNullOrEmpty(filter))
				sql += " WHERE "+filter;

			// GetDataTable runs the query at once, but Select is lazy. Rows become models only
			// when the caller enumerates the result, and each new enumeration builds fresh
			// objects.
			return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(delegate (DataRow dr) {
				return GetFromDR(dr, context);
			});
		}

		private static SubgrupoMaterial GetFromDR(DataRow dr, IContext context)
		{
			SubgrupoMaterial i = new SubgrupoMaterial();

			LoadAndFillFromDR(i, dr, context);

			return i;
		}

		/// <summary>
		/// Only the description and the SUMA_ID key are copied from the row; the recursive flag and
		/// the context are accepted but not read here.
		/// </summary>
		private static SubgrupoMaterial LoadAndFillFromDR(SubgrupoMaterial subMaterial, DataRow dr, IContext context, bool recursive = false)
		{
			subMaterial.SUMA_DESCRIPCION = YUtils.UnboxFromDbString(dr["SUMA_DESCRIPCION"]);
			subMaterial.id = YUtils.UnboxFromDbInt64(dr["SUMA_ID"]);			

			return subMaterial;
		}

		#region IRepository

		public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
		{
			// The cast throws InvalidCastException when the instance is not a SubgrupoMaterial.
			SaveInstance((SubgrupoMaterial)instance, context, forceInsert);
		}

		public static void SaveInstance(SubgrupoMaterial m, IContext context, bool forceInsert = false)
		{
			string sql;
			List<System.Data.Common.DbParameter> paramList = GetInsertUpdateParameters(m);

			// An instance with no id, or any call with forceInsert set, takes the insert path. For
			// example, id 7 with forceInsert false runs the UPDATE for SUMA_ID 7.
			if (!m.id.HasValue | forceInsert)
				sql = GetInsertSQL();
			else
				sql = GetUpdateSQL();

			DatabaseAccess.ExecuteSQL(sql, paramList, DatabaseManager.Instance.ConnectionString, context);
		}

		/// <summary>
		/// Both statements bind from this same list, so any parameter name added here must match
		/// the placeholders in GetInsertSQL and GetUpdateSQL.
		/// </summary>
		private static List<System.Data.Common.DbParameter> GetInsertUpdateParameters(SubgrupoMaterial m)
		{
			return new List<System.Data.Common.DbParameter>()
				{
					DatabaseAccess.CreateParameterString("@SUMA_DESCRIPCION", m.SUMA_DESCRIPCION),
					DatabaseAccess.CreateParameterLong("@Id", m.id)
				};
		}

		private static string GetUpdateSQL()
		{
			return @"UPDATE ENT_SUBGRUPO_MATERIAL SET
                         SUMA_DESCRIPCION = @SUMA_DESCRIPCION                       
                      WHERE SUMA_ID = @Id";
		}

		private static string GetInsertSQL()
		{
			// As written, the statement uses INSERT OR REPLACE, so a row whose SUMA_ID already
			// exists is overwritten rather than rejected. The text is passed through
			// DatabaseManager.AddaptToDbEngine before use.
			return DatabaseManager.AddaptToDbEngine(@"INSERT OR REPLACE INTO ENT_SUBGRUPO_MATERIAL (
                      SUMA_ID,
                      SUMA_DESCRIPCION
                      ) VALUES (
                      @Id,
                      @SUMA_DESCRIPCION 
                      );");
		}

		public long GetMaxLocalId(IContext context)
		{
			// MAX yields NULL on an empty table; the 0 given to YUtils.IsNull is the value
			// returned for that case.
			return YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(SUMA_ID) FROM ENT_SUBGRUPO_MATERIAL", null, DatabaseManager.Instance.ConnectionString, context)), 0);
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
			return new SubgrupoMaterial();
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
			return (IEnumerable<IInstance>)JSonUtils.DeserializeObject<IEnumerable<SubgrupoMaterial>>(res);
		}

		public long GetInstancesCount(IContext context, string filter)
		{
			string sql = @"SELECT COUNT(1) FROM ENT_SUBGRUPO_MATERIAL ";
			if (!string.IsNullOrEmpty(filter))
				sql += " WHERE " + filter;

			// COUNT always returns one row, so .Value reads a present number. An empty or fully
			// filtered table gives 0.
			return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
		}

		public void DeleteAll(IContext context)
		{
			DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_SUBGRUPO_MATERIAL", null, DatabaseManager.Instance.ConnectionString, context);
		}

		#endregion

		#region IRepositoryMasive

		/// <summary>
		/// The same INSERT text is executed with one parameter list per item. The typed foreach
		/// casts each element, so an element that is not a SubgrupoMaterial throws
		/// InvalidCastException before anything is sent to the database.
		/// </summary>
		public void MasiveInserts(IEnumerable<IInstance> ms, IContext context)
		{
			string sql = GetInsertSQL();
			List<List<System.Data.Common.DbParameter>> paramsList = new List<List<System.Data.Common.DbParameter>>();
			foreach (SubgrupoMaterial m in ms)
			{
				paramsList.Add(GetInsertUpdateParameters(m));
			}

			DatabaseAccess.ExecuteMultivaluedSQL(sql, paramsList, DatabaseManager.Instance.ConnectionString, context);
		}

		/// <summary>
		/// Mirrors MasiveInserts but uses the UPDATE text, so each item's id selects the row it
		/// rewrites.
		/// </summary>
		public void MasiveUpdates(IEnumerable<IInstance> ms, IContext context)
		{
			string sql = GetUpdateSQL();
			List<List<System.Data.Common.DbParameter>> paramsList = new List<List<System.Data.Common.DbParameter>>();
			foreach (SubgrupoMaterial m in ms)
			{
				paramsList.Add(GetInsertUpdateParameters(m));
			}

			DatabaseAccess.ExecuteMultivaluedSQL(sql, paramsList, DatabaseManager.Instance.ConnectionString, context);
		}
		#endregion
	}
}
