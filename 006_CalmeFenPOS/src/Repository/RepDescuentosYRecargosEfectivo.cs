/*
 * Reads and writes cash discount and surcharge settings in ENT_DESCUENTOS_Y_RECARGO, one row per
 * DYRE_ID holding a DYRE_PORCENTAJE decimal and a SUCU_ID_SUCU branch id. GetFromSucursal filters
 * by branch through the static GetInstances, which builds the SELECT, loads a DataTable and maps
 * each row lazily through GetFromDR and LoadAndFillFromDR. Saving picks INSERT or UPDATE from the
 * id and forceInsert and binds all three values as parameters. The context given to the
 * constructor serves only GetFromSucursal; the other methods use the context argument they
 * receive.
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
    /// <summary>
    /// Repositorio para Descuentos y recargos en efectivo.
    /// </summary>
    public class RepDescuentosYRecargosEfectivo : IRepository
    {
        /// <summary>
        /// Set once by the constructor and read only by GetFromSucursal.
        /// </summary>
        private IContext context;

        /// <summary>
        /// Crea el repositorio para Descuentos y recargos en efectivo con un contexto determinado.
        /// </summary>
        /// <param name="context">Contexto de la aplicación</param>
        public RepDescuentosYRecargosEfectivo(IContext context)
        {
            this.context = context;
        }
        /// <summary>
        /// Obtiene los Descuentos y recargos en efectivo con un filtro dado.
        /// </summary>
        /// <param name="context">Contexto a utilizar</param>
        /// <param name="filter">Filtro SQL</param>
        /// <returns>Colección de descuentos y recargos en efectivo</returns>
        public static IEnumerable<DescuentosYRecargosEfectivo> GetInstances(IContext context, string filter)
        {
            // The base text ends without a space, which works because the appended text starts
            // with " WHERE "; filter "SUCU_ID_SUCU =3" gives "SELECT * FROM
            // ENT_DESCUENTOS_Y_RECARGO WHERE SUCU_ID_SUCU =3".
            var strSql = "SELECT * FROM ENT_DESCUENTOS_Y_RECARGO";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // The DataTable is loaded here, and each row is turned into an object only as the
            // result is enumerated.
            return DatabaseAccess.GetDataTable(strSql,
                  DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }
        /// <summary>
        /// Obtiene el descuento y recargo en efectivo desde una sucursal dada.
        /// </summary>
        /// <param name="idSucursal">Id de la sucursal a buscar</param>
        /// <returns>Objeto descuentos y recargos en efectivo</returns>
        public DescuentosYRecargosEfectivo GetFromSucursal(long idSucursal)
        {
            // With idSucursal 12 the filter is "SUCU_ID_SUCU =12"; when several rows share that
            // branch only the first one the query returns is mapped, and the default value comes
            // back when none match.
            return GetInstances(context, "SUCU_ID_SUCU =" + idSucursal).FirstOrDefault();
        }

        private static DescuentosYRecargosEfectivo GetFromDR(DataRow dr, IContext context)
        {
            var e = new DescuentosYRecargosEfectivo();
            LoadAndFillFromDR(e, dr, context);
            return e;
        }
        private static DescuentosYRecargosEfectivo LoadAndFillFromDR(DescuentosYRecargosEfectivo pDescuentosYRecargosEfectivo, DataRow dr, IContext context, bool recursive = false)
        {
            // DYRE_PORCENTAJE is read as a decimal, SUCU_ID_SUCU and DYRE_ID as 64-bit integers,
            // and DYRE_ID becomes the id property.
            pDescuentosYRecargosEfectivo.DYRE_PORCENTAJE = YUtils.UnboxFromDbDecimal(dr["DYRE_PORCENTAJE"]);
            pDescuentosYRecargosEfectivo.SUCU_ID_SUCU = YUtils.UnboxFromDbInt64(dr["SUCU_ID_SUCU"]);
            pDescuentosYRecargosEfectivo.id = YUtils.UnboxFromDbInt64(dr["DYRE_ID"]);
            return pDescuentosYRecargosEfectivo;
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            // The cast throws InvalidCastException when the instance is not a
            // DescuentosYRecargosEfectivo.
            SaveInstance((DescuentosYRecargosEfectivo)instance, context, forceInsert);
        }

        public static void SaveInstance(DescuentosYRecargosEfectivo m, IContext context, bool forceInsert = false)
        {
            var sql = "";
            var parameters = new List<DbParameter>();
            // Parameter types match the column reads: decimal for the percentage, long for the
            // branch id and the row id.
            parameters.Add(DatabaseAccess.CreateParameterDecimal("@DYRE_PORCENTAJE", m.DYRE_PORCENTAJE));
            parameters.Add(DatabaseAccess.CreateParameterLong("@SUCU_ID_SUCU", m.SUCU_ID_SUCU));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));

            // No id means INSERT; forceInsert also inserts and writes the given id into DYRE_ID,
            // so id 3 with forceInsert adds a row with DYRE_ID 3 instead of updating it.
            if (!m.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_DESCUENTOS_Y_RECARGO (
                      DYRE_ID,
                      DYRE_PORCENTAJE,
                      SUCU_ID_SUCU
                      ) VALUES (
                      @Id,
                      @DYRE_PORCENTAJE, 
                      @SUCU_ID_SUCU
                      );";

            }
            else
            {
                // The row is found by DYRE_ID, so saving a model with another SUCU_ID_SUCU moves
                // the setting to that branch.
                sql = @"UPDATE ENT_DESCUENTOS_Y_RECARGO SET
                         DYRE_PORCENTAJE = @DYRE_PORCENTAJE,
                         SUCU_ID_SUCU = @SUCU_ID_SUCU
                      WHERE DYRE_ID = @Id";
            }

            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX yields SQL NULL on an empty table; the unboxed value goes to IsNull with 0 as
            // the second argument before the cast to long.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(DYRE_ID) FROM ENT_DESCUENTOS_Y_RECARGO", null, DatabaseManager.Instance.ConnectionString, context)), 0);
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
            // Returns the static result as IInstance values; recursive is not forwarded.
            return GetInstances(context, filter);
        }

        public IInstance GetEmptyInstance()
        {
            return new DescuentosYRecargosEfectivo();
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
            // Parses JSON text holding an array of discount and surcharge objects.
            return JSonUtils.DeserializeObject<IEnumerable<DescuentosYRecargosEfectivo>>(res);
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            var strSql = "SELECT COUNT(1) FROM ENT_DESCUENTOS_Y_RECARGO";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // The WHERE clause is built exactly as in GetInstances, and COUNT yields one number
            // even when no row matches.
            return DatabaseAccess.ExecuteScalar(strSql, null,
                 DatabaseManager.Instance.ConnectionString, context).UnboxFromDbInt64().Value;
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row of the table, with no filter.
            DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_DESCUENTOS_Y_RECARGO", null, DatabaseManager.Instance.ConnectionString, context);
        }


    }
}
