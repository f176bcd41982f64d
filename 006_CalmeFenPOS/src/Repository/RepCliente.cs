/*
 * Reads and writes customer rows of ENT_CLIENTE_POS, turning each DataRow into a ClienteModel and
 * each ClienteModel back into a parameter list. The read paths (filtered, text search, most
 * recent, by id) build SQL and fetch a DataTable through DatabaseAccess. They then map rows
 * through GetFromDR and LoadAndFillFromDR. The single and bulk insert and update paths share
 * GetInsertUpdateParameters with GetInsertSQL or GetUpdateSQL, so the parameter names there and
 * the placeholders in both SQL strings must stay in step. Per-tax perception rates live in one
 * column per entry of Percepcion.impuestos, and the reader, the parameter builder and both SQL
 * builders all loop over that list.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using Newtonsoft.Json;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class RepCliente : IRepository, IRepositoryMasive
    {
        /// <summary>
        /// Row cap used by SearchInstances and GetRecentInstances when the caller passes no limit.
        /// </summary>
        private const int DefaultSearchLimit = 50;

        /// <summary>
        /// The filter is appended verbatim after WHERE, so its placeholders must match the names in
        /// parameters; a null or empty filter returns the whole table. The DataTable is fetched
        /// when this method runs, but rows are mapped to models only as the result is enumerated.
        /// </summary>
        public static IEnumerable<ClienteModel> GetInstances(IContext context, string filter, List<DbParameter> parameters)
        {
            var sql = "SELECT * FROM ENT_CLIENTE_POS ";

            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context, parameters).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        public static IEnumerable<ClienteModel> SearchInstances(IContext context, string searchText, int limit = DefaultSearchLimit)
        {
            // Blank or whitespace-only text returns nothing without querying, instead of matching
            // every name through "%%".
            if (string.IsNullOrWhiteSpace(searchText))
                return Enumerable.Empty<ClienteModel>();

            var normalizedSearch = searchText.Trim();
            // Codes and CUITs match only from the start, names anywhere; for "  Gomez " the
            // trimmed text gives SEARCH_PREFIX "Gomez%" and SEARCH_CONTAINS "%Gomez%".
            var parameters = new List<DbParameter>
            {
                DatabaseAccess.CreateParameterString("SEARCH_PREFIX", normalizedSearch + "%"),
                DatabaseAccess.CreateParameterString("SEARCH_CONTAINS", "%" + normalizedSearch + "%")
            };

            // Ranking puts code-prefix hits first (0), then CUIT-prefix hits (1), then names
            // starting with the text (2), then names merely containing it (3), with ties ordered
            // by name. For "20", a customer with code "20A" sorts before one whose CUIT starts
            // with "20", which sorts before one named "Ana 20". The row cap is applied to the
            // finished query by DatabaseManager.ApplyLimit.
            var sql = DatabaseManager.ApplyLimit(@"SELECT * FROM ENT_CLIENTE_POS
                        WHERE CLIE_CODIGO LIKE @SEARCH_PREFIX
                           OR CLIE_CUIT LIKE @SEARCH_PREFIX
                           OR CLIE_NOMBRE LIKE @SEARCH_CONTAINS
                        ORDER BY
                            CASE
                                WHEN CLIE_CODIGO LIKE @SEARCH_PREFIX THEN 0
                                WHEN CLIE_CUIT LIKE @SEARCH_PREFIX THEN 1
                                WHEN CLIE_NOMBRE LIKE @SEARCH_PREFIX THEN 2
                                ELSE 3
                            END,
                            CLIE_NOMBRE", limit);

            return DatabaseAccess.GetDataTable(
                sql,
                DatabaseManager.Instance.ConnectionString,
                context,
                parameters)
                .AsEnumerable()
                .Select(dr => GetFromDR(dr, context));
        }

        /// <summary>
        /// Highest CLIE_ID first, capped at limit rows.
        /// </summary>
        public static IEnumerable<ClienteModel> GetRecentInstances(IContext context, int limit = DefaultSearchLimit)
        {
            var sql = DatabaseManager.ApplyLimit(@"SELECT * FROM ENT_CLIENTE_POS
                        ORDER BY CLIE_ID DESC", limit);

            return DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context)
                .AsEnumerable()
                .Select(dr => GetFromDR(dr, context));
        }

        /// <summary>
        /// Maps one row to a fresh model; recursive stays at its default.
        /// </summary>
        static ClienteModel GetFromDR(DataRow dr, IContext context)
        {
            ClienteModel pCliente = new ClienteModel();
            LoadAndFillFromDR(pCliente, dr, context);
            return pCliente;
        }

        /// <summary>
        /// Each column read here must exist in the row or the DataRow indexer throws, which is why
        /// the feeding queries select * from ENT_CLIENTE_POS. Adding a column means editing this
        /// method, GetInsertUpdateParameters and both SQL builders.
        /// </summary>
        static ClienteModel LoadAndFillFromDR(ClienteModel pCliente, DataRow dr, IContext context, bool recursive = false)
        {
            pCliente.CLIE_NOMBRE = YUtils.UnboxFromDbString(dr["CLIE_NOMBRE"]);
            pCliente.id = YUtils.UnboxFromDbInt64(dr["CLIE_ID"]);
            pCliente.CLIE_CUIT = YUtils.UnboxFromDbString(dr["CLIE_CUIT"]);
            pCliente.CLIE_CP = YUtils.UnboxFromDbString(dr["CLIE_CP"]);
            pCliente.PAIS_ID_PAIS = YUtils.UnboxFromDbInt64(dr["PAIS_ID_PAIS"]);
            pCliente.PROV_ID_PROV = YUtils.UnboxFromDbInt64(dr["PROV_ID_PROV"]);
            pCliente.CLIE_LOCALIDAD = YUtils.UnboxFromDbString(dr["CLIE_LOCALIDAD"]);

            pCliente.CLIE_DOMICILIO = YUtils.UnboxFromDbString(dr["CLIE_DOMICILIO"]);
            pCliente.CLIE_TE1 = YUtils.UnboxFromDbString(dr["CLIE_TE1"]);
            pCliente.CLIE_MAIL = YUtils.UnboxFromDbString(dr["CLIE_MAIL"]);

            pCliente.TIDD_ID_TIDD = YUtils.UnboxFromDbInt64(dr["TIDD_ID_TIDD"]);

            pCliente.COIV_ID_COIV = YUtils.UnboxFromDbInt64(dr["COIV_ID_COIV"]);
            pCliente.CLIE_CODIGO = YUtils.UnboxFromDbString(dr["CLIE_CODIGO"]);
            pCliente.DESCUENTO = YUtils.UnboxFromDbDecimal(dr["DESCUENTO"]);

            pCliente.COVE_ID_COVE = YUtils.UnboxFromDbInt64(dr["COVE_ID_COVE"]);

            // Percepciones is rebuilt from scratch on every load.
            pCliente.Percepciones = new List<Percepcion>();

            // For a tax entry X the rate is read from column CLIE_ALIC_PER_X.
            foreach (var impuesto in Percepcion.impuestos)
            {
                var alicuota = YUtils.UnboxFromDbDecimal(dr["CLIE_ALIC_PER_" + impuesto]);

                // Null and 0 rates are both left out, so a tax at 0 is absent from the list and
                // GetInsertUpdateParameters will write it back as NULL.
                if (alicuota.HasValue && alicuota.Value != 0m)
                {
                    var p = new Percepcion();
                    p.Impuesto = impuesto;
                    p.Alicuota = alicuota.Value;

                    pCliente.Percepciones.Add(p);
                }
            }


            return pCliente;
        }

        /// <summary>
        /// Interface entry point; the cast throws InvalidCastException for anything that is not a
        /// ClienteModel.
        /// </summary>
        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            SaveInstance((ClienteModel)instance, context, forceInsert);
        }

        /// <summary>
        /// Builds the insert statement once and one parameter list per model, then hands both to
        /// DatabaseAccess.ExecuteMultivaluedSQL together. The loop casts each item, so a
        /// non-ClienteModel element throws before anything is sent.
        /// </summary>
        public void MasiveInserts(IEnumerable<IInstance> ms, IContext context)
        {


            var sql = GetInsertSQL();


            var pms = new List<List<DbParameter>>();

            foreach (ClienteModel m in ms)
            {
                pms.Add(GetInsertUpdateParameters(m));
            }

            DatabaseAccess.ExecuteMultivaluedSQL(sql, pms, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Same shape as MasiveInserts but with the UPDATE statement, whose rows are matched on
        /// each model's id.
        /// </summary>
        public void MasiveUpdates(IEnumerable<IInstance> ms, IContext context)
        {
            var sql = GetUpdateSQL();


            var pms = new List<List<DbParameter>>();

            foreach (ClienteModel m in ms)
            {
                pms.Add(GetInsertUpdateParameters(m));
            }

            DatabaseAccess.ExecuteMultivaluedSQL(sql, pms, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Always runs the UPDATE, unlike SaveInstance, and writes no log entry; a model whose id
        /// has no row changes nothing.
        /// </summary>
        public static void UpdateInstance(ClienteModel c, IContext context)
        {
            var sql = GetUpdateSQL();


            var pms = new List<List<DbParameter>>();


            pms.Add(GetInsertUpdateParameters(c));


            DatabaseAccess.ExecuteMultivaluedSQL(sql, pms, DatabaseManager.Instance.ConnectionString, context);
        }
        /// <summary>
        /// Chooses INSERT when the model has no id or forceInsert is set, otherwise UPDATE; only
        /// the update path writes a log entry with the model serialized to JSON.
        /// </summary>
        public static void SaveInstance(ClienteModel m, IContext context, bool forceInsert = false)
        {
            string sql;
            // Both branches bind this same list, since the two statements share placeholder names.
            List<DbParameter> parameters = GetInsertUpdateParameters(m);

            if (!m.id.HasValue | forceInsert)
            {
                sql = GetInsertSQL();
            }
            else
            {
                sql = GetUpdateSQL();
                PosLogEntry.WriteToLog("Modicando Cliente: " + JSonUtils.SerializeObject(m, false), 0, context);
            }

            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);

        }

        /// <summary>
        /// Builds the parameter list shared by every write statement; each name must match a
        /// placeholder in GetInsertSQL and GetUpdateSQL.
        /// </summary>
        private static List<DbParameter> GetInsertUpdateParameters(ClienteModel m)
        {
            var parameters = new List<DbParameter>();

            parameters.Add(DatabaseAccess.CreateParameterString("@Nombre", m.CLIE_NOMBRE));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_CUIT", m.CLIE_CUIT));
            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_DOMICILIO", m.CLIE_DOMICILIO));
            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_TE1", m.CLIE_TE1));
            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_MAIL", m.CLIE_MAIL));
            parameters.Add(DatabaseAccess.CreateParameterLong("@TIDD_ID_TIDD", m.TIDD_ID_TIDD));

            parameters.Add(DatabaseAccess.CreateParameterLong("@PAIS_ID_PAIS", m.PAIS_ID_PAIS));
            parameters.Add(DatabaseAccess.CreateParameterLong("@PROV_ID_PROV", m.PROV_ID_PROV));
            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_CP", m.CLIE_CP));
            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_LOCALIDAD", m.CLIE_LOCALIDAD));

            parameters.Add(DatabaseAccess.CreateParameterLong("@COIV_ID_COIV", m.COIV_ID_COIV));

            parameters.Add(DatabaseAccess.CreateParameterLong("@COVE_ID_COVE", m.COVE_ID_COVE));

            parameters.Add(DatabaseAccess.CreateParameterString("@CLIE_CODIGO", m.CLIE_CODIGO));
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DESCUENTO", m.DESCUENTO));

            // One parameter per entry of Percepcion.impuestos, the same list the SQL builders use
            // for columns, so the set matches even when the model lacks a tax.
            foreach (var impuesto in Percepcion.impuestos)
            {
                decimal? alicuota = null;
                // Percepciones must not be null here or Where throws; if the list holds the same
                // tax twice, only the first rate is written.
                var perception = m.Percepciones.Where(p => p.Impuesto == impuesto).FirstOrDefault();

                if (perception != null)
                {
                    alicuota = perception.Alicuota;
                }

                // A tax missing from Percepciones binds NULL, clearing that column.
                parameters.Add(DatabaseAccess.CreateParameterDecimal("@CLIE_ALIC_PER_" + impuesto, alicuota));
            }


            return parameters;
        }


        static string GetUpdateSQL()
        {
            return @"UPDATE ENT_CLIENTE_POS SET
                         CLIE_NOMBRE = @Nombre,
                         CLIE_CUIT = @CLIE_CUIT,
                         CLIE_DOMICILIO= @CLIE_DOMICILIO,
                         CLIE_TE1 = @CLIE_TE1,
                         CLIE_MAIL = @CLIE_MAIL,
                         TIDD_ID_TIDD = @TIDD_ID_TIDD,
                         PROV_ID_PROV=@PROV_ID_PROV,
                         PAIS_ID_PAIS=@PAIS_ID_PAIS,
                         CLIE_CP=@CLIE_CP,
                         CLIE_LOCALIDAD=@CLIE_LOCALIDAD,
                         COIV_ID_COIV=@COIV_ID_COIV,
                         CLIE_CODIGO=@CLIE_CODIGO,
                         DESCUENTO=@DESCUENTO,
                         COVE_ID_COVE=@COVE_ID_COVE," + String.Join(",", Percepcion.impuestos.Select(i => "CLIE_ALIC_PER_" + i + "=@CLIE_ALIC_PER_" + i)) + " WHERE CLIE_ID = @Id";
        }
        /// <summary>
        /// The column list and the VALUES list are both built from Percepcion.impuestos in the same
        /// order, keeping each column paired with its placeholder. As written, INSERT OR REPLACE
        /// replaces a row with the same key instead of failing, and the text passes through
        /// DatabaseManager.AddaptToDbEngine before use.
        /// </summary>
        static string GetInsertSQL()
        {
            return DatabaseManager.AddaptToDbEngine(@"INSERT OR REPLACE INTO ENT_CLIENTE_POS (
                      CLIE_ID,
                      CLIE_NOMBRE,
                      CLIE_CUIT,
                      CLIE_DOMICILIO,
                      CLIE_TE1,
                      CLIE_MAIL,
                      TIDD_ID_TIDD,
                      PROV_ID_PROV,
                      PAIS_ID_PAIS,
                      CLIE_CP,
                      CLIE_LOCALIDAD,
                      COIV_ID_COIV,
                      CLIE_CODIGO,
                      DESCUENTO,
                      COVE_ID_COVE," + String.Join(",", Percepcion.impuestos.Select(i => "CLIE_ALIC_PER_" + i)) + @") VALUES (
                      @Id,
                      @Nombre,
                      @CLIE_CUIT,
                      @CLIE_DOMICILIO,
                      @CLIE_TE1,
                      @CLIE_MAIL,
                      @TIDD_ID_TIDD,
                      @PROV_ID_PROV,
                      @PAIS_ID_PAIS,
                      @CLIE_CP,
                      @CLIE_LOCALIDAD,
                      @COIV_ID_COIV,
                      @CLIE_CODIGO,
                      @DESCUENTO,
                      @COVE_ID_COVE," + String.Join(",", Percepcion.impuestos.Select(i => "@CLIE_ALIC_PER_" + i)) + @"); ");
        }


        /// <summary>
        /// Largest stored CLIE_ID; MAX yields NULL on an empty table, and 0 is the value handed to
        /// YUtils.IsNull for that case.
        /// </summary>
        public long GetMaxLocalId(IContext context)
        {
            return YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(CLIE_ID) FROM ENT_CLIENTE_POS", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }


        /// <summary>
        /// Looks up by CLIE_ID through the static GetInstances; recursive is not used.
        /// </summary>
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            List<DbParameter> pms = new List<DbParameter>();

            pms.Add(DatabaseAccess.CreateParameterLong("ID", id));

            IEnumerable<ClienteModel> c = GetInstances(context, "CLIE_ID=@ID", pms);

            // Returns null when no row matches, otherwise the first mapped row.
            if (c.Count() == 0)
            {
                return null;
            }

            return c.First();

        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {

            throw new NotImplementedException("RepCliente.GetInstance(InstanceKey)");
        }

        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {

            throw new NotImplementedException("RepCliente.GetInstances(filter)");
        }

        public IInstance GetEmptyInstance()
        {
            return new ClienteModel();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Deletes by the instance's id only; no other field of the instance is read.
        /// </summary>
        public void DeleteInstance(IContext context, IInstance instance)
        {
            var parameters = new List<DbParameter> { DatabaseAccess.CreateParameterLong("@Id", instance.id) };
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_CLIENTE_POS WHERE CLIE_ID = @Id", parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Expects a JSON array of customers and yields ClienteModel objects.
        /// </summary>
        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            return JSonUtils.DeserializeObject<IEnumerable<ClienteModel>>(res);
        }

        /// <summary>
        /// The filter is appended verbatim after WHERE and takes no parameters, so it must be
        /// self-contained SQL. COUNT always returns one row, which is why .Value is read without a
        /// check.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            var filterSql = "SELECT COUNT(1) FROM ENT_CLIENTE_POS ";
            if (!string.IsNullOrEmpty(filter))
            {
                filterSql += " WHERE " + filter;
            }
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(filterSql, null, DatabaseManager.Instance.ConnectionString, context)).Value;


        }

        /// <summary>
        /// Removes every customer row.
        /// </summary>
        public void DeleteAll(IContext context)
        {
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_CLIENTE_POS", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
