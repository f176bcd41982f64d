/*
 * Maps rows of ENT_DESCUENTOS_RECARGOS_ to DescuentosYRecargosTarjeta objects and writes them
 * back. Reads go through GetInstances, which builds a SELECT with an optional raw WHERE fragment
 * and turns each DataRow into a new object through GetFromDR and LoadAndFillFromDR.
 * GetFromBancoSucursalConcepto composes such a fragment from ids and keeps the first match.
 * SaveInstance picks INSERT or UPDATE from the id. It emits the numbered DETA columns in loops
 * bounded by K_MAX_CUOTAS, plus DETA_50. GetActiveCuotas lists which of those columns hold a value
 * for one bank, branch and card concept.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.POS.Core;
using Newtonsoft.Json;
using System.Collections.ObjectModel;

namespace CalmeFen.POS.Repository
{
    public class RepDescuentosYRecargosTarjeta : IRepDescuentisYRecargoTarjeta, IRepository
    {
        const int K_MAX_CUOTAS = 24;

        /// <summary>
        /// Set only by the constructor that takes a context, and read only by
        /// GetFromBancoSucursalConcepto. After the parameterless constructor it stays null. Every
        /// other method uses the context passed to it.
        /// </summary>
        IContext context;

        public RepDescuentosYRecargosTarjeta()
        {
        }

        public RepDescuentosYRecargosTarjeta(IContext context)
        {
            this.context = context;
        }

        #region INTERFACE
        /// <summary>
        /// The filter is appended verbatim after WHERE, so it must be a complete SQL condition;
        /// null or empty returns the whole table. The table is fetched when this is called. Mapping
        /// happens as the result is enumerated, and each enumeration builds fresh objects.
        /// </summary>
        public IEnumerable<Model.DescuentosYRecargosTarjeta> GetInstances(IContext context, string filter)
        {
            //all fields, no needed to set one by one
            string sql = "SELECT * FROM ENT_DESCUENTOS_RECARGOS_";
            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }
            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        public DescuentosYRecargosTarjeta GetFromBancoSucursalConcepto(long? idBanco, long idSucursal, long idConcepto)
        {
            // The bank condition is optional and, when present, carries its own trailing AND. For
            // example, idBanco 2, idSucursal 3 and idConcepto 7 give "BANC_ID_BANC =2 AND
            // SUCU_ID_SUCU =3 AND CDCE_ID_CDCE = 7". With idBanco null the result is "SUCU_ID_SUCU
            // =3 AND CDCE_ID_CDCE = 7", which matches a row of any bank.
            string filter = idBanco.HasValue ? $"BANC_ID_BANC ={idBanco}" + " AND " : "";
            filter += $"SUCU_ID_SUCU ={idSucursal}" + " AND ";
            filter += $"CDCE_ID_CDCE = {idConcepto}";
            // Returns null when no row matches. Without an ORDER BY, the row chosen among several
            // matches is whatever the database returns first.
            return GetInstances(context, filter).FirstOrDefault();
        }

        #endregion INTERFACE

        private DescuentosYRecargosTarjeta GetFromDR(DataRow dr, IContext context)
        {
            DescuentosYRecargosTarjeta descuentosYRecargosTarjeta = new DescuentosYRecargosTarjeta();
            this.LoadAndFillFromDR(descuentosYRecargosTarjeta, dr, context);
            return descuentosYRecargosTarjeta;
        }

        /// <summary>
        /// Each column is read by name, so a result set lacking any of these columns makes the
        /// DataRow indexer throw. DETA_ID feeds the model's id.
        /// </summary>
        private DescuentosYRecargosTarjeta LoadAndFillFromDR(DescuentosYRecargosTarjeta pDescuentosYRecargosTarjeta, DataRow dr, IContext context, Boolean recursive = false)
        {
            pDescuentosYRecargosTarjeta.DETA_1 = YUtils.UnboxFromDbDecimal(dr["DETA_1"]);
            pDescuentosYRecargosTarjeta.DETA_2 = YUtils.UnboxFromDbDecimal(dr["DETA_2"]);
            pDescuentosYRecargosTarjeta.DETA_3 = YUtils.UnboxFromDbDecimal(dr["DETA_3"]);
            pDescuentosYRecargosTarjeta.DETA_4 = YUtils.UnboxFromDbDecimal(dr["DETA_4"]);
            pDescuentosYRecargosTarjeta.DETA_5 = YUtils.UnboxFromDbDecimal(dr["DETA_5"]);
            pDescuentosYRecargosTarjeta.DETA_6 = YUtils.UnboxFromDbDecimal(dr["DETA_6"]);
            pDescuentosYRecargosTarjeta.DETA_7 = YUtils.UnboxFromDbDecimal(dr["DETA_7"]);
            pDescuentosYRecargosTarjeta.DETA_8 = YUtils.UnboxFromDbDecimal(dr["DETA_8"]);
            pDescuentosYRecargosTarjeta.DETA_9 = YUtils.UnboxFromDbDecimal(dr["DETA_9"]);
            pDescuentosYRecargosTarjeta.DETA_10 = YUtils.UnboxFromDbDecimal(dr["DETA_10"]);
            pDescuentosYRecargosTarjeta.DETA_11 = YUtils.UnboxFromDbDecimal(dr["DETA_11"]);
            pDescuentosYRecargosTarjeta.DETA_12 = YUtils.UnboxFromDbDecimal(dr["DETA_12"]);
            pDescuentosYRecargosTarjeta.DETA_13 = YUtils.UnboxFromDbDecimal(dr["DETA_13"]);
            pDescuentosYRecargosTarjeta.DETA_14 = YUtils.UnboxFromDbDecimal(dr["DETA_14"]);
            pDescuentosYRecargosTarjeta.DETA_15 = YUtils.UnboxFromDbDecimal(dr["DETA_15"]);
            pDescuentosYRecargosTarjeta.DETA_16 = YUtils.UnboxFromDbDecimal(dr["DETA_16"]);
            pDescuentosYRecargosTarjeta.DETA_17 = YUtils.UnboxFromDbDecimal(dr["DETA_17"]);
            pDescuentosYRecargosTarjeta.DETA_18 = YUtils.UnboxFromDbDecimal(dr["DETA_18"]);
            pDescuentosYRecargosTarjeta.DETA_19 = YUtils.UnboxFromDbDecimal(dr["DETA_19"]);
            pDescuentosYRecargosTarjeta.DETA_20 = YUtils.UnboxFromDbDecimal(dr["DETA_20"]);
            pDescuentosYRecargosTarjeta.DETA_21 = YUtils.UnboxFromDbDecimal(dr["DETA_21"]);
            pDescuentosYRecargosTarjeta.DETA_22 = YUtils.UnboxFromDbDecimal(dr["DETA_22"]);
            pDescuentosYRecargosTarjeta.DETA_23 = YUtils.UnboxFromDbDecimal(dr["DETA_23"]);
            pDescuentosYRecargosTarjeta.DETA_24 = YUtils.UnboxFromDbDecimal(dr["DETA_24"]);
            pDescuentosYRecargosTarjeta.DETA_50 = YUtils.UnboxFromDbDecimal(dr["DETA_50"]);

            pDescuentosYRecargosTarjeta.SUCU_ID_SUCU = YUtils.UnboxFromDbInt64(dr["SUCU_ID_SUCU"]);
            pDescuentosYRecargosTarjeta.BANC_ID_BANC = YUtils.UnboxFromDbInt64(dr["BANC_ID_BANC"]);
            pDescuentosYRecargosTarjeta.CDCE_ID_CDCE = YUtils.UnboxFromDbInt64(dr["CDCE_ID_CDCE"]);
            pDescuentosYRecargosTarjeta.id = YUtils.UnboxFromDbInt64(dr["DETA_ID"]);
            return pDescuentosYRecargosTarjeta;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // Throws InvalidCastException if the instance is not a DescuentosYRecargosTarjeta.
            this.SaveInstance((DescuentosYRecargosTarjeta)instance, context, forceInsert);
        }

        public void SaveInstance(DescuentosYRecargosTarjeta m, IContext context, bool forceInsert = false)
        {
            string sql;
            // One parameter list serves both the INSERT and the UPDATE below, so every placeholder
            // either statement uses must be added here.
            List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_1", m.DETA_1));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_2", m.DETA_2));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_3", m.DETA_3));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_4", m.DETA_4));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_5", m.DETA_5));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_6", m.DETA_6));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_7", m.DETA_7));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_8", m.DETA_8));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_9", m.DETA_9));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_10", m.DETA_10));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_11", m.DETA_11));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_12", m.DETA_12));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_13", m.DETA_13));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_14", m.DETA_14));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_15", m.DETA_15));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_16", m.DETA_16));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_17", m.DETA_17));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_18", m.DETA_18));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_19", m.DETA_19));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_20", m.DETA_20));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_21", m.DETA_21));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_22", m.DETA_22));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_23", m.DETA_23));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_24", m.DETA_24));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DETA_50", m.DETA_50));
            parameters.Add(DatabaseAccess.CreateParameterLong("@CDCE_ID_CDCE", m.CDCE_ID_CDCE));
            parameters.Add(DatabaseAccess.CreateParameterLong("@BANC_ID_BANC", m.BANC_ID_BANC));
            parameters.Add(DatabaseAccess.CreateParameterLong("@SUCU_ID_SUCU", m.SUCU_ID_SUCU));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            // Inserts when the object has no id yet, or when the caller forces an insert even
            // though the id is set.
            if (!m.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_DESCUENTOS_RECARGOS_ (
                      DETA_ID,";
                // Appends "DETA_1,DETA_2,…,DETA_24,", each with a trailing comma. That comma lets
                // DETA_50 and the fixed columns follow directly.
                for (int i = 1; i <= K_MAX_CUOTAS; i++)
                {
                    sql += $"DETA_{i},";
                }

                sql += "DETA_50,";
                sql += @"SUCU_ID_SUCU,
                      CDCE_ID_CDCE,
                      BANC_ID_BANC
                      ) VALUES (
                      @Id,";
                // Placeholders are generated in the same order as the column list above. The two
                // lists must stay aligned or values land in the wrong columns.
                for (int i = 1; i <= K_MAX_CUOTAS; i++)
                {
                    sql += $"@DETA_{i},"; ;
                }

                sql += "@DETA_50,";
                sql += @"@SUCU_ID_SUCU,
                      @CDCE_ID_CDCE,
                      @BANC_ID_BANC
                      );";
            }
            else
            {
                sql = "UPDATE ENT_DESCUENTOS_RECARGOS_ SET ";

                // Produces "DETA_1 = @DETA_1,…,DETA_24 = @DETA_24,". The DETA_50 line also ends
                // with a comma, so the SUCU_ID_SUCU assignment closes the SET list without one.
                for (int i = 1; i <= K_MAX_CUOTAS; i++)
                {
                    sql += $"DETA_{i} = @DETA_{i},";
                }

                sql += $"DETA_50  = @DETA_50,";

                sql += @" SUCU_ID_SUCU = @SUCU_ID_SUCU
                      WHERE DETA_ID = @Id";

            }
            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX over an empty table yields NULL. YUtils.IsNull replaces the unboxed null with
            // 0L, so the result is 0 when no rows exist.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(DETA_ID) FROM ENT_DESCUENTOS_RECARGOS_", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
        }

        public IInstance GetInstance(IContext context, long id, Boolean recursive = false)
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
            // A new instance not yet read from or written to the table.
            return new DescuentosYRecargosTarjeta();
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
            // Parses a JSON array of DescuentosYRecargosTarjeta. The result is returned as
            // IEnumerable<IInstance> through interface covariance.
            return JSonUtils.DeserializeObject<IEnumerable<DescuentosYRecargosTarjeta>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            // Uses the same verbatim filter rules as GetInstances. COUNT always returns one row,
            // so the .Value below has a number to read.
            string sql = "SELECT COUNT(1) FROM ENT_DESCUENTOS_RECARGOS_";
            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        /// <summary>
        /// Reads the single row for the branch, card concept and bank. It then collects, in
        /// ascending order, the number i of each DETA_i column that is not DBNull, and adds 50 last
        /// if DETA_50 is set. For example, values only in DETA_1, DETA_3 and DETA_50 give [1, 3,
        /// 50]. The ObservableCollection raises change notifications if a caller adds or removes
        /// items later.
        /// </summary>
        public ObservableCollection<int> GetActiveCuotas(long bancoId, long sucursalId, long tarjetaId, IContext context)
        {
            DataRow row = DatabaseAccess.GetDataRow($@"SELECT * FROM ENT_DESCUENTOS_RECARGOS_ DR WHERE DR.SUCU_ID_SUCU = {sucursalId} AND CDCE_ID_CDCE={tarjetaId} AND BANC_ID_BANC = {bancoId}", DatabaseManager.Instance.ConnectionString, context);
            var cuotasList = new ObservableCollection<int>();
            for (int i = 1; i <= K_MAX_CUOTAS; i++)
            {
                if (row[$"DETA_{i}"] != System.DBNull.Value)
                {
                    cuotasList.Add(i);
                }
            }
            if (row[$"DETA_50"] != System.DBNull.Value)
            {
                cuotasList.Add(50);

            }
            return cuotasList;
        }
        public void DeleteAll(IContext context)
        {
            // Removes every row of the table, with no condition.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_DESCUENTOS_RECARGOS_", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
