/*
 * Runs SQL Server work through Microsoft.Data.SqlClient, and each public call opens its own
 * SqlConnection from the given connection string, builds one SqlCommand, attaches the caller's
 * DbParameter list and disposes both before returning. Query methods fill DataTables, while
 * execute methods return row counts, scalars, output parameters or a new identity value; the
 * script runner splits text on GO lines and runs each batch on its own. Paging SQL and free-text
 * filter clauses are assembled as strings, and the paging text goes through
 * DatabaseAccess.ReplaceInlineParameters before GetDataTable or GetDataTableAsync runs it. No
 * instance state is kept, so calls don't depend on each other's order; several methods pass
 * failures to Log.wl with the SQL text and rethrow.
 */
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using CalmeFen.Interfaces;

using System.Threading.Tasks;
using System.Text.RegularExpressions;

namespace CalmeFen.Libs
{
    /// <summary>
    /// Holds no fields besides two constants and a static regex, so one instance can serve any
    /// number of calls.
    /// </summary>
    public class DbAccessSQLServer : IDbAccessImplementation
    {
        /// <summary>
        /// Used as SqlCommand.CommandTimeout, which is in seconds, so most commands here may run up
        /// to 30 minutes; ExecuteMultivaluedSQL and CreateDatabase don't set it and keep the
        /// SqlCommand default.
        /// </summary>
        private const int K_COMMAND_TIMEOUT = 1800;
        /// <summary>
        /// Threshold handed to LogWatch.LogWarningIfGreaterThan in ExecuteScalar.
        /// </summary>
        private const int K_COMMAND_TIME_WARNING = 30;

