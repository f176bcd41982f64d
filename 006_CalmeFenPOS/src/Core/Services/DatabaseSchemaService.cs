/*
 * Brings the local database schema in line with table definitions stored as JSON resources.
 * EnsureSchema walks a fixed list of table names and calls CheckTableOrCreate for each. That
 * method loads the "<name>.json" resource adapted to the current database engine, then creates the
 * table from the "createtable.sql" template when it is missing, or otherwise adds each column that
 * a probe query fails to find. Every statement runs on the connection string of
 * DatabaseManager.Instance, so that instance must be set up first.
 */
using System;
using CalmeFen.Interfaces;
using CalmeFen.Libs;

namespace CalmeFen.POS.Core.Services
{
    public static class DatabaseSchemaService
    {
        public static bool ExistsTable(IContext context, string name)
        {
            // Probes with a query that can match no rows (WHERE 1=0), so only the table's
            // existence is tested. Any failure, not just a missing table, is logged and reported
            // as false.
            try
            {
                DatabaseAccess.GetDataTable("SELECT * FROM " + name + " WHERE 1=0",
                                            DatabaseManager.Instance.ConnectionString,
                                            context);
                return true;
            }
            catch (Exception ex)
            {
                Log.wl("[ExistsTable] " + name + ": " + ex.Message, 0, context, false);
                return false;
            }
        }

        public static bool CheckTableOrCreate(IContext context, string name)
        {
            bool addedOneColumn = false;

            Log.wl("[CheckTableOrCreate] tableName=" + name, 0, context, false);
            // The table name used from here on comes from the JSON definition, which may differ
            // from the resource name passed in.
            CalmeFen.POS.Model.Table tableParameter = JSonUtils.DeserializeObject<CalmeFen.POS.Model.Table>(DatabaseManager.AddaptToDbEngine(ResourceUtils.GetString(name + ".json")));
            if (!ExistsTable(context, tableParameter.name))
            {
                Log.wl("[CheckTableOrCreate] Table " + tableParameter.name + " not found, creating...", 0, context, false);
                DatabaseAccess.ExecuteSQL(TemplateUtils.Evaluate(ResourceUtils.GetString("createtable.sql"), tableParameter, context),
                                          null,
                                          DatabaseManager.Instance.ConnectionString,
                                          context);
                Log.wl("[CheckTableOrCreate] Table " + tableParameter.name + " created successfully", 0, context, false);
            }
            else
            {
                // Each column is probed the same way, and a failing probe leads to an ALTER TABLE
                // ADD COLUMN built from the column's properties text. An error from the ALTER
                // itself is not caught and ends the whole check.
                foreach (CalmeFen.POS.Model.Column iField in tableParameter.columns)
                {
                    string sql = "SELECT " + iField.name + " FROM " + tableParameter.name + " WHERE 1=0";

                    try
                    {
                        DatabaseAccess.ExecuteSQL(sql, null, DatabaseManager.Instance.ConnectionString, context);
                    }
                    catch (Exception ex)
                    {
                        Log.wl("[CheckTableOrCreate] Column " + iField.name + " not found in " + tableParameter.name + ", adding: " + ex.Message, 0, context, false);
                        sql = DatabaseManager.AddaptToDbEngine("ALTER TABLE " + tableParameter.name + " ADD COLUMN " + iField.name + " " + iField.properties);
                        DatabaseAccess.ExecuteSQL(sql, null, DatabaseManager.Instance.ConnectionString, context);
                        addedOneColumn = true;
                    }
                }
            }

            // Returns true only when a column was added to an existing table; creating a new table
            // returns false.
            return addedOneColumn;
        }

        /// <summary>
        /// Returns the tables that were given missing columns; the sync brings those in full.
        /// </summary>
        public static System.Collections.Generic.IList<string> EnsureSchema(IContext context)
        {
            var changed = new System.Collections.Generic.List<string>();
            // Tables are checked one at a time in this order, and the result lists only the names
            // whose tables gained columns.
            foreach (string name in new System.Collections.Generic.List<string> {
                "CLIENTE_POS",
                "STOCK",
                "UBICACION_STOCK",
                "CIERRE_DE_CAJA",
                "NRO_POR_PTO_DE_VENTA",
                "ORDEN_DE_VENTA",
                "TARJETA_CON_CARGA",
                "MATERIAL",
                "OV_NUMERO",
                "SUBGRUPO_MATERIAL",
                "GRUPO_MATERIAL",
                "TIPO_DE_DOCUMENTO",
                "CONCEPTO_DE_COBRO_EL",
                "TIPODEFACTURA",
                "BANCO",
                "MONEDA",
                "UBICACION_POR_SUCURS",
                "DESCUENTOS_Y_RECARGO",
                "DESCUENTOS_RECARGOS_",
                "ESCALAMIENTO_DE_DESC",
                "REGISTRO_MOVIMIENTO_CAJA",
                "CAJA",
                "DEPOSITO_O_RETIRO",
                "PAIS",
                "PROVINCIA",
                "CONDICION_IVA",
                "CONDICION_VENTA",
                "FACTURA_SEGUN_CONDIC",
                "PUNTO_VENTA",
                "POS_LOG_ENTRY",
                "VENDEDORES_HABITUALE"
                    })
            {
                if (CheckTableOrCreate(context, name))
                    changed.Add(name);
            }
            return changed;
        }
    }
}
