using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using System.Configuration;
using Newtonsoft.Json;

namespace CalmeFen.Libs
{
    using System.IO;
    using Std;
    using CalmeFen.Interfaces;

    public static class Application
    {
        private static CalmeFenAppSettings _settings = null;
        public static bool encripted { get; set; } = false;

        /// <summary>
        /// Hack para evitar hacer un select count cuando
        /// se solicitan datos de un reporte paginado con Extensions.ToListWithRowCount
        /// en las primeras llamadas a subconsultas. En estos casos se retorna el initialObject.
        /// </summary>
        public static dynamic RepParameter { get; private set; }

        #region Cache

        /// <summary>
        /// Save a string argument in a cache file
        /// </summary>
        /// <param name="key">Name of the cache file</param>
        /// <param name="value">Value to save</param>
        /// <param name="context"></param>
        /// <param name="databasePath"></param>
        public static void SaveRemoteFileCache(string key, object value, IContext context, string databasePath)
        {
            // XXOJO: En entornos distribuidos se necesitan discos compartidos
            // Si en el futuro usamos Web Farm habr칤a que ver alternativas.
            // Tampoco se manejan mutuas exclusiones, si poner settings no es critico no importa.
            string fileName = GetRemoteCacheFileName(key, context, databasePath);
            var format = Formatting.None;
#if DEBUG
            format = Formatting.Indented;
#else
            format = Formatting.None;
#endif
            string strValue = JsonConvert.SerializeObject(value, format);
            if (encripted)
                strValue = Security.Criptography.Encriptar(strValue);
            FileUtils.CreateTextFile(fileName, strValue);
        }

        /// <summary>
        /// Establece la configuraci칩n est치tica para el modo de aplicaci칩n agn칩stico
        /// </summary>
        /// <param name="settings">Configuraci칩n de la aplicaci칩n</param>
        public static void SetSettings(CalmeFenAppSettings settings)
        {
            _settings = settings;
        }

        public static bool IsMetaAdmin(string login)
        {
            return GetMetaAdministrators().Contains(login.ToLower());
        }

        public static void SaveLocalFileCache(string key, object value, IContext context)
        {
            string fileName = GetCacheFileName(key, context);
            JsonSerializerSettings settings = new JsonSerializerSettings();
            settings.Formatting = Formatting.None;
            settings.NullValueHandling = NullValueHandling.Ignore;
            settings.DefaultValueHandling =
                DefaultValueHandling.Ignore;
            using (StreamWriter stringWriter = new StreamWriter(fileName))
            using (var writer = new JsonTextWriter(stringWriter))
            {
                var serializer = Newtonsoft.Json.JsonSerializer.Create(settings);
                serializer.Serialize(writer, value);
            }
        }

        public static object GetDueMessage(EnumPaymentStatus dueLevel)
        {
            return ConfigurationManager.AppSettings["DueMsg-" + ((int)dueLevel).ToString()];
        }

        public static void DeleteLocalFileCache(string key, IContext context)
        {
            FileUtils.DeleteFile(GetCacheFileName(key, context));
        }

        public static void DeleteRemoteFileCache(string key, IContext context, string databasePath)
        {
            FileUtils.DeleteFile(GetRemoteCacheFileName(key, context, databasePath));
        }

        /// <summary>
        /// Try to load a cache file
        /// </summary>
        /// <typeparam name="T">Object type</typeparam>
        /// <param name="key">Name of the cache file</param>
        /// <param name="value">[out] Var to load value from cache</param>
        /// <returns>true if the cache file exists, false in other cases</returns>
        public static bool TryGetRemoteFileCache<T>(string key, out T value, IContext context, string databasePath)
        {
            string fileName = GetRemoteCacheFileName(key, context, databasePath);
            Log.wl("[TryGetFileCache]fileName:" + fileName + ";key:" + key, 0, context);
            if (!File.Exists(fileName))
            {
                value = default(T);
                return false;
            }
            else
            {
                string strValue = FileUtils.ReadTextFile(fileName);
                try
                {
                    if (encripted)
                        strValue = Security.Criptography.DesEncriptar(strValue);
                }
                catch (Exception) { }
                try
                {
                    value = JSonUtils.DeserializeObject<T>(strValue);
                    return true;
                }
                catch (Exception e)
                {
                    Log.wl("Application.TryGetFileCache", e, context);
                    value = default(T);
                    return false;
                }
            }
        }

