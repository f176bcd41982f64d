/*
 * Reads and writes cash-movement rows of ENT_REGISTRO_MOVIMIENTO_CAJA through DatabaseAccess and
 * turns each DataRow into a RegistroMovimientoCaja with GetFromDR. Query methods build SQL and run
 * it against DatabaseManager.Instance.ConnectionString. In most of them the row-to-object mapping
 * runs lazily, when the caller enumerates. Voiding an order loads that order's rows, sets
 * REMC_ANULADO on each and writes each back through SaveInstance. The constructor's context is
 * stored and used by the overloads that take no context. The summary queries leave out
 * 'Devolución' rows and voided rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using CalmeFen.POS.Model;
using CalmeFen.POS.Core;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using System.Data;

namespace CalmeFen.POS.Repository
{
    public class RepRegistroMovimientoCaja : IRepository
    {
        /// <summary>
        /// Used by AnularDesdeOrden, GetInstancesFromOrden, SaveInstance(IInstance),
        /// GetLastOperations(), GetTotalByPaymentMethod() and GetResumenPorMediosDePago; it stays
        /// null after the parameterless constructor.
        /// </summary>
        IContext context;

        public RepRegistroMovimientoCaja(IContext context)
        {
            this.context = context;
        }

        /// <summary>
        /// Leaves context null, so callers should use the overloads that take an IContext.
        /// </summary>
        public RepRegistroMovimientoCaja()
        {
        }

        /// <summary>
        /// orden.id must have a value, or .Value throws InvalidOperationException. Rows read from
        /// the table carry their id, so when that id is non-null each SaveInstance call takes the
        /// UPDATE branch rather than inserting.
        /// </summary>
        public void AnularDesdeOrden(OrdenVenta orden)
        {
            var id = orden.id.Value;
            var items = GetInstancesFromOrden(id);
            foreach (var item in items)
            {
                item.REMC_ANULADO = true;
                SaveInstance(item);
            }
        }

        public IEnumerable<RegistroMovimientoCaja> GetInstancesFromOrden(long idOrden)
        {
            // The long id is formatted straight into the SQL text instead of being passed as a
            // parameter.
            var sql = string.Format("SELECT * FROM ENT_REGISTRO_MOVIMIENTO_CAJA where ORDV_ID = {0}", idOrden);
            var lista = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetFromDR(dr, context);
            });
            // Materializing gives AnularDesdeOrden a fixed list to update while it writes back; no
            // matching rows yields an empty list.
            if (lista.Any())
            {
                return lista.ToList();
            }
            return new List<RegistroMovimientoCaja>();
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// filter is appended raw after WHERE; a null or empty filter returns every row. recursive
        /// is ignored.
        /// </summary>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            var sql = "SELECT * FROM ENT_REGISTRO_MOVIMIENTO_CAJA ";
            if (!string.IsNullOrEmpty(filter))
                sql += " WHERE " + filter;
            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetFromDR(dr, context);
            });
        }

        public IEnumerable<RegistroMovimientoCaja> GetOpenOrders(IContext context)
        {
            // The cast succeeds because the Select in GetInstances infers RegistroMovimientoCaja
            // as its element type and only widens to IEnumerable<IInstance> by covariance.
            return (IEnumerable<RegistroMovimientoCaja>)this.GetInstances(context, "KEEP=1", true);
        }
        /// <summary>
        /// Every column read here except COBR_VENDEDOR_NOMBRE must exist in the result set, which
        /// is why GetTotalByPaymentMethod selects placeholder columns.
        /// </summary>
        private static RegistroMovimientoCaja GetFromDR(DataRow dr, IContext context)
        {
            var registro = new RegistroMovimientoCaja();
            registro.id = YUtils.UnboxFromDbInt64(dr["id"]);
            // Dates are stored as text; SaveInstance writes them as yyyy-MM-dd HH:mm:ss and
            // DateTime.Parse reads them back with the current culture.
            registro.COBR_FECHA = DateTime.Parse(YUtils.UnboxFromDbString(dr["COBR_FECHA"]));
            // The amount is read as a double and then converted to decimal.
            registro.COBR_TOTAL_A_PAGAR = Convert.ToDecimal(YUtils.UnboxFromDbDouble(dr["COBR_TOTAL_A_PAGAR"]));
            registro.COBR_FORMA_DE_PAGO = YUtils.UnboxFromDbString(dr["COBR_FORMA_DE_PAGO"]);
            registro.COBR_ARTICULOS = YUtils.UnboxFromDbString(dr["COBR_ARTICULOS"]);
            registro.COBR_LOGIN = YUtils.UnboxFromDbString(dr["COBR_LOGIN"]);
            registro.COBR_VENDEDOR = YUtils.UnboxFromDbInt64(dr["COBR_VENDEDOR"]);
            registro.ORDV_ID = YUtils.UnboxFromDbInt64(dr["ORDV_ID"]);
            // A null flag falls back to 0L, so NULL or 0 gives false and any other value, such as
            // 1, gives true.
            registro.REMC_ANULADO = (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(dr["REMC_ANULADO"]), 0L) != 0;
            // Only the GetLastOperations join supplies this column; other queries leave the name
            // unset.
            if (dr.Table.Columns.Contains("COBR_VENDEDOR_NOMBRE"))
            {
                registro.COBR_VENDEDOR_NOMBRE = YUtils.UnboxFromDbString(dr["COBR_VENDEDOR_NOMBRE"]);
            }
            return registro;
        }

        public IEnumerable<IInstance> GetLastOperations()
        {
            return GetLastOperations(context);
        }

        public IEnumerable<IInstance> GetLastOperations(IContext context)
        {
            // The LEFT JOIN keeps movements with no matching vendor, whose name then comes back
            // null. Highest ID comes first, and there is no row limit.
            return DatabaseAccess.GetDataTable("SELECT M.*, V.VEHA_NOMBRE AS COBR_VENDEDOR_NOMBRE FROM ENT_REGISTRO_MOVIMIENTO_CAJA M LEFT JOIN ENT_VENDEDORES_HABITUALE V ON V.VEHA_ID = M.COBR_VENDEDOR ORDER BY ID desc", DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetFromDR(dr, context);
            });
        }

        public IEnumerable<RegistroMovimientoCaja> GetTotalByPaymentMethod()
        {
            return GetTotalByPaymentMethod(context);
        }

        public IEnumerable<RegistroMovimientoCaja> GetTotalByPaymentMethod(IContext context)
        {
            // One row per payment method. For example, two 'Efectivo' rows of 50 and 20 give a
            // single row of 70. The null columns and Date() only satisfy GetFromDR, so each result
            // has a null id and the current date.
            return DatabaseAccess.GetDataTable(@"select sum(M.COBR_TOTAL_A_PAGAR) AS COBR_TOTAL_A_PAGAR
      ,M.COBR_FORMA_DE_PAGO
      ,null AS id, Date() AS COBR_FECHA
      ,null as COBR_ARTICULOS
      ,null as COBR_VENDEDOR
      ,null as COBR_LOGIN 
      ,null as ORDV_ID 
      ,null as REMC_ANULADO
   from ENT_REGISTRO_MOVIMIENTO_CAJA M
  where M.COBR_FORMA_DE_PAGO <> 'Devolución'
    and (M.REMC_ANULADO is null or M.REMC_ANULADO = 0)
 group by COBR_FORMA_DE_PAGO", DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetFromDR(dr, context);
            });

        }
        #region IRepository Members

        /// <summary>
        /// The new object has no id, so passing it to SaveInstance inserts it.
        /// </summary>
        public IInstance GetEmptyInstance()
        {
            return new RegistroMovimientoCaja();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotImplementedException();
        }

        public void SaveInstance(IInstance instance)
        {
            this.SaveInstance(instance, this.context, false);
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            var obj = (RegistroMovimientoCaja)instance;
            string sql;
            var parms = new List<System.Data.Common.DbParameter>();
            parms.Add(DatabaseAccess.CreateParameterString("@COBR_FORMA_DE_PAGO", obj.COBR_FORMA_DE_PAGO));
            parms.Add(DatabaseAccess.CreateParameterLong("@id", obj.id));
            parms.Add(DatabaseAccess.CreateParameterDecimal("@COBR_TOTAL_A_PAGAR", obj.COBR_TOTAL_A_PAGAR));
            // This is the same text format that GetFromDR parses and that the summary query
            // compares with DATE().
            parms.Add(DatabaseAccess.CreateParameterString("@COBR_FECHA", obj.COBR_FECHA.ToString("yyyy-MM-dd HH:mm:ss")));
            parms.Add(DatabaseAccess.CreateParameterString("@COBR_ARTICULOS", obj.COBR_ARTICULOS));
            parms.Add(DatabaseAccess.CreateParameterLong("@COBR_VENDEDOR", obj.COBR_VENDEDOR));
            parms.Add(DatabaseAccess.CreateParameterString("@COBR_LOGIN", obj.COBR_LOGIN));
            parms.Add(DatabaseAccess.CreateParameterLong("@ORDV_ID", obj.ORDV_ID));
            // The bool is stored as 1 or 0, which matches the null-or-0 tests in the summary
            // queries.
            parms.Add(DatabaseAccess.CreateParameterLong("@REMC_ANULADO", obj.REMC_ANULADO ? 1 : 0));
            // With no id, or when forceInsert is set, the row is inserted. The INSERT lists no ID
            // column, so obj.id is never written and is not updated on the object afterwards.
            if (!obj.id.HasValue | forceInsert)
            {
                //inserta
                sql = @"INSERT INTO ENT_REGISTRO_MOVIMIENTO_CAJA (
                      COBR_FORMA_DE_PAGO,
                      COBR_TOTAL_A_PAGAR,
                      COBR_FECHA,
                      COBR_ARTICULOS,
                      COBR_VENDEDOR,
                      ORDV_ID,
                      REMC_ANULADO,
                      COBR_LOGIN
                      ) VALUES (
                      @COBR_FORMA_DE_PAGO,
                      @COBR_TOTAL_A_PAGAR,
                      @COBR_FECHA,
                      @COBR_ARTICULOS,
                      @COBR_VENDEDOR,
                      @ORDV_ID,
                      @REMC_ANULADO,
                      @COBR_LOGIN
                      );";
            }
            else
            {
                //actualiza
                sql = @"UPDATE ENT_REGISTRO_MOVIMIENTO_CAJA SET
                         COBR_FORMA_DE_PAGO = @COBR_FORMA_DE_PAGO,
                         COBR_TOTAL_A_PAGAR = @COBR_TOTAL_A_PAGAR,
                         COBR_FECHA = @COBR_FECHA,
                         COBR_ARTICULOS = @COBR_ARTICULOS,
                         COBR_VENDEDOR = @COBR_VENDEDOR,
                         ORDV_ID = @ORDV_ID,
                         REMC_ANULADO = @REMC_ANULADO,
                         COBR_LOGIN = @COBR_LOGIN
                      WHERE ID = @id";
            }
            DatabaseAccess.ExecuteSQL(sql, parms, DatabaseManager.Instance.ConnectionString, context);
        }
        public long GetMaxLocalId(IContext context)
        {
            // MAX over an empty table returns NULL, which becomes 0.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(ID) FROM ENT_REGISTRO_MOVIMIENTO_CAJA", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
        }
        public void DeleteInstance(IContext context, IInstance instance)
        {
            // The id is concatenated into the SQL rather than passed as a parameter.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_REGISTRO_MOVIMIENTO_CAJA WHERE ID = " + instance.id.ToString(), null, DatabaseManager.Instance.ConnectionString, context);
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        #endregion

        #region IRepository Members


        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            throw new NotImplementedException();
        }

        public long GetInstancesCount(IContext context, string p)
        {
            throw new NotImplementedException();
        }

        #endregion

        #region IRepository Members


        public void DeleteAll(IContext context)
        {
            // Removes every row with no filter.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_REGISTRO_MOVIMIENTO_CAJA", null, DatabaseManager.Instance.ConnectionString, context);
        }

        #endregion

        /// <summary>
        /// Per payment method, excluding refunds and voided rows. SALDOINICIAL sums rows dated
        /// before today. INGRESOS sums today's positive amounts. EGRESOS sums today's negative
        /// amounts except withdrawals. RETIROS sums today's negative amounts whose COBR_ARTICULOS
        /// is 'Retiro'. For example, 100 from yesterday plus +30, -10 and a -20 'Retiro' today give
        /// 100, 30, -10 and -20. Rows with a null REMC_ANULADO are counted as not voided, as in
        /// GetTotalByPaymentMethod. Uses the field context, not a parameter.
        /// </summary>
        public IEnumerable<ResumenMetodoPago> GetResumenPorMediosDePago()
        {
            // A row with a null COBR_ARTICULOS is counted in neither EGRESOS nor RETIROS, because
            // both comparisons give NULL. SALDOACTUAL is selected but GetResumenFromDR never reads
            // it. As written, the text date is compared with DATE(): a row stored during the
            // current day starts with that day's date and sorts at or after it, while earlier days
            // sort before it.
            string sql = DatabaseManager.AddaptToDbEngine(@"SELECT COBR_FORMA_DE_PAGO AS METODODEPAGO
             , IFNULL(SUM(CASE WHEN COBR_FECHA < DATE() THEN COBR_TOTAL_A_PAGAR ELSE 0 END),0) AS SALDOINICIAL
             , IFNULL(SUM(CASE WHEN COBR_FECHA >= DATE() AND COBR_TOTAL_A_PAGAR > 0 THEN COBR_TOTAL_A_PAGAR ELSE 0 END),0) AS INGRESOS
             , IFNULL(SUM(CASE WHEN COBR_FECHA >= DATE() AND COBR_TOTAL_A_PAGAR < 0 AND COBR_ARTICULOS<>'Retiro' THEN COBR_TOTAL_A_PAGAR ELSE 0 END),0) AS EGRESOS			 
             , IFNULL(SUM(CASE WHEN COBR_FECHA >= DATE() AND COBR_TOTAL_A_PAGAR < 0 AND COBR_ARTICULOS='Retiro' THEN COBR_TOTAL_A_PAGAR ELSE 0 END),0) AS RETIROS
             , SUM(COBR_TOTAL_A_PAGAR) AS SALDOACTUAL
             FROM ENT_REGISTRO_MOVIMIENTO_CAJA
             WHERE (REMC_ANULADO IS NULL OR REMC_ANULADO = 0)
             AND COBR_FORMA_DE_PAGO<> 'Devolución'
             GROUP BY COBR_FORMA_DE_PAGO");
            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr =>
            {
                return GetResumenFromDR(dr, context);
            });
        }

        ResumenMetodoPago GetResumenFromDR(DataRow dr, IContext context)
        {
            ResumenMetodoPago resumen = new ResumenMetodoPago();
            resumen.MetodoDePago = YUtils.UnboxFromDbString(dr["METODODEPAGO"]);
            // The IFNULL(…,0) wrappers keep these four sums non-null, so .Value does not throw.
            resumen.SaldoInicial = YUtils.UnboxFromDbDecimal(dr["SALDOINICIAL"]).Value;
            resumen.Ingresos = YUtils.UnboxFromDbDecimal(dr["INGRESOS"]).Value;
            resumen.Egresos = YUtils.UnboxFromDbDecimal(dr["EGRESOS"]).Value;
            resumen.Retiros = YUtils.UnboxFromDbDecimal(dr["RETIROS"]).Value;
            return resumen;
        }
    }
}
