/*
 * Reads and writes UbicacionStock rows in ENT_UBICACION_STOCK. Reads build a SELECT with an
 * optional raw WHERE filter, load a DataTable and map each row by column name, with CEDI_ID
 * becoming id. Writes share one parameter list from GetInsertUpdateParameters and run it with
 * either the insert or the update statement. They go one at a time through SaveInstance, or as a
 * batch with one parameter list per entity through MasiveInserts and MasiveUpdates.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class RepUbicacionStock : IRepository, IRepositoryMasive
    {
        //---------------------------------------------------------------------------------------------------
        public static IEnumerable<UbicacionStock> GetInstances(IContext context, string filter )
        {
            string sql = "SELECT * FROM ENT_UBICACION_STOCK ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql = sql + " WHERE " + filter;
            }
            DataTable dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
            // Select is deferred, so each enumeration of the result maps the already loaded rows
            // again into new objects.
            return  dt.AsEnumerable().Select(dr => GetFromDR(dr, context));
        }
        //---------------------------------------------------------------------------------------------------
        public static UbicacionStock GetFromDR(DataRow dr, IContext context)
        {
            UbicacionStock pUbicacionStock = new UbicacionStock();
            // LoadAndFillFromDR never reads the recursive flag.
            LoadAndFillFromDR(pUbicacionStock, dr, context, recursive: false);
            return pUbicacionStock;
        }
        //---------------------------------------------------------------------------------------------------
        private static UbicacionStock LoadAndFillFromDR(UbicacionStock pUbicacionStock, DataRow dr, IContext context, bool recursive = false )       
        {
            // Every listed column must be in the row, since the DataRow indexer throws for an
            // unknown column name.
            pUbicacionStock.CEDI_CODIGO  =  YUtils.UnboxFromDbString(dr["CEDI_CODIGO"]);
            pUbicacionStock.CLIE_ID_CLIE  =  YUtils.UnboxFromDbInt64(dr["CLIE_ID_CLIE"]);
            pUbicacionStock.id  =  YUtils.UnboxFromDbInt64(dr["CEDI_ID"]);
            pUbicacionStock.CEDI_NOMBRE  =  YUtils.UnboxFromDbString(dr["CEDI_NOMBRE"]);
            pUbicacionStock.CEDI_UBICACION_EXTERNA  =  YUtils.UnboxFromDbString(dr["CEDI_UBICACION_EXTERNA"]);
            pUbicacionStock.CEDI_BAJA  =  YUtils.UnboxFromDbString(dr["CEDI_BAJA"]);
            pUbicacionStock.CEDI_PRIORIDAD  =  YUtils.UnboxFromDbInt64(dr["CEDI_PRIORIDAD"]);
            pUbicacionStock.CEDI_ES_HOJA  =  YUtils.UnboxFromDbString(dr["CEDI_ES_HOJA"]);
            pUbicacionStock.CEDI_COMENTARIO  =  YUtils.UnboxFromDbString(dr["CEDI_COMENTARIO"]);
            pUbicacionStock.CEDI_UBICACION_DE_RESERVA  =  YUtils.UnboxFromDbString(dr["CEDI_UBICACION_DE_RESERVA"]);
            pUbicacionStock.CEDI_DIRECCION  =  YUtils.UnboxFromDbString(dr["CEDI_DIRECCION"]);
            return pUbicacionStock;
        }
        //---------------------------------------------------------------------------------------------------
        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // Any instance that is not a UbicacionStock fails with an InvalidCastException.
            SaveInstance((UbicacionStock)instance, context, forceInsert );
        }
         //---------------------------------------------------------------------------------------------------
        public void MasiveInserts(IEnumerable<IInstance> ms, IContext context)
        {
            // One SQL text is paired with one parameter list per entity; an empty ms still passes
            // an empty list to ExecuteMultivaluedSQL.
            string sql = GetInsertSQL();
            List<List<DbParameter>> pars = new List<List<DbParameter>>();
            foreach (UbicacionStock m in ms)
            {
                pars.Add(GetInsertUpdateParameters(m));
            }
            DatabaseAccess.ExecuteMultivaluedSQL(sql, pars, DatabaseManager.Instance.ConnectionString, context);
        }
         //---------------------------------------------------------------------------------------------------
        public void MasiveUpdates(IEnumerable<IInstance> ms, IContext context)
        {
            // Same batching as MasiveInserts but with the update statement, so each entity is
            // matched by its id.
            string sql = GetUpdateSQL();
            List<List<DbParameter>> pars = new List<List<DbParameter>>();
            foreach (UbicacionStock m in ms)
            {
                pars.Add(GetInsertUpdateParameters(m));
            }
            DatabaseAccess.ExecuteMultivaluedSQL(sql, pars, DatabaseManager.Instance.ConnectionString, context);
        }
        //---------------------------------------------------------------------------------------------------
        public static void SaveInstance(UbicacionStock m, IContext context, bool forceInsert = false)
        {
             //Saving m

            List<DbParameter> pars = GetInsertUpdateParameters(m);

            string sql;
            // Inserts when the entity has no id or the caller forces it; otherwise updates and
            // first logs the entity serialized as JSON.
            if (!m.id.HasValue || forceInsert)
            {
                sql = GetInsertSQL();
            }
            else
            {
                sql = GetUpdateSQL();
                PosLogEntry.WriteToLog("Modicando UbicacionStock: " + JSonUtils.SerializeObject(m, false), context: context);
            }
            DatabaseAccess.ExecuteSQL(sql, pars, DatabaseManager.Instance.ConnectionString, context);
        }
         //---------------------------------------------------------------------------------------------------
        private static List<DbParameter> GetInsertUpdateParameters(UbicacionStock m)
        {
            // This one list serves both statements; the update uses @Id only in its WHERE clause,
            // and the names must match those in both SQL texts.
            return
            new List<DbParameter>(){
                                        DatabaseAccess.CreateParameterString("@CEDI_CODIGO", m.CEDI_CODIGO),
                                        DatabaseAccess.CreateParameterLong("@CLIE_ID_CLIE", m.CLIE_ID_CLIE),
                                        DatabaseAccess.CreateParameterString("@CEDI_NOMBRE", m.CEDI_NOMBRE),
                                        DatabaseAccess.CreateParameterString("@CEDI_UBICACION_EXTERNA", m.CEDI_UBICACION_EXTERNA),
                                        DatabaseAccess.CreateParameterString("@CEDI_ES_HOJA", m.CEDI_ES_HOJA),
                                        DatabaseAccess.CreateParameterLong("@CEDI_PRIORIDAD", m.CEDI_PRIORIDAD),
                                        DatabaseAccess.CreateParameterLong("@Id", m.id),
                                        DatabaseAccess.CreateParameterString("@CEDI_BAJA", m.CEDI_BAJA),
                                        DatabaseAccess.CreateParameterString("@CEDI_COMENTARIO", m.CEDI_COMENTARIO),
                                        DatabaseAccess.CreateParameterString("@CEDI_UBICACION_DE_RESERVA", m.CEDI_UBICACION_DE_RESERVA),
                                        DatabaseAccess.CreateParameterString("@CEDI_DIRECCION", m.CEDI_DIRECCION)};
        }
        //---------------------------------------------------------------------------------------------------
        private static string GetInsertSQL()
        {
            // The insert text goes through AddaptToDbEngine while the update text does not.
            // CEDI_ID is written from @Id, so an insert keeps the id the caller supplies.
            return DatabaseManager.AddaptToDbEngine( @"INSERT OR REPLACE INTO ENT_UBICACION_STOCK (
                         CEDI_CODIGO,
                         CLIE_ID_CLIE,
                         CEDI_NOMBRE,
                         CEDI_UBICACION_EXTERNA,
                         CEDI_ES_HOJA,
                         CEDI_PRIORIDAD,
                         CEDI_ID,
                         CEDI_BAJA,
                         CEDI_COMENTARIO,
                         CEDI_UBICACION_DE_RESERVA,
                         CEDI_DIRECCION
                      ) VALUES (
                         @CEDI_CODIGO,
                         @CLIE_ID_CLIE,
                         @CEDI_NOMBRE,
                         @CEDI_UBICACION_EXTERNA,
                         @CEDI_ES_HOJA,
                         @CEDI_PRIORIDAD,
                         @Id,
                         @CEDI_BAJA,
                         @CEDI_COMENTARIO,
                         @CEDI_UBICACION_DE_RESERVA,
                         @CEDI_DIRECCION
                      );");
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX yields NULL on an empty table; the result passes through IsNull with 0L as the
            // fallback before the cast to long.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(@"SELECT MAX(CEDI_ID) FROM ENT_UBICACION_STOCK", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
        }

        //---------------------------------------------------------------------------------------------------
        private static string GetUpdateSQL()
        {
            // CEDI_ID appears only in WHERE, so an update never changes a row's id.
            return @"UPDATE ENT_UBICACION_STOCK SET

                         CEDI_CODIGO = @CEDI_CODIGO,
                         CLIE_ID_CLIE = @CLIE_ID_CLIE,
                         CEDI_NOMBRE = @CEDI_NOMBRE,
                         CEDI_UBICACION_EXTERNA=@CEDI_UBICACION_EXTERNA,
                         CEDI_ES_HOJA=@CEDI_ES_HOJA,
                         CEDI_PRIORIDAD=@CEDI_PRIORIDAD,
                         CEDI_BAJA=@CEDI_BAJA,
                         CEDI_COMENTARIO=@CEDI_COMENTARIO,
                         CEDI_UBICACION_DE_RESERVA=@CEDI_UBICACION_DE_RESERVA,
                         CEDI_DIRECCION=@CEDI_DIRECCION
                      WHERE CEDI_ID = @Id";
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

        /// <summary>
        /// The blank entity has no id, so passing it to SaveInstance takes the insert path.
        /// </summary>
        public IInstance GetEmptyInstance()
        {
            return new UbicacionStock();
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
            // Expects a JSON array of UbicacionStock objects.
            return JSonUtils.DeserializeObject<IEnumerable<UbicacionStock>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            // Takes the same raw filter as GetInstances; COUNT(1) returns one row even when
            // nothing matches, giving 0.
            string sql = "SELECT COUNT(1) FROM ENT_UBICACION_STOCK ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql = sql + " WHERE " + filter;
            }
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row in the table; there is no filter.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_UBICACION_STOCK", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
