/*
 * Reads and writes rows of the ENT_NRO_POR_PTO_DE_VENTA table as NroPorPtoDeVenta objects through
 * the DatabaseAccess helpers and the DatabaseManager connection string. Each row holds the whole
 * object as JSON beside separate columns for id, PUVE_ID_PUVE, TIFA_ID_TIFA and the three
 * NPPD_ULTIMO_NUMERO values. Reading deserializes the JSON and then overwrites those properties
 * from the columns, and saving writes both forms from the same object. Whether a save inserts or
 * updates depends on the id and the forceInsert flag. Several interface members throw
 * NotImplementedException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class RepNroPorPtoDeVenta : IRepository
    {
        /// <summary>
        /// A non-empty filter is appended as raw SQL after WHERE, so callers pass only a condition
        /// such as "ID=5". The recursive flag is not used. The query runs on this call, and each
        /// row is turned into an object only as the result is enumerated.
        /// </summary>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            string strCmd = "SELECT * FROM ENT_NRO_POR_PTO_DE_VENTA ";
            if (!string.IsNullOrEmpty(filter))
                strCmd = strCmd + " WHERE " + filter;
            return DatabaseAccess.GetDataTable(strCmd, DatabaseManager.Instance.ConnectionString, context, null).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        /// <summary>
        /// The column values are assigned after deserializing, so they take precedence over the
        /// same properties in the JSON. A value changed in a column alone therefore still reaches
        /// the object. The context argument is not used here.
        /// </summary>
        static NroPorPtoDeVenta GetFromDR(DataRow dr, IContext context)
        {
            NroPorPtoDeVenta oBj = CalmeFen.Libs.JSonUtils.DeserializeObject<NroPorPtoDeVenta>((string)dr["JSON"]);
            oBj.id = YUtils.UnboxFromDbInt64(dr["id"]);
            oBj.NPPD_ULTIMO_NUMERO_FV = YUtils.UnboxFromDbInt64(dr["NPPD_ULTIMO_NUMERO_FV"]);
            oBj.NPPD_ULTIMO_NUMERO_NC = YUtils.UnboxFromDbInt64(dr["NPPD_ULTIMO_NUMERO_NC"]);
            oBj.NPPD_ULTIMO_NUMERO_ND = YUtils.UnboxFromDbInt64(dr["NPPD_ULTIMO_NUMERO_ND"]);
            oBj.PUVE_ID_PUVE = YUtils.UnboxFromDbInt64(dr["PUVE_ID_PUVE"]);
            oBj.TIFA_ID_TIFA = YUtils.UnboxFromDbInt64(dr["TIFA_ID_TIFA"]);
            return oBj;
        }

        public IInstance GetEmptyInstance()
        {
            return new NroPorPtoDeVenta();
        }

        /// <summary>
        /// The id goes in as a parameter rather than into the SQL text. When GetDataRow returns
        /// null, the result is null instead of an exception.
        /// </summary>
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            var pars = new List<DbParameter>() { DatabaseAccess.CreateParameterLong("@id", id) };
            DataRow dr = DatabaseAccess.GetDataRow("SELECT * FROM ENT_NRO_POR_PTO_DE_VENTA WHERE ID = @id", DatabaseManager.Instance.ConnectionString, context, pars);
            return dr == null ? null : GetFromDR(dr, context);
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

        /// <summary>
        /// The cast assumes the instance is a NroPorPtoDeVenta; any other type throws
        /// InvalidCastException.
        /// </summary>
        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            NroPorPtoDeVenta oModel = (NroPorPtoDeVenta)instance;

            string strCmd;

            // One parameter list serves both statements, so @id is present but unused when the
            // INSERT runs.
            List<DbParameter> lstDbPar = new List<DbParameter>() {
                    DatabaseAccess.CreateParameterString("@JSON", CalmeFen.Libs.JSonUtils.SerializeObject(oModel,false)),
                    DatabaseAccess.CreateParameterLong("@TIFA_ID_TIFA", oModel.TIFA_ID_TIFA),
                    DatabaseAccess.CreateParameterLong("@PUVE_ID_PUVE", oModel.PUVE_ID_PUVE),
                    DatabaseAccess.CreateParameterLong("@NPPD_ULTIMO_NUMERO_FV", oModel.NPPD_ULTIMO_NUMERO_FV),
                    DatabaseAccess.CreateParameterLong("@NPPD_ULTIMO_NUMERO_NC", oModel.NPPD_ULTIMO_NUMERO_NC),
                    DatabaseAccess.CreateParameterLong("@NPPD_ULTIMO_NUMERO_ND", oModel.NPPD_ULTIMO_NUMERO_ND),
                    DatabaseAccess.CreateParameterLong("@id", oModel.id)
            };

            // A null id, or forceInsert, selects the INSERT. The INSERT does not set ID, so the
            // table supplies the key and the new id is not read back into oModel.
            if (oModel.id == null || forceInsert) strCmd =
                        @"INSERT INTO ENT_NRO_POR_PTO_DE_VENTA (
                      JSON,
                      TIFA_ID_TIFA,
                      PUVE_ID_PUVE,
                      NPPD_ULTIMO_NUMERO_FV,
                      NPPD_ULTIMO_NUMERO_NC,
                      NPPD_ULTIMO_NUMERO_ND
                      ) VALUES (
                      @JSON,
                      @TIFA_ID_TIFA,
                      @PUVE_ID_PUVE,
                      @NPPD_ULTIMO_NUMERO_FV,
                      @NPPD_ULTIMO_NUMERO_NC,
                      @NPPD_ULTIMO_NUMERO_ND
                      );";
            else strCmd =
                    @"UPDATE ENT_NRO_POR_PTO_DE_VENTA SET
                         JSON = @JSON,
                         TIFA_ID_TIFA = @TIFA_ID_TIFA,
                         PUVE_ID_PUVE = @PUVE_ID_PUVE,
                         NPPD_ULTIMO_NUMERO_FV = @NPPD_ULTIMO_NUMERO_FV,
                         NPPD_ULTIMO_NUMERO_NC = @NPPD_ULTIMO_NUMERO_NC,
                         NPPD_ULTIMO_NUMERO_ND = @NPPD_ULTIMO_NUMERO_ND
                      WHERE ID = @id";
            // The UPDATE touches only the row whose ID equals oModel.id.
            DatabaseAccess.ExecuteSQL(strCmd, lstDbPar, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// MAX(ID) yields NULL on an empty table, and the IsNull call with 0 supplies the value
        /// returned in that case.
        /// </summary>
        public long GetMaxLocalId(IContext context)
        {
            return (long)(YUtils.IsNull((YUtils.UnboxFromDbInt64(CalmeFen.Libs.DatabaseAccess.ExecuteScalar("SELECT MAX(ID) FROM ENT_NRO_POR_PTO_DE_VENTA", null, DatabaseManager.Instance.ConnectionString, context))), 0));
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            var pars = new List<DbParameter>() { DatabaseAccess.CreateParameterLong("@id", instance.id) };
            CalmeFen.Libs.DatabaseAccess.ExecuteSQL("DELETE FROM ENT_NRO_POR_PTO_DE_VENTA WHERE ID = @id", pars, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Only parses a JSON array into objects; nothing is read from or written to the database.
        /// </summary>
        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            return CalmeFen.Libs.JSonUtils.DeserializeObject<IEnumerable<NroPorPtoDeVenta>>(res);
        }

        /// <summary>
        /// The filter follows the same rule as GetInstances. COUNT always returns a value, which is
        /// what lets .Value be read without a null check.
        /// </summary>
        public long GetInstancesCount(IContext context, string filter)
        {
            string strCmd = "SELECT COUNT(1) FROM ENT_NRO_POR_PTO_DE_VENTA ";
            if (!string.IsNullOrEmpty(filter))
                strCmd = strCmd + " WHERE " + filter;
            return YUtils.UnboxFromDbInt64(CalmeFen.Libs.DatabaseAccess.ExecuteScalar(strCmd, null, DatabaseManager.Instance.ConnectionString, context)).Value;
        }

        /// <summary>
        /// Runs with no WHERE clause and no parameters, so every row of the table is removed.
        /// </summary>
        public void DeleteAll(IContext context)
        {
            CalmeFen.Libs.DatabaseAccess.ExecuteSQL("DELETE FROM ENT_NRO_POR_PTO_DE_VENTA"
                    , null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
