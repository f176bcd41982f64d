/*
 * Works out where the local database lives and how to connect to it, reports whether a database
 * lock file is still fresh, and rewrites SQL text for the configured engine. A single shared
 * manager is created lazily and builds its connection string once, in its constructor. For SQL
 * Server that string comes from the meta connection string with a default catalog filled in. For
 * the file engine the meta string gets the resolved database file path, and resolving that path
 * creates the directory and checks write access, logging each step. The static SQL helpers take
 * the engine from the shared instance when one exists, otherwise from Application.GetDbEngine.
 */
using System;
using System.IO;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.Libs;
using Microsoft.Data.SqlClient;

namespace CalmeFen.POS.Core
{
    public class DatabaseManager
    {
        /// <summary>
        /// Age in seconds, since its last write, within which a lock file still counts as held; an
        /// older file is treated as stale.
        /// </summary>
        private const int DB_LOCK_TIMEOUT = 16;

        private string _posRootPath;
        private ClientConfiguration _clientConfiguration;
        private IContext _context;

        private string _connectionString;

        private static DatabaseManager _instance;
        /// <summary>
        /// Built on first access from the SingletonPOS context and client configuration, with the
        /// context root as the POS root path.
        /// </summary>
        public static DatabaseManager Instance
        {
            get
            {
                if (_instance == null)
                {
                    var context = SingletonPOS<Context>.Instance;
                    _instance = new DatabaseManager(context.MapPath(""), SingletonPOS<ClientConfiguration>.Instance, context);
                }

                return _instance;
            }
        }

        /// <summary>
        /// The next Instance access builds a fresh manager from the current singletons; references
        /// already handed out keep working with their old configuration.
        /// </summary>
        public static void ResetInstance()
        {
            _instance = null;
        }

        public DatabaseManager(string posRootPath, ClientConfiguration clientConfiguration, IContext context)
        {
            _posRootPath = posRootPath;
            _clientConfiguration = clientConfiguration;
            _context = context;
            
            // The manager is published before the connection string is built, so static helpers
            // called during construction, such as AddaptToDbEngine and ApplyLimit, see this
            // configuration's engine. If building fails, the previous instance is restored so no
            // half-built manager stays shared.
            var previousInstance = _instance;
            _instance = this; // los llamados a Instance devuelven _instance, el objeto en construcción
            try
            {
                _connectionString = GetConnectionString();
            }
            catch
            {
                _instance = previousInstance;
                throw;
            }
            
        }