        /// <summary>
        /// Try to load a cache file
        /// </summary>
        /// <typeparam name="T">Object type</typeparam>
        /// <param name="key">Name of the cache file</param>
        /// <param name="value">[out] Var to load value from cache</param>
        /// <returns>true if the cache file exists, false in other cases</returns>
        public static bool TryGetFileCache<T>(string key, out T value, IContext context, bool plainText = false)
        {
            string fileName = GetCacheFileName(key, context);
            Log.wl("[TryGetFileCache]fileName:" + fileName + ";key:" + key, 0, context);
            if (File.Exists(fileName))
            {
                string strValue = FileUtils.ReadTextFile(fileName);
                if (!plainText)
                {
                    try
                    {
                        if (encripted)
                            strValue = Security.Criptography.DesEncriptar(strValue);
                    }
                    catch (Exception ex) { Log.wl("No es plaintext y no se pudo desencriptar", ex, context); }
                }
                try
                {
                    value = JSonUtils.DeserializeObject<T>(strValue);
                    return true;
                }
                catch (Exception e)
                {
                    Log.wl("Application.TryGetFileCache", e, context);
                    value = default(T);
                    return false;
                }
            }
            else
            {
                Log.wl("DBG-" + "Application.TryGetFileCache" + "-" + "No existe archivo", 0, context);
                value = default(T);
                return false;
            }
        }

        /// <summary>
        /// Try to load a cache file using StreamReader and JsonTextReader
        /// </summary>
        /// <typeparam name="T">Object type</typeparam>
        /// <param name="key">Name of the cache file</param>
        /// <param name="value">[out] Var to load value from cache</param>
        /// <param name="context">Context</param>
        /// <param name="plainText">Flag to indicate if the file is plain text (not encrypted)</param>
        /// <returns>true if the cache file exists and was successfully read, false in other cases</returns>
        public static bool TryGetFileCacheJson<T>(string key, out T value, IContext context, bool plainText = false)
        {
            string fileName = GetCacheFileName(key, context);
            Log.wl($"[TryGetFileCacheJson] fileName: {fileName}; key: {key}", 0, context);

            if (!File.Exists(fileName))
            {
                Log.wl("DBG-" + "TryGetFileCacheJson" + "-" + "No existe archivo", 0, context);
                value = default(T);
                return false;
            }

            try
            {
                using (var stream = File.OpenRead(fileName))
                using (var streamReader = new StreamReader(stream))
                using (var jsonTextReader = new JsonTextReader(streamReader))
                {
                    var serializer = new Newtonsoft.Json.JsonSerializer();

                    // Manejar la desencriptaci칩n si no es texto plano
                    if (!plainText)
                    {
                        string strValue = streamReader.ReadToEnd(); // Leer el contenido completo del archivo

                        try
                        {
                            // Desencriptar si es necesario
                            if (encripted)
                                strValue = Security.Criptography.DesEncriptar(strValue);
                        }
                        catch (Exception ex)
                        {
                            Log.wl("No es plaintext y no se pudo desencriptar", ex, context);
                        }

                        // Deserializar desde un string tras la desencriptaci칩n
                        value = JsonConvert.DeserializeObject<T>(strValue);
                    }
                    else
                    {
                        // Deserializar directamente si es texto plano
                        value = serializer.Deserialize<T>(jsonTextReader);
                    }

                    return true;
                }
            }
            catch (Exception e)
            {
                Log.wl("TryGetFileCacheJson - Error al leer JSON", e, context);
                value = default(T);
                return false;
            }
        }

        public static string ThreadCountToString()
        { 
            return JSonUtils.SerializeObject(ThreadCountBySchema);
        }

        public static string GetCacheFileName(string key, IContext context)
        {
            string temPath = Path.GetTempPath();
            if (temPath == "/")
                temPath = "";
            if (!Directory.Exists(temPath + "/cache"))
            {
                Directory.CreateDirectory(temPath + "/cache");
            }
            return temPath + "/cache/" + context.schemaName + "_" + key + ".cache";
        }

