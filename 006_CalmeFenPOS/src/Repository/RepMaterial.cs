/*
 * Reads and writes ENT_MATERIAL rows as Material objects for the IRepository and IRepositoryMasive
 * contracts. Every read builds SQL, fetches a DataTable through DatabaseAccess and maps each
 * DataRow with GetFromDR, which hands the row to LoadAndFillFromDR. Every write takes its values
 * from GetInsertUpdateParameters. That one parameter set is matched by name to the insert, update
 * and update-or-insert statements, so the single-row save and both bulk operations bind the same
 * fields. The overloads that take a context argument use that argument; only GetInstance(long)
 * relies on the context given to the constructor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class RepMaterial : IRepository, IRepositoryMasive
    {
        /// <summary>
        /// Read only by GetInstance(long); it stays null when the parameterless constructor is
        /// used.
        /// </summary>
        IContext context;
        public RepMaterial() { }

        public RepMaterial(IContext context)
        {
            this.context = context;
        }

        /// <summary>
        /// The query runs when this method is called, but rows become Material objects only as the
        /// caller enumerates the result. The filter is appended verbatim after WHERE, so it must be
        /// valid SQL over ENT_MATERIAL columns; a null or empty filter returns every row.
        /// </summary>
        public static IEnumerable<Material> GetInstances(IContext context, string filter)
        {
            var strSQL = "SELECT * FROM ENT_MATERIAL";
            if (!string.IsNullOrEmpty(filter))
                strSQL += " WHERE " + filter;

            return DatabaseAccess.GetDataTable(strSQL, DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        /// <summary>
        /// Finds materials whose provider code or barcode starts with the trimmed text, or whose
        /// name contains it, and passes the limit to DatabaseManager.ApplyLimit. Blank or
        /// whitespace-only text returns an empty sequence without querying the database.
        /// </summary>
        public static IEnumerable<Material> SearchInstances(IContext context, string searchText, int limit = 50)
        {
            if (string.IsNullOrWhiteSpace(searchText))
                return Enumerable.Empty<Material>();

            // Trimming before adding wildcards keeps stray spaces out of the pattern: "  7790 "
            // becomes the prefix "7790%" and the contains pattern "%7790%".
            var normalized = searchText.Trim();
            var prefix = normalized + "%";
            var contains = "%" + normalized + "%";

            var parameters = new List<DbParameter>
            {
                DatabaseAccess.CreateParameterString("SEARCH_PREFIX", prefix),
                DatabaseAccess.CreateParameterString("SEARCH_CONTAINS", contains)
            };

            // Rows are ranked by the first test that matches: provider-code prefix 0, barcode
            // prefix 1, name prefix 2, and otherwise 3 (the name contains the text only in the
            // middle). Ties are then sorted by name. For the search "caf", a row with provider
            // code "caf01" sorts before one named "cafe con leche", which sorts before one named
            // "descafeinado".
            var strSQL = @"SELECT * FROM ENT_MATERIAL
                        WHERE MATE_PROV_CODIGO LIKE @SEARCH_PREFIX
                           OR MATE_CODIGO_DE_BARRA LIKE @SEARCH_PREFIX
                           OR MATE_NOMBRE LIKE @SEARCH_CONTAINS
                        ORDER BY
                            CASE
                                WHEN MATE_PROV_CODIGO LIKE @SEARCH_PREFIX THEN 0
                                WHEN MATE_CODIGO_DE_BARRA LIKE @SEARCH_PREFIX THEN 1
                                WHEN MATE_NOMBRE LIKE @SEARCH_PREFIX THEN 2
                                ELSE 3
                            END,
                            MATE_NOMBRE";
            strSQL = DatabaseManager.ApplyLimit(strSQL, limit);

            return DatabaseAccess.GetDataTable(strSQL, DatabaseManager.Instance.ConnectionString, context, parameters)
                .AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        /// <summary>
        /// Interface form of GetInstances: recursive is ignored and each Material is returned as an
        /// IInstance.
        /// </summary>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            return GetInstances(context, filter).Cast<IInstance>();
        }

        public IInstance GetEmptyInstance()
        {
            return new Material();
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            // Looks up the id through the filter path and returns null when no row has that id.
            return GetInstances(context, "MATE_ID = " + id).FirstOrDefault();
        }

        public Material GetInstance(long id)
        {
            // Uses the constructor's context and casts the result back to Material, so an unknown
            // id yields null.
            return (Material)GetInstance(context, id);
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Creates a new Material and fills it from a single row; the context is passed along, but
        /// the mapping does not read it.
        /// </summary>
        public static Material GetFromDR(DataRow dr, IContext context)
        {
            Material material = new Material();

            LoadAndFillFromDR(material, dr, context);

            return material;
        }

        /// <summary>
        /// Columns read directly by name must be in the row's table, or the DataRow indexer throws.
        /// MATE_PRECIO_DE_VENT2, PAPL_PRECIO_FINAL2, MATE_ES_GENERICO, MATE_NO_SE_INCLUYE,
        /// ID_UNIVERSAL and CEDI_ID_CEDI are first checked with Columns.Contains and unboxed from
        /// null when absent, so narrower result sets still map.
        /// </summary>
        private static Material LoadAndFillFromDR(Material m, DataRow dr, IContext context, bool recursive = false)
        {
            m.id = YUtils.UnboxFromDbInt64(dr["MATE_ID"]);
            m.MATE_NOMBRE = YUtils.UnboxFromDbString(dr["MATE_NOMBRE"]);
            m.MATE_CODIGO_DE_BARRA = YUtils.UnboxFromDbString(dr["MATE_CODIGO_DE_BARRA"]);
            m.MATE_PROV_CODIGO = YUtils.UnboxFromDbString(dr["MATE_PROV_CODIGO"]);
            m.MATE_COD_PROV_2 = YUtils.UnboxFromDbString(dr["MATE_COD_PROV_2"]);
            m.MARC_ID_MARC = YUtils.UnboxFromDbString(dr["MARC_ID_MARC"]);
            m.MATE_PRECIO_DE_VENTA = YUtils.UnboxFromDbDecimal(dr["MATE_PRECIO_DE_VENTA"]);
            m.MATE_PRECIO_DE_VENT2 = YUtils.UnboxFromDbDecimal(dr.Table.Columns.Contains("MATE_PRECIO_DE_VENT2") ? dr["MATE_PRECIO_DE_VENT2"] : null);
            m.PAPL_PRECIO_FINAL = YUtils.UnboxFromDbDecimal(dr["PAPL_PRECIO_FINAL"]);
            m.PAPL_PRECIO_FINAL2 = YUtils.UnboxFromDbDecimal(dr.Table.Columns.Contains("PAPL_PRECIO_FINAL2") ? dr["PAPL_PRECIO_FINAL2"] : null);
            m.PAPL_PRECIO_TACHADO = YUtils.UnboxFromDbDecimal(dr["PAPL_PRECIO_TACHADO"]);
            // The tax percentage comes from the ALIV_ID_ALIV column, and GetInsertUpdateParameters
            // writes it back to that same column.
            m.PorcentajeIVA = YUtils.UnboxFromDbDecimal(dr["ALIV_ID_ALIV"]);
            m.IMPUESTO_INTERNO = YUtils.UnboxFromDbDecimal(dr["IMPUESTO_INTERNO"]);
            m.SUMA_ID_SUMA = YUtils.UnboxFromDbInt64(dr["SUMA_ID_SUMA"]);
            m.GRMA_ID_GRMA = YUtils.UnboxFromDbInt64(dr["GRMA_ID_GRMA"]);
            m.MATE_ES_GENERICO_SERIALIZE = YUtils.UnboxFromDbString(dr.Table.Columns.Contains("MATE_ES_GENERICO") ? dr["MATE_ES_GENERICO"] : null);
            m.MATE_NO_SE_INCLUYE_SERIALIZE = YUtils.UnboxFromDbString(dr.Table.Columns.Contains("MATE_NO_SE_INCLUYE") ? dr["MATE_NO_SE_INCLUYE"] : null);
            m.IdUniversal = YUtils.UnboxFromDbString(dr.Table.Columns.Contains("ID_UNIVERSAL") ? dr["ID_UNIVERSAL"] : null);
            m.CEDI_ID_CEDI = YUtils.UnboxFromDbInt64(dr.Table.Columns.Contains("CEDI_ID_CEDI") ? dr["CEDI_ID_CEDI"] : null);

            return m;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            SaveInstance((Material)instance, context, forceInsert);
        }

        /// <summary>
        /// With no id, or with forceInsert, the row goes straight to the insert statement.
        /// Otherwise the update runs first; if it changes zero rows, the same parameters are reused
        /// for the insert. Example: a Material with id 42 that is not yet stored gets 0 from the
        /// update and is then inserted with MATE_ID 42.
        /// </summary>
        public static void SaveInstance(Material m, IContext context, bool forceInsert = false)
        {
            List<DbParameter> parms = GetInsertUpdateParameters(m);

            if (!m.id.HasValue || forceInsert)
            {
                DatabaseAccess.ExecuteSQL(GetInsertSQL(), parms, DatabaseManager.Instance.ConnectionString, context);
                return;
            }

            var Affected = DatabaseAccess.ExecuteSQL(GetUpdateSQL(), parms, DatabaseManager.Instance.ConnectionString, context);
            if (Affected == 0)
            {
                DatabaseAccess.ExecuteSQL(GetInsertSQL(), parms, DatabaseManager.Instance.ConnectionString, context);
            }
        }

        /// <summary>
        /// Each @ name here must match a placeholder in GetInsertSQL, GetUpdateSQL and
        /// GetUpdateOrInsertMissingSQL. Each of those statements uses all of these parameters, so a
        /// column added here must be added to all three.
        /// </summary>
        private static List<DbParameter> GetInsertUpdateParameters(Material m)
        {
            return new List<DbParameter>
            {
                DatabaseAccess.CreateParameterString("@MATE_NOMBRE", m.MATE_NOMBRE),
                DatabaseAccess.CreateParameterString("@MATE_CODIGO_DE_BARRA", m.MATE_CODIGO_DE_BARRA),
                DatabaseAccess.CreateParameterString("@MATE_PROV_CODIGO", m.MATE_PROV_CODIGO),
                DatabaseAccess.CreateParameterString("@MATE_COD_PROV_2", m.MATE_COD_PROV_2),
                DatabaseAccess.CreateParameterString("@MARC_ID_MARC", m.MARC_ID_MARC),
                DatabaseAccess.CreateParameterDecimal("@MATE_PRECIO_DE_VENTA", m.MATE_PRECIO_DE_VENTA),
                DatabaseAccess.CreateParameterDecimal("@MATE_PRECIO_DE_VENT2", m.MATE_PRECIO_DE_VENT2),
                DatabaseAccess.CreateParameterDecimal("@PAPL_PRECIO_FINAL", m.PAPL_PRECIO_FINAL),
                DatabaseAccess.CreateParameterDecimal("@PAPL_PRECIO_FINAL2", m.PAPL_PRECIO_FINAL2),
                DatabaseAccess.CreateParameterDecimal("@PAPL_PRECIO_TACHADO", m.PAPL_PRECIO_TACHADO),
                DatabaseAccess.CreateParameterDecimal("@ALIV_ID_ALIV", m.PorcentajeIVA),
                DatabaseAccess.CreateParameterDecimal("@IMPUESTO_INTERNO", m.IMPUESTO_INTERNO),
                DatabaseAccess.CreateParameterLong("@SUMA_ID_SUMA", m.SUMA_ID_SUMA),
                DatabaseAccess.CreateParameterLong("@GRMA_ID_GRMA", m.GRMA_ID_GRMA),
                DatabaseAccess.CreateParameterString("@MATE_ES_GENERICO", m.MATE_ES_GENERICO_SERIALIZE),
                DatabaseAccess.CreateParameterString("@MATE_NO_SE_INCLUYE", m.MATE_NO_SE_INCLUYE_SERIALIZE),
                DatabaseAccess.CreateParameterString("@ID_UNIVERSAL", m.IdUniversal),
                DatabaseAccess.CreateParameterLong("@MATE_ID", m.id)
            };
        }

        /// <summary>
        /// In SQLite syntax, INSERT OR REPLACE replaces a row that conflicts on a unique key
        /// instead of failing. The text passes through DatabaseManager.AddaptToDbEngine before it
        /// is used.
        /// </summary>
        private static string GetInsertSQL()
        {
            return DatabaseManager.AddaptToDbEngine(@"INSERT OR REPLACE INTO ENT_MATERIAL (
                      MATE_ID,
                      MATE_NOMBRE,
                      MATE_CODIGO_DE_BARRA,
                      MATE_PROV_CODIGO,
                      MATE_COD_PROV_2,
                      MARC_ID_MARC,
                      MATE_PRECIO_DE_VENTA,
                      MATE_PRECIO_DE_VENT2,
                      PAPL_PRECIO_FINAL,
                      PAPL_PRECIO_FINAL2,
                      PAPL_PRECIO_TACHADO,
                      ALIV_ID_ALIV,
                      IMPUESTO_INTERNO,
                      SUMA_ID_SUMA,
                      GRMA_ID_GRMA,
                      MATE_ES_GENERICO,
                      MATE_NO_SE_INCLUYE,
                      ID_UNIVERSAL
                      ) VALUES (
                      @MATE_ID,
                      @MATE_NOMBRE,
                      @MATE_CODIGO_DE_BARRA,
                      @MATE_PROV_CODIGO,
                      @MATE_COD_PROV_2,
                      @MARC_ID_MARC,
                      @MATE_PRECIO_DE_VENTA,
                      @MATE_PRECIO_DE_VENT2,
                      @PAPL_PRECIO_FINAL,
                      @PAPL_PRECIO_FINAL2,
                      @PAPL_PRECIO_TACHADO,
                      @ALIV_ID_ALIV,
                      @IMPUESTO_INTERNO,
                      @SUMA_ID_SUMA,
                      @GRMA_ID_GRMA,
                      @MATE_ES_GENERICO,
                      @MATE_NO_SE_INCLUYE,
                      @ID_UNIVERSAL
                      );");
        }

        /// <summary>
        /// Matches on MATE_ID. It is returned without AddaptToDbEngine: SaveInstance runs it as
        /// written, and GetUpdateOrInsertMissingSQL adapts it only as part of its combined text.
        /// </summary>
        private static string GetUpdateSQL()
        {
            return @"UPDATE ENT_MATERIAL SET
                      MATE_NOMBRE = @MATE_NOMBRE,
                      MATE_CODIGO_DE_BARRA = @MATE_CODIGO_DE_BARRA,
                      MATE_PROV_CODIGO = @MATE_PROV_CODIGO,
                      MATE_COD_PROV_2 = @MATE_COD_PROV_2,
                      MARC_ID_MARC = @MARC_ID_MARC,
                      MATE_PRECIO_DE_VENTA = @MATE_PRECIO_DE_VENTA,
                      MATE_PRECIO_DE_VENT2 = @MATE_PRECIO_DE_VENT2,
                      PAPL_PRECIO_FINAL = @PAPL_PRECIO_FINAL,
                      PAPL_PRECIO_FINAL2 = @PAPL_PRECIO_FINAL2,
                      PAPL_PRECIO_TACHADO = @PAPL_PRECIO_TACHADO,
                      ALIV_ID_ALIV = @ALIV_ID_ALIV,
                      IMPUESTO_INTERNO = @IMPUESTO_INTERNO,
                      SUMA_ID_SUMA = @SUMA_ID_SUMA,
                      GRMA_ID_GRMA = @GRMA_ID_GRMA,
                      MATE_ES_GENERICO = @MATE_ES_GENERICO,
                      MATE_NO_SE_INCLUYE = @MATE_NO_SE_INCLUYE,
                      ID_UNIVERSAL = @ID_UNIVERSAL
                      WHERE MATE_ID = @MATE_ID";
        }

        /// <summary>
        /// Two statements run with one parameter set: the update changes the row if MATE_ID exists,
        /// and then INSERT ... SELECT ... WHERE NOT EXISTS adds the row only when no row has that
        /// id. For an existing id 7, the update hits one row and the insert selects nothing; for a
        /// new id 8, the update hits none and the insert adds the row.
        /// </summary>
        private static string GetUpdateOrInsertMissingSQL()
        {
            return DatabaseManager.AddaptToDbEngine(GetUpdateSQL() + @";
                      INSERT OR REPLACE INTO ENT_MATERIAL (
                      MATE_ID,
                      MATE_NOMBRE,
                      MATE_CODIGO_DE_BARRA,
                      MATE_PROV_CODIGO,
                      MATE_COD_PROV_2,
                      MARC_ID_MARC,
                      MATE_PRECIO_DE_VENTA,
                      MATE_PRECIO_DE_VENT2,
                      PAPL_PRECIO_FINAL,
                      PAPL_PRECIO_FINAL2,
                      PAPL_PRECIO_TACHADO,
                      ALIV_ID_ALIV,
                      IMPUESTO_INTERNO,
                      SUMA_ID_SUMA,
                      GRMA_ID_GRMA,
                      MATE_ES_GENERICO,
                      MATE_NO_SE_INCLUYE,
                      ID_UNIVERSAL
                      )
                      SELECT
                      @MATE_ID,
                      @MATE_NOMBRE,
                      @MATE_CODIGO_DE_BARRA,
                      @MATE_PROV_CODIGO,
                      @MATE_COD_PROV_2,
                      @MARC_ID_MARC,
                      @MATE_PRECIO_DE_VENTA,
                      @MATE_PRECIO_DE_VENT2,
                      @PAPL_PRECIO_FINAL,
                      @PAPL_PRECIO_FINAL2,
                      @PAPL_PRECIO_TACHADO,
                      @ALIV_ID_ALIV,
                      @IMPUESTO_INTERNO,
                      @SUMA_ID_SUMA,
                      @GRMA_ID_GRMA,
                      @MATE_ES_GENERICO,
                      @MATE_NO_SE_INCLUYE,
                      @ID_UNIVERSAL
                      WHERE NOT EXISTS (
                          SELECT 1 FROM ENT_MATERIAL WHERE MATE_ID = @MATE_ID
                      );");
        }

        /// <summary>
        /// MAX over an empty table yields NULL; that result is passed to YUtils.IsNull with 0 as
        /// the fallback before the cast to long.
        /// </summary>
        public long GetMaxLocalId(IContext context)
        {
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(MATE_ID) FROM ENT_MATERIAL", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            // Deletes only the row whose MATE_ID equals the instance id; if no row has that id,
            // nothing is removed.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_MATERIAL WHERE MATE_ID = " + instance.id, null, DatabaseManager.Instance.ConnectionString, context);
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Parses a JSON array of Material objects and exposes them as IInstance items.
        /// </summary>
        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            return JSonUtils.DeserializeObject<IEnumerable<Material>>(res);
        }

        /// <summary>
        /// Uses the same verbatim filter rule as GetInstances; COUNT returns one value even when no
        /// rows match.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            string strSQL = "SELECT COUNT(1) FROM ENT_MATERIAL ";
            if (!string.IsNullOrEmpty(filter))
                strSQL += " WHERE " + filter;

            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(strSQL, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        public void DeleteAll(IContext context)
        {
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_MATERIAL", null, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Builds the insert text once and one parameter list per item, then hands both to
        /// DatabaseAccess.ExecuteMultivaluedSQL. Each item is cast to Material in the foreach, so
        /// any other IInstance type throws InvalidCastException.
        /// </summary>
        public void MasiveInserts(IEnumerable<IInstance> ms, IContext context)
        {
            var sql = GetInsertSQL();
            List<List<DbParameter>> _parameters = new List<List<DbParameter>>();

            foreach (Material m in ms)
            {
                _parameters.Add(GetInsertUpdateParameters(m));
            }

            DatabaseAccess.ExecuteMultivaluedSQL(sql, _parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Same shape as MasiveInserts, but with the update-or-insert text: items whose ids exist
        /// are updated and the others are inserted.
        /// </summary>
        public void MasiveUpdates(IEnumerable<IInstance> ms, IContext context)
        {
            var sql = GetUpdateOrInsertMissingSQL();
            List<List<DbParameter>> _parameters = new List<List<DbParameter>>();

            foreach (Material m in ms)
            {
                _parameters.Add(GetInsertUpdateParameters(m));
            }

            DatabaseAccess.ExecuteMultivaluedSQL(sql, _parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
        }

        /// <summary>
        /// Matches the barcode exactly, ignoring letter case under COLLATE NOCASE. A null or empty
        /// SKU returns null without a query. If several rows share the barcode, the first row of
        /// the table is used, and with no ORDER BY that choice is not fixed.
        /// </summary>
        public Material GetInstanceBySKU(IContext context, string sku)
        {
            if (string.IsNullOrEmpty(sku))
                return null;

            // Usamos '=' en lugar de 'LIKE' para evitar problemas con caracteres '%' o '_' in los codigos de barra
            var sql = DatabaseManager.AddaptToDbEngine("SELECT * FROM ENT_MATERIAL WHERE MATE_CODIGO_DE_BARRA = @SKU COLLATE NOCASE");
            var parms = new List<System.Data.Common.DbParameter> { DatabaseAccess.CreateParameterString("@SKU", sku) };

            var dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context, parms);
            if (dt.Rows.Count > 0)
            {
                return GetFromDR(dt.Rows[0], context);
            }
            return null;
        }

        /// <summary>
        /// Works like GetInstanceBySKU, but a row also matches when its ID_UNIVERSAL equals the
        /// text. If one row matches by barcode and another by universal id, which one comes first
        /// is not fixed.
        /// </summary>
        public Material GetInstanceBySKUorIdUniversal(IContext context, string sku)
        {
            if (string.IsNullOrEmpty(sku))
                return null;

            var sql = DatabaseManager.AddaptToDbEngine("SELECT * FROM ENT_MATERIAL WHERE MATE_CODIGO_DE_BARRA = @SKU COLLATE NOCASE OR (ID_UNIVERSAL IS NOT NULL AND ID_UNIVERSAL = @SKU COLLATE NOCASE)");
            var parms = new List<System.Data.Common.DbParameter> { DatabaseAccess.CreateParameterString("@SKU", sku) };

            var dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context, parms);
            if (dt.Rows.Count > 0)
            {
                return GetFromDR(dt.Rows[0], context);
            }
            return null;
        }
    }
}
