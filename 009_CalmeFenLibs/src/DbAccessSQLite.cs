/*
 * SQLite implementation of IDbAccessImplementation, used by DatabaseAccess when the configured
 * engine is SQLite. Each database operation opens its own SqliteConnection from a connection
 * string filtered down to the keys the SQLite provider accepts, runs one command with the caller's
 * parameters, and disposes the connection, so no connection is shared between calls. Parameter
 * factories map null to DBNull. A static lock serializes inserts that read back the new row id,
 * and paging is done by building LIMIT/OFFSET text.
 */
using Microsoft.Data.Sqlite;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Threading.Tasks;
using CalmeFen.Interfaces;

namespace CalmeFen.Libs
{
	internal class DbAccessSQLite : IDbAccessImplementation
	{
		/// <summary>
		/// Matched without case by AdaptConnectionString. Other keys, such as SQL Server's Initial
		/// Catalog or Integrated Security, are dropped so those keywords never reach
		/// SqliteConnection.
		/// </summary>
		private static readonly HashSet<string> SupportedKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
		{
			"Data Source","DataSource","Mode","Cache","Password",
			"Foreign Keys","Recursive Triggers","Default Timeout","Pooling"
		};

		//para evitar error en SQLite por una doble llamada a Identity desde varios threads..
		private static object lockInsertIdentity = new object();

		static DbAccessSQLite()
		{
			//Inicializa SQLIteProvider. Sin ello, error 'You need to call SQLitePCL.Batteries_V2.Init() before you can use the SQLite provider. ...'
			SQLitePCL.Batteries_V2.Init();
		}

		private static SqliteConnection CreateConnection(string connectionString)
		{
			return new SqliteConnection(AdaptConnectionString(connectionString));
		}

		/// <summary>
		/// Example: "Data Source=app.db;Initial Catalog=x;Pooling=False" becomes "Data
		/// Source=app.db;Pooling=False". Null or empty input is returned unchanged, and pieces
		/// without '=' are dropped. Kept pieces are trimmed but keep their original key spelling
		/// and value.
		/// </summary>
		internal static string AdaptConnectionString(string connectionString)
		{
			if (string.IsNullOrEmpty(connectionString)) return connectionString;

			var parts = connectionString.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
			var filtered = new List<string>();

			foreach (var part in parts)
			{
				var idx = part.IndexOf('=');
				if (idx > 0)
				{
					var key = part.Substring(0, idx).Trim();
					if (SupportedKeys.Contains(key))
						filtered.Add(part.Trim());
				}
			}

			return string.Join(";", filtered);
		}

		public DataTable GetDataTable(string sql, string connectionString, IContext context, List<DbParameter> parameters)
		{
			using (var sqlCon = CreateConnection(connectionString))
			{
				using (var command = new SqliteCommand(sql, sqlCon))
				{
					if (parameters != null)
					{
						command.Parameters.AddRange(parameters.ToArray());
					}
					sqlCon.Open();
					var dt = new DataTable();
					var reader = command.ExecuteReader();
					// Load would type a column by the value of the first row and cut a later 12.5 to
					// 12: money columns are typed by their declaration, and a column whose first value
					// is whole (a sum, say) keeps each value as it is stored.
					for (int i = 0; i < reader.FieldCount; i++)
					{
						// The declared type is uppercased before matching: "decimal(10,2)" becomes
						// "DECIMAL(10,2)" and gives a decimal column, exactly "INTEGER" gives an
						// object column, and any other type is left for Load to infer.
						var declared = reader.GetDataTypeName(i).ToUpperInvariant();
						var type = declared.StartsWith("NUMERIC") || declared.StartsWith("DECIMAL") || declared.StartsWith("MONEY") ? typeof(decimal)
							: declared == "INTEGER" ? typeof(object) : null;
						// The Contains check skips a second result column with the same name,
						// since DataTable column names must be unique; Load then fills the
						// predeclared columns by name.
						if (type != null && !dt.Columns.Contains(reader.GetName(i)))
							dt.Columns.Add(reader.GetName(i), type);
					}
					dt.Load(reader);
					return dt;
				}
			}
		}

