/*
 * Maps rows of ENT_UBICACION_POR_SUCURS, each joining a CEDI_ID_CEDI to a SUCU_ID_SUCU under a
 * name, to UbicacionPorSucursal objects and writes them back. Reads go through GetInstances, which
 * passes each row to GetFromDR and then LoadAndFillFromDR. SaveInstance picks INSERT or UPDATE
 * from the id and the forceInsert flag. GetAllUbicacionStockInSucursal reads the same link table
 * from the other side, listing the ENT_UBICACION_STOCK rows tied to one SUCU_ID_SUCU value as
 * UbicacionStock objects.
 */
namespace CalmeFen.POS.Repository
{ 
using System;
using System.Data;
using System.Data.Common;
using System.Collections.Generic;
using System.Linq;
//
using CalmeFen.POS.Model;
using CalmeFen.POS.Core;
//
using CalmeFen.Interfaces;
using CalmeFen.Libs;
//


 /// <summary>
 /// Entity: RepUbicacionPorSucursal
 /// Table: ENT_UBICACION_POR_SUCURS
 /// </summary>
public class RepUbicacionPorSucursal:
    IRepository
{
    
    /// <summary>
    /// The filter is appended after WHERE verbatim, and a null or empty filter returns all rows.
    /// Objects are built lazily, each time the result is enumerated.
    /// </summary>
    public static IEnumerable<UbicacionPorSucursal> GetInstances(IContext context, string filter)
    { 
    string rsql = "SELECT * FROM ENT_UBICACION_POR_SUCURS ";
    if (!string.IsNullOrEmpty(filter))
        rsql = rsql + " WHERE " + filter;
        return DatabaseAccess.GetDataTable(rsql, DatabaseManager.Instance.ConnectionString, context)
                   .AsEnumerable()
                   .Select(dr => GetFromDR(dr,context));
    }

    /// <summary>
    /// Creates an empty UbicacionPorSucursal and lets LoadAndFillFromDR fill it in place.
    /// </summary>
    static UbicacionPorSucursal GetFromDR(System.Data.DataRow dr,IContext context)
    {
        var m = new UbicacionPorSucursal();
        LoadAndFillFromDR(m,dr,context);
        return m;
    }

    /// <summary>
    /// There is no null check, so a null row throws NullReferenceException at the first column
    /// read.
    /// </summary>
    private static UbicacionPorSucursal LoadAndFillFromDR(UbicacionPorSucursal pUbicacionPorSucursal, System.Data.DataRow dr, IContext context,bool recursive = false)
    {
        pUbicacionPorSucursal.UBPS_SUCURSAL_NOMBRE = YUtils.UnboxFromDbString(dr["UBPS_SUCURSAL_NOMBRE"]);
        pUbicacionPorSucursal.CEDI_ID_CEDI = YUtils.UnboxFromDbInt64(dr["CEDI_ID_CEDI"]);
        pUbicacionPorSucursal.SUCU_ID_SUCU = YUtils.UnboxFromDbInt64(dr["SUCU_ID_SUCU"]);
        pUbicacionPorSucursal.id = YUtils.UnboxFromDbInt64(dr["UBPS_ID"]);
        return pUbicacionPorSucursal;
    }
    

    public void SaveInstance(IInstance instance,IContext context, bool forceInsert = false)
    {
        SaveInstance((UbicacionPorSucursal)instance, context, forceInsert);
    }
    
    /// <summary>
    /// All four parameters are created before the choice of statement, and both INSERT and UPDATE
    /// use all of them.
    /// </summary>
    public static void SaveInstance(UbicacionPorSucursal m, IContext context, bool forceInsert = false)
    {
        string strslq;
        List<DbParameter> lparams = new List<DbParameter>();
        lparams.Add(DatabaseAccess.CreateParameterString("@UBPS_SUCURSAL_NOMBRE",m.UBPS_SUCURSAL_NOMBRE));
        lparams.Add(DatabaseAccess.CreateParameterLong("@CEDI_ID_CEDI",m.CEDI_ID_CEDI));
        lparams.Add(DatabaseAccess.CreateParameterLong("@SUCU_ID_SUCU",m.SUCU_ID_SUCU));
        lparams.Add(DatabaseAccess.CreateParameterLong("@Id",m.id));
        // A null id, or forceInsert, inserts a row; with forceInsert an existing id is written
        // into UBPS_ID.
        if ((m.id == null) || forceInsert)
        {
         strslq = @"INSERT INTO ENT_UBICACION_POR_SUCURS (
                      UBPS_ID,
                      UBPS_SUCURSAL_NOMBRE,

                      CEDI_ID_CEDI,
                      SUCU_ID_SUCU
                      ) VALUES (
                      @Id,
                      @UBPS_SUCURSAL_NOMBRE, 

                      @CEDI_ID_CEDI,
                      @SUCU_ID_SUCU
                      );";
        }
        else
        {
        // UBPS_ID is only the match key and is never changed; an id with no stored row updates
        // nothing.
        strslq = @"UPDATE ENT_UBICACION_POR_SUCURS SET

                         UBPS_SUCURSAL_NOMBRE = @UBPS_SUCURSAL_NOMBRE,
                         CEDI_ID_CEDI = @CEDI_ID_CEDI,
                         SUCU_ID_SUCU = @SUCU_ID_SUCU
                      WHERE UBPS_ID = @Id";
        }    
        DatabaseAccess.ExecuteSQL(strslq, lparams, DatabaseManager.Instance.ConnectionString, context);
    }
    
