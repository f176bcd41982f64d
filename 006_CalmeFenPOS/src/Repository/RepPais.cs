/*
 * Reads and writes the country rows of the ENT_PAIS table as PaisModel objects. The static
 * GetInstances runs a SELECT, optionally narrowed by a caller-supplied WHERE condition, and passes
 * each DataRow through GetFromDR and LoadAndFillFromDR to build a model. The static SaveInstance
 * turns a model back into an INSERT or UPDATE, and the interface SaveInstance casts its argument
 * and forwards to it. Every query goes through DatabaseAccess with the DatabaseManager singleton's
 * connection string and the caller's context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using CalmeFen.Libs;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;
using CalmeFen.POS.Business.Models;
using CalmeFen.Interfaces;

    namespace CalmeFen.POS.Repository
    {
       public class RepPais : IRepository
        {



            /// <summary>
            /// filter is SQL text placed verbatim after WHERE. For example, "PAIS_ID = 3" produces
            /// SELECT * FROM ENT_PAIS  WHERE PAIS_ID = 3, while a null or empty filter returns
            /// every row.
            /// </summary>
            public static IEnumerable<PaisModel> GetInstances(IContext context, string filter )
            {
                string sql = "SELECT * FROM ENT_PAIS ";
                if(!string.IsNullOrEmpty(filter))
                {
                 sql = sql + " WHERE " + filter;
                }
                DataTable dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
         
                // The DataTable is filled at once, but Select is deferred, so each enumeration of
                // the result builds fresh PaisModel objects from the rows.
                return dt.AsEnumerable().Select(dr => GetFromDR(dr, context));
            }
            static PaisModel GetFromDR(DataRow dr, IContext context)
            {
                PaisModel pPais = new PaisModel();
             
                LoadAndFillFromDR(pPais, dr, context);
           
                return pPais;
            }
            /// <summary>
            /// Copies the name and id columns onto the model it is given and returns that same
            /// object, so callers may either use the return value or keep their own reference.
            /// </summary>
            static PaisModel LoadAndFillFromDR(PaisModel pPais, DataRow dr, IContext context, bool recursive = false)
            {
         
                     pPais.PAIS_PAIS = YUtils.UnboxFromDbString(dr["PAIS_PAIS"]);
                     pPais.id = YUtils.UnboxFromDbInt64(dr["PAIS_ID"]);



                return pPais;
            }
            public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
            {
                SaveInstance((PaisModel)instance, context, forceInsert);
            }


            /// <summary>
            /// Both statements share the same two parameters, so the id is sent to the database on
            /// insert as well as on update.
            /// </summary>
            public static void SaveInstance(PaisModel  m, IContext context,  bool forceInsert = false)
            {
                string sql;
                List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();
         
                    parameters.Add(DatabaseAccess.CreateParameterString("@PAIS_PAIS", m.PAIS_PAIS));
                    parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id));

                    // Inserts when the model has no id or forceInsert is true, otherwise updates.
                    // For example, id 7 with forceInsert false updates row 7, and id 7 with
                    // forceInsert true inserts a row with PAIS_ID 7.
                    if (!m.id.HasValue | forceInsert)
                    {
                        sql =
                @"INSERT INTO ENT_PAIS (
                      PAIS_ID,
                      PAIS_PAIS
          
                      ) VALUES (
                      @Id,
                      @PAIS_PAIS
                      );";
            }
                    else
                    {
                        sql =
                        @"UPDATE ENT_PAIS SET

                         PAIS_PAIS = @PAIS_PAIS

                      WHERE PAIS_ID = @Id";
                    }
                
                DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
  
            }


            /// <summary>
            /// MAX is NULL on an empty table; whenever the unboxed value has none, the ?? turns it
            /// into 0, so callers always get a number.
            /// </summary>
            public long GetMaxLocalId(IContext context)
            {
                return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(PAIS_ID) FROM ENT_PAIS", null, DatabaseManager.Instance.ConnectionString, context)) ?? 0;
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
                return new PaisModel();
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
               // Expects a JSON array of PaisModel objects and returns it as IInstance values
               // through interface covariance.
               return JSonUtils.DeserializeObject<IEnumerable < PaisModel >> (res);
            }

            public long GetInstancesCount(IContext context, string filter)
            {

                string sql = "SELECT COUNT(1) FROM ENT_PAIS ";
                if (!string.IsNullOrEmpty(filter))
                {
                    sql = sql + " WHERE " + filter;
                }
                // COUNT(1) always yields a number, so .Value is taken without a null check. The
                // filter follows the same WHERE rule as GetInstances.
                return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;
            }

            public void DeleteAll(IContext context)
            {
                // Removes every country row in a single statement.
                DatabaseAccess.ExecuteSQL("DELETE FROM ENT_PAIS", null, DatabaseManager.Instance.ConnectionString, context);
            }


        }
}