        public static string GetRemoteCacheFileName(string key, IContext context, string remotePath)
        {
            string temPath = remotePath;
            if (!Directory.Exists(temPath + "/cache"))
            {
                Directory.CreateDirectory(temPath + "/cache");
            }
            return remotePath + "/cache/" + context.schemaName + "_" + key + ".cache";
        }

        public static string GetMetaConnectionString()
        {
            if (_settings != null)
            {
                return _settings.MetaConnectionString;
            }
            return ConfigurationManager.AppSettings["ConnectionString"];
        }

        public static string ReportViewerURL()
        {
            if (_settings != null)
            {
                return _settings.ReportViewerURL;
            }
            return ConfigurationManager.AppSettings["ReportViewerURL"];
        }

        public static DataServer[] GetDataServers()
        {
            string dataServers;
            if (_settings != null)
            {
                dataServers = _settings.DataServers; 
            }
            else
            {
                dataServers = ConfigurationManager.AppSettings["DataServers"];
            }
            if (string.IsNullOrEmpty(dataServers))
            {
                return new DataServer[] { };
            }
            var splittedCnns = dataServers.Split(',').Select(x => x.Trim()).ToArray();
            var dbServers = new DataServer[splittedCnns.Length];
            var contCnns = 0;
            foreach (var cnn in splittedCnns)
            {
                string[] splittedCnn = cnn.Split('|');
                var dataServer = new DataServer();
                dataServer.ServerName = splittedCnn[0].Trim();
                dataServer.UserName = splittedCnn[1].Trim();
                dataServer.Password = splittedCnn[2].Trim();

                dbServers[contCnns] = dataServer;
                contCnns++;
            }
            return dbServers;
        }

        public static string[] GetMetaAdministrators()
        {
            string metaAdmins;
            if (_settings != null)
            {
                metaAdmins =  _settings.MetaAdministrators;
            }
            else
            {
                metaAdmins = ConfigurationManager.AppSettings["MetaAdministrators"];
            }
            if (string.IsNullOrEmpty(metaAdmins))
            {
                return new string[] { };
            }
            return metaAdmins.Split(',');
        }

        public static string GetDbServer()
        {
            string cnnString = GetMetaConnectionString();
            cnnString = cnnString.Substring(cnnString.IndexOf("Data Source=") + "Data Source=".Length);
            cnnString = cnnString.Substring(0, cnnString.IndexOf(";"));
            return cnnString;
        }

        public static DbEngine GetDbEngine()
        {
            if (_settings != null)
            {
                return _settings.DbEngine;
            }
            string engineStr = ConfigurationManager.AppSettings["DbEngine"];
            if (string.IsNullOrEmpty(engineStr) || engineStr.ToUpper() == "SQLSERVER")
            {
                return DbEngine.MsSql;
            }
            return DbEngine.Oracle;
            
        }

        public static string GetTscPath()
        {
            if (_settings != null)
            {
                return _settings.TscPath;
            }
            return ConfigurationManager.AppSettings["TscPath"];
        }

        public static string[] GetConnectionStringPadrones()
        {
            string cnnStrings = ConfigurationManager.AppSettings["ConnectionStringPadrones"];
            if (string.IsNullOrEmpty(cnnStrings))
            {
                return new string[]{};
            }
            return cnnStrings.Split(',');
        }

        public static bool TryGetCache<T>(string key, out T res)
        {
            res = (T)MemoryCache.Default.Get(key);
            return (res != null);
        }

        public static bool TryGetDistributedCache<T>(string key, out T res)
        {
            res  = DistributedCache.Get<T>(key);
            return res != null;
        }

        public static void SaveCache(string key, object value, int seconds = 0)
        {
            if (seconds == 0)
            {
                MemoryCache.Default[key] = value;
            }
            else
            {
                MemoryCache.Default.Set(key, value, DateTimeOffset.UtcNow.AddSeconds(seconds));
            }
        }

        public static void ClearCache(string key)
        {
            MemoryCache.Default.Remove(key);
        }