    public long GetMaxLocalId(IContext context)
    {
      // MAX gives NULL on an empty table, so the value passes through YUtils.IsNull with 0L before
      // the cast to long.
      return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(UBPS_ID) FROM ENT_UBICACION_POR_SUCURS", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
    }

 /// <summary>
 /// Returns a list that is fully built before return, with only id and CEDI_NOMBRE set on each
 /// UbicacionStock.
 /// </summary>
 public static IEnumerable<UbicacionStock> GetAllUbicacionStockInSucursal(long sucursalId,IContext context)
 {
         // ENT_UBICACION_STOCK rows with no link have a NULL S.SUCU_ID_SUCU and fail the WHERE, so
         // only linked locations come back. GROUP BY collapses repeats: if CEDI 10 is linked twice
         // to SUCU 3, then for sucursalId 3 it appears once.
         string sql = "SELECT CEDI_NOMBRE, CEDI_ID FROM ENT_UBICACION_STOCK US" +
             " LEFT JOIN ENT_UBICACION_POR_SUCURS S ON S.CEDI_ID_CEDI = US.CEDI_ID" +
             " WHERE S.SUCU_ID_SUCU = " + sucursalId.ToString() +
             " GROUP BY CEDI_NOMBRE, CEDI_ID";
            var t = DatabaseAccess.GetDataTable(sql, DatabaseManager.Instance.ConnectionString, context);
            List<UbicacionStock> us = new List<UbicacionStock>();
            foreach (DataRow dr in t.Rows)
            {
                UbicacionStock u = new UbicacionStock();
                // CEDI_ID becomes the id of the UbicacionStock, not a link-row id from
                // ENT_UBICACION_POR_SUCURS.
                u.id = YUtils.UnboxFromDbInt64(dr["CEDI_ID"]);
                u.CEDI_NOMBRE = YUtils.UnboxFromDbString(dr["CEDI_NOMBRE"]);
                us.Add(u);
            }
            return us;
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

    /// <summary>
    /// Gives a new UbicacionPorSucursal with a null id, which SaveInstance would insert.
    /// </summary>
    public IInstance GetEmptyInstance()
    {
        return new UbicacionPorSucursal();
    }

    public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
    {
        throw new NotImplementedException();
    }

    public void DeleteInstance(IContext context, IInstance instance)
    {
        throw new NotImplementedException();
    }

    public void CompareAndUpdate(CalmeFen.Interfaces.IInstance iSource, CalmeFen.Interfaces.IInstance iDest, CalmeFen.Interfaces.IContext context)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// The JSON text must hold an array of UbicacionPorSucursal objects.
    /// </summary>
    public IEnumerable<IInstance> DeserializeInstances(string res)
    {
        return JSonUtils.DeserializeObject<IEnumerable<UbicacionPorSucursal>>(res);
    }

    /// <summary>
    /// Takes a filter in the same WHERE form as GetInstances.
    /// </summary>
    public long GetInstancesCount(IContext context, string filter)
    {
       var  sql = "SELECT COUNT(1) FROM ENT_UBICACION_POR_SUCURS ";
       if (!string.IsNullOrEmpty(filter))
           sql = sql + " WHERE " + filter;
       // COUNT returns one non-NULL number even for no rows, so .Value always has a value to read.
       return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value; 
    }

    /// <summary>
    /// Deletes every link row, with no filter.
    /// </summary>
    public void DeleteAll(IContext context)
    {
        DatabaseAccess.ExecuteSQL("DELETE FROM ENT_UBICACION_POR_SUCURS", null, DatabaseManager.Instance.ConnectionString, context);
    }
}
}
