/*
 * Reads and writes province rows of ENT_PROVINCIA as ProvinciaModel objects, each holding a name,
 * its PROV_ID and a PAIS_ID_PAIS value. The static GetInstances selects rows, optionally filtered,
 * and maps each DataRow through GetFromDR and LoadAndFillFromDR. The static SaveInstance builds
 * three parameters and runs an INSERT or UPDATE, and the interface SaveInstance casts and forwards
 * to it. Every call uses DatabaseAccess with the DatabaseManager singleton's connection string and
 * the caller's context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;

    namespace CalmeFen.POS.Repository
    {
       public class RepProvincia : IRepository
        {
            /// <summary>
            /// filter is raw SQL placed after WHERE. For example, "PAIS_ID_PAIS = 1" yields only
            /// the rows with that value, and a null or empty filter yields all rows.
            /// </summary>
            public static IEnumerable<ProvinciaModel> GetInstances(IContext context, string filter )
            {
                string sql = "SELECT * FROM ENT_PROVINCIA ";
                if(!string.IsNullOrEmpty(filter))
                {
                 sql = sql + " WHERE " + filter;
                }
                DataTable dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);

                // The query runs immediately, but the models are created lazily and anew on every
                // enumeration of the returned sequence.
                return dt.AsEnumerable().Select(dr => GetFromDR(dr, context));
            }
            static ProvinciaModel GetFromDR(DataRow dr, IContext context)
            {
                ProvinciaModel pProvincia = new ProvinciaModel();

                LoadAndFillFromDR(pProvincia, dr, context);

                return pProvincia;
            }
            /// <summary>
            /// Fills the name, id and PAIS_ID_PAIS from their columns. The id and PAIS_ID_PAIS
            /// become nullable 64-bit values through UnboxFromDbInt64.
            /// </summary>
            static ProvinciaModel LoadAndFillFromDR(ProvinciaModel pProvincia, DataRow dr, IContext context, bool recursive = false)
            {

                     pProvincia.PROV_NOMBRE = YUtils.UnboxFromDbString(dr["PROV_NOMBRE"]);
                     pProvincia.id = YUtils.UnboxFromDbInt64(dr["PROV_ID"]);
                     pProvincia.PAIS_ID_PAIS = YUtils.UnboxFromDbInt64(dr["PAIS_ID_PAIS"]);
    


                return pProvincia;
            }
            public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
            {
                SaveInstance((ProvinciaModel)instance, context, forceInsert);
            }


            /// <summary>
            /// Sends PAIS_ID_PAIS on both insert and update, so changing it on the model and saving
            /// moves the province to the new value.
            /// </summary>
            public static void SaveInstance(ProvinciaModel m, IContext context, bool forceInsert = false)
            {
                string sql;
                List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();

                parameters.Add(DatabaseAccess.CreateParameterString("@PROV_NOMBRE", m.PROV_NOMBRE));
                parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));
                parameters.Add(DatabaseAccess.CreateParameterLong("@PAIS_ID_PAIS", m.PAIS_ID_PAIS));

                // Inserts when the model has no id or forceInsert is true, otherwise updates the
                // row matching PROV_ID. For example, id 4 with forceInsert false updates row 4,
                // and the same model with forceInsert true inserts PROV_ID 4.
                if (!m.id.HasValue | forceInsert)
                {
                    sql =
@"INSERT INTO ENT_PROVINCIA (PROV_ID, PROV_NOMBRE, PAIS_ID_PAIS) VALUES (@Id, @PROV_NOMBRE, @PAIS_ID_PAIS);";
                }
                else
                {
                    sql =
@"UPDATE ENT_PROVINCIA SET PROV_NOMBRE = @PROV_NOMBRE, PAIS_ID_PAIS = @PAIS_ID_PAIS WHERE PROV_ID = @Id";
                }



                DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);

            }


            public long GetMaxLocalId(IContext context)
            {
                // Returns 0 instead of null when MAX(PROV_ID) unboxes to no value, as on an empty
                // table.
                return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(PROV_ID) FROM ENT_PROVINCIA", null, DatabaseManager.Instance.ConnectionString, context)) ?? 0;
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
                return new ProvinciaModel();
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
                // Expects a JSON array of ProvinciaModel objects and hands it back as IInstance
                // values.
                return JSonUtils.DeserializeObject<IEnumerable<ProvinciaModel>>(res);
            }

            public long GetInstancesCount(IContext context, string filter)
            {

                string sql = "SELECT COUNT(1) FROM ENT_PROVINCIA ";
                if (!string.IsNullOrEmpty(filter))
                {
                    sql = sql + " WHERE " + filter;
                }
                // COUNT(1) never yields NULL, so .Value is read directly. The filter uses the same
                // WHERE text rule as GetInstances.
                return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
            }

            public void DeleteAll(IContext context)
            {
                // Deletes every province row in one statement.
                DatabaseAccess.ExecuteSQL("DELETE FROM ENT_PROVINCIA", null, DatabaseManager.Instance.ConnectionString, context);
            }
        }
}