        public static string DefaultRootUrl()
        {
            if (_settings != null)
            {
                return _settings.DefaultRootUrl;
            }
            return ConfigurationManager.AppSettings["DefaultRootUrl"];
        }

        public static string TempFolder()
        {
            return ConfigurationManager.AppSettings["TempFolder"];
        }

        public static string RootPath()
        {
            return ConfigurationManager.AppSettings["RootPath"];
        }

        /// <summary>
        /// URL "Ampliar Informaci칩n"
        /// </summary>
        /// <returns></returns>
        public static string KnowMoreURL()
        {
            return ConfigurationManager.AppSettings["KnowMoreURL"];        
        }

        public static bool IsDebug()
        {
            return GetBooleanSetting("IsDebug");
        }

        public static bool UseHangFire()
        {
            if (_settings != null)
            {
                return _settings.UseHangFire;
            }
            return GetBooleanSetting("UseHangFire");
        }

        public static bool ReuseScriptEngine()
        {
            return GetBooleanSetting("ReuseScriptEngine");
        }

        public static bool SkipMaintenanceMode()
        {
            return GetBooleanSetting("SkipMaintenanceMode");
        }

        public static bool RunJobs()
        {
            return GetBooleanSetting("RunJobs");
        }

        public static int? JobQueueLimit()
        {
            return GetNullableInteger("JobQueueLimit");
        }

        public static int? JobTimeLimit()
        {
            return GetNullableInteger("JobTimeLimit");
        }

        public static int? JobTimeout()
        {
            return GetNullableInteger("JobTimeout");
        }

        public static string GetServiceGroupInstance() // Se usa el string en el consumer para diferenciar el mensaje y recibirlo o no.
        {
            return ConfigurationManager.AppSettings["ServiceGroupInstance"];
        }

        public static int? GetServiceSleepTime()
        {
            return  GetNullableInteger("ServiceSleepTime");
        }

        public static bool ZipWebApi()
        {
            return GetBooleanSetting("ZipWebApi");
        }

        private static int? GetNullableInteger(string key)
        {
            var strValue = ConfigurationManager.AppSettings[key];
            if (strValue == null)
            {
                return null;
            }
            return int.Parse(strValue);
        }

        private static bool GetBooleanSetting(string key)
        {
            var strValue = ConfigurationManager.AppSettings[key];
            return strValue != null && strValue.ToLower() == "true";
        }

        public static int? CallRPCTimeout()
        {
            return GetNullableInteger("CallRPCTimeout");
        }

        public static string MetaDatabase()
        {
            string cnnString = GetMetaConnectionString();
            cnnString = cnnString.Substring(cnnString.IndexOf("Initial Catalog=") + "Initial Catalog=".Length);
            cnnString = cnnString.Substring(0, cnnString.IndexOf(";"));
            return cnnString;
        }

        public static string MetaServer()
        {
            return DatabaseAccess.GetServerFromConnectionString(GetMetaConnectionString());
        }

        public static string MetaUserName()
        {
            return DatabaseAccess.GetUserNameFromConnectionString(GetMetaConnectionString());
        }

        public static string MetaPassword()
        {
            string pwd;
            if (_settings != null)
            {
                pwd  = _settings.MetaPassword;
            }
            else
            {
                pwd = ConfigurationManager.AppSettings["OraclePassword"];
            }
            if (string.IsNullOrEmpty(pwd))
            {
                throw new Exception("Missing OraclePassword setting in app.config or MetaPassword in app.settings");
            }
            return Security.Criptography.DesEncriptarObsoleto(pwd);
        }

        public static short DefaultRegistrosPorPagina()
        {
            return short.Parse(ConfigurationManager.AppSettings["RegistrosPorPagina"]);
        }

        public static string SystemMailFrom()
        {
            return ConfigurationManager.AppSettings["SystemMailFrom"];
        }

        internal static string GetTimeZoneName()
        {
            if (_settings != null)
            {
                return _settings.TimeZoneName;
            }
            return ConfigurationManager.AppSettings["TimeZoneName"];
        }

        public static string GetHost()
        {
            return ConfigurationManager.AppSettings["Host"];
        }

