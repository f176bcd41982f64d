/*
 * Reads and writes rows of the ENT_STOCK table, which holds a quantity per material (MATE_ID_MATE)
 * and location (CEDI_ID_CEDI), and runs the stock queries that join it to materials and to the
 * locations of a branch listed in ENT_UBICACION_POR_SUCURS. Query results come back as DataTables
 * and are mapped to Stock objects by GetFromDR, to Material objects in SearchArticlesWithStock, or
 * to StockUbicacion lists by MapStockUbicacion. Single saves and the bulk
 * MasiveInserts/MasiveUpdates all build their parameters with GetInsertUpdateParameters, so the
 * insert and update statements must keep using the same parameter names. Instance members use the
 * context given to the constructor or passed per call, while most queries are static and take the
 * context explicitly. Six repository interface members throw NotSupportedException.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using CalmeFen.POS.Model;
using CalmeFen.Libs;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Repository
{
    /// <summary>
    /// Implements both the generic repository contract and the bulk-write contract; only part of
    /// the generic contract is backed by real queries.
    /// </summary>
    public class RepStock : IRepository, IRepositoryMasive
    {
        /// <summary>
        /// Set only by the constructor that takes a context; after the parameterless constructor it
        /// stays null, and the instance GetInstances and the two-argument SaveInstance pass that
        /// null on.
        /// </summary>
        private IContext context;
        public RepStock()
        {
        }

        public RepStock(IContext context) : this()
        {
            this.context = context;
        }

        public IEnumerable<Stock> GetInstances(string filter)
        {
            return GetInstances(context, filter);
        }

        /// <summary>
        /// The filter is raw SQL text placed after WHERE; null or empty returns every row, and a
        /// filter such as "MATE_ID_MATE = 5" gives "SELECT * FROM ENT_Stock  WHERE MATE_ID_MATE =
        /// 5".
        /// </summary>
        public static IEnumerable<Stock> GetInstances(IContext context, string filter)
        {
            var sql = "SELECT * FROM ENT_Stock ";
            if (!string.IsNullOrEmpty(filter))
                sql += " WHERE " + filter;
            var dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
            // The DataTable is already filled here, but Select is lazy: each row is turned into a
            // Stock only when the result is enumerated, and again on every new enumeration.
            return dt.AsEnumerable().Select(dr => GetFromDR((DataRow)dr, context));
        }

        public static Stock GetFromDR(DataRow dr, IContext context)
        {

            Stock oStock = new Stock();

            LoadAndFillFromDR(oStock, dr, context, false);

            return oStock;
        }

        /// <summary>
        /// Copies the nine stock columns into the given object and returns that same object;
        /// STOC_ID goes to id. The row must contain every one of these columns, otherwise the
        /// DataRow indexer throws, so only queries selecting all of them can be mapped here.
        /// </summary>
        public static Stock LoadAndFillFromDR(Stock pStock, DataRow dr, IContext context, bool recursive = false)
        {
            pStock.STOC_CODIGO = YUtils.UnboxFromDbString(dr["STOC_CODIGO"]);
            pStock.CEDI_ID_CEDI = YUtils.UnboxFromDbInt64(dr["CEDI_ID_CEDI"]);
            pStock.STOC_CANTIDAD = YUtils.UnboxFromDbDecimal(dr["STOC_CANTIDAD"]);
            pStock.STOC_FACTIBILIDAD_PRODUCC = YUtils.UnboxFromDbDecimal(dr["STOC_FACTIBILIDAD_PRODUCC"]);
            pStock.MATE_ID_MATE = YUtils.UnboxFromDbInt64(dr["MATE_ID_MATE"]);
            pStock.id = YUtils.UnboxFromDbInt64(dr["STOC_ID"]);
            pStock.STOC_UBICACION_NOMBRE = YUtils.UnboxFromDbString(dr["STOC_UBICACION_NOMBRE"]);
            pStock.STOC_RESERVA = YUtils.UnboxFromDbString(dr["STOC_RESERVA"]);
            pStock.STOC_BAJA = YUtils.UnboxFromDbString(dr["STOC_BAJA"]);

            return pStock;
        }

        /// <summary>
        /// The cast means any IInstance that is not a Stock throws InvalidCastException; the stored
        /// context is used.
        /// </summary>
        public void SaveInstance(IInstance instance, bool forceInsert = false)
        {
            SaveInstance((Stock)instance, context, forceInsert);
        }
        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            SaveInstance((Stock)instance, context, forceInsert);
        }

        /// <summary>
        /// Builds one parameter list per Stock and runs the same insert text once per list through
        /// ExecuteMultivaluedSQL. The text is written as INSERT OR REPLACE, so a row whose STOC_ID
        /// already exists is replaced rather than rejected. Elements that are not Stock throw on
        /// the foreach cast.
        /// </summary>
        public void MasiveInserts(IEnumerable<IInstance> ms, IContext context)
        {
            var sql_insert = GetInsertSQL();
            var all_values = new List<List<DbParameter>>();
            foreach (Stock m in ms)
            {
                all_values.Add(GetInsertUpdateParameters(m));
            }
            DatabaseAccess.ExecuteMultivaluedSQL(sql_insert, all_values, DatabaseManager.Instance.ConnectionString, context);
        }
        /// <summary>
        /// Same shape as MasiveInserts but with the update text, so each object changes the row
        /// whose STOC_ID equals its id; the variable name sql_insert holds the update statement
        /// here.
        /// </summary>
        public void MasiveUpdates(IEnumerable<IInstance> ms, IContext context)
        {
            var sql_insert = GetUpdateSQL();
            var all_values = new List<List<DbParameter>>();
            foreach (Stock m in ms)
            {
                all_values.Add(GetInsertUpdateParameters(m));
            }
            DatabaseAccess.ExecuteMultivaluedSQL(sql_insert, all_values, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Chooses between insert and update from the id: id null gives the insert; id 7 with
        /// forceInsert false gives the update limited to STOC_ID 7; id 7 with forceInsert true
        /// inserts or replaces row 7.
        /// </summary>
        public static void SaveInstance(Stock m, IContext context, bool forceInsert = false)
        {
            string sql;
            var args = GetInsertUpdateParameters(m);

            if (!m.id.HasValue | forceInsert)
            {

                sql = GetInsertSQL();
            }
            else
            {
                sql = GetUpdateSQL();
                // Only updates are logged, with material, location and quantity, and the log
                // happens before the statement runs, so a failing update still leaves this line.
                Log.wl(string.Format("[RepStock.UpdateStock] materialId={0}, warehouseId={1}, quantity={2}", m.MATE_ID_MATE, m.CEDI_ID_CEDI, m.STOC_CANTIDAD), context: context);
            }
            DatabaseAccess.ExecuteSQL(sql, args, DatabaseManager.Instance.ConnectionString, context);

        }

        private static List<DbParameter> GetInsertUpdateParameters(Stock m)
        {
            return new List<DbParameter> {DatabaseAccess.CreateParameterString("@STOC_CODIGO", m.STOC_CODIGO), DatabaseAccess.CreateParameterLong("@CEDI_ID_CEDI", m.CEDI_ID_CEDI), DatabaseAccess.CreateParameterDecimal("@STOC_CANTIDAD", m.STOC_CANTIDAD), DatabaseAccess.CreateParameterDecimal("@STOC_FACTIBILIDAD_PRODUCC", m.STOC_FACTIBILIDAD_PRODUCC), DatabaseAccess.CreateParameterString("@STOC_UBICACION_NOMBRE", m.STOC_UBICACION_NOMBRE), DatabaseAccess.CreateParameterLong("@MATE_ID_MATE", m.MATE_ID_MATE), DatabaseAccess.CreateParameterLong("@Id", m.id), DatabaseAccess.CreateParameterString("@STOC_RESERVA", m.STOC_RESERVA), DatabaseAccess.CreateParameterString("@STOC_BAJA", m.STOC_BAJA) };
        }

        private static string GetInsertSQL()
        {
            return DatabaseManager.AddaptToDbEngine(@"INSERT OR REPLACE INTO ENT_STOCK (
                      STOC_ID,
                      STOC_CODIGO,
                      CEDI_ID_CEDI,
                      STOC_CANTIDAD,
                      STOC_FACTIBILIDAD_PRODUCC,
                      STOC_UBICACION_NOMBRE,
                      MATE_ID_MATE,
                      STOC_RESERVA,
                      STOC_BAJA
                      ) VALUES (
                      @Id,
                      @STOC_CODIGO, 
                      @CEDI_ID_CEDI,
                      @STOC_CANTIDAD,
                      @STOC_FACTIBILIDAD_PRODUCC,
                      @STOC_UBICACION_NOMBRE,
                      @MATE_ID_MATE,
                      @STOC_RESERVA,
                      @STOC_BAJA
                      );");
        }

        /// <summary>
        /// Returned unchanged, without AddaptToDbEngine. Every column except STOC_ID is overwritten
        /// with the object's current values, so a property left unset replaces whatever the row
        /// held.
        /// </summary>
        private static string GetUpdateSQL()
        {
            return @"UPDATE ENT_STOCK SET

                         STOC_CODIGO = @STOC_CODIGO,
                         CEDI_ID_CEDI = @CEDI_ID_CEDI,
                         STOC_CANTIDAD = @STOC_CANTIDAD,
                         STOC_FACTIBILIDAD_PRODUCC = @STOC_FACTIBILIDAD_PRODUCC,
                         STOC_UBICACION_NOMBRE = @STOC_UBICACION_NOMBRE,
                         MATE_ID_MATE = @MATE_ID_MATE,
                         STOC_RESERVA = @STOC_RESERVA,
                         STOC_BAJA = @STOC_BAJA
                      WHERE STOC_ID = @Id";
        }

        /// <summary>
        /// IFNULL turns the MAX of an empty table into 0, and IsNull falls back to 0 again if
        /// unboxing yields null: an empty table gives 0, a highest STOC_ID of 42 gives 42.
        /// </summary>
        public long GetMaxLocalId(IContext context)
        {
            return
                (long)
                    YUtils.IsNull(
                        YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(DatabaseManager.AddaptToDbEngine("SELECT IFNULL(MAX(STOC_ID),0) FROM ENT_STOCK"), null,
                            DatabaseManager.Instance.ConnectionString, context)), 0);
        }

        /// <summary>
        /// Returns one row per material with its stock summed across every location of the branch,
        /// paged from offset 0 up to limit. With incluirStockCero the stock join is LEFT, so
        /// materials without stock rows appear with STOCK 0; without it the join is INNER and
        /// HAVING keeps only positive totals. Only materials with a final price and not marked
        /// MATE_NO_SE_INCLUYE are listed.
        /// </summary>
        public static DataTable GetAllStockInSucursal(long sucursalId, bool incluirStockCero, string[] words, int limit, IContext context)
        {
            // MATE_AGRUPACION joins group and subgroup descriptions with a slash, using empty text
            // when either is missing: group "A" with no subgroup gives "A/".
            var columns = @"MATE_ID, MATE_CODIGO_DE_BARRA, MARC_ID_MARC,IFNULL(GM.GRMA_DESCRIPCION, '')||'/'||IFNULL(SM.SUMA_DESCRIPCION, '') as MATE_AGRUPACION
                          , MATE_NOMBRE, MATE_PROV_CODIGO, MATE_COD_PROV_2, MATE_PRECIO_DE_VENTA, PAPL_PRECIO_FINAL, PAPL_PRECIO_TACHADO, SUM( IFNULL(S.STOC_CANTIDAD,0)) AS STOCK
                          , IFNULL(S.STOC_FACTIBILIDAD_PRODUCC,0) AS STOC_FACTIBILIDAD_PRODUCC
                          , SUMA_ID_SUMA,GRMA_ID_GRMA,ALIV_ID_ALIV,MATE_ES_GENERICO,MATE_NO_SE_INCLUYE,IMPUESTO_INTERNO, ID_UNIVERSAL";
            // The stock join only admits rows whose location belongs to the branch; the branch id
            // is a long written into the SQL text rather than passed as a parameter.
            var fromPart = @" ENT_MATERIAL M LEFT JOIN ENT_GRUPO_MATERIAL GM ON GM.GRMA_ID = M.GRMA_ID_GRMA " +
                           @" LEFT JOIN ENT_SUBGRUPO_MATERIAL SM ON SM.SUMA_ID = M.SUMA_ID_SUMA " +
                           (incluirStockCero ? " LEFT " : " INNER ")+@" JOIN ENT_STOCK S ON S.MATE_ID_MATE = M.MATE_ID AND S.CEDI_ID_CEDI IN " +
                           " (SELECT CEDI_ID_CEDI FROM ENT_UBICACION_POR_SUCURS US WHERE US.SUCU_ID_SUCU = " + sucursalId.ToString()+")";
            var filterPart = @" PAPL_PRECIO_FINAL IS NOT NULL AND (MATE_NO_SE_INCLUYE = 'N' OR MATE_NO_SE_INCLUYE IS NULL)";
            // Filter per inputwords of user
            var inputValues = new List<DbParameter>();
            // Each non-empty word adds its own AND clause, so every word must match one of the
            // listed columns. Parameters are named by the word's index, so a blank word leaves a
            // gap: words "coca", "", "cola" produce w0 and w2.
            for (int j = 0; j < words.Length; j++)
            {
                var filterWord = words[j].Trim();
                if (!string.IsNullOrEmpty(filterWord))
                {
                    filterPart +=
                        " AND (MATE_NOMBRE like @w" + j.ToString() + @" OR MARC_ID_MARC LIKE @w" + j.ToString() + 
                        @" OR MATE_CODIGO_DE_BARRA LIKE @w" + j.ToString() + @" OR GM.GRMA_DESCRIPCION LIKE @w" + j.ToString() + @" OR SM.SUMA_DESCRIPCION LIKE @w" + j.ToString() + @")";
                    // The word is wrapped in percent signs, so LIKE matches it anywhere: "cola"
                    // becomes "%cola%".
                    inputValues.Add(DatabaseAccess.CreateParameterString("w" + j.ToString(), "%" + filterWord + "%"));
                }
            }

            // STOC_FACTIBILIDAD_PRODUCC is part of the grouping, so stock rows of one material
            // whose values in that column differ are not merged into one row.
            var agruping = @" GROUP BY MATE_ID, MATE_CODIGO_DE_BARRA, " +
                          @" MATE_PROV_CODIGO, MATE_NOMBRE, MATE_PRECIO_DE_VENTA ,PAPL_PRECIO_FINAL" +
                          @",SUMA_ID_SUMA,GRMA_ID_GRMA,ALIV_ID_ALIV, MARC_ID_MARC" +
                          @",MATE_COD_PROV_2,MATE_ES_GENERICO,MATE_NO_SE_INCLUYE,IMPUESTO_INTERNO,GRMA_DESCRIPCION,SUMA_DESCRIPCION,PAPL_PRECIO_TACHADO" +
                          @", STOC_FACTIBILIDAD_PRODUCC, ID_UNIVERSAL";
            if (!incluirStockCero)
            {
                // Filters on the summed quantity, so a material with +5 at one location and -5 at
                // another is dropped.
                agruping += " HAVING SUM(S.STOC_CANTIDAD) >0 ";
            }

            return DatabaseAccess.GetPaginatedDataTable(DatabaseManager.AddaptToDbEngine(columns), fromPart, filterPart, "",
                  agruping, 0, limit,
                  inputValues, DatabaseManager.Instance.ConnectionString, context);
        }
        /// <summary>
        /// Like GetAllStockInSucursal but without grouping: one row per matching stock row, STOCK
        /// is that row's own quantity, words are matched only against name, brand and barcode, and
        /// the positive-stock test is applied per row in WHERE. The result is the DataTable from
        /// GetPaginatedDataTable, typed as object.
        /// </summary>
        public static object GetAllStockInSucursalFast(long sucursalId, bool incluirStockCero, string[] words, int limit, IContext context)
        {
            var columns =
                @"MATE_ID, MATE_CODIGO_DE_BARRA, MARC_ID_MARC,IFNULL(GM.GRMA_DESCRIPCION, '')||'/'||IFNULL(SM.SUMA_DESCRIPCION, '') as MATE_AGRUPACION, MATE_NOMBRE,  MATE_PROV_CODIGO" +
                @", MATE_PRECIO_DE_VENTA, PAPL_PRECIO_FINAL, PAPL_PRECIO_TACHADO, IFNULL(S.STOC_CANTIDAD,0) AS STOCK," +
                @" IFNULL(S.STOC_FACTIBILIDAD_PRODUCC,0) AS STOC_FACTIBILIDAD_PRODUCC, SUMA_ID_SUMA,GRMA_ID_GRMA,ALIV_ID_ALIV,MATE_ES_GENERICO,MATE_NO_SE_INCLUYE,IMPUESTO_INTERNO, ID_UNIVERSAL";
            var fromPart = @" ENT_MATERIAL M " +
                           @" LEFT JOIN ENT_GRUPO_MATERIAL GM ON GM.GRMA_ID = M.GRMA_ID_GRMA " +
                           @" LEFT JOIN ENT_SUBGRUPO_MATERIAL SM ON SM.SUMA_ID = M.SUMA_ID_SUMA " +
                           (incluirStockCero ? " LEFT " : " INNER ") +
                           @" JOIN ENT_STOCK S ON S.MATE_ID_MATE = M.MATE_ID AND S.CEDI_ID_CEDI IN " +
                           @" (SELECT CEDI_ID_CEDI FROM ENT_UBICACION_POR_SUCURS US WHERE US.SUCU_ID_SUCU = " + sucursalId.ToString() + ")";
            var filterPart =
                @" PAPL_PRECIO_FINAL IS NOT NULL AND (MATE_NO_SE_INCLUYE = 'N' OR MATE_NO_SE_INCLUYE IS NULL)";
            // Filter per inputwords of user
            var inputValues = new List<DbParameter>();
            for (int j = 0; j < words.Length; j++)
            {
                var filterWord = words[j].Trim();
                if (!string.IsNullOrEmpty(filterWord))
                {
                    filterPart +=
                        " AND (MATE_NOMBRE like @w" + j.ToString() + @" OR MARC_ID_MARC LIKE @w" + j.ToString() +
                        @" OR MATE_CODIGO_DE_BARRA LIKE @w" + j.ToString() + @")";
                    inputValues.Add(DatabaseAccess.CreateParameterString("w" + j.ToString(), "%" + filterWord + "%"));
                }
            }
            if (!incluirStockCero)
            {
                filterPart += " AND S.STOC_CANTIDAD >0 ";
            }

            return DatabaseAccess.GetPaginatedDataTable(DatabaseManager.AddaptToDbEngine(columns), fromPart, filterPart, "",
                  "", 0, limit,
                  inputValues, DatabaseManager.Instance.ConnectionString, context);
        }
        /// <summary>
        /// These generic lookups and the following members that throw are not available for stock;
        /// callers must use the static queries instead.
        /// </summary>
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new System.NotSupportedException();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new System.NotSupportedException();
        }

        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Gives generic callers a blank Stock with no id, which SaveInstance would insert.
        /// </summary>
        public IInstance GetEmptyInstance()
        {
            return new Stock();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new System.NotSupportedException();
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            throw new System.NotSupportedException();
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Expects a JSON array of stock objects and returns them as IInstance items.
        /// </summary>
        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            return JSonUtils.DeserializeObject<IEnumerable<Stock>>(res);
        }

        /// <summary>
        /// Lists stock held at locations outside the branch for one material, skipping reserved
        /// rows, written-off rows and the two named locations; a null reserve or write-off flag
        /// counts as 'N'. STOC_ID is part of the grouping, so the sums only merge rows that share
        /// every grouped column.
        /// </summary>
        public static object GetDetailedStockOutsideSucursal(long sucursalId, long mateId, IContext context)
        {
            var ins = new List<DbParameter>();
            ins.Add(DatabaseAccess.CreateParameterLong("SUCUID", sucursalId));
            ins.Add(DatabaseAccess.CreateParameterLong("MATEID", mateId));
            return
                DatabaseAccess.GetDataTable(
                    DatabaseManager.AddaptToDbEngine(
                        @"SELECT S.STOC_UBICACION_NOMBRE, SUM( IFNULL(S.STOC_CANTIDAD,0)) AS STOC_CANTIDAD, " +
                        @" SUM(IFNULL(S.STOC_FACTIBILIDAD_PRODUCC,0)) AS STOC_FACTIBILIDAD_PRODUCC" +
                        @", S.CEDI_ID_CEDI, S.STOC_CODIGO, S.STOC_ID, S.MATE_ID_MATE, S.STOC_RESERVA, S.STOC_BAJA " +
                        @" FROM ENT_STOCK S " +
                        @" WHERE S.CEDI_ID_CEDI NOT IN" +
                        @"(SELECT US.CEDI_ID_CEDI FROM ENT_UBICACION_POR_SUCURS US WHERE US.SUCU_ID_SUCU = @SUCUID)" +
                        @" AND (S.STOC_RESERVA='N' OR S.STOC_RESERVA IS NULL)" +
                        @" AND (S.STOC_BAJA='N' OR S.STOC_BAJA IS NULL)" +
                        @" AND(S.STOC_UBICACION_NOMBRE NOT IN ('Diferencia de Stock','En Tránsito'))" +
                        @" AND S.MATE_ID_MATE = @MATEID " +
                        @" GROUP BY STOC_UBICACION_NOMBRE, S.CEDI_ID_CEDI, S.STOC_CODIGO, S.STOC_ID, S.MATE_ID_MATE, S.STOC_RESERVA, S.STOC_BAJA "),
                    DatabaseManager.Instance.ConnectionString, context, ins);
        }
        /// <summary>
        /// Splits the search text on single spaces; null becomes one empty word, which adds no
        /// filter, and repeated spaces give empty words that are skipped. Each grouped row is
        /// mapped by RepMaterial.GetFromDR and then given its summed stock and grouping text.
        /// </summary>
        public static List<Material> SearchArticlesWithStock(long sucursalId, string searchText, bool incluirStockCero, int limit, IContext context)
        {
            var words = (searchText ?? string.Empty).Split(' ');
            var dtUbica = GetAllStockInSucursal(sucursalId, incluirStockCero, words, limit, context);
            var materiales = new List<Material>();
            foreach (DataRow drMaterial in dtUbica.Rows)
            {
                var materiale = RepMaterial.GetFromDR(drMaterial, context);
                // The Contains checks keep the mapping from throwing when the table lacks a
                // column; a missing STOCK column is unboxed from null.
                materiale.Stock = YUtils.UnboxFromDbDecimal(dtUbica.Columns.Contains("STOCK") ? drMaterial["STOCK"] : null);
                materiale.MATE_AGRUPACION = dtUbica.Columns.Contains("MATE_AGRUPACION") ?
                    YUtils.UnboxFromDbString(drMaterial["MATE_AGRUPACION"]) : null;
                materiales.Add(materiale);
            }
            return materiales;
        }

        /// <summary>
        /// Detailed stock of one material at the branch's own locations, largest quantity first.
        /// </summary>
        public static List<StockUbicacion> GetStockDetalleEnSucursal(long sucursalId, long mateId, IContext context)
        {
            var dt = GetDetailedStockInSucursal(sucursalId, mateId, context);
            return MapStockUbicacion(dt);
        }

        public static List<StockUbicacion> GetStockDetalleFueraSucursal(long sucursalId, long mateId, IContext context)
        {
            // The as cast yields null if the query result is not a DataTable, and
            // MapStockUbicacion then returns an empty list.
            var dt = GetDetailedStockOutsideSucursal(sucursalId, mateId, context) as DataTable;
            return MapStockUbicacion(dt);
        }

        /// <summary>
        /// Keeps only the location name and quantity of each row; a null quantity becomes 0, and a
        /// null table gives an empty list.
        /// </summary>
        private static List<StockUbicacion> MapStockUbicacion(DataTable dt)
        {
            List<StockUbicacion> lista = new List<StockUbicacion>();

            if (dt == null)
                return lista;

            foreach (DataRow dr in dt.Rows)
            {
                var u = new StockUbicacion
                {
                    Ubicacion = YUtils.UnboxFromDbString(dr["STOC_UBICACION_NOMBRE"]),
                    Cantidad = (decimal)YUtils.IsNull(YUtils.UnboxFromDbDecimal(dr["STOC_CANTIDAD"]), 0m),
                };

                lista.Add(u);
            }

            return lista;
        }

        /// <summary>
        /// Unlike the outside-branch query, this one excludes no reserved, written-off or named
        /// locations, and it orders by the summed quantity, largest first.
        /// </summary>
        public static DataTable GetDetailedStockInSucursal(long sucursalId, long mateId, IContext context)
        {
            var ins = new List<DbParameter>();
            ins.Add(DatabaseAccess.CreateParameterLong("SUCUID", sucursalId));
            ins.Add(DatabaseAccess.CreateParameterLong("MATEID", mateId));
            return
                DatabaseAccess.GetDataTable(
                    DatabaseManager.AddaptToDbEngine(
                        @" SELECT S.STOC_UBICACION_NOMBRE, SUM( IFNULL(S.STOC_CANTIDAD,0)) AS  STOC_CANTIDAD, " +
                        @" SUM(IFNULL(S.STOC_FACTIBILIDAD_PRODUCC,0)) AS STOC_FACTIBILIDAD_PRODUCC," +
                        @" S.CEDI_ID_CEDI, S.STOC_CODIGO, S.STOC_ID, S.MATE_ID_MATE, S.STOC_RESERVA, S.STOC_BAJA " +
                        @" FROM ENT_STOCK S " +
                        @" INNER JOIN ENT_UBICACION_POR_SUCURS US ON S.CEDI_ID_CEDI = US.CEDI_ID_CEDI " +
                        @" WHERE US.SUCU_ID_SUCU = @SUCUID" +
                        @" AND S.MATE_ID_MATE = @MATEID " +
                        @" GROUP BY STOC_UBICACION_NOMBRE, S.CEDI_ID_CEDI, S.STOC_CODIGO, S.STOC_ID, S.MATE_ID_MATE, S.STOC_RESERVA, S.STOC_BAJA " +
                        @"   ORDER BY STOC_CANTIDAD DESC"),
                    DatabaseManager.Instance.ConnectionString, context, ins);
        }

        /// <summary>
        /// Looks at one location only; returns null when the material has no stock row there and
        /// maps only the first row when the grouping yields several.
        /// </summary>
        public static Stock GetStockAtUbicacionByMateId(long ubicacionId, long mateId, IContext context)
        {
            var ins = new List<DbParameter>();
            ins.Add(DatabaseAccess.CreateParameterLong("CEDIID", ubicacionId));
            ins.Add(DatabaseAccess.CreateParameterLong("MATEID", mateId));
            var dt =
                DatabaseAccess.GetDataTable(
                    DatabaseManager.AddaptToDbEngine(
                        @" SELECT S.STOC_UBICACION_NOMBRE, SUM( IFNULL(S.STOC_CANTIDAD,0)) AS  STOC_CANTIDAD, " +
                        @" SUM(IFNULL(S.STOC_FACTIBILIDAD_PRODUCC,0)) AS STOC_FACTIBILIDAD_PRODUCC," +
                        @" S.CEDI_ID_CEDI, S.STOC_CODIGO, S.STOC_ID, S.MATE_ID_MATE, S.STOC_RESERVA, S.STOC_BAJA " +
                        @" FROM ENT_STOCK S " +
                        @" WHERE S.CEDI_ID_CEDI = @CEDIID" +
                        @" AND S.MATE_ID_MATE = @MATEID " +
                        @" GROUP BY STOC_UBICACION_NOMBRE, S.CEDI_ID_CEDI, S.STOC_CODIGO, S.STOC_ID, S.MATE_ID_MATE, S.STOC_RESERVA, S.STOC_BAJA   "),
                    DatabaseManager.Instance.ConnectionString, context, ins);
            if (dt.Rows.Count == 0)
                return null;
            else
                return GetFromDR(dt.Rows[0], context);
        }

        /// <summary>
        /// Adds quantity and STOC_FACTIBILIDAD_PRODUCC across the branch's locations, each null
        /// counted as 0: rows (5, 2) and (3, null) give 5 + 3 + 2 + 0 = 10. With no matching rows
        /// the sums are null and the outer IFNULL returns 0.
        /// </summary>
        public static decimal GetStockInSucursalByMateId(long sucursalId, long mateId, IContext context)
        {
            var ins = new List<DbParameter>();
            ins.Add(DatabaseAccess.CreateParameterLong("SUCUID", sucursalId));
            ins.Add(DatabaseAccess.CreateParameterLong("MATEID", mateId));
            var dt =
                DatabaseAccess.GetDataTable(
                    DatabaseManager.AddaptToDbEngine(
                        @" SELECT IFNULL(SUM( IFNULL(S.STOC_CANTIDAD,0)) + SUM(IFNULL(S.STOC_FACTIBILIDAD_PRODUCC,0)),0) AS QUANTITY" +
                        @" FROM ENT_STOCK S " +
                        @" INNER JOIN ENT_UBICACION_POR_SUCURS US ON S.CEDI_ID_CEDI = US.CEDI_ID_CEDI " +
                        @" WHERE US.SUCU_ID_SUCU = @SUCUID" +
                        @" AND S.MATE_ID_MATE = @MATEID "),
                    DatabaseManager.Instance.ConnectionString, context, ins);
            if (dt.Rows.Count > 0)
                return YUtils.UnboxFromDbDecimal(dt.Rows[0]["QUANTITY"]).Value;
            else
                return 0;
        }

        /// <summary>
        /// Uses the same raw WHERE text as GetInstances; COUNT returns a single row even when
        /// nothing matches, giving 0.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            var sql = "SELECT COUNT(1) FROM ENT_STOCK ";
            if (!string.IsNullOrEmpty(filter))
                sql += " WHERE " + filter;
            var res = YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context));
            return res.Value;
        }

        /// <summary>
        /// Removes every stock row unconditionally, through the given context.
        /// </summary>
        public void DeleteAll(IContext context)
        {
            var sql = "DELETE FROM ENT_STOCK";
            DatabaseAccess.ExecuteSQL(sql, null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
