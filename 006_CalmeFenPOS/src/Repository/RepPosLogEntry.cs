/*
 * Stores POS log entries in POS_LOG_ENTRY, keeping each whole entry as JSON text in the JSON
 * column next to a database-generated ID. SaveInstance serializes an entry, inserts it and writes
 * the returned identity back onto the object. GetInstances reads rows back by deserializing that
 * JSON and then overwriting the id with the row's own id column. DeleteInstance removes one row by
 * id, and Truncate removes every row.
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
    public class RepPosLogEntry : IRepository 
    {


        /// <summary>
        /// filter is SQL text appended after WHERE, and null or empty returns all rows. Entries are
        /// rebuilt lazily each time the result is enumerated.
        /// </summary>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            string sql = @"SELECT * FROM POS_LOG_ENTRY ";
            if (!string.IsNullOrEmpty(filter))
            {
                sql = sql + " WHERE " + filter;
            }
            DataTable dt = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
            return dt.AsEnumerable().Select(dr => GetFromDR(dr, context));
        }
        static PosLogEntry GetFromDR(DataRow dr, IContext context)
        {
            // The whole entry comes from the JSON column, cast directly to string; only the id is
            // taken from a separate column.
            PosLogEntry LogEntry = JSonUtils.DeserializeObject<PosLogEntry>((string)dr["JSON"]);
            try
            {
                LogEntry.id = YUtils.UnboxFromDbInt64(dr["id"]);
            }
            catch (Exception)
            {
                // If the id column cannot be converted, the failure is logged at level 3 and the
                // entry is still returned, keeping whatever id its JSON carried.
                PosLogEntry.WriteToLog("[ GetFromDR] CAMPO 'id'. Error casteando el valor " + dr["id"]?.ToString() + "a un nro entero. ", 3, context);
            }
            return LogEntry;
        }

        /// <summary>
        /// Always runs an INSERT, whatever forceInsert says. No id parameter is passed because the
        /// database assigns the ID.
        /// </summary>
        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
     
            PosLogEntry e = (PosLogEntry)instance;
            string sql;
            List<System.Data.Common.DbParameter> parameters = new List<System.Data.Common.DbParameter>();

            parameters.Add(DatabaseAccess.CreateParameterString("@JSON", JSonUtils.SerializeObject(e, false) ));

            sql =
@"INSERT INTO POS_LOG_ENTRY (
                      JSON
                      ) VALUES (
                      @JSON
                      );";

           // The identity returned by the insert becomes the entry's id and is then logged at
           // level 0.
           e.id = DatabaseAccess.ExecuteInsertAndReturnIdentity(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
            PosLogEntry.WriteToLog("[SaveInstance]id: " + e.id.ToString(), 0, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // Returns 0 when the unboxed MAX(ID) has no value, as on an empty table.
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(ID) FROM POS_LOG_ENTRY", null, DatabaseManager.Instance.ConnectionString, context)) ?? 0;
        }

   
   

   
        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        public void DeleteAll(IContext context)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            throw new NotImplementedException();
        }

        public IInstance GetEmptyInstance()
        {
            return new PosLogEntry ();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public long GetInstancesCount(IContext context, string filter)
        {
            throw new NotImplementedException();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotImplementedException();
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {

            // Deletes the row whose ID equals the instance's id, which is written into the SQL
            // text as its string form.
            DatabaseAccess.ExecuteSQL("DELETE FROM POS_LOG_ENTRY WHERE ID = " + instance.id.ToString(), null, DatabaseManager.Instance.ConnectionString, context);
        }

        public void Truncate(IContext context)
        {
            // Removes every log row in one DELETE statement.
            DatabaseAccess.ExecuteSQL("DELETE FROM POS_LOG_ENTRY", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
