/*
 * Reads and writes VendedoresHabituales rows in ENT_VENDEDORES_HABITUALE. Reads follow the same
 * pattern as the stock-location repository: a raw optional filter, a DataTable and
 * column-by-column mapping. SaveInstance builds its parameters inline and runs an INSERT when the
 * entity has no id or the caller forces it, and an UPDATE by id otherwise. There are no batch
 * operations.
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
    public class RepVendedoresHabituales : IRepository
    {
        //---------------------------------------------------------------------------------------------------
        public static IEnumerable<VendedoresHabituales> GetInstances(IContext context, string filter )
        {
            // The filter is appended verbatim after WHERE; a null or empty filter returns every
            // row.
            string sql = "SELECT * FROM ENT_VENDEDORES_HABITUALE ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql = sql + " WHERE " + filter;
            }
            DataTable dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
            // Deferred: each enumeration maps the loaded rows again into new objects.
            return  dt.AsEnumerable().Select(dr => GetFromDR(dr, context));
        }
        //---------------------------------------------------------------------------------------------------
        private static VendedoresHabituales GetFromDR(DataRow dr, IContext context)
        {
            VendedoresHabituales pVendedoresHabituales = new VendedoresHabituales();
            // LoadAndFillFromDR never reads the recursive flag.
            LoadAndFillFromDR(pVendedoresHabituales, dr, context, recursive: false);
            return pVendedoresHabituales;
        }
        //---------------------------------------------------------------------------------------------------
        private static VendedoresHabituales LoadAndFillFromDR(VendedoresHabituales pVendedoresHabituales, DataRow dr, IContext context, bool recursive = false )       
        {
            pVendedoresHabituales.VEHA_NOMBRE  =  YUtils.UnboxFromDbString(dr["VEHA_NOMBRE"]);
            // The VEHA_ID column becomes the entity's id; every named column must exist in the
            // row, or the indexer throws.
            pVendedoresHabituales.id  =  YUtils.UnboxFromDbInt64(dr["VEHA_ID"]);
            pVendedoresHabituales.VEHA_USUARIO_DE_CALMEFEN  =  YUtils.UnboxFromDbInt64(dr["VEHA_USUARIO_DE_CALMEFEN"]);
            pVendedoresHabituales.VEHA_CODIGO  =  YUtils.UnboxFromDbString(dr["VEHA_CODIGO"]);
            pVendedoresHabituales.VEHA_DESHABILITADO  =  YUtils.UnboxFromDbString(dr["VEHA_DESHABILITADO"]);
            return pVendedoresHabituales;
        }
        //---------------------------------------------------------------------------------------------------
        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // Any instance that is not a VendedoresHabituales fails with an InvalidCastException.
            SaveInstance((VendedoresHabituales)instance, context, forceInsert );
        }
         //---------------------------------------------------------------------------------------------------
        public static void SaveInstance(VendedoresHabituales m, IContext context, bool forceInsert = false)
        {
             //Saving m

            List<DbParameter> pars = new List<DbParameter>();
            // One parameter list serves both statements; @Id is written as VEHA_ID on insert and
            // only matches the row on update.
            pars.Add(DatabaseAccess.CreateParameterString("@VEHA_NOMBRE", m.VEHA_NOMBRE));
            pars.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            pars.Add(DatabaseAccess.CreateParameterLong("@VEHA_USUARIO_DE_CALMEFEN", m.VEHA_USUARIO_DE_CALMEFEN));
            pars.Add(DatabaseAccess.CreateParameterString("@VEHA_CODIGO", m.VEHA_CODIGO));
            pars.Add(DatabaseAccess.CreateParameterString("@VEHA_DESHABILITADO", m.VEHA_DESHABILITADO));

            string sql;
            // A missing id or forceInsert selects the insert; otherwise the row with this id is
            // updated.
            if (!m.id.HasValue || forceInsert )
            {
                // A plain INSERT, unlike the INSERT OR REPLACE used for stock locations, so a
                // forced insert with an id already stored does not replace that row.
                sql = @"INSERT INTO ENT_VENDEDORES_HABITUALE (
                      VEHA_ID,
                      VEHA_NOMBRE,
                      VEHA_USUARIO_DE_CALMEFEN,
                      VEHA_CODIGO,
                      VEHA_DESHABILITADO
                      ) VALUES (
                      @Id,
                      @VEHA_NOMBRE,
                      @VEHA_USUARIO_DE_CALMEFEN,
                      @VEHA_CODIGO,
                      @VEHA_DESHABILITADO
                      );";
            }
            else
            {
                // VEHA_ID is absent from SET, so an update never changes a row's id.
                sql = @"UPDATE ENT_VENDEDORES_HABITUALE SET
                      VEHA_NOMBRE = @VEHA_NOMBRE,
                      VEHA_USUARIO_DE_CALMEFEN = @VEHA_USUARIO_DE_CALMEFEN,
                      VEHA_CODIGO =@VEHA_CODIGO,
                      VEHA_DESHABILITADO= @VEHA_DESHABILITADO
                      WHERE VEHA_ID = @Id";
            }
            DatabaseAccess.ExecuteSQL(sql, pars, DatabaseManager.Instance.ConnectionString, context);
        }
        public long GetMaxLocalId(IContext context)
        {
            // MAX yields NULL on an empty table; IsNull with 0L is the fallback before the cast to
            // long.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(@"SELECT MAX(VEHA_ID) FROM ENT_VENDEDORES_HABITUALE", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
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
            // The blank entity has no id, so saving it takes the insert path.
            return new VendedoresHabituales();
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
            // Expects a JSON array of VendedoresHabituales objects.
            return JSonUtils.DeserializeObject<IEnumerable<VendedoresHabituales>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            // Uses the same raw filter rule as GetInstances; COUNT(1) returns 0 when no row
            // matches.
            string sql = "SELECT COUNT(1) FROM ENT_VENDEDORES_HABITUALE ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql = sql + " WHERE " + filter;
            }
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row in the table.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_VENDEDORES_HABITUALE", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
