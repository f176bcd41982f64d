/*
 * Maps ENT_TIPO_DE_DOCUMENTO rows to TipoDeDocumentoModel objects, each with a name, an optional
 * AFIP number held as EnumTipoDocumento, and the TIDD_ID key. The static GetInstances builds a
 * SELECT with an optional WHERE clause and maps each row through GetFromDR and LoadAndFillFromDR.
 * GetId uses GetInstances to find the row id for a given enum value. SaveInstance turns the enum
 * back into a nullable long and picks INSERT or UPDATE from the id and forceInsert.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using CalmeFen;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using CalmeFen.POS.Core;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Repository
{
	public class RepTipoDeDocumento : IRepository
    {
		public static IEnumerable<TipoDeDocumentoModel> GetInstances(IContext context, string filter)
		{
			string sql = @"SELECT * FROM ENT_TIPO_DE_DOCUMENTO ";
			if (!string.IsNullOrEmpty(filter))
				sql += " WHERE " + filter;

			// The query runs at once, but rows are turned into models only as the result is
			// enumerated.
			return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(delegate (DataRow dr) {
				return GetFromDR(dr, context);
			});
		}

		private static TipoDeDocumentoModel GetFromDR(DataRow dr, IContext context)
		{
			TipoDeDocumentoModel i = new TipoDeDocumentoModel();

			LoadAndFillFromDR(i, dr, context);

			return i;
		}

		private static TipoDeDocumentoModel LoadAndFillFromDR(TipoDeDocumentoModel pTipoDeDocumento, DataRow dr, IContext context, bool recursive = false)
		{
			pTipoDeDocumento.TIDD_NOMBRE = YUtils.UnboxFromDbString(dr["TIDD_NOMBRE"]);
			// A NULL TIDD_NUMERO_AFIP becomes a null enum. Any stored number is cast as is,
			// whether or not EnumTipoDocumento names that value.
			pTipoDeDocumento.TIDD_NUMERO_AFIP = YUtils.UnboxFromDbInt64(dr["TIDD_NUMERO_AFIP"]).HasValue? (EnumTipoDocumento)YUtils.UnboxFromDbInt64(dr["TIDD_NUMERO_AFIP"]) : (EnumTipoDocumento?)null;
			pTipoDeDocumento.id = YUtils.UnboxFromDbInt64(dr["TIDD_ID"]);

			return pTipoDeDocumento;
		}

		public static long? GetId(EnumTipoDocumento tdd, IContext context)
		{
			// The filter uses the enum's numeric value; for example, a member worth 5 queries
			// "TIDD_NUMERO_AFIP = 5". Only the first matching row is used, and FirstOrDefault
			// stops the enumeration there.
			var result = GetInstances(context, "TIDD_NUMERO_AFIP = " + (long)tdd).FirstOrDefault();
			// An unknown code throws instead of returning null, so callers get either a match or
			// an exception. The returned id still comes from TIDD_ID and remains nullable.
			if (result == null) throw new Exception($"No se encontró un tipo de documento con código AFIP {tdd}");
			return result.id;
		}

		public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
		{
			// The cast throws InvalidCastException when the instance is not a
			// TipoDeDocumentoModel.
			SaveInstance((TipoDeDocumentoModel)instance, context, forceInsert);
		}

		public static void SaveInstance(TipoDeDocumentoModel m, IContext context, bool forceInsert = false)
		{
			string sql;
			List<System.Data.Common.DbParameter> paramList = new List<System.Data.Common.DbParameter>();
			paramList.Add(DatabaseAccess.CreateParameterString("@TIDD_NOMBRE", m.TIDD_NOMBRE));
			// A null enum becomes a null long, so saving a model without an AFIP number stores
			// NULL in that column.
			paramList.Add(DatabaseAccess.CreateParameterLong("@TIDD_NUMERO_AFIP", (long?)m.TIDD_NUMERO_AFIP));
			paramList.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));

			// Inserts when there is no id or forceInsert is set; otherwise, the UPDATE rewrites
			// the name and AFIP number where TIDD_ID = @Id.
			if (!m.id.HasValue | forceInsert)
				sql = @"INSERT INTO ENT_TIPO_DE_DOCUMENTO (
                      TIDD_ID,
                      TIDD_NOMBRE,
                      TIDD_NUMERO_AFIP
                      ) VALUES (
                      @Id,
                      @TIDD_NOMBRE, 
                      @TIDD_NUMERO_AFIP
                      );";
			else
				sql = @"UPDATE ENT_TIPO_DE_DOCUMENTO SET

                         TIDD_NOMBRE = @TIDD_NOMBRE,
                         TIDD_NUMERO_AFIP = @TIDD_NUMERO_AFIP
                         
                      WHERE TIDD_ID = @Id";
			DatabaseAccess.ExecuteSQL(sql, paramList, DatabaseManager.Instance.ConnectionString, context);
		}

		public long GetMaxLocalId(IContext context)
		{
			// MAX yields NULL on an empty table; the 0 given to YUtils.IsNull is the value
			// returned for that case.
			return YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(TIDD_ID) FROM ENT_TIPO_DE_DOCUMENTO", null, DatabaseManager.Instance.ConnectionString, context)), 0);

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
			return new TipoDeDocumentoModel();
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
			return (IEnumerable<IInstance>)JSonUtils.DeserializeObject<IEnumerable<TipoDeDocumentoModel>>(res);
		}

		public long GetInstancesCount(IContext context, string filter)
		{
			// This text has no trailing space, but the WHERE clause is appended with its own
			// leading space, so the query stays well formed.
			string sql = @"SELECT COUNT(1) FROM ENT_TIPO_DE_DOCUMENTO";
			if (!string.IsNullOrEmpty(filter))
				sql += " WHERE " + filter;

			return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
		}

		public void DeleteAll(IContext context)
		{
			DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_TIPO_DE_DOCUMENTO", null, DatabaseManager.Instance.ConnectionString, context);
		}
	}
}
