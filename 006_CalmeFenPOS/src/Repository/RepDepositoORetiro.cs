/*
 * Stores deposits and withdrawals in ENT_DEPOSITO_O_RETIRO as a JSON text column next to a numeric
 * ID. Saving serializes the whole DepositoORetiro into that column, and reading deserializes it
 * back and then sets id from the row's id column. A context can be given to the constructor, and
 * only the one-argument SaveInstance uses it; every other method takes the context as a parameter.
 * Queries go through DatabaseAccess with DatabaseManager.Instance's connection string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Business.Models;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    /// <summary>
    /// Repositorios de Depositos o Retiros
    /// </summary>
    public class RepDepositoORetiro : IRepository
    {
        /// <summary>
        /// Set only by the constructor that takes a context; the parameterless constructor leaves
        /// it null, and only SaveInstance(IInstance) reads it.
        /// </summary>
        IContext context;

        public RepDepositoORetiro()
        {
        }

        /// <summary>
        /// Crea el respositorio de Depositos o Retiros con un contexto determinado.
        /// </summary>
        /// <param name="context">Contexto a utilizar</param>
        public RepDepositoORetiro(IContext context)
        {
            this.context = context;
        }

        public IInstance GetInstance(IContext context, long id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        public IInstance GetInstance(IContext context, InstanceKey id, bool recursive = false)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Función que devuelve una colección de instancias del repositorio con filtro
        /// </summary>
        /// <param name="context">Contexto a utilizar</param>
        /// <param name="filter">Filtro SQL</param>
        /// <param name="recursive">Cargar las FKs</param>
        /// <returns>Colección de instancias del repositorio</returns>
        public IEnumerable<IInstance> GetInstances(IContext context, string filter, bool recursive = false)
        {
            // The filter is appended verbatim after WHERE, so "ID=5" gives "SELECT * FROM
            // ENT_DEPOSITO_O_RETIRO  WHERE ID=5"; a null or empty filter returns every row.
            var strSql = "SELECT * FROM ENT_DEPOSITO_O_RETIRO ";
            if (!string.IsNullOrEmpty(filter))
            {
                strSql += " WHERE " + filter;
            }

            // The table is read now, but each row is deserialized only when the result is
            // enumerated, and again on every further enumeration.
            return DatabaseAccess.GetDataTable(strSql,
                    DatabaseManager.Instance.ConnectionString, context).AsEnumerable().Select(dr => GetFromDR(dr, context));
        }

        private static DepositoORetiro GetFromDR(DataRow dr, IContext context)
        {
            // The JSON column is cast to string, so each row must hold text there; the id taken
            // from the id column then replaces whatever id the deserialized object carried.
            DepositoORetiro depositoORetiro = JSonUtils.DeserializeObject<DepositoORetiro>((string)dr["JSON"]);
            depositoORetiro.id = dr["id"].UnboxFromDbInt64();
            return depositoORetiro;
        }
        public IInstance GetEmptyInstance()
        {
            return new DepositoORetiro();
        }

        public void LoadFKs(IInstance instance, RepoInstanceBag repoInstances, IContext context)
        {
            throw new NotImplementedException();
        }

        public void SaveInstance(IInstance instance)
        {
            // Uses the context stored by the constructor and never forces an insert.
            SaveInstance(instance, context, false);
        }

        public void SaveInstance(IInstance instance, IContext context, bool forceInsert = false)
        {
            DepositoORetiro dor = (DepositoORetiro)instance;
            var sql = "";
            var parameters = new List<DbParameter>();

            // The whole model is serialized into a single JSON parameter, so every property of
            // DepositoORetiro that the serializer writes ends up in that one column.
            parameters.Add(DatabaseAccess.CreateParameterString("@JSON", JSonUtils.SerializeObject(dor, false)));
            parameters.Add(DatabaseAccess.CreateParameterLong("@Id", dor.id));
            // The INSERT writes only the JSON column, so the @Id parameter goes unused there and
            // this statement sets no ID value itself.
            if (!dor.id.HasValue || forceInsert)
            {
                sql = @"INSERT INTO ENT_DEPOSITO_O_RETIRO (
                      JSON
                      ) VALUES (
                      @JSON
                      );";
            }
            else
            {
                // Rewrites the JSON of the row whose ID equals the model's id; the ID assignment
                // sets the column to the value it already has.
                sql = @"UPDATE ENT_DEPOSITO_O_RETIRO SET
                         ID = @Id,
                         JSON = @JSON
                      WHERE ID = @Id";
            }
            DatabaseAccess.ExecuteSQL(sql, parameters, DatabaseManager.Instance.ConnectionString, context);
        }

        /// <summary>
        /// Función que retorna el último id de la última instancia del repositorio
        /// </summary>
        /// <param name="context">Contexto a utilizar</param>
        /// <returns>ID de la última instancia del repositorio</returns>
        public long GetMaxLocalId(IContext context)
        {
            // MAX yields SQL NULL on an empty table; the unboxed value goes to IsNull with 0 as
            // the second argument before the cast to long.
            return (long)YUtils.IsNull(YUtils.UnboxFromDbInt64(DatabaseAccess.ExecuteScalar("SELECT MAX(ID) FROM ENT_DEPOSITO_O_RETIRO", null, DatabaseManager.Instance.ConnectionString, context)), 0);
        }

        public void DeleteInstance(IContext context, IInstance instance)
        {
            // The id is concatenated into the SQL text, so id 15 gives "DELETE FROM
            // ENT_DEPOSITO_O_RETIRO WHERE ID = 15".
            DatabaseAccess.ExecuteSQL("DELETE FROM ENT_DEPOSITO_O_RETIRO WHERE ID = " + instance.id, null, DatabaseManager.Instance.ConnectionString, context);
        }

        public void CompareAndUpdate(IInstance iSource, IInstance iDest, IContext context)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IInstance> DeserializeInstances(string res)
        {
            throw new NotImplementedException();
        }

        public long GetInstancesCount(IContext context, string p)
        {
            throw new NotImplementedException();
        }

        public void DeleteAll(IContext context)
        {
            // Removes every row of the table, with no filter.
            DatabaseAccess.ExecuteSQL(@"DELETE FROM ENT_DEPOSITO_O_RETIRO", null, DatabaseManager.Instance.ConnectionString, context);
        }
    }
}
