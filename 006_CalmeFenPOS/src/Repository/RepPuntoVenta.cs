/*
 * Maps rows of ENT_PUNTO_VENTA to PuntoVenta objects and back. The static GetInstances selects
 * rows, optionally filtered by raw WHERE text, and builds each object through GetFromDR and
 * LoadAndFillFromDR; GetInstance(long) reuses it with a PUVE_ID condition. SaveInstance builds the
 * parameters itself and runs an INSERT or UPDATE depending on whether the object already has an
 * id. The PUVE_ELECTRONICO flag is stored as a one-character string and converted by YUtils
 * helpers in both directions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;

    namespace CalmeFen.POS.Repository
    {
       public class RepPuntoVenta : IRepository
        {
            /// <summary>
            /// filter is SQL text appended after WHERE, such as "SUCU_ID_SUCU = 2", and a null or
            /// empty filter returns every row.
            /// </summary>
            public static IEnumerable<PuntoVenta> GetInstances(IContext context, string filter )
            {
                string sql = "SELECT * FROM ENT_PUNTO_VENTA ";
                if(!string.IsNullOrEmpty(filter))
                {
                 sql = sql + " WHERE " + filter;
                }
                DataTable dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
         
                // Rows are fetched once, but each enumeration of the returned sequence constructs
                // new PuntoVenta objects.
                return dt.AsEnumerable().Select(dr => GetFromDR(dr, context));
            }
            static PuntoVenta GetFromDR(DataRow dr, IContext context)
            {
                PuntoVenta pPuntoVenta = new PuntoVenta();
             
                LoadAndFillFromDR(pPuntoVenta, dr, context);
           
                return pPuntoVenta;
            }
            /// <summary>
            /// String columns go through UnboxFromDbString and numeric ones through
            /// UnboxFromDbInt64, so every numeric field, including the id, may end up null.
            /// </summary>
            static PuntoVenta LoadAndFillFromDR(PuntoVenta pPuntoVenta, DataRow dr, IContext context, bool recursive = false)
            {
         
                     pPuntoVenta.PUVE_NOMBRE = YUtils.UnboxFromDbString(dr["PUVE_NOMBRE"]);
                     pPuntoVenta.PUVE_DOMICILIO = YUtils.UnboxFromDbString(dr["PUVE_DOMICILIO"]);
                     pPuntoVenta.PUVE_TELEFONO = YUtils.UnboxFromDbString(dr["PUVE_TELEFONO"]);
                     pPuntoVenta.PUVE_OBSERVACIONES = YUtils.UnboxFromDbString(dr["PUVE_OBSERVACIONES"]);
                     pPuntoVenta.PUVE_NUMERO = YUtils.UnboxFromDbInt64(dr["PUVE_NUMERO"]);
                     pPuntoVenta.SUCU_ID_SUCU = YUtils.UnboxFromDbInt64(dr["SUCU_ID_SUCU"]);
                     pPuntoVenta.CUCO_ID_VENT = YUtils.UnboxFromDbInt64(dr["CUCO_ID_VENT"]);
                     pPuntoVenta.PUVE_ID_PUNTO_VENTA_REMIT = YUtils.UnboxFromDbInt64(dr["PUVE_ID_PUNTO_VENTA_REMIT"]);
                     pPuntoVenta.PUVE_ULTIMO_NUMERO_REMITO = YUtils.UnboxFromDbInt64(dr["PUVE_ULTIMO_NUMERO_REMITO"]);
                     pPuntoVenta.id = YUtils.UnboxFromDbInt64(dr["PUVE_ID"]);
                     // The flag column is read as text and converted by String2Bool. IsNull
                     // substitutes false when no value results, so a NULL column reads as false.
                     pPuntoVenta.PUVE_ELECTRONICO = YUtils.IsNull(YUtils.String2Bool(YUtils.UnboxFromDbString(dr["PUVE_ELECTRONICO"])), false);
                return pPuntoVenta;
            }
            /// <summary>
            /// Unlike the other repositories here, this method builds its SQL directly instead of
            /// forwarding to a static overload.
            /// </summary>
            public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
            {
                PuntoVenta m = (PuntoVenta)instance;
                string sql;
                List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
         
                    parameters.Add(DatabaseAccess.CreateParameterString("@PUVE_NOMBRE", m.PUVE_NOMBRE));
                    parameters.Add(DatabaseAccess.CreateParameterString("@PUVE_DOMICILIO", m.PUVE_DOMICILIO));
                    parameters.Add(DatabaseAccess.CreateParameterString("@PUVE_TELEFONO", m.PUVE_TELEFONO));
                    parameters.Add(DatabaseAccess.CreateParameterString("@PUVE_OBSERVACIONES", m.PUVE_OBSERVACIONES));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@PUVE_NUMERO", m.PUVE_NUMERO));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@SUCU_ID_SUCU", m.SUCU_ID_SUCU));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@CUCO_ID_VENT", m.CUCO_ID_VENT));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@PUVE_ID_PUNTO_VENTA_REMIT", m.PUVE_ID_PUNTO_VENTA_REMIT));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@PUVE_ULTIMO_NUMERO_REMITO", m.PUVE_ULTIMO_NUMERO_REMITO));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
                    // Bool2Char turns the flag into a single character, and ToString makes it the
                    // string that LoadAndFillFromDR later reads back through String2Bool.
                    parameters.Add(DatabaseAccess.CreateParameterString("@PUVE_ELECTRONICO", YUtils.Bool2Char(m.PUVE_ELECTRONICO).ToString()));
                    // Inserts when the object has no id or forceInsert is true, otherwise updates.
                    // For example, id 5 with forceInsert false updates the row with PUVE_ID 5, and
                    // id 5 with forceInsert true inserts a new row with PUVE_ID 5.
                    if (!m.id.HasValue | forceInsert)
                    {


                        sql =
                @"INSERT INTO ENT_PUNTO_VENTA (
                      PUVE_ID,
                      PUVE_NOMBRE,
                      PUVE_DOMICILIO,
                      PUVE_TELEFONO,
                      PUVE_OBSERVACIONES,
                      PUVE_NUMERO,
                      SUCU_ID_SUCU,
                      CUCO_ID_VENT,
                      PUVE_ULTIMO_NUMERO_REMITO,
                      PUVE_ELECTRONICO,
                      PUVE_ID_PUNTO_VENTA_REMIT
                      ) VALUES (
                      @Id,
                      @PUVE_NOMBRE,
                      @PUVE_DOMICILIO,
                      @PUVE_TELEFONO,
                      @PUVE_OBSERVACIONES,
                      @PUVE_NUMERO,
                      @SUCU_ID_SUCU,
                      @CUCO_ID_VENT,
                      @PUVE_ULTIMO_NUMERO_REMITO,
                      @PUVE_ELECTRONICO,
                      @PUVE_ID_PUNTO_VENTA_REMIT
                      );";
            }
                    else
                    {
                        // The UPDATE rewrites every stored column except PUVE_ID, which only
                        // selects the row to change.
                        sql =
                        @"UPDATE ENT_PUNTO_VENTA SET

                      PUVE_NOMBRE=@PUVE_NOMBRE,
                      PUVE_DOMICILIO=@PUVE_DOMICILIO,
                      PUVE_TELEFONO=@PUVE_TELEFONO,
                      PUVE_NUMERO=@PUVE_NUMERO,
                      PUVE_OBSERVACIONES=@PUVE_OBSERVACIONES, 
                      SUCU_ID_SUCU=@SUCU_ID_SUCU,
                      CUCO_ID_VENT=@CUCO_ID_VENT,
                      PUVE_ULTIMO_NUMERO_REMITO=@PUVE_ULTIMO_NUMERO_REMITO,
                      PUVE_ELECTRONICO=@PUVE_ELECTRONICO,
                      PUVE_ID_PUNTO_VENTA_REMIT=@PUVE_ID_PUNTO_VENTA_REMIT

                      WHERE PUVE_ID = @Id";
                }
                
                DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
  
            }


            public long GetMaxLocalId(IContext context)
            {
                // Gives 0 when MAX(PUVE_ID) unboxes to no value, as on an empty table.
                return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(PUVE_ID) FROM ENT_PUNTO_VENTA", null, DatabaseManager.Instance.ConnectionString, context)) ?? 0;
            }



            public IInstance GetInstance(IContext context, long id, bool recursive = false)
            {
                // The two-argument call binds to the static GetInstances, because C# prefers an
                // overload that needs no omitted optional argument. For example, id 12 builds the
                // filter PUVE_ID=12, and FirstOrDefault returns null when no row matches.
                return GetInstances(context, "PUVE_ID=" + id.ToString()).FirstOrDefault();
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
                return new PuntoVenta();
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
                // Expects a JSON array of PuntoVenta objects and returns it as IInstance values.
                return JSonUtils.DeserializeObject<IEnumerable<PuntoVenta>>(res);
            }

            public long GetInstancesCount(IContext context, string filter)
            {
                string sql = "SELECT COUNT(1) FROM ENT_PUNTO_VENTA ";
                if (!string.IsNullOrEmpty(filter))
                {
                    sql = sql + " WHERE " + filter;
                }
                // COUNT(1) always produces a value, so .Value is safe to read. The filter is
                // appended after WHERE exactly as in GetInstances.
                return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
            }

            public void DeleteAll(IContext context)
            {
                // Removes every point-of-sale row in a single statement.
                DatabaseAccess.ExecuteSQL("DELETE FROM ENT_PUNTO_VENTA", null, DatabaseManager.Instance.ConnectionString, context);
            }


        }
}
