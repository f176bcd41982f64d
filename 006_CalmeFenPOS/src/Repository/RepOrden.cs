/*
 * Persists sale orders (OrdenVenta) in ENT_ORDEN_DE_VENTA, keeping the full order as JSON beside
 * the id, RemoteId, keep, sincronized and draft columns. GetInstances maps rows to orders through
 * GetFromDR, and GetInstance, both open-order queries and DeleteYesterdayInstances build on it.
 * SaveInstance inserts or updates, and on insert it writes the generated identity back into the
 * order. DeserializeInstance saves an order received as JSON and then passes it to the
 * ActualizadorDeOrden created from the client configuration. Most write paths run inside a
 * PosStructuredLogger scope that records properties and rethrows failures.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Helpers;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Logging;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class RepOrden : IWithKeepRepository
    {
        /// <summary>
        /// Created once in the constructor and applied to every order that DeserializeInstance
        /// saves.
        /// </summary>
        ActualizadorDeOrden actualizadorDeOrden;
        /// <summary>
        /// Used by the members that take no context argument: SetSincronized, the parameterless
        /// GetOpenOrders and DeserializeInstance.
        /// </summary>
        IContext context;

        public RepOrden(IContext context, ClientConfiguration clientConfiguration)
        {
            this.context = context;
            actualizadorDeOrden = new ActualizadorDeOrden(clientConfiguration);
        }

        /// <summary>
        /// Sets only the sincronized column and leaves the JSON untouched. This is enough because
        /// GetFromDR reads sincronized from the column, so the change shows on the next load.
        /// </summary>
        public void SetSincronized(long id)
        {
            using (var logger = PosStructuredLogger.LogDatabaseOperation("UPDATE", "ORDEN_DE_VENTA", id.ToString(), context))
            {
                try
                {
                    var pars = new List<DbParameter>() { DatabaseAccess.CreateParameterLong("@id", id) };
                    var result = DatabaseAccess.ExecuteSQL("UPDATE ENT_ORDEN_DE_VENTA SET sincronized=1 WHERE ID = @id"
                        , pars, DatabaseManager.Instance.ConnectionString, context);
                    
                    logger.AddProperty("orderId", id);
                    // The affected-row count is logged but not checked, so an id that matches no
                    // row does not raise.
                    logger.AddProperty("rowsAffected", result);
                    logger.AddProperty("operation", "SetSincronized");
                    logger.LogCheckpoint("Completed");
                }
                catch (Exception ex)
                {
                    logger.LogError(ex);
                    // The bare throw keeps the original stack trace, so callers still see the
                    // failure after it has been logged.
                    throw;
                }
            }
            
        }


        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            // For id 5 the filter becomes "ID=5". FirstOrDefault gives null when no row matches.
            return GetInstances(context, "ID=" + id.ToString(), recursive).FirstOrDefault();
        }

        /// <summary>
        /// A non-empty filter is appended verbatim after WHERE, and recursive is ignored. The data
        /// table is fetched on this call, while each row is mapped only when enumerated.
        /// </summary>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            string strCmd = "SELECT * FROM ENT_ORDEN_DE_VENTA ";
            if (!string.IsNullOrEmpty(filter))
                strCmd = strCmd + " WHERE " + filter;
            return DatabaseAccess.GetDataTable(strCmd, DatabaseManager.Instance.ConnectionString, context, null).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        public IEnumerable<OrdenVenta> GetOpenOrders()
        {
            // The cast holds because GetFromDR returns OrdenVenta. "!= true" keeps orders whose
            // ORDV_ANULADA is null as well as false. The results are ordered newest ORDV_FECHA
            // first.
            return ((IEnumerable<OrdenVenta>)GetInstances(context, "KEEP=1", true)).Where(o => o.ORDV_ANULADA != true).OrderByDescending(o => o.ORDV_FECHA);
        }

        public IEnumerable<OrdenVenta> GetOpenOrders(IContext context)
        {
            // Uses the same filter as the overload above but the caller's context, and applies no
            // ordering.
            return ((IEnumerable<OrdenVenta>)GetInstances(context, "KEEP=1", true)).Where(o => o.ORDV_ANULADA != true);
        }

        /// <summary>
        /// Each column is read inside its own try block. A bad value in one column is logged at
        /// level 3 and leaves that property as the JSON gave it, while the other columns still
        /// load.
        /// </summary>
        static OrdenVenta GetFromDR(DataRow dr, IContext context)
        {
            OrdenVenta oBj = CalmeFen.Libs.JSonUtils.DeserializeObject<OrdenVenta>((string)dr["JSON"]);
            try
            {
                oBj.id = YUtils.UnboxFromDbInt64(dr["id"]);
            }
            catch (Exception)
            {
                Log.wl($"[GetFromDR] CAMPO 'id'. Error casteando el valor {dr["id"]} a un nro entero", 3, context);
            }

            try
            {
                oBj.remoteId = YUtils.UnboxFromDbInt64(dr["RemoteId"]);
            }
            catch (Exception)
            {
                Log.wl($"[GetFromDR] CAMPO 'remoteId'. Error casteando el valor {dr["RemoteId"]} a un nro entero. IdOrden: {oBj.id}", 3, context);
            }

            try
            {
                // A NULL column becomes 0 and so reads as false, and any nonzero value reads as
                // true; for example, 2 gives true.
                oBj.keep = (Int64)YUtils.IsNull((YUtils.UnboxFromDbInt64(dr["keep"])), 0) != 0;
            }
            catch (Exception)
            {
                Log.wl($"[GetFromDR] CAMPO 'keep'. Error casteando el valor {dr["keep"]} a un nro bool. IdOrden: {oBj.id}", 3, context);
            }

            try
            {
                oBj.sincronized = (Int64)YUtils.IsNull((YUtils.UnboxFromDbInt64(dr["sincronized"])), 0) != 0;
            }
            catch (Exception)
            {
                Log.wl($"[GetFromDR] CAMPO 'sincronized'. Error casteando el valor {dr["sincronized"]} a un nro bool. IdOrden: {oBj.id}", 3, context);
            }

            try
            {
                // Uses the same NULL-to-0 and nonzero-to-true rule as keep and sincronized, going
                // through Convert.ToInt32 before the comparison.
                oBj.draft = Convert.ToInt32((YUtils.IsNull((YUtils.UnboxFromDbInt64(dr["draft"])), 0))) != 0;
            }
            catch (Exception)
            {
                Log.wl($"[GetFromDR] CAMPO 'draft'. Error casteando el valor {dr["draft"]} a un nro bool. IdOrden: {oBj.id}", 3, context);
            }

            return oBj;
        }

        public IInstance GetEmptyInstance()
        {
            return new OrdenVenta();
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // The cast assumes an OrdenVenta; any other instance throws before logging starts.
            OrdenVenta oModel = (OrdenVenta)instance;
            
            // Computed once so the log label and the branch taken below always agree.
            bool isInsert = oModel.id == null || forceInsert;
            var operation = isInsert ? "INSERT" : "UPDATE";
            // Orders without an id yet are logged under the label "new".
            var entityId = oModel.id?.ToString() ?? "new";
            
            using (var logger = PosStructuredLogger.LogDatabaseOperation(operation, "ORDEN_DE_VENTA", entityId, context))
            {
                try
                {
                    string strCmd;

                    // Booleans are stored as 1 or 0. The same list feeds both statements, so the
                    // INSERT simply ignores @id.
                    List<DbParameter> lstDbPar = new List<DbParameter>() {
                            DatabaseAccess.CreateParameterString("@JSON", CalmeFen.Libs.JSonUtils.SerializeObject(oModel,false)),
                            DatabaseAccess.CreateParameterLong("@id", oModel.id),
                            DatabaseAccess.CreateParameterLong("@RemoteId", oModel.remoteId),
                            DatabaseAccess.CreateParameterLong("@keep", oModel.keep ? 1 : 0),
                            DatabaseAccess.CreateParameterLong("@sincronized", oModel.sincronized ? 1 : 0),
                            DatabaseAccess.CreateParameterLong("@draft", oModel.draft ? 1 : 0)
                    };

                    // Add logging context properties
                    logger.AddProperty("orderGuid", oModel.ORDV_GUID);
                    logger.AddProperty("orderNumber", oModel.ORDV_NRO_ORDEN);
                    logger.AddProperty("keep", oModel.keep);
                    logger.AddProperty("sincronized", oModel.sincronized);
                    logger.AddProperty("draft", oModel.draft);
                    logger.AddProperty("forceInsert", forceInsert);

                    if (isInsert)
                    {
                        strCmd =
                              @"INSERT INTO ENT_ORDEN_DE_VENTA (
                              JSON,
                              RemoteId,
                              sincronized,
                              draft,
                              KEEP
                              ) VALUES (
                              @JSON,
                              @RemoteId,
                              @sincronized,
                              @draft,
                              @keep
                              );";
                        // The generated identity replaces oModel.id, so a later save of the same
                        // object takes the UPDATE branch. With forceInsert on an order that
                        // already has an id, a second row is created and the order takes the new
                        // id.
                        oModel.id = DatabaseAccess.ExecuteInsertAndReturnIdentity(strCmd, lstDbPar, DatabaseManager.Instance.ConnectionString, context);
                        
                        logger.AddProperty("newId", oModel.id);
                        logger.LogCheckpoint("InsertCompleted");
                    }
                    else
                    {
                        strCmd =
                              @"UPDATE ENT_ORDEN_DE_VENTA SET
                                 JSON = @JSON,
                                 RemoteId=@RemoteId,
                                 sincronized=@sincronized,
                                 draft=@draft,
                                 KEEP = @keep
                              WHERE ID = @id";
                        // The update matches on ID only; RemoteId is overwritten from the model,
                        // not used to find the row.
                        var result = DatabaseAccess.ExecuteSQL(strCmd, lstDbPar, DatabaseManager.Instance.ConnectionString, context);
                        
                        logger.AddProperty("rowsAffected", result);
                        logger.LogCheckpoint("UpdateCompleted");
                    }
                }
                catch (Exception ex)
                {
                    // The log message names the order's GUID, since a failed insert has no id yet;
                    // the exception is then rethrown.
                    logger.LogError(ex, $"Failed to save order {oModel.ORDV_GUID}");
                    throw;
                }
            }
        }

        public long GetMaxLocalId(IContext context)
        {
            // Returns 0 for an empty table, when MAX gives NULL.
            return (long)(YUtils.IsNull((YUtils.UnboxFromDbInt64(CalmeFen.Libs.DatabaseAccess.ExecuteScalar("SELECT MAX(ID) FROM ENT_ORDEN_DE_VENTA", null, DatabaseManager.Instance.ConnectionString, context))), 0));
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            var pars = new List<DbParameter>() { DatabaseAccess.CreateParameterLong("@id", instance.id) };
            CalmeFen.Libs.DatabaseAccess.ExecuteSQL("DELETE FROM ENT_ORDEN_DE_VENTA WHERE ID = @id", pars, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Loads every synced order and deletes those dated on any day other than today that are
        /// fully paid and whose ORDV_CODIGO_POS is not RESERVADODESDEVENDEDOR. Unsynced orders are
        /// never removed here.
        /// </summary>
        public void DeleteYesterdayInstances(IContext context)
        {
            using (var logger = PosStructuredLogger.LogDatabaseOperation("DELETE", "ORDEN_DE_VENTA", "yesterday_batch", context))
            {
                try
                {
                    var ordenes = GetInstances(context, "sincronized = 1").Cast<OrdenVenta>();
                    var ordenesIdToDelete = new List<string>();

                    foreach (OrdenVenta o in ordenes)
                    {
                        // Only the date part is compared, so an order from 23:59 yesterday
                        // qualifies. A null ORDV_FECHA or Total throws; the catch logs and
                        // rethrows it, and no rows are deleted because deletion happens after the
                        // loop.
                        if (o.ORDV_FECHA.Value.Date != DateTime.Now.Date)
                        {
                            // Both amounts are rounded to two decimals before comparing. For
                            // example, a Total of 100.004 becomes 100.00 and matches 100.00 paid,
                            // so the order counts as settled.
                            if (Math.Round(o.Total.Value, 2) <= Math.Round(o.ORDV_TOTAL_CANCELADO, 2) && o.ORDV_CODIGO_POS != OrdenVenta.CodigoPos.RESERVADODESDEVENDEDOR)
                            {
                                ordenesIdToDelete.Add(o.id.ToString());
                            }
                        }
                    }

                    // Count() enumerates the sequence again, deserializing every row a second time
                    // without running a new query.
                    logger.AddProperty("candidateCount", ordenes.Count());
                    logger.AddProperty("toDeleteCount", ordenesIdToDelete.Count);
                    
                    if (ordenesIdToDelete.Count > 0)
                    {
                        // The ids are joined into a list such as "4,9,12" and removed in a single
                        // IN statement.
                        string ids = String.Join(",", ordenesIdToDelete);
                        logger.AddProperty("deletedIds", ids);
                        DatabaseAccess.ExecuteSQL("DELETE FROM ENT_ORDEN_DE_VENTA WHERE ID IN ( " + ids + ")", null, DatabaseManager.Instance.ConnectionString, context);
                        logger.LogCheckpoint("DeleteCompleted");
                    }
                    else
                    {
                        logger.LogCheckpoint("NothingToDelete");
                    }
                }
                catch (Exception ex)
                {
                    logger.LogError(ex);
                    throw;
                }
            }
        }

        /// <summary>
        /// A local id of 0 turns into null, so the order is inserted. Otherwise the existing row is
        /// updated.
        /// </summary>
        public IInstance DeserializeInstance(string res, long idLocal, int idRemoto)
        {
            OrdenVenta s = CalmeFen.Libs.JSonUtils.DeserializeObject<OrdenVenta>(res);
            // A local id of 0 means the order is not here yet: it is inserted.
            s.id = idLocal != 0 ? idLocal : (long?)null;
            s.remoteId = idRemoto;
            // Setting keep to true stores KEEP=1, which is the condition both GetOpenOrders
            // overloads select on.
            s.keep = true;
            // The order is saved before Procesar runs, and any changes Procesar makes are returned
            // to the caller but not saved by this method.
            SaveInstance(s, context);
            s = actualizadorDeOrden.Procesar(s);
            return s;
        }

        public void DeleteAll(IContext context)
        {
            // Runs with no WHERE clause, removing every order whatever its keep or sincronized
            // state.
            CalmeFen.Libs.DatabaseAccess.ExecuteSQL("DELETE FROM ENT_ORDEN_DE_VENTA"
                 , null, DatabaseManager.Instance.ConnectionString,context);
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotImplementedException();
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            // Only parses a JSON array; nothing is saved and ActualizadorDeOrden is not applied,
            // unlike DeserializeInstance.
            return CalmeFen.Libs.JSonUtils.DeserializeObject<IEnumerable<OrdenVenta>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            string strCmd = "SELECT COUNT(1) FROM ENT_ORDEN_DE_VENTA ";
            if (!string.IsNullOrEmpty(filter))
                strCmd = strCmd + " WHERE " + filter;
            // Same filter rule as GetInstances. COUNT always returns a row, so .Value has a value
            // to read.
            return YUtils.UnboxFromDbInt64(CalmeFen.Libs.DatabaseAccess.ExecuteScalar(strCmd, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }
    }
}