        public static string GetPendingEventsDelayMinutes()
        {
            return  ConfigurationManager.AppSettings["PendingEventsDelayMinutes"];
        }

        public static string GetHelpdeskBaseUrl()
        {
            return ConfigurationManager.AppSettings["HelpdeskBaseUrl"];
        }

        public static string GetHelpUrl()
        {
            return ConfigurationManager.AppSettings["HelpUrl"];
        }

        public static string LogFramework()
        {
            if (_settings != null)
            {
                return _settings.LogFramework;
            }
            return ConfigurationManager.AppSettings["LogFramework"];
        }

        public static string HangFireConnectionString()
        {
            if (_settings != null)
            {
                return _settings.HangFireConnectionString;
            }
            return ConfigurationManager.AppSettings["HangFireConnectionString"];
        }

        public static string AdminOperationsConnectionString()
        {
            if (_settings != null)
            {
                return _settings.AdminOperationsConnectionString;
            }
            return ConfigurationManager.AppSettings["AdminOperationsConnectionString"];
        }

        public static string ExcelImportBlobConnectionString()
        {
            if (_settings != null)
            {
                return _settings.ExcelImportBlobConnectionString;
            }
            return ConfigurationManager.AppSettings["ExcelImportBlobConnectionString"];
        }

        public static string ExcelImportBlobContainer()
        {
            if (_settings != null)
            {
                return _settings.ExcelImportBlobContainer;
            }
            return ConfigurationManager.AppSettings["ExcelImportBlobContainer"];
        }

        internal static int HangFirePoolingInterval()
        {
            return (int)YUtils.IsNull(GetNullableInteger("HangFirePoolingInterval"), 0);
        }

        public static bool TryGetCacheEsquema(string key, out object res, IContext context)
        {
            return TryGetCache(context.schemaId+"-" +  key, out res);
        } 
        public static bool TryGetCacheEsquema<T>(string key, out T res, IContext context)
        {
            return TryGetCache(context.schemaId + "-" + key, out res);
        }

        public static void SaveCacheEsquema(string key, object res, IContext context, int seconds = 0)
        { 
            SaveCache(context.schemaId+"-"+key, res, seconds);
        }

        public static void SaveDistributedCache(string key, object res, IContext trx, int seconds = 0)
        {
            DistributedCache.AddOrUpdate(key, res, TimeSpan.FromSeconds(seconds));
        }

        public static void RemoveCacheEsquema(string key, IContext context)
        {
            MemoryCache.Default.Remove(context.schemaId + "-" + key);
        }

        public static void ClearCacheEsquema(IContext context)
        {
            foreach (string key in GetAllKeysSchema(context))
            {
                Application.ClearCache(key);
            }
        }
        public static IEnumerable<string> GetAllKeysSchema(IContext context)
        {
            return MemoryCache.Default.Where(c => c.Key.StartsWith(context.schemaId +"-")).Select(c => c.Key);
        }

        public static int ThreadCount { get; set; }

        public static bool LockOnDebt3 { get {
                return GetBooleanSetting("LockOnDebt3");
            } }
        /// <summary>
        /// Mapping between schema name and tha amount of processes used
        /// </summary>
        public static Dictionary<string, int> ThreadCountBySchema = new Dictionary<string, int>();
        public static void DecrementThreadCount(string schemaName)
        {
            ThreadCount--;
            if (ThreadCountBySchema.ContainsKey(schemaName))
            {
                ThreadCountBySchema[schemaName]--;
            }
            else
            {
                ThreadCountBySchema[schemaName] = -1;
            }
        }

        public static void IncrementThreadCount(string schemaName)
        {
            ThreadCount++;
            if (ThreadCountBySchema.ContainsKey(schemaName))
            {
                ThreadCountBySchema[schemaName]++;
            }
            else
            {
                ThreadCountBySchema[schemaName] = 1;
            }
        }

        public static int GetMinValidationLevel()
        {
            if (_settings != null)
            {
                return _settings.MinValidationLevel;
            }
            return int.Parse(ConfigurationManager.AppSettings["MinValidationLevel"]);
        }
#endregion
    }
}