        public DataTable GetDataTable(string sql, string connectionString, IContext context, List<DbParameter> parameters)
        {

            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    using (SqlCommand command = new SqlCommand(sql, connection))
                    {
                        command.CommandTimeout = K_COMMAND_TIMEOUT;
                        if (parameters != null)
                        {
                            command.Parameters.AddRange(parameters.ToArray());
                        }
                        // SqlDataAdapter.Fill opens the closed connection itself and closes it
                        // again, which is why there is no explicit Open here.
                        SqlDataAdapter da = new SqlDataAdapter(command);
                        DataSet ds = new DataSet();
                        da.Fill(ds);
                        // Only the first result set is returned; a statement that yields no result
                        // set leaves the DataSet empty, so this indexer throws and the catch below
                        // logs and rethrows it.
                        return ds.Tables[0];
                    }
                }
            }
            catch (Exception exc)
            {
                Log.wl("[GetDataTable]sql:" + sql, exc, context);
                throw;
            }
        }
        public async Task<DataTable> GetDataTableAsync(string sql, string connectionString, IContext context, List<DbParameter> parameters)
        {

            try
            {
                using (SqlConnection sqlCon = new SqlConnection(connectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, sqlCon))
                    {
                        cmd.CommandTimeout = K_COMMAND_TIMEOUT;
                        if (parameters != null && parameters.Count > 0)
                        {
                            cmd.Parameters.AddRange(parameters.ToArray());
                        }
                        DataTable dt = new DataTable();
                        // ConfigureAwait(false) lets the continuations run on any thread rather
                        // than the caller's captured context.
                        await sqlCon.OpenAsync().ConfigureAwait(continueOnCapturedContext: false);

                        using (SqlDataReader rdr = await cmd.ExecuteReaderAsync().ConfigureAwait(continueOnCapturedContext: false))
                        {
                            dt.Load(rdr);
                        }

                        return dt;
                    }
                }
            }
            catch (Exception exc)
            {
                Log.wl("[GetDataTableAsync]sql:" + sql, exc, context);
                throw;
            }
        }
        /// <summary>
        /// Unlike GetDataTable there is no catch here, so failures reach the caller without going
        /// through Log.wl.
        /// </summary>
        public DataTable GetDataTableFromSP(string sql, string connectionString, IContext context, List<DbParameter> parameters)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                using (SqlCommand command = new SqlCommand(sql, connection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandTimeout = DbAccessSQLServer.K_COMMAND_TIMEOUT;
                    if (parameters != null && parameters.Count > 0)
                    {
                        command.Parameters.AddRange(parameters.ToArray());
                    }
                    DataTable dt = new DataTable();
                    connection.Open();
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        dt.Load(reader);
                    }
                    return dt;
                }
            }
        }
        /// <summary>
        /// Returns ExecuteNonQuery's affected-row count; the caller picks the timeout in seconds,
        /// and the four-argument overload below supplies K_COMMAND_TIMEOUT.
        /// </summary>
        public int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context, int timeout)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    using (SqlCommand command = new SqlCommand(sql, connection))
                    {
                        command.CommandTimeout = timeout;
                        if (parameters != null && parameters.Count > 0)
                        {
                            command.Parameters.AddRange(parameters.ToArray());
                        }
                        connection.Open();
                        return command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception exc)
            {
                Log.wl("ExecuteSQL:" + sql, exc, context);
                throw;
            }
        }
        public int ExecuteSQL(string sql, List<DbParameter> parameters, string connectionString, IContext context)
        {
            return ExecuteSQL(sql, parameters, connectionString, context, DbAccessSQLServer.K_COMMAND_TIMEOUT);
        }
        public List<DbParameter> ExecuteSP(string sp, List<DbParameter> parameters, string connectionString, IContext context)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                using (SqlCommand command = new SqlCommand(sp, connection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandTimeout = DbAccessSQLServer.K_COMMAND_TIMEOUT;
                    if (parameters != null && parameters.Count > 0)
                    {
                        command.Parameters.AddRange(parameters.ToArray());
                    }
                    connection.Open();
                    command.ExecuteNonQuery();
                    // Output parameter values are filled once ExecuteNonQuery completes, so the
                    // returned list, which holds input and output parameters alike, is how callers
                    // read values such as one made by CreateParameterOutputLong.
                    return command.Parameters.Cast<DbParameter>().ToList();
                }
            }
        }

        /// <summary>
        /// Multiline makes ^ and $ match at each line, so only a line holding GO alone with
        /// optional spaces or tabs splits, in any letter case; a \r left before the newline would
        /// stop the match, which is why SplitByGoBatches turns \r\n into \n first.
        /// </summary>
        private readonly static Regex GoBatchSeparator = new Regex(@"^[ \t]*GO[ \t]*$",
          RegexOptions.Compiled | RegexOptions.IgnoreCase | RegexOptions.Multiline);

        /// <summary>
        /// Takes a SQL script, splits it into batches as seperated by GO statements
        /// </summary>
        public static string[] SplitByGoBatches(string sql)
        {
            sql = sql.Replace("\r\n", "\n"); //To ensure regex still works
            // For example "a\nGO\nb" gives "a\n" and "\nb"; pieces that are empty or whitespace,
            // such as text after a trailing GO, are dropped.
            return GoBatchSeparator.Split(sql).Where(commandText => !string.IsNullOrWhiteSpace(commandText)).ToArray();
        }

        /// <summary>
        /// Each batch gets fresh clones of the parameters because a SqlParameter already held by
        /// one SqlParameterCollection can't be added to another; every parameter must implement
        /// ICloneable or the cast throws. Batches run on separate connections, so one failing batch
        /// leaves earlier batches applied.
        /// </summary>
        public void ExecuteMiltSentenceSQL(string sql, string connectionString, IContext context, int timeout, List<DbParameter> parameters = null)
        {
            foreach (var batch in SplitByGoBatches(sql))
                ExecuteSQL(batch, parameters?.Select(p => (DbParameter)((ICloneable)p).Clone()).ToList(), connectionString, context, timeout);
        }
        public void ExecuteMiltSentenceSQL(string sql, string connectionString, IContext context)
        {
            ExecuteMiltSentenceSQL(sql, connectionString, context, DbAccessSQLServer.K_COMMAND_TIMEOUT);
        }

            public object ExecuteScalar(string sql, List<DbParameter> parameters, string connectionString, IContext context)
        {
            using (var connection = new SqlConnection(connectionString))
            {
                using (var command = new SqlCommand(sql, connection))
                {
                    command.CommandTimeout = DbAccessSQLServer.K_COMMAND_TIMEOUT;
                    if (parameters != null && parameters.Count > 0)
                    {
                        command.Parameters.AddRange(parameters.ToArray());
                    }
                    connection.Open();
                    // The watch starts after Open, so only the command's own execution time is
                    // compared with K_COMMAND_TIME_WARNING.
                    LogWatch sw = new LogWatch();
                    var res = command.ExecuteScalar();
                    sw.LogWarningIfGreaterThan(K_COMMAND_TIME_WARNING, "ExcecuteScalar longer than expected", sql, context);
                    return res;
                }
            }
        }
        public void CreateDatabase(string databaseName, string connectionString)
        {
            // sys.database_files type 0 is the data file of the database the connection string
            // points at; its folder is reused, so a data file at C:\Data\app.mdf puts database X
            // at C:\Data\X.mdf and C:\Data\X.ldf.
            string path = Path.GetDirectoryName((string)ExecuteScalar("select physical_name from sys.database_files where type = 0", null, connectionString, null));

            // databaseName is placed into the statement text as is, and also forms the logical
            // file names, such as X_Data and X_Log.
            var sql = "CREATE DATABASE " + databaseName + " ON PRIMARY " +
                      "(NAME = " + databaseName + "_Data, " +
                      "FILENAME = '" + path + @"\" + databaseName + ".mdf', " +
                      "SIZE = 6MB, FILEGROWTH = 10%) " +
                      "LOG ON (NAME = " + databaseName + "_Log, " +
                      "FILENAME = '" + path + @"\" + databaseName + ".ldf', " +
                      "SIZE = 1MB, " +
                      "FILEGROWTH = 10%)";

            using (var connection = new SqlConnection(connectionString))
            {
                using (var command = new SqlCommand(sql, connection))
                {
                    connection.Open();
                    command.ExecuteNonQuery();
                    return;
                }
            }
        }

        public DbParameter CreateParameterString(string name, string value)
        {
            // The value goes through YUtils.DbNullIfNull and DbType is set explicitly rather than
            // inferred from the value; the three creators below follow the same pattern.
            return new SqlParameter(name, YUtils.DbNullIfNull(value))
            {
                DbType = DbType.String
            };

        }
        public DbParameter CreateParameterDecimal(string name, decimal? value)
        {
            return new SqlParameter(name, YUtils.DbNullIfNull(value))
            {
                DbType = DbType.Decimal
            };
        }
        public DbParameter CreateParameterLong(string name, long? value)
        {
            return new SqlParameter(name, YUtils.DbNullIfNull(value))
            {
                DbType = DbType.Int64
            };
        }
        public DbParameter CreateParameterDateTime(string name, DateTime? value)
        {
            return new SqlParameter(name, YUtils.DbNullIfNull(value))
            {
                DbType = DbType.DateTime
            };
        }

        /// <summary>
        /// SQL Server keeps its own encryption; there is nothing to do on the database file.
        /// </summary>
        public void DecryptDB(string connectionString)
        {
        }

        /// <summary>
        /// Does nothing and ignores the password, the same as DecryptDB.
        /// </summary>
        public void EncryptDB(string connectionString, string password)
        {
        }

        public DbParameter CreateParameterOutputLong(string name)
        {
            // No value is set; after ExecuteSP runs, the value is read from the returned parameter
            // list.
            return new SqlParameter()
            {
                ParameterName = name,
                DbType = DbType.Int64,
                Direction = ParameterDirection.Output
            };
        }

        /// <summary>
        /// Runs the same statement once per parameter list on one command inside one transaction;
        /// an exception skips Commit, and disposing the uncommitted transaction rolls back every
        /// earlier run. Returns the summed row counts, so an empty parameterList commits nothing
        /// and returns 0.
        /// </summary>
        public int ExecuteMultivaluedSQL(string sql, List<List<DbParameter>> parameterList, string connectionString, IContext context)
        {
            int result = 0;
            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();
                using (var transaction = connection.BeginTransaction())
                {
                    using (var command = new SqlCommand(sql, connection, transaction))
                    {
                        foreach (var parameter in parameterList)
                        {
                            // Clearing is needed because the command is reused; otherwise the
                            // previous run's parameters would pile up under duplicate names.
                            command.Parameters.Clear();
                            // A null entry runs the statement once with no parameters.
                            if (parameter != null)
                            {
                                command.Parameters.AddRange(parameter.ToArray());
                            }
                            result += command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
            }
            return result;
        }


        public long ExecuteInsertAndReturnIdentity(string sql, List<DbParameter> parameters, string connectionString, IContext context)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    // SCOPE_IDENTITY is read in the same batch and scope as the insert, so it
                    // returns the identity value that insert generated.
                    var sql2 = sql + ";SELECT SCOPE_IDENTITY()";
                    using (SqlCommand command = new SqlCommand(sql2, connection))
                    {
                        command.CommandTimeout = DbAccessSQLServer.K_COMMAND_TIMEOUT;
                        if (parameters != null && parameters.Count > 0)
                        {
                            command.Parameters.AddRange(parameters.ToArray());
                        }
                        connection.Open();
                        var res = YUtils.UnboxFromDbInt64(command.ExecuteScalar());
                        // res is nullable, and .Value throws when it holds nothing; that exception
                        // is logged with the ExecuteSQL: prefix and rethrown like any other.
                        return res.Value;
                    }
                }
            }
            catch (Exception exc)
            {
                Log.wl("ExecuteSQL:" + sql, exc, context);
                throw;
            }
        }

        public int GetNextValueFromSequence(string sequenceName, string connectionString, IContext context)
        {
            try
            {
                // The double cast first unboxes to Int64, the default type of a SQL Server
                // sequence, then narrows to int.
                return (int)(Int64)DatabaseAccess.ExecuteScalar("SELECT NEXT VALUE FOR " + sequenceName, null, connectionString, null);
            }
            catch (Exception)
            {
                // Seeds the new sequence from the SEQUENCES table: if VALOR there is 41, the
                // sequence is created to start with 42, and the NEXT VALUE call below returns 42.
                int existingValue = GetCurrentValueFromSequence(sequenceName, connectionString, context);
                int initialValue = existingValue + 1;

                DatabaseAccess.ExecuteSQL("create sequence " + sequenceName + " start with " + initialValue.ToString() + " increment by 1", null, connectionString, null);

                return (int)(Int64)DatabaseAccess.ExecuteScalar("SELECT NEXT VALUE FOR " + sequenceName, null, connectionString, null);
            }
        }
        int GetCurrentValueFromSequence(string sequenceName, string connectionString, IContext context)
        {
            // MAX returns NULL when no row has this name, which the check below treats as a first
            // use.
            var value = ExecuteScalar("SELECT MAX(VALOR) FROM SEQUENCES (rowlock) WHERE NOMBRE=@nombre",
                new List<DbParameter> { CreateParameterString("@nombre", sequenceName) }, connectionString, context);
            if (value is System.DBNull || value == null)
            {
                // Records a starting row with VALOR 0, so the caller then creates the sequence
                // starting at 1.
                ExecuteSQL("INSERT INTO SEQUENCES WITH (rowlock) (NOMBRE, VALOR) VALUES (@nombre, 0)",
                    new List<DbParameter> { CreateParameterString("@nombre", sequenceName) }, connectionString, null);
                value = 0;
            }
            return Convert.ToInt32(value);
        }
        public DataTable GetPaginatedDataTable(string strSelect, string strFrom, string strCondiciones, string strOrderBy,
            string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context)
        {
            string sql = GetPaginatedSQL(strSelect, strFrom, strCondiciones, strOrderBy, strGroupBy, intRegistoDesde, intRegistroHasta, dbParameters, context);
            return GetDataTable(sql, connectionString, context, dbParameters);
        }
        public Task<DataTable> GetPaginatedDataTableAsync(string strSelect, string strFrom, string strCondiciones, string strOrderBy,
            string strGroupBy, long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, string connectionString, IContext context)
        {
            string sql = GetPaginatedSQL(strSelect, strFrom, strCondiciones, strOrderBy, strGroupBy, intRegistoDesde, intRegistroHasta, dbParameters, context);
            // The Task is returned without await, so an exception while building the SQL is thrown
            // at the call, not from the Task.
            return GetDataTableAsync(sql, connectionString, context, dbParameters);
        }

        private static string GetPaginatedSQL(string strSelect, string strFrom, string strCondiciones, string strOrderBy, string strGroupBy, 
            long intRegistoDesde, long intRegistroHasta, List<DbParameter> dbParameters, IContext context)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("Select ").Append(strSelect).Append(" from ").Append(strFrom);
            if (!string.IsNullOrEmpty(strCondiciones))
            {
                sb.Append(" WHERE ").Append(strCondiciones);
            }
            if (!string.IsNullOrEmpty(strGroupBy))
            {
                // Appended after a single space with no keyword added, so strGroupBy must carry
                // its own GROUP BY, unlike strCondiciones, which gets WHERE.
                sb.Append(" ").Append(strGroupBy);
            }
            // Row numbers are 1-based: intRegistoDesde 11 and intRegistroHasta 20 give OFFSET 10
            // ROWS FETCH NEXT 10 ROWS ONLY.
            long intOffset = intRegistoDesde - 1;
            if (intOffset < 0)
            {
                intOffset = 0;
            }
            // ORDER BY is always written because SQL Server only accepts OFFSET/FETCH after an
            // ORDER BY, so strOrderBy can't be empty. The fetch count uses the unclamped start, so
            // Desde 0 with Hasta 10 fetches 11 rows.
            sb.Append(" ORDER BY ").Append(strOrderBy)
                .Append(" OFFSET ").Append(intOffset).Append(" ROWS FETCH NEXT ").Append(intRegistroHasta - intRegistoDesde + 1).Append(" ROWS ONLY");

            return DatabaseAccess.ReplaceInlineParameters(sb.ToString(), context, dbParameters);
        }
        /// <summary>
        /// Decides whether a column can take part in the free-text filter: numeric types need the
        /// text to parse as a number in the current UI culture or the invariant culture, date types
        /// need it to parse as a date in the current UI culture only, and any other type always
        /// qualifies.
        /// </summary>
        private static bool CouldBeAValidFilter(string filter, EnumIdTipoDato type)
        {
            double valor;
            DateTime fecha;

            DataType dt = DataType.Obtener(type);
            if (dt.EsNumerico())
            {
                return double.TryParse(filter, NumberStyles.Any, CultureInfo.CurrentUICulture, out valor) ||
                    double.TryParse(filter , NumberStyles.Any, CultureInfo.InvariantCulture, out valor);
            }
            else if (dt.EsAlgunaClaseDeFecha())
            {
                return DateTime.TryParse(filter, CultureInfo.CurrentUICulture, DateTimeStyles.None,out fecha);
            }
            return true;
        }
        public string BuildSpecialFilterConditions(IEnumerable<IColumn> columnasVisibles, string oFiltroEspecial, bool blnUnidosPorAND = false)
        {

            //No hay filtro
            if (string.IsNullOrEmpty(oFiltroEspecial))
            {
                return "";
            }

            StringBuilder sbAND = new StringBuilder("(");
            bool first = true;
            foreach (IColumn col in columnasVisibles.Where(col => CouldBeAValidFilter(oFiltroEspecial, col.dataType)))
            {
                if (!first)
                {
                    sbAND.Append(blnUnidosPorAND ? " and " : " or ");
                }
                else
                {
                    first = false;
                }
                DataType dt = DataType.Obtener(col.dataType);
                // Date columns are turned into text with style 103 (dd/mm/yyyy) so that the LIKE
                // compares the typed text with the formatted date.
                sbAND.Append(dt.EsAlgunaClaseDeFecha() ? "upper(convert(varchar, " + col.field + ", 103))" : col.field);
                sbAND.Append(" LIKE '%' + @filtroEspecial + '%'");
            }
            // A length of 1 means only the opening bracket was written, because no column
            // qualified.
            sbAND.Append(sbAND.Length > 1 ? ")" : "");

            if (sbAND.Length <= 1)
            {
                // A clause that matches no rows, so a filter that fits no column returns an empty
                // result instead of every row.
                return "(1=2)";
            }
            else
            {
                return sbAND.ToString();
            }
        }


    }
}
