/*
 * Reads and writes rows of ENT_TARJETA_CON_CARGA as TarjetaConCarga models, each holding a
 * description, a code, an amount, a discount and the TACC_ID key. The static GetInstances adds an
 * optional WHERE clause, optionally with bound parameters, and maps each row through GetFromDR and
 * LoadAndFillFromDR. SaveInstance builds one parameter list and picks an INSERT or UPDATE
 * statement from the id and the forceInsert flag. Count, max-id and delete-all helpers act on the
 * whole table or a filtered part of it.
 */
using System;
using System.Collections.Generic;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using System.Data;
using CalmeFen.Libs;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Repository
{
	public class RepTarjetaConCarga : IRepository
	{
		public static IEnumerable<TarjetaConCarga> GetInstances(IContext context, string filter, List<System.Data.Common.DbParameter> parameters = null)
		{
			string sql = @"SELECT * FROM ENT_TARJETA_CON_CARGA ";
			if (!string.IsNullOrEmpty(filter))
				sql += " WHERE " + filter;

			return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context, parameters).AsEnumerable().Select(delegate (DataRow dr) {
				return GetFromDR(dr, context);
			});
		}

		private static TarjetaConCarga GetFromDR(DataRow dr, IContext context)
		{
			TarjetaConCarga i = new TarjetaConCarga();

			LoadAndFillFromDR(i, dr, context);

			return i;
		}

		private static TarjetaConCarga LoadAndFillFromDR(TarjetaConCarga pTipoDeTarjeta, DataRow dr, IContext context, bool recursive = false)
		{
			pTipoDeTarjeta.TACC_DESCRIPCION = YUtils.UnboxFromDbString(dr["TACC_DESCRIPCION"]);
			pTipoDeTarjeta.TACC_CODIGO = YUtils.UnboxFromDbString(dr["TACC_CODIGO"]);
			// The amount and the discount are cast to non-nullable decimal, while the id stays
			// nullable as read from TACC_ID.
			pTipoDeTarjeta.TACC_MONTO = (decimal)YUtils.UnboxFromDbDecimal(dr["TACC_MONTO"]);
			pTipoDeTarjeta.TACC_DESCUENTO = (decimal)YUtils.UnboxFromDbDecimal(dr["TACC_DESCUENTO"]);
			pTipoDeTarjeta.id = YUtils.UnboxFromDbInt64(dr["TACC_ID"]);
			
			return pTipoDeTarjeta;
		}

		public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
		{
			// The cast throws InvalidCastException when the instance is not a TarjetaConCarga.
			SaveInstance((TarjetaConCarga)instance, context, forceInsert);
		}

		public static void SaveInstance(TarjetaConCarga m, IContext context, bool forceInsert = false)
		{
			string sql;
			// All five parameters are added for either statement; the UPDATE uses @Id only in its
			// WHERE clause.
			List<System.Data.Common.DbParameter> paramList = new List<System.Data.Common.DbParameter>();
			paramList.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));			
			paramList.Add(DatabaseAccess.CreateParameterDecimal("@TACC_MONTO", m.TACC_MONTO));
			paramList.Add(DatabaseAccess.CreateParameterString("@TACC_CODIGO", m.TACC_CODIGO));
			paramList.Add(DatabaseAccess.CreateParameterDecimal("@TACC_DESCUENTO", m.TACC_DESCUENTO));
			paramList.Add(DatabaseAccess.CreateParameterString("@TACC_DESCRIPCION", m.TACC_DESCRIPCION));

			// No id, or forceInsert set, selects the plain INSERT. This statement has no replace
			// clause, so an existing TACC_ID is handled only by the table's own constraints.
			if (!m.id.HasValue | forceInsert)
				sql = @"INSERT INTO ENT_TARJETA_CON_CARGA (
                      TACC_ID,
                      TACC_MONTO,
                      TACC_CODIGO,
                      TACC_DESCUENTO,
                      TACC_DESCRIPCION                     
                      ) VALUES (
                      @Id,
                      @TACC_MONTO,
                      @TACC_CODIGO,
                      @TACC_DESCUENTO,
                      @TACC_DESCRIPCION
                      );";
			else
				sql = @"UPDATE ENT_TARJETA_CON_CARGA SET
                         TACC_MONTO = @TACC_MONTO,
                         TACC_CODIGO = @TACC_CODIGO,
                         TACC_DESCUENTO = @TACC_DESCUENTO,
                         TACC_DESCRIPCION = @TACC_DESCRIPCION

                      WHERE TACC_ID = @Id";
			DatabaseAccess.ExecuteSQL(sql, paramList, DatabaseManager.Instance.ConnectionString, context);
		}



		public long GetMaxLocalId(IContext context)
		{
			// MAX yields NULL on an empty table; the 0 given to YUtils.IsNull is the value
			// returned for that case.
			return YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(TACC_ID) FROM ENT_TARJETA_CON_CARGA", null, DatabaseManager.Instance.ConnectionString, context)), 0);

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
			return new TarjetaConCarga();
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
			return (IEnumerable<IInstance>)JSonUtils.DeserializeObject<IEnumerable<TarjetaConCarga>>(res);
		}

		public long GetInstancesCount(IContext context, string filter)
		{
			string sql = @"SELECT COUNT(1) FROM ENT_TARJETA_CON_CARGA ";
			if (!string.IsNullOrEmpty(filter))
				sql += " WHERE " + filter;

			// COUNT always returns one row, so .Value is present. This filter is plain text with
			// no parameter list, unlike the static GetInstances.
			return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
		}

		public void DeleteAll(IContext context)
		{
			// Removes every row, with no filter.
			DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_TARJETA_CON_CARGA", null, DatabaseManager.Instance.ConnectionString, context);
		}
	}
}
