/*
 * Static facade over one database engine chosen lazily: every query, command and parameter-factory
 * call goes through GetDbAccessImplementation. That method picks the SQL Server or SQLite
 * implementation once per process and keeps it in a shared static field. GetDataTable,
 * GetDataTableAsync, ExecuteSQL, ExecuteInsertAndReturnIdentity and ExecuteScalar first turn a
 * null parameter list into an empty one, then run ReplaceInlineParameters so the #USUA_CODIGO#
 * token becomes a bound parameter, then delegate. Parameters should be built through the same
 * facade so their provider type matches the engine that runs them. Static helpers also page
 * results and read parts of connection strings.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using CalmeFen.Interfaces;

namespace CalmeFen.Libs
{
	public class DatabaseAccess
	{
		/// <summary>
		/// Guards the one-time creation of dbEngine; shared by every thread that reaches
		/// GetDbAccessImplementation.
		/// </summary>
		private static readonly object dbEngineLock = new object();
		/// <summary>
		/// Null until the first call to GetDbAccessImplementation; after that it is never
		/// reassigned.
		/// </summary>
		private static IDbAccessImplementation dbEngine;

		/// <summary>
		/// Only the first row is returned; a query that yields no rows gives null rather than an
		/// exception, so callers must check for null.
		/// </summary>
		public static DataRow GetDataRow(string sql, string connectionString, IContext context, List<DbParameter> parameters = null)
		{

			var dt = GetDataTable(sql, connectionString, context, parameters);

			if (dt.Rows.Count > 0)
			{
				return dt.Rows[0];
			}
			return null;
		}

		public static DataTable GetDataTable(string sql, string connectionString, IContext context, List<DbParameter> parameters = null)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}

			// The rewrite must run before delegating because it may append USUA_CODIGO_LOGIN to
			// parameters; the empty list created above gives it a list to append to.
			sql = ReplaceInlineParameters(sql, context, parameters);
			try
			{
				// Only this synchronous path is wrapped in the SQL.QueryDataTable profiler
				// measure.
				using (FineProfiler.Measure("SQL.QueryDataTable"))
				{
					return GetDbAccessImplementation().GetDataTable(sql, connectionString, context, parameters);
				}
			}
			catch (Exception ex)
			{
				// The logged SQL is the rewritten text, so it shows @USUA_CODIGO_LOGIN instead of
				// the token; throw; rethrows with the original stack trace.
				Log.wl($"{ex}. SQL:{ sql}", 2, context);
				throw;
			}
		}

		/// <summary>
		/// Same flow as GetDataTable but without the profiler measure; parameters has no default
		/// here, though an explicit null is still accepted.
		/// </summary>
		public static async Task<DataTable> GetDataTableAsync(string sql, string connectionString, IContext context, List<DbParameter> parameters)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}

			sql = ReplaceInlineParameters(sql, context, parameters);
			try
			{
				return await GetDbAccessImplementation().GetDataTableAsync(sql, connectionString, context, parameters);
			}
			catch (Exception ex)
			{
				Log.wl($"{ex}. SQL:{ sql}", 2, context);
				throw;
			}
		}

		internal static string ReplaceInlineParameters(string sql, IContext context, List<DbParameter> parameters)
		{
			//reemplaza string inline dentro de la query por parámetros para evitar SQL injection
			if (sql.Contains("#USUA_CODIGO#"))
			{
				parameters.Add(DatabaseAccess.CreateParameterLong("USUA_CODIGO_LOGIN", context.userId));
				sql = sql.Replace("#USUA_CODIGO#", "@USUA_CODIGO_LOGIN");
			}

			return sql;
		}

		public static void DescryptDB(string connectionString)
		{
			GetDbAccessImplementation().DecryptDB(connectionString);
		}

		public static void EncryptDB(string connectionString, string password)
		{
			GetDbAccessImplementation().EncryptDB(connectionString, password);

		}

		/// <summary>
		/// The sql text goes to the engine unchanged: there is no #USUA_CODIGO# rewriting on this
		/// path.
		/// </summary>
		public static DataTable GetDataTableFromSP(string sql, string connectionString, IContext context, List<DbParameter> parameters = null)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}

			try
			{
				return  GetDbAccessImplementation().GetDataTableFromSP(sql, connectionString, context, parameters);
			}
			catch (Exception ex)
			{
				Log.wl($"{ex}. SQL:{ sql}",3,  context);
				throw;
			}
		}

		/// <summary>
		/// Lazy iterator: rows are read only as the caller enumerates. Each row gets a new
		/// dictionary keyed by column name, and database NULLs stay as DBNull rather than null.
		/// Changing dt.Rows during enumeration makes the foreach throw.
		/// </summary>
		public static IEnumerable<Dictionary<string, object>> ToEnumerableDictionary(DataTable dt)
		{
			foreach (DataRow dr in dt.Rows)
			{
				var dict = new Dictionary<string, object>(dt.Columns.Count);
				foreach (DataColumn col in dt.Columns)
				{
					dict[col.ColumnName] = dr[col];
				}
				yield return dict;
			}
		}

		/// <summary>
		/// Double-checked locking: the outer null check skips the lock once the engine exists, and
		/// the inner check stops two threads that both saw null from each building an engine.
		/// </summary>
		private static IDbAccessImplementation GetDbAccessImplementation()
		{
			if (dbEngine == null)
			{
				lock (dbEngineLock)
				{
					if (dbEngine == null)
					{
						// Any engine value other than SQLite selects the SQL Server
						// implementation.
						dbEngine = Application.GetDbEngine() != DbEngine.SQLite ? new DbAccessSQLServer() : (IDbAccessImplementation)new DbAccessSQLite();
					}
				}
			}
			return dbEngine;
		}

		public static string GetViewDefinition(string viewName, string connectionString, IContext context)
		{
			var paramViewName = CreateParameterString("viewName", viewName);
			// Reads SQL Server's sys.views catalog, so it fits the SQL Server engine. When no view
			// matches, ExecuteScalar yields null and the cast gives null.
			return (string)ExecuteScalar("SELECT OBJECT_DEFINITION(object_id) as definition FROM sys.views WHERE name = @viewName ORDER BY name",
				new List<DbParameter> { paramViewName }, connectionString, context);
		}

		public static DbParameter CreateParameterString(string name, string value)
		{
			return GetDbAccessImplementation().CreateParameterString(name, value);
		}

		public static DbParameter CreateParameterDateTime(string name, DateTime? value)
		{
			return GetDbAccessImplementation().CreateParameterDateTime(name, value);
		}

		public static DbParameter CreateParameterDecimal(string name, Decimal? value)
		{
			return GetDbAccessImplementation().CreateParameterDecimal(name, value);
		}

		public static DbParameter CreateParameterLong(string name, long? value)
		{
			return GetDbAccessImplementation().CreateParameterLong(name, value);
		}

		public static DbParameter CreateParameterBool(string name, bool value)
		{
			// Booleans are bound as a one-character string rather than a bit: YUtils.Bool2Char
			// supplies the character, and CreateParameterString binds it.
			return GetDbAccessImplementation().CreateParameterString(name, YUtils.Bool2Char(value).ToString());
		}

		public static DbParameter CreateParameterOutputLong(string name)
		{
			return GetDbAccessImplementation().CreateParameterOutputLong(name);
		}

        public static int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context)
        {
            // A null timeout lets the engine apply its own default; for SQLite that is 60000 ms.
            return ExecuteSQL(sql, parameters, connectionString, context, null);
        }

		public static int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context, int? timeout)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}

			sql = ReplaceInlineParameters(sql, context, parameters);
			try
			{
				// With a timeout the five-argument engine overload runs; otherwise the engine's
				// default-timeout overload runs.
				return timeout.HasValue ? GetDbAccessImplementation().ExecuteSQL(sql, parameters, connectionString, context, timeout.Value) : GetDbAccessImplementation().ExecuteSQL(sql, parameters, connectionString, context);
			}
			catch (Exception ex)
			{
				// Parameter names and values are logged with the SQL, including any
				// USUA_CODIGO_LOGIN that was appended above.
				Log.wl($"{ex}. SQL:{ sql},parameters:{Serialize(parameters)}",2,  context);
				throw;
			}
		}

		public static long ExecuteInsertAndReturnIdentity(string sql, List<DbParameter> parameters, string connectionString, IContext context)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}

			sql = ReplaceInlineParameters(sql, context, parameters);
			try
			{
				return GetDbAccessImplementation().ExecuteInsertAndReturnIdentity(sql, parameters, connectionString, context);
			}
			catch (Exception ex)
			{
				Log.wl($"{ex}. SQL:{ sql},parameters:{Serialize(parameters)}",2,  context);
				throw;
			}
		}

		/// <summary>
		/// Runs one statement once per parameter set. There is no null defaulting or token
		/// rewriting here, so parameterList and its sets reach the engine as given; under SQLite
		/// the sets share one transaction and the affected-row counts are summed.
		/// </summary>
		public static int ExecuteMultivaluedSQL(string sql, List<List<DbParameter>> parameterList, string connectionString, IContext context)
		{

			try
			{
				return GetDbAccessImplementation().ExecuteMultivaluedSQL(sql, parameterList, connectionString, context);
			}
			catch (Exception ex)
			{
				Log.wl($"{ex}. SQL:{ sql}",3,  context);
				throw;
			}
		}

		public static List<DbParameter> ExecuteSP(string sql, List<DbParameter> parameters, string connectionString, IContext context)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}

			try
			{
				return GetDbAccessImplementation().ExecuteSP(sql, parameters, connectionString, context);

			}
			catch (Exception ex)
			{
				Log.wl($"{ex}. SQL:{ sql},parameters:{Serialize(parameters)}",3,  context);
				throw;
			}
		}

		public static void ExecuteMultiSentenceSQL(string sql, string connectionString, IContext context)
		{
			// No logging or token rewriting here; exceptions propagate unchanged.
			GetDbAccessImplementation().ExecuteMiltSentenceSQL(sql, connectionString, context);
		}

		public static void ExecuteMultiSentenceSQL(string sql, string connectionString, IContext context, int timeout, List<DbParameter> parameters = null)
		{
			GetDbAccessImplementation().ExecuteMiltSentenceSQL(sql, connectionString, context, timeout, parameters);
		}

		/// <summary>
		/// Formats each parameter as name:value joined by commas, e.g.
		/// "USUA_CODIGO_LOGIN:42,name:abc". A DBNull value prints as an empty string, and a null or
		/// empty list gives the text "null".
		/// </summary>
		private static string Serialize(List<DbParameter> parameters)
		{
			if (parameters == null || parameters.Count == 0)
			{
				return "null";
			}

			return string.Join(",", parameters.Select(p => $"{p.ParameterName}:{p.Value}"));
		}

		public static Object ExecuteScalar(string sql, List<DbParameter> parameters, string connectionString, IContext context)
		{
			if (parameters == null)
			{
				parameters = new List<DbParameter>();
			}
			sql = ReplaceInlineParameters(sql, context, parameters);
			Object retorno;
			// Unlike the other entry points, ExecuteScalar has no catch, so failures are not
			// logged here.
			using (FineProfiler.Measure("SQL.ExecuteScalar"))
			{
				 retorno = GetDbAccessImplementation().ExecuteScalar(sql, parameters, connectionString, context);
			}
			// A database NULL is turned into C# null so callers need only one null check. A query
			// returning no rows also reaches callers as null.
			if (retorno is DBNull)
			{
				return null;
			}
			return retorno;
		}

		public static void CreateDatabase(string databaseName, string connectionString)
		{
			GetDbAccessImplementation().CreateDatabase(databaseName, connectionString);
		}

		public static void DropDatabase(string name, string connectionString)
		{
			// Bracket-quotes the name and doubles any ] inside it so the name cannot end the
			// identifier early, e.g. "a]b" becomes "[a]]b]"; a null name becomes "[]".
			string quotedName = "[" + (name ?? string.Empty).Replace("]", "]]") + "]";
			// SINGLE_USER WITH ROLLBACK IMMEDIATE rolls back and disconnects other sessions so
			// their open connections do not block the DROP.
			string sql = "ALTER DATABASE " + quotedName + " SET SINGLE_USER WITH ROLLBACK IMMEDIATE;DROP DATABASE " + quotedName;

			// Context is null here, so this sql must never contain #USUA_CODIGO#; the engine's
			// default timeout applies.
			ExecuteSQL(sql, null, connectionString, null);
		}

		public static string GetConnectionString(string server, string database, string username, string password)
		{
			string con;
			// A null or empty username selects Windows integrated security; otherwise a SQL login
			// with User ID and password is built.
			if (string.IsNullOrEmpty(username))
			{
				con = "Data Source=" + server + ";Initial Catalog=" + database + ";Persist Security Info=True;TrustServerCertificate=True;Integrated Security=SSPI;";
			}
			else
			{
				con = "Data Source=" + server + ";Initial Catalog=" + database + ";Persist Security Info=True;TrustServerCertificate=True;User ID=" + username + ";password=" + password;
			}
			// The password is masked by replacing the exact text "password=" plus its value, so
			// "...;password=abc" is logged as "...;password=***".
			Log.wl(con.Replace("password=" + password, "password=***"),0,null);
			return con;
		}

		public static int GetNextValueFromSequence(string sequenceName, string connectionString, IContext context)
		{
			return GetDbAccessImplementation().GetNextValueFromSequence(sequenceName, connectionString, context);
		}

		public static DataTable GetPaginatedDataTable(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context)
		{
			if (string.IsNullOrEmpty(strOrderBy))
			{
				// With no order given, results are sorted by the first select item up to its first
				// space, e.g. "id AS code, name" gives "id".
				strOrderBy = strSelect.Split(',')[0].Split(' ')[0];
			}

			return GetDbAccessImplementation().GetPaginatedDataTable(strSelect, strFrom, strCondiciones, strOrderBy, strGroupBy, intRegistoDesde, intRegistroHasta, dbParameters, connectionString, context);
		}

		public static Task<DataTable> GetPaginatedDataTableAsync(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context)
		{
			if (string.IsNullOrEmpty(strOrderBy))
			{
				// Same default ordering rule as the synchronous version.
				strOrderBy = strSelect.Split(',')[0].Split(' ')[0];
			}

			return GetDbAccessImplementation().GetPaginatedDataTableAsync(strSelect, strFrom, strCondiciones, strOrderBy, strGroupBy, intRegistoDesde, intRegistroHasta, dbParameters, connectionString, context);
		}

		public static string BuildSpecialFilterConditions(IEnumerable<IColumn> columnas, string fastFilter, bool blnUnidosPorAND = false)
		{
			return GetDbAccessImplementation().BuildSpecialFilterConditions(columnas, fastFilter, blnUnidosPorAND);
		}
		/// <summary>
		/// Splits on ';' and then at the first '=', so a value containing '=' is kept whole. Keys
		/// are trimmed and matched without case, and the first matching pair wins. A missing key
		/// throws ArgumentOutOfRangeException; null or empty input throws ArgumentNullException.
		/// </summary>
		internal static string GetUserNameFromConnectionString(string con)
		{
			if (string.IsNullOrEmpty(con))
				throw new ArgumentNullException(nameof(con));

			// Recorrer los pares clave=valor separados por ';'
			foreach (var pair in con.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
			{
				int idx = pair.IndexOf('=');
				// idx > 0 skips pieces that have no '=' or that begin with '='.
				if (idx > 0)
				{
					var key = pair.Substring(0, idx).Trim();
					var value = pair.Substring(idx + 1).Trim();

					// Algunas cadenas usan "User ID", otras "UserID" o "UID"
					if (string.Equals(key, "User ID", StringComparison.OrdinalIgnoreCase) ||
						string.Equals(key, "UserID", StringComparison.OrdinalIgnoreCase) ||
						string.Equals(key, "UID", StringComparison.OrdinalIgnoreCase))
					{
						return value;
					}
				}
			}

			throw new ArgumentOutOfRangeException(nameof(con), "User ID not found in connection string");
		}

		/// <summary>
		/// Same parsing as GetUserNameFromConnectionString, but it matches Password or Pwd; the
		/// value is returned trimmed.
		/// </summary>
		internal static string GetPasswordFromConnectionString(string con)
		{
			if (string.IsNullOrEmpty(con))
				throw new ArgumentNullException(nameof(con));

			// Recorrer los pares clave=valor separados por ';'
			foreach (var pair in con.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
			{
				int idx = pair.IndexOf('=');
				if (idx > 0)
				{
					var key = pair.Substring(0, idx).Trim();
					var value = pair.Substring(idx + 1).Trim();

					// Algunas cadenas usan "password", otras "pwd"
					if (string.Equals(key, "Password", StringComparison.OrdinalIgnoreCase) ||
						string.Equals(key, "Pwd", StringComparison.OrdinalIgnoreCase))
					{
						return value;
					}
				}
			}

			throw new ArgumentOutOfRangeException(nameof(con), "Password not found in connection string");
		}

		internal static string GetServerFromConnectionString(string con)
		{
			if (string.IsNullOrEmpty(con))
				throw new ArgumentNullException(nameof(con));

			// Unlike the two parsers above, this looks for the literal text "Data Source=" without
			// regard to case, so "Server=" or "Data Source =" with a space is not found.
			const string key = "Data Source=";
			int idx = con.IndexOf(key, StringComparison.OrdinalIgnoreCase);
			if (idx < 0)
				throw new ArgumentOutOfRangeException(nameof(con), "Data Source not found in connection string");

			int start = idx + key.Length;
			var rest = con.Substring(start);

			// The value runs to the next ';' or to the end, untrimmed: "Data Source=db1;Initial
			// Catalog=x" gives "db1".
			int end = rest.IndexOf(';');
			if (end < 0)
				return rest;

			return rest.Substring(0, end);
		}


	}

}
