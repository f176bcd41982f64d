/*
 * Stores each cash closing (CierreDeCaja) as one JSON document in ENT_CIERRE_DE_CAJA, next to its
 * numeric ID column. Saving serializes the whole object into the JSON column. Reading deserializes
 * that text and then sets id from the row's ID column. Deletion is by ID or of every row, and the
 * highest ID can be read back through GetMaxLocalId.
 */
using System.Linq;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Model;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using System.Collections.Generic;
using System.Data.Common;
using System;
using System.Data;
using CalmeFen.POS.Core;

namespace CalmeFen.POS.Repository
{
    public class RepCierreDeCaja : IRepository
    {
        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Same filter handling as in RepCaja: the filter is raw SQL appended after WHERE, and an
        /// empty one returns all rows. Mapping is deferred until the result is enumerated.
        /// </summary>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            var sql = "SELECT * FROM ENT_CIERRE_DE_CAJA ";

            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            var ret = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context)
                .AsEnumerable()
                .Select(dr => GetFromDR(dr, context));


            return ret;
        }

        private static CierreDeCaja GetFromDR(DataRow dr, IContext context)
        {
            // The cast needs a non-null JSON column, because a DBNull value cannot be cast to
            // string.
            var ret = JSonUtils.DeserializeObject<CierreDeCaja>((string)dr["JSON"]);
            // The row's ID column replaces any id stored inside the JSON, so the table key is the
            // one that counts.
            ret.id = YUtils.UnboxFromDbInt64(dr["id"]);
        

            return ret;



        }


        public IInstance GetEmptyInstance()
        {
            return new CierreDeCaja();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new System.NotImplementedException();
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            var cierre = (CierreDeCaja)instance;
            string sqlExecute;

            List<DbParameter> parameters = new List<DbParameter>();

            // The whole object is serialized, so every field of the closing is saved in this
            // single column.
            parameters.Add(DatabaseAccess.CreateParameterString("@JSON", JSonUtils.SerializeObject(cierre,false)));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", cierre.id)); 

         

            // The INSERT lists only the JSON column; @Id is bound but not referenced there, so the
            // new row's ID is not taken from the object. The UPDATE finds the row by ID and
            // rewrites its JSON.
            if (cierre.id == null || forceInsert)
            {
                sqlExecute = @"INSERT INTO ENT_CIERRE_DE_CAJA (
                      JSON
                     
                      ) VALUES (
                      @JSON
                      );";

            }
            else
            {
                sqlExecute = @"UPDATE ENT_CIERRE_DE_CAJA SET
                         ID = @Id,
                         JSON = @JSON
                      WHERE ID = @Id";
            }


            DatabaseAccess.ExecuteSQL(sqlExecute, parameters, DatabaseManager.Instance.ConnectionString, context);


        }

        public long GetMaxLocalId(IContext context)
        {

            // Returns 0 for an empty table, because MAX returns NULL there and IsNull supplies 0L.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(@"SELECT MAX(ID) FROM ENT_CIERRE_DE_CAJA", null, DatabaseManager.Instance.ConnectionString, context)), 0L);


        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
                List<DbParameter> parameters = new List<DbParameter>();
                parameters.Add(DatabaseAccess.CreateParameterLong("@Id", instance.id));
                // Removes only the row whose ID equals the instance's id.
                DatabaseAccess.ExecuteSQL("DELETE FROM ENT_CIERRE_DE_CAJA WHERE ID = @Id", parameters, DatabaseManager.Instance.ConnectionString, context);

        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new System.NotImplementedException();
        }

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            throw new System.NotImplementedException();
        }

        public long GetInstancesCount(IContext context, string p)
        {
            throw new System.NotFiniteNumberException();
        }

        public void DeleteAll(IContext context)
        {
            // Clears the whole table.
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_CIERRE_DE_CAJA", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