        /// <summary>
        /// Set once by the constructor, so later configuration changes only take effect through a
        /// new instance.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                return _connectionString;
            }
        }

       

        /// <summary>
        /// For example, a lock file last written 10 seconds ago gives true and one written 20
        /// seconds ago gives false; at exactly 16 seconds the test is not greater than the limit,
        /// so it still reports locked.
        /// </summary>
        public bool IsDBLocked()
        {
            // SQL Server never uses the lock file, so it is never reported locked.
            if (_clientConfiguration.DbEngine == DbEngine.SqlServer) return false;
            string pid_file;
            // Without a configured DatabasePath the lock lives in the local cache; otherwise it
            // sits in the remote cache under that path.
            if (_clientConfiguration.DatabasePath == null)
                pid_file = Application.GetCacheFileName("lock", _context);
            else
                pid_file = Application.GetRemoteCacheFileName("lock", _context, _clientConfiguration.DatabasePath);

            if (!File.Exists(pid_file))
            {
                return false;
            }
            TimeSpan dif = DateTime.Now - File.GetLastWriteTime(pid_file);
            if (dif.TotalSeconds > DB_LOCK_TIMEOUT)
            {
                return false;
            }
            return true;
        }

        
        

        /// <summary>
        /// Throws if no meta connection string is configured, so the constructor fails rather than
        /// holding an empty string.
        /// </summary>
        private string GetConnectionString()
        {
            var conn = Application.GetMetaConnectionString();
            if (string.IsNullOrWhiteSpace(conn))
            {
                throw new InvalidOperationException("No se configuró la cadena de conexión de la base de datos local.");
            }
            string path;
            if (_clientConfiguration.DbEngine == DbEngine.SqlServer)
            {
                var builder = new SqlConnectionStringBuilder(conn);
                // An empty catalog or "master" is replaced by "yiqipos"; any other catalog the
                // meta string names is kept.
                if (string.IsNullOrWhiteSpace(builder.InitialCatalog) ||
                    string.Equals(builder.InitialCatalog, "master", StringComparison.OrdinalIgnoreCase))
                {
                    builder.InitialCatalog = "yiqipos";
                }
                return builder.ConnectionString;
            }
            // Every "pos.db" in the meta string is replaced by the full file path; a meta string
            // without that text comes back unchanged. GetDatabasePath runs here, so constructing
            // the manager creates directories and writes a probe file.
            path = GetDatabasePath();
            return conn.Replace("pos.db", path);
        }
        /// <summary>
        /// The file name is "pos" + SchemaId + ".v2.db", for example pos3.v2.db for SchemaId 3. It
        /// is placed in the configured DatabasePath if one is set, otherwise in the POS root, or in
        /// LocalAppData\CalmeFen\POS when the root is judged read-only.
        /// </summary>
        public string GetDatabasePath()
        {

            string path;

            if (string.IsNullOrEmpty(_clientConfiguration.DatabasePath))
            {
                // Check if we're running from a read-only installation directory (e.g., Program Files, WindowsApps)
                // If so, redirect database to user's writable LocalAppData folder
                if (IsPathReadOnly(_posRootPath))
                {
                    var localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                    var writablePath = Path.Combine(localAppData, "CalmeFen", "POS");
                    
                    PosLogEntry.WriteToLog(
                        "[DatabaseManager.GetDatabasePath] Detected read-only installation directory, redirecting to LocalAppData:\n" +
                        "  - Read-Only Path: " + _posRootPath + "\n" +
                        "  - Redirecting To: " + writablePath,
                        (int)LogLevel.DBG, _context);
                    
                    path = Path.Combine(writablePath, "pos" + _clientConfiguration.SchemaId.ToString() + ".v2.db");
                }
                else
                {
                    path = Path.Combine(_posRootPath, "pos" + _clientConfiguration.SchemaId.ToString() + ".v2.db");
                }
            }
            else
                path = Path.Combine(_clientConfiguration.DatabasePath, "pos" + _clientConfiguration.SchemaId.ToString() + ".v2.db");
            
            // VALIDATION: Ensure parent directory exists with detailed logging
            var directory = Path.GetDirectoryName(path);
            
            // Failures while preparing the directory are logged and rethrown as
            // InvalidOperationException with a user-facing message. The exception is an
            // UnauthorizedAccessException from directory creation, which propagates unchanged.
            try
            {
                // Log current state
                var preExists = !string.IsNullOrEmpty(directory) && Directory.Exists(directory);
                PosLogEntry.WriteToLog(
                    $"[DatabaseManager.GetDatabasePath] Initializing database path:\n" +
                    $"  - Full Path: {path}\n" +
                    $"  - Directory: {directory ?? "(null)"}\n" +
                    $"  - Directory Exists (before): {preExists}\n" +
                    $"  - DatabasePath Config: {_clientConfiguration.DatabasePath ?? "(empty - using default)"}\n" +
                    $"  - SchemaId: {_clientConfiguration.SchemaId}",
                    (int)LogLevel.DBG, _context);
                
                // Create directory if it doesn't exist
                if (!string.IsNullOrEmpty(directory) && !preExists)
                {
                    PosLogEntry.WriteToLog(
                        $"[DatabaseManager.GetDatabasePath] Creating directory: {directory}",
                        (int)LogLevel.DBG, _context);
                    
                    Directory.CreateDirectory(directory);
                    
                    PosLogEntry.WriteToLog(
                        $"[DatabaseManager.GetDatabasePath] Directory created successfully: {directory}",
                        (int)LogLevel.DBG, _context);
                }
                
                // Validate write permissions by testing with a temp file
                if (!string.IsNullOrEmpty(directory))
                {
                    // The probe either passes or throws; an IOException during it is only logged,
                    // and the path is still returned.
                    try
                    {
                        // A GUID in the name means the probe never overwrites an existing file and
                        // concurrent probes do not collide.
                        var testFile = Path.Combine(directory, ".dbtest_" + Guid.NewGuid().ToString() + ".tmp");
                        File.WriteAllText(testFile, "permission_test");
                        File.Delete(testFile);
                        
                        PosLogEntry.WriteToLog(
                            $"[DatabaseManager.GetDatabasePath] Write permission validated successfully in: {directory}",
                            (int)LogLevel.DBG, _context);
                    }
                    catch (UnauthorizedAccessException permEx)
                    {
                        PosLogEntry.WriteToLog(
                            $"[DatabaseManager.GetDatabasePath] PERMISSION DENIED - No write access to directory:\n" +
                            $"  - Directory: {directory}\n" +
                            $"  - User: {Environment.UserName}\n" +
                            $"  - Machine: {Environment.MachineName}\n" +
                            $"  - Error: {permEx.Message}\n" +
                            $"  - Action Required: Grant write permissions to this user for this directory",
                            (int)LogLevel.ERR, _context);
                        
                        throw new InvalidOperationException(
                            $"No se tienen permisos de escritura en el directorio de la base de datos: {directory}. " +
                            $"Usuario: {Environment.UserName}. " +
                            $"Verifique los permisos del directorio.",
                            permEx);
                    }
                    catch (IOException ioEx)
                    {
                        PosLogEntry.WriteToLog(
                            $"[DatabaseManager.GetDatabasePath] I/O ERROR during permission test:\n" +
                            $"  - Directory: {directory}\n" +
                            $"  - Error: {ioEx.Message}\n" +
                            $"  - Possible Causes: Disk full, network path unavailable, path too long, antivirus blocking\n" +
                            $"  - Action Required: Check disk space, network connectivity, path length (<260 chars)",
                            (int)LogLevel.ERR, _context);
                    }
                }
                
                // Log final state
                var postExists = !string.IsNullOrEmpty(directory) && Directory.Exists(directory);
                // A missing database file is only logged here, not treated as an error.
                var fileExists = File.Exists(path);
                
                PosLogEntry.WriteToLog(
                    $"[DatabaseManager.GetDatabasePath] Database path ready:\n" +
                    $"  - Path: {path}\n" +
                    $"  - Directory Exists (after): {postExists}\n" +
                    $"  - Database File Exists: {fileExists}\n" +
                    $"  - Full Path Length: {path.Length} chars (limit: 260)",
                    (int)LogLevel.DBG, _context);
            }
            catch (UnauthorizedAccessException)
            {
                throw;
            }
            catch (PathTooLongException pathLongEx)
            {
                PosLogEntry.WriteToLog(
                    $"[DatabaseManager.GetDatabasePath] PATH TOO LONG ERROR:\n" +
                    $"  - Path: {path}\n" +
                    $"  - Path Length: {path.Length} chars\n" +
                    $"  - Maximum Allowed: 260 chars\n" +
                    $"  - Directory: {directory}\n" +
                    $"  - Action Required: Use a shorter DatabasePath in configuration or move POS installation to a shorter path",
                    (int)LogLevel.ERR, _context);
                
                throw new InvalidOperationException(
                    $"La ruta de la base de datos es demasiado larga ({path.Length} caracteres, máximo 260). " +
                    $"Ruta: {path}. " +
                    $"Configure un DatabasePath más corto o instale el POS en una ubicación con ruta más corta.",
                    pathLongEx);
            }
            catch (IOException ioEx)
            {
                PosLogEntry.WriteToLog(
                    $"[DatabaseManager.GetDatabasePath] I/O ERROR creating directory:\n" +
                    $"  - Path: {path}\n" +
                    $"  - Directory: {directory}\n" +
                    $"  - Error: {ioEx.Message}\n" +
                    $"  - HResult: 0x{ioEx.HResult:X8}\n" +
                    $"  - Possible Causes:\n" +
                    $"    * Network path unavailable (check \\\\server\\share connectivity)\n" +
                    $"    * Disk full (check free space)\n" +
                    $"    * Invalid characters in path\n" +
                    $"    * Antivirus or security software blocking access\n" +
                    $"  - Action Required: Verify network connectivity, disk space, and path validity",
                    (int)LogLevel.ERR, _context);
                
                throw new InvalidOperationException(
                    $"Error de I/O al crear el directorio de la base de datos: {directory}. " +
                    $"Error: {ioEx.Message}. " +
                    $"Verifique conectividad de red, espacio en disco y validez de la ruta.",
                    ioEx);
            }
            catch (Exception ex)
            {
                PosLogEntry.WriteToLog(
                    $"[DatabaseManager.GetDatabasePath] UNEXPECTED ERROR:\n" +
                    $"  - Path: {path}\n" +
                    $"  - Directory: {directory}\n" +
                    $"  - Error Type: {ex.GetType().Name}\n" +
                    $"  - Error Message: {ex.Message}\n" +
                    $"  - Stack Trace: {ex.StackTrace}\n" +
                    $"  - Action Required: Contact support with this log information",
                    (int)LogLevel.ERR, _context);
                
                throw new InvalidOperationException(
                    $"Error inesperado al preparar la ruta de la base de datos: {path}. " +
                    $"Error: {ex.Message}. " +
                    $"Contacte con soporte técnico.",
                    ex);
            }

            // The directory is known to exist and to have passed the write probe, unless the probe
            // hit an I/O error, which was only logged.
            return path;
        }
        
        /// <summary>
        /// Checks if a path is in a read-only location (Program Files, WindowsApps, etc.)
        /// </summary>
        /// <param name="path">Path to check</param>
        /// <returns>True if the path is read-only, false otherwise</returns>
        private bool IsPathReadOnly(string path)
        {
            // With an empty root the default path is kept rather than being redirected.
            if (string.IsNullOrEmpty(path))
                return false;
                
            try
            {
                // The path is lower-cased for a case-insensitive match. The indicators need a
                // backslash on both sides, so "C:\Program Files\CalmeFen" matches, while a bare
                // "C:\Windows" has no trailing separator and falls through to the write probe.
                var fullPath = Path.GetFullPath(path).ToLowerInvariant();
                
                // Check for known read-only installation directories
                var readOnlyIndicators = new[]
                {
                    @"\program files\",
                    @"\program files (x86)\",
                    @"\windowsapps\",
                    @"\windows\",
                    @"\system32\"
                };
                
                foreach (var indicator in readOnlyIndicators)
                {
                    // This is a substring test, so a folder named windows anywhere in the path
                    // also counts as read-only.
                    if (fullPath.Contains(indicator))
                        return true;
                }
                
                // Additional check: try to create a test file
                try
                {
                    // The probe writes into the root itself; a successful write and delete means
                    // the location is usable.
                    var testFile = Path.Combine(path, ".writetest_" + Guid.NewGuid().ToString() + ".tmp");
                    File.WriteAllText(testFile, "test");
                    File.Delete(testFile);
                    return false; // Successfully wrote, not read-only
                }
                catch
                {
                    return true; // Could not write, considered read-only
                }
            }
            catch
            {
                // Failures such as GetFullPath rejecting the path also redirect the database to
                // LocalAppData.
                return true; // On any error, assume read-only for safety
            }
        }

        public static string AddaptToDbEngine(string v)
        {
            // Before any instance exists, the engine comes from Application instead of the client
            // configuration.
            var dbEngine = _instance != null ? _instance._clientConfiguration.DbEngine : Application.GetDbEngine();
            return AddaptToDbEngine(v, dbEngine);
        }

        /// <summary>
        /// These are ordered, case-sensitive substring replacements over the whole statement,
        /// literals included. The full "INTEGER PRIMARY KEY AUTOINCREMENT" phrase is handled before
        /// the lone "AUTOINCREMENT". For example, "id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT"
        /// becomes "id INTEGER IDENTITY(1,1) PRIMARY KEY, name VARCHAR(MAX)", and "a || b" becomes
        /// "a + b". "INSERT OR REPLACE" turns into a plain INSERT, so it no longer replaces an
        /// existing row.
        /// </summary>
        public static string AddaptToDbEngine(string v, DbEngine dbEngine)
        {
            if (dbEngine == DbEngine.SqlServer)
            {
                return v.Replace("INTEGER PRIMARY KEY AUTOINCREMENT", "INTEGER IDENTITY(1,1) PRIMARY KEY")
                    .Replace("INSERT OR REPLACE INTO", "INSERT INTO")
                    .Replace("AUTOINCREMENT", "IDENTITY(1,1)")
                    .Replace("TEXT", "VARCHAR(MAX)")
                    .Replace("IFNULL(", "ISNULL(")
                    .Replace("||", "+")
                    .Replace(" DATE()", " GETDATE()")
                    .Replace("NUMERIC", "DECIMAL(18,6)")
                    .Replace(" COLLATE NOCASE", "")
                    .Replace(" ADD COLUMN ", " ADD ");
            }
            // Statements are written in SQLite syntax, so other engines get them unchanged.
            return v; // sqlite is simpler
        }

        public static string ApplyLimit(string sql, int limit)
        {
            // The engine is resolved the same way as in AddaptToDbEngine.
            var dbEngine = _instance != null ? _instance._clientConfiguration.DbEngine : Application.GetDbEngine();
            return ApplyLimit(sql, limit, dbEngine);
        }

        /// <summary>
        /// Limits below 1 become 1, e.g. 0 gives TOP (1) or LIMIT 1. SQL Server only accepts
        /// statements starting with SELECT, and TOP goes after the first SELECT, or after DISTINCT
        /// when the query starts with "SELECT DISTINCT".
        /// </summary>
        public static string ApplyLimit(string sql, int limit, DbEngine dbEngine)
        {
            int safeLimit = Math.Max(1, limit);
            if (dbEngine == DbEngine.SqlServer)
            {
                // Leading whitespace is allowed, so "  SELECT a" passes and IndexOf finds SELECT
                // at position 2, giving an insert index of 9.
                if (!sql.TrimStart().StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase))
                {
                    throw new ArgumentException("Sólo se puede aplicar un límite a una consulta SELECT.", nameof(sql));
                }
                var index = sql.IndexOf("SELECT ", StringComparison.OrdinalIgnoreCase) + "SELECT ".Length;
                var afterSelect = sql.Substring(index);
                var trimmedAfterSelect = afterSelect.TrimStart();
                if (trimmedAfterSelect.StartsWith("DISTINCT ", StringComparison.OrdinalIgnoreCase))
                {
                    // This skips any extra spaces before DISTINCT plus the word itself. Trace with
                    // "SELECT DISTINCT name FROM t" and limit 5: the index is 7, then 7 + 0 + 9 =
                    // 16, giving "SELECT DISTINCT TOP (5) name FROM t".
                    index += afterSelect.Length - trimmedAfterSelect.Length + "DISTINCT ".Length;
                }
                return sql.Insert(index, "TOP (" + safeLimit.ToString() + ") ");
            }
            // Trailing whitespace is trimmed first; for example, "SELECT * FROM t \n" with limit 0
            // becomes "SELECT * FROM t LIMIT 1".
            return sql.TrimEnd() + " LIMIT " + safeLimit.ToString();
        }
    }
}