		public async Task<DataTable> GetDataTableAsync(string sql, string connectionString, IContext context, List<DbParameter> parameters)
		{
			throw new NotImplementedException();
		}

		public int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context)
		{
			// With no timeout given, the busy timeout is 60000 ms, i.e. 60 seconds.
			return ExecuteSQL(sql, parameters, connectionString, context, 60000);
		}

		public int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context, int timeout)
		{
			int retorno = 0;
			using (var sqlCon = CreateConnection(connectionString))
			{
				sqlCon.Open();
				SetBusyTimeout(sqlCon, timeout);

				using (var command = new SqliteCommand(sql, sqlCon))
				{
					if (parameters != null)
					{
						command.Parameters.AddRange(parameters.ToArray());
					}
					retorno = command.ExecuteNonQuery();
				}
			}
			return retorno;
		}

		public long ExecuteInsertAndReturnIdentity(string sql, List<DbParameter> parameters, string connectionString, IContext context)
		{
			long retorno;
			// The insert and the last_insert_rowid() read share one connection, and that value is
			// per connection, so it belongs to this insert; the static lock also serializes these
			// calls across threads in the process.
			lock (lockInsertIdentity)
			{
				using (var sqlCon = CreateConnection(connectionString))
				{
					using (var command = new SqliteCommand(sql, sqlCon))
					{
						if (parameters != null)
						{
							command.Parameters.AddRange(parameters.ToArray());
						}
						sqlCon.Open();
						command.ExecuteNonQuery();
						using (var command2 = new SqliteCommand("SELECT last_insert_rowid()", sqlCon))
						{
							// SQLite returns the row id as an INTEGER, which the provider hands
							// back as long, so the cast holds. If nothing was inserted, the value
							// is that connection's previous one, 0 on a fresh connection.
							retorno = (long)command2.ExecuteScalar();
						}
					}
				}
			}

			return retorno;
		}

		public int ExecuteMultivaluedSQL(string sql, List<List<DbParameter>> parameterList, string connectionString, IContext context)
		{
			int retorno = 0;
			using (var sqlCon = CreateConnection(connectionString))
			{
				sqlCon.Open();

				// All parameter sets run in one transaction: if any ExecuteNonQuery throws, Commit
				// is never reached and disposing the transaction rolls back the earlier sets.
				// Three sets that each affect one row return 3.
				using (var dbTrans = sqlCon.BeginTransaction())
				{
					using (var command = new SqliteCommand(sql, sqlCon))
					{
						command.Transaction = dbTrans;
						foreach (var parameters in parameterList)
						{
							// Clearing first keeps one set's parameters from carrying into the
							// next; a null set runs the statement with no parameters.
							command.Parameters.Clear();
							if (parameters != null)
								command.Parameters.AddRange(parameters.ToArray());

							retorno += command.ExecuteNonQuery();
						}
					}
					dbTrans.Commit();
				}
			}
			return retorno;
		}

		public object ExecuteScalar(string sql, List<DbParameter> parameters, string connectionString, IContext context)
		{
			object retorno;
			using (var sqlCon = CreateConnection(connectionString))
			{

				using (var command = new SqliteCommand(sql, sqlCon))
				{
					if (parameters != null)
					{
						command.Parameters.AddRange(parameters.ToArray());
					}
					sqlCon.Open();
					// The raw provider value is returned, DBNull included;
					// DatabaseAccess.ExecuteScalar turns DBNull into null.
					retorno = command.ExecuteScalar();
				}
			}
			return retorno;
		}

		public void ExecuteMiltSentenceSQL(string sql, string connectionString, IContext context)
		{
			throw new NotImplementedException();
		}

		public void ExecuteMiltSentenceSQL(string sql, string connectionString, IContext context, int timeout, List<DbParameter> parameters = null)
		{
			throw new NotImplementedException();
		}

		public void CreateDatabase(string databaseName, string connectionString)
		{
			throw new NotImplementedException();
		}

		public DbParameter CreateParameterString(string name, string value)
		{
			// Casting value to object lets ?? fall back to DBNull.Value, so a null value binds SQL
			// NULL; the other factories below do the same.
			return new SqliteParameter() { DbType = DbType.String, ParameterName = name, Value = (object)value ?? DBNull.Value };
		}

		public DbParameter CreateParameterDateTime(string name, DateTime? value)
		{
			return new SqliteParameter() { DbType = DbType.DateTime, ParameterName = name, Value = (object)value ?? DBNull.Value };
		}

		public DbParameter CreateParameterDecimal(string name, Decimal? value)
		{
			return new SqliteParameter() { DbType = DbType.Decimal, ParameterName = name, Value = (object)value ?? DBNull.Value };
		}

		public DbParameter CreateParameterLong(string name, long? value)
		{
			return new SqliteParameter() { DbType = DbType.Int64, ParameterName = name, Value = (object)value ?? DBNull.Value };
		}

		public DataTable GetDataTableFromSP(string sql, string connectionString, IContext context, List<DbParameter> parameters)
		{
			throw new NotImplementedException();
		}

		public List<DbParameter> ExecuteSP(string sp, List<DbParameter> parameters, string connectionString, IContext context)
		{
			throw new NotImplementedException();
		}

		public void DecryptDB(string connectionString)
		{
			using (var sqlCon = CreateConnection(connectionString))
			{
				sqlCon.Open();
				sqlCon.Close();
			}
		}

		public void EncryptDB(string connectionString, string password)
		{
			using (var sqlCon = CreateConnection(connectionString))
			{
				sqlCon.Open();
				sqlCon.Close();            
			}
		}

		public DbParameter CreateParameterOutputLong(string name)
		{
			throw new NotImplementedException();
		}

		public int GetNextValueFromSequence(string sequenceName, string connectionString, IContext context)
		{
			throw new NotImplementedException();
		}

		private static void SetBusyTimeout(SqliteConnection sqlCon, int timeoutMilliseconds)
		{
			// Configura el PRAGMA busy_timeout (valor en milisegundos)
			using (var tcmd = new SqliteCommand($"PRAGMA busy_timeout={timeoutMilliseconds};", sqlCon))
			{
				tcmd.ExecuteNonQuery();
			}
		}

		public DataTable GetPaginatedDataTable(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context)
		{
			// The paged query runs through GetDataTable, so the declared-type column rules apply;
			// no #USUA_CODIGO# rewriting happens on this path.
			string sql = GetPaginatedSQL(strSelect, strFrom, strCondiciones, strOrderBy, strGroupBy, intRegistoDesde, intRegistroHasta);

			return GetDataTable(sql, connectionString, context, dbParameters);
		}

		public async Task<DataTable> GetPaginatedDataTableAsync(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context)
		{
			string sql = GetPaginatedSQL(strSelect, strFrom, strCondiciones, strOrderBy, strGroupBy, intRegistoDesde, intRegistroHasta);

			return await GetDataTableAsync(sql, connectionString, context, dbParameters);
		}

		private static string GetPaginatedSQL(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, long intRegistoDesde, long intRegistroHasta)
		{
			string sql = "SELECT " + strSelect + " FROM " + strFrom;
			if (!string.IsNullOrEmpty(strCondiciones))
			{
				sql += " WHERE " + strCondiciones;
			}

			if (!string.IsNullOrEmpty(strGroupBy))
			{
				// strGroupBy is appended as given, so it must carry its own GROUP BY keyword,
				// while WHERE and ORDER BY are added here.
				sql += " " + strGroupBy;
			}

			if (!string.IsNullOrEmpty(strOrderBy))
			{
				sql += " ORDER BY " + strOrderBy;
			}

			// intRegistroHasta is exclusive: from 20 to 30 gives "LIMIT 10 OFFSET 20", ten rows
			// starting at zero-based position 20.
			sql += " LIMIT " + (intRegistroHasta - intRegistoDesde).ToString() + " OFFSET " + intRegistoDesde.ToString();
			return sql;
		}

		public string BuildSpecialFilterConditions(IEnumerable<IColumn> columnas, string fastFilter, bool blnUnidosPorAND = false)
		{
			throw new NotImplementedException();
		}
	}
}
