/*
 * Reads and writes cash register (Caja) rows in the ENT_CAJA table. Rows are loaded by building a
 * SELECT with an optional raw WHERE filter, and each DataRow is mapped to a Caja through GetFromDR
 * and LoadAndFillFromDR. Saving picks INSERT or UPDATE from the id and the forceInsert flag. The
 * static GetInstances and SaveInstance take the context as an argument, while
 * GetInstancesNoCajaDefault uses the context stored by the constructor.
 */
using System.Collections.ObjectModel;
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
  public class RepCaja : IRepository
  {
        /// <summary>
        /// Set only by the constructor that takes a context; GetInstancesNoCajaDefault reads it,
        /// and the other methods use the context passed to them.
        /// </summary>
        private IContext context;
        public RepCaja(IContext context)
        {

            this.context = context;
        }

        /// <summary>
        /// Leaves context null, so GetInstancesNoCajaDefault must not be used on an instance built
        /// this way.
        /// </summary>
        public RepCaja()
        {
        }

        public ObservableCollection<Caja> GetInstancesNoCajaDefault(ClientConfiguration clientConfiguration)
        {
            // Excludes the configured default register by its id; for example, a default id of 1
            // gives the query "SELECT * FROM ENT_CAJA  WHERE CAJA_ID <> 1".
            return new ObservableCollection<Caja>(GetInstances(context, "CAJA_ID <> " + HelperCobro.GetCajaIdDefault(clientConfiguration).ToString()).Cast<Caja>());

        }


        /// <summary>
        /// The filter is appended as raw SQL after WHERE, so it must be a complete condition in the
        /// table's column names; a null or empty filter returns every row.
        /// </summary>
        public static System.Collections.Generic.IEnumerable<Caja> GetInstances(IContext context, string filter)
        {


            var sql = "SELECT * FROM ENT_CAJA ";

            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            // GetDataTable runs the query at call time, but the Select is deferred, so each
            // enumeration of the result builds new Caja objects.
            var ret = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context)
                .AsEnumerable()
                .Select(dr => GetFromDR(dr, context));


            return ret;


        }


        private static Caja GetFromDR(DataRow dr, IContext context)
        {

            var pCaja = new Caja();
            LoadAndFillFromDR(pCaja, dr, context);
            return pCaja;

        }

        private static Caja LoadAndFillFromDR(Caja pCaja, DataRow dr, IContext context, bool recursive = false)
        {

            pCaja.CAJA_DESCRIPCION = YUtils.UnboxFromDbString(dr["CAJA_DESCRIPCION"]);
            pCaja.id = YUtils.UnboxFromDbInt64(dr["CAJA_ID"]);
            // The closed flag is stored as a character string; String2Bool turns it back into a
            // bool, and IsNull falls back to false when it gives null.
            pCaja.CAJA_CERRADA = (bool)(YUtils.IsNull(YUtils.String2Bool(YUtils.UnboxFromDbString(dr["CAJA_CERRADA"])), false)); 


            return pCaja;

        }


      #region CRUD

      /// <summary>
      /// Casts to Caja, so passing any other IInstance throws InvalidCastException.
      /// </summary>
      public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
      {
          SaveInstance((Caja)instance, context, forceInsert);

      }

      public static void SaveInstance(Caja m, IContext context, bool forceInsert = false)
        {
            string sqlExecute;

            List<DbParameter> parameters = new List<DbParameter>();

            parameters.Add(DatabaseAccess.CreateParameterString("@CAJA_DESCRIPCION", m.CAJA_DESCRIPCION));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", m.id)); 
            // Bool2Char is the counterpart of the String2Bool read in LoadAndFillFromDR, so a
            // saved flag reads back unchanged.
            parameters.Add(DatabaseAccess.CreateParameterString("@CAJA_CERRADA", YUtils.Bool2Char(m.CAJA_CERRADA).ToString())); 


            // The INSERT writes CAJA_ID from @Id, so forceInsert on an instance that has an id
            // keeps that id as the new row's key; otherwise the UPDATE matches the existing row by
            // CAJA_ID.
            if (m.id==null || forceInsert)
            {

                sqlExecute = @"INSERT INTO ENT_CAJA (
                      CAJA_ID,
                      CAJA_DESCRIPCION,
                      CAJA_CERRADA

                      ) VALUES (
                      @Id,
                      @CAJA_DESCRIPCION,
                      @CAJA_CERRADA
                      );";

            }
            else
            {
                sqlExecute = @"UPDATE ENT_CAJA SET

                         CAJA_DESCRIPCION = @CAJA_DESCRIPCION,
                         CAJA_CERRADA = @CAJA_CERRADA
                      WHERE CAJA_ID = @Id";
            }

             
            DatabaseAccess.ExecuteSQL(sqlExecute, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        public long GetMaxLocalId(IContext context)
        {
            // MAX over an empty table returns NULL, and IsNull then turns the result into 0.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(@"SELECT MAX(CAJA_ID) FROM ENT_CAJA", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            // The id is appended to the filter, giving for example "CAJA_ID=5"; returns null when
            // no row matches.
            return GetInstances(context, "CAJA_ID=" + id).FirstOrDefault();
        }

      
      
        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }

        public System.Collections.Generic.IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            throw new System.NotImplementedException();
        }

        public IInstance GetEmptyInstance()
        {
            return new Caja();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new System.NotImplementedException();
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            throw new System.NotImplementedException();
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new System.NotImplementedException();
        }

        public System.Collections.Generic.IEnumerable<IInstance> DeserializeInstances(string res)
        {
            // Turns a JSON array of Caja objects into a sequence typed as IInstance.
            return JSonUtils.DeserializeObject<System.Collections.Generic.IEnumerable<Caja>>(res);
        }

   
        public long GetInstancesCount(IContext context, string filter)
        {
            var sql = "SELECT COUNT(1) FROM ENT_CAJA ";

            if (!string.IsNullOrEmpty(filter))
            {
                sql += " WHERE " + filter;
            }

            // COUNT always returns one row, so .Value reads a number even when no rows match the
            // filter.
            return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value;


        }
          
      public void DeleteAll(IContext context)
      {
          // Removes every register row, with no filter.
          DatabaseAccess.ExecuteSQL("DELETE FROM ENT_CAJA", null, DatabaseManager.Instance.ConnectionString, context);
      }
      #endregion

 
  }
}
