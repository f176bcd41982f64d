/*
 * Declares the contract each database engine fulfils: synchronous and Task-returning queries,
 * statements, stored procedures, parameter factories, sequences, paging, and database creation and
 * encryption. Each query and command receives the connection string and IContext on every call, so
 * nothing in the contract carries a connection from one call to the next.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Threading.Tasks;
using CalmeFen.Interfaces;

namespace CalmeFen.Libs
{
	/// <summary>
	/// What DatabaseAccess asks of each engine (DbAccessSQLite, DbAccessSQLServer).
	/// </summary>
	internal interface IDbAccessImplementation
	{
		/// <summary>
		/// Argument order differs across members: the query methods take sql, connectionString,
		/// context, parameters, while ExecuteSQL and the others put parameters second.
		/// </summary>
		DataTable GetDataTable(string sql, string connectionString, IContext context, List<DbParameter> parameters);
		Task<DataTable> GetDataTableAsync(string sql, string connectionString, IContext context, List<DbParameter> parameters);
		DataTable GetDataTableFromSP(string sql, string connectionString, IContext context, List<DbParameter> parameters);
		/// <summary>
		/// Returns an int, as does the overload below, which adds a timeout.
		/// </summary>
		int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context);
		int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context, int timeout);
		/// <summary>
		/// Returns the new identity as long, while GetNextValueFromSequence returns int.
		/// </summary>
		long ExecuteInsertAndReturnIdentity(string sql, List<DbParameter> parameters, string connectionString, IContext context);
		/// <summary>
		/// Runs one statement once per parameter list in parameterList.
		/// </summary>
		int ExecuteMultivaluedSQL(string sql, List<List<DbParameter>> parameterList, string connectionString, IContext context);
		/// <summary>
		/// Returns a list of DbParameter rather than rows.
		/// </summary>
		List<DbParameter> ExecuteSP(string sp, List<DbParameter> parameters, string connectionString, IContext context);
		object ExecuteScalar(string sql, List<DbParameter> parameters, string connectionString, IContext context);
		void ExecuteMiltSentenceSQL(string sql, string connectionString, IContext context);
		/// <summary>
		/// Adds a timeout and optional parameters to the overload above.
		/// </summary>
		void ExecuteMiltSentenceSQL(string sql, string connectionString, IContext context, int timeout, List<DbParameter> parameters = null);
		void CreateDatabase(string databaseName, string connectionString);
		void DecryptDB(string connectionString);
		/// <summary>
		/// Takes a password, while DecryptDB takes only the connection string.
		/// </summary>
		void EncryptDB(string connectionString, string password);
		/// <summary>
		/// The Create* factories give callers DbParameter objects from the engine itself; their
		/// value arguments are nullable, except the string one, which is a reference type.
		/// </summary>
		DbParameter CreateParameterString(string name, string value);
		DbParameter CreateParameterDateTime(string name, DateTime? value);
		DbParameter CreateParameterDecimal(string name, decimal? value);
		DbParameter CreateParameterLong(string name, long? value);
		DbParameter CreateParameterOutputLong(string name);
		int GetNextValueFromSequence(string sequenceName, string connectionString, IContext context);
		/// <summary>
		/// Takes the query split into clauses plus a row range from intRegistoDesde to
		/// intRegistroHasta.
		/// </summary>
		DataTable GetPaginatedDataTable(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context);
		Task<DataTable> GetPaginatedDataTableAsync(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context);
		/// <summary>
		/// Returns condition text; the flag defaults to false.
		/// </summary>
		string BuildSpecialFilterConditions(IEnumerable<IColumn> columnas, string fastFilter, bool blnUnidosPorAND = false);
	}
}
