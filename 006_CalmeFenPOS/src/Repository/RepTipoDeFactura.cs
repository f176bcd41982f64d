/*
 * Maps rows of ENT_TIPODEFACTURA to TipoDeFactura objects and writes them back. GetInstances and
 * GetInstance fetch rows through DatabaseAccess, using the connection string of
 * DatabaseManager.Instance, and pass each row to GetFromDR, which creates a fresh object and fills
 * it through LoadAndFillFromDR. SaveInstance builds one parameter list shared by both statements,
 * then chooses INSERT or UPDATE from the object's id and the forceInsert flag. GetMaxLocalId,
 * GetInstancesCount and DeleteAll each run a single statement on the same table.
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
 /// Entity: RepTipoDeFactura
 /// Table: ENT_TIPODEFACTURA
 /// </summary>
public class RepTipoDeFactura:
    IRepository
{
    
    /// <summary>
    /// The filter text goes in verbatim after WHERE, and a null or empty filter returns every row.
    /// The table is fetched at once, but Select is deferred, so each enumeration of the result
    /// builds new objects.
    /// </summary>
    public static IEnumerable<TipoDeFactura> GetInstances(IContext context, string filter)
    { 
    string rsql = "SELECT * FROM ENT_TIPODEFACTURA ";
    if (!string.IsNullOrEmpty(filter))
        rsql = rsql + " WHERE " + filter;
        return DatabaseAccess.GetDataTable(rsql, DatabaseManager.Instance.ConnectionString, context)
                   .AsEnumerable()
                   .Select(dr => GetFromDR(dr,context));
    }

    /// <summary>
    /// The new object is returned whatever LoadAndFillFromDR returns, so a null row yields an
    /// unfilled TipoDeFactura rather than null.
    /// </summary>
    static TipoDeFactura GetFromDR(System.Data.DataRow dr,IContext context)
    {
        var m = new TipoDeFactura();
        LoadAndFillFromDR(m,dr,context);
        return m;
    }

    /// <summary>
    /// Fills the given object in place and returns that same object, or null when there is no row.
    /// </summary>
    private static TipoDeFactura LoadAndFillFromDR(TipoDeFactura pTipoDeFactura, System.Data.DataRow dr, IContext context,bool recursive = false)
    {
         if (dr == null)
         {
             return null;
         }
        
        pTipoDeFactura.TIFA_NOMBRE = YUtils.UnboxFromDbString(dr["TIFA_NOMBRE"]);
        // Casting long? to EnumTipoFactura? keeps a database NULL as null, and any stored number
        // is cast as it is.
        pTipoDeFactura.TIFA_CODIGO_AFIP_FA = (EnumTipoFactura?)YUtils.UnboxFromDbInt64(dr["TIFA_CODIGO_AFIP_FA"]);
        pTipoDeFactura.TIFA_CODIGO_AFIP_NC = (EnumTipoFactura?)YUtils.UnboxFromDbInt64(dr["TIFA_CODIGO_AFIP_NC"]);
        pTipoDeFactura.TIFA_CODIGO_AFIP_ND = (EnumTipoFactura?)YUtils.UnboxFromDbInt64(dr["TIFA_CODIGO_AFIP_ND"]);
        pTipoDeFactura.TIFA_NOMBRE = YUtils.UnboxFromDbString(dr["TIFA_NOMBRE"]);
        // The key column TIFA_ID becomes id, which SaveInstance later uses to choose between
        // INSERT and UPDATE.
        pTipoDeFactura.id = YUtils.UnboxFromDbInt64(dr["TIFA_ID"]);
        return pTipoDeFactura;
    }
    

    /// <summary>
    /// Entry point for IRepository callers; an instance of another type makes the cast throw
    /// InvalidCastException.
    /// </summary>
    public void SaveInstance(IInstance instance,IContext context, bool forceInsert = false)
    {
        SaveInstance((TipoDeFactura)instance, context, forceInsert);
    }
    
    public static void SaveInstance(TipoDeFactura m, IContext context, bool forceInsert = false)
    {
        string strslq;
        List<DbParameter> lparams = new List<DbParameter>();
        lparams.Add(DatabaseAccess.CreateParameterString("@TIFA_NOMBRE",m.TIFA_NOMBRE));
        lparams.Add(DatabaseAccess.CreateParameterLong("@Id",m.id));
        lparams.Add(DatabaseAccess.CreateParameterLong("@TIFA_CODIGO_AFIP_FA",(long?)m.TIFA_CODIGO_AFIP_FA));
        lparams.Add(DatabaseAccess.CreateParameterLong("@TIFA_CODIGO_AFIP_NC",(long?)m.TIFA_CODIGO_AFIP_NC));
        lparams.Add(DatabaseAccess.CreateParameterLong("@TIFA_CODIGO_AFIP_ND",(long?)m.TIFA_CODIGO_AFIP_ND));
        // A null id, or forceInsert set to true, leads to INSERT; with forceInsert the existing id
        // is written into TIFA_ID.
        if ((m.id == null) || forceInsert)
        {
         strslq = @"INSERT INTO ENT_TIPODEFACTURA (
                      TIFA_ID,
                      TIFA_NOMBRE,
                      TIFA_CODIGO_AFIP_FA,
                      TIFA_CODIGO_AFIP_NC,
                      TIFA_CODIGO_AFIP_ND
                      ) VALUES (
                      @Id,
                      @TIFA_NOMBRE,
                      @TIFA_CODIGO_AFIP_FA,
                      @TIFA_CODIGO_AFIP_NC,
                      @TIFA_CODIGO_AFIP_ND
                      );";
        }
        else
        {
        // Matches the row by TIFA_ID, so an id with no stored row changes nothing.
        strslq = @"UPDATE ENT_TIPODEFACTURA SET
                         TIFA_NOMBRE = @TIFA_NOMBRE,
                      TIFA_CODIGO_AFIP_FA = @TIFA_CODIGO_AFIP_FA,
                      TIFA_CODIGO_AFIP_NC = @TIFA_CODIGO_AFIP_NC,
                      TIFA_CODIGO_AFIP_ND = @TIFA_CODIGO_AFIP_ND
                      WHERE TIFA_ID = @Id";
        }    
        DatabaseAccess.ExecuteSQL(strslq, lparams, DatabaseManager.Instance.ConnectionString, context);
    }
    
    public long GetMaxLocalId(IContext context)
    {
      // MAX yields NULL for an empty table, so the scalar goes through YUtils.IsNull with 0L
      // before the cast to long.
      return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(TIFA_ID) FROM ENT_TIPODEFACTURA", null, DatabaseManager.Instance.ConnectionString, context)), 0L);
    }

    public IInstance GetInstance(IContext context, long id, bool recursive = false)
    {
        // The id is concatenated as digits, so id 7 gives "WHERE TIFA_ID=7", and the row is turned
        // into an object by GetFromDR.
        return GetFromDR(DatabaseAccess.GetDataRow("SELECT * FROM ENT_TIPODEFACTURA WHERE TIFA_ID=" + id.ToString(), DatabaseManager.Instance.ConnectionString, context), context);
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
    /// Gives a new TipoDeFactura with no fields loaded and no id, so saving it as it is takes the
    /// INSERT path.
    /// </summary>
    public IInstance GetEmptyInstance()
    {
        return new TipoDeFactura();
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

    public IEnumerable<IInstance> DeserializeInstances(string res)
    {
        // The JSON text is expected to hold an array of TipoDeFactura objects.
        return JSonUtils.DeserializeObject<IEnumerable<TipoDeFactura>>(res);
    }

    /// <summary>
    /// Takes a filter in the same form as GetInstances. COUNT always returns one non-NULL value, so
    /// .Value has a number to read.
    /// </summary>
    public long GetInstancesCount(IContext context, string filter)
    {
       var  sql = "SELECT COUNT(1) FROM ENT_TIPODEFACTURA ";
       if (!string.IsNullOrEmpty(filter))
           sql = sql + " WHERE " + filter;
       return YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar(sql, null, DatabaseManager.Instance.ConnectionString, context)).Value; 
    }

    /// <summary>
    /// Removes every row of the table; there is no filter.
    /// </summary>
    public void DeleteAll(IContext context)
    {
        DatabaseAccess.ExecuteSQL("DELETE FROM ENT_TIPODEFACTURA", null, DatabaseManager.Instance.ConnectionString, context);
    }
}
}
