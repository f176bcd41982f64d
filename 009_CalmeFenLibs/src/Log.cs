/*
 * Writes log messages to one of three sinks and reads them back: NLog, set up on first use, when
 * Application.LogFramework() returns "NLOG"; otherwise pipe-delimited lines in one file per schema
 * per day, written directly or through a background queue. wl is the entry point: it echoes to the
 * console, then either hands an event to NLog or builds a LogEntry that WriteLogEntry formats and
 * appends through LogFileManager. PathToLog works out the log folder once and caches it in a
 * static field, so GetLogFileName, the readers (GetLog, GetPerformance) and the performance
 * timings built from it all share one folder. LogWatch times an operation and reports through
 * performance or wl.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;

using CalmeFen.Interfaces;

using Newtonsoft.Json;
using NLog;
using NLog.Targets;
using NLog.Config;
using NLog.Layouts;
using NLog.Targets.Wrappers;
using Microsoft.ApplicationInsights.NLogTarget;


namespace CalmeFen.Libs
{
    public static class Log
    {
        private static string pathtolog;

        public static string FilePrefix { get; set; }

        /// <summary>
        /// Queue feeding the worker started by StartLog; it stays null until the first queued
        /// write.
        /// </summary>
        static BlockingCollection<LogEntry> logEntries;

        /// <summary>
        /// Indexed by log level for console colour.
        /// </summary>
        static ConsoleColor[] colorsByLogLevel = {
            ConsoleColor.Gray,   // 0: Debug
            ConsoleColor.White,  // 1: Info
            ConsoleColor.Yellow, // 2: Warning
            ConsoleColor.Red     // 3: Error
        };

        public static bool OutputConsole {
            get;
            set;
        }

        /// <summary>
        /// Minimum level echoed to the console; wl prints a message only when its level is at or
        /// above this value.
        /// </summary>
        public static int VerboseConsoleLevel {
            get;
            set;
        }

        private static NLog.Logger Logger;

        /// <summary>
        /// Echoes to the console first, whatever the sink, then takes the NLOG branch or the file
        /// branch; writeImmediate matters only in the file branch.
        /// </summary>
        public static void wl(string s, int logLevel = 0, IContext context = null, bool writeImmediate = false)
        {
            LogEntry le = new LogEntry(s, logLevel, context);

            if (OutputConsole && le.level >= VerboseConsoleLevel) {
                Console.ForegroundColor = colorsByLogLevel[le.level];
                Console.WriteLine(le.msg);
                Console.ResetColor();
            }

            if (Application.LogFramework() == "NLOG") {
                string schema;
                string login;
                string operationid;
                // The NLog configuration is built once, on the first call, and then reused.
                if (Logger == null) {
                    Logger = NLog.LogManager.GetCurrentClassLogger();
                    LoggingConfiguration config = new LoggingConfiguration();
                    // App Service is detected by WEBSITE_SITE_NAME being set; events then go to
                    // Application Insights, using the connection string variable when present and
                    // otherwise the instrumentation key variable.
                    if (IsAppServiceEnvironment()) {
                        var appInsightsTarget = new ApplicationInsightsTarget();
                        var cs = Environment.GetEnvironmentVariable("APPLICATIONINSIGHTS_CONNECTION_STRING");
                        appInsightsTarget.InstrumentationKey = !string.IsNullOrEmpty(cs) ? cs : Environment.GetEnvironmentVariable("APPINSIGHTS_INSTRUMENTATIONKEY");
                        appInsightsTarget.Name = "appinsights";
                        config.AddTarget(appInsightsTarget);
                        config.AddRule(LogLevel.Debug, LogLevel.Fatal, appInsightsTarget, "*");
                    } else {
                        // Outside App Service the event properties set below fill the file name
                        // (schema) and layout (login), e.g. logs/sales-<shortdate>.log.
                        FileTarget fileTarget = new FileTarget("logfile") {
                            FileName = "${basedir}/logs/${event-properties:item=schema}-${shortdate}.log"
                        };
                        fileTarget.Layout = "${longdate}|${level:uppercase=true}|${event-properties:item=login}|${message}";
                        AsyncTargetWrapper fileTargetWrapper = new AsyncTargetWrapper(fileTarget);
                        config.AddRule(LogLevel.Debug, LogLevel.Fatal, fileTargetWrapper, "*");
                    }
                    LogManager.Configuration = config;
                    LogManager.ThrowExceptions = false;
                    LogManager.ThrowConfigExceptions = true;
                }
                // Null contexts become schema "none" and login "impersonated", so the file target
                // still gets a file name.
                schema = context?.schemaName ?? "none";
                login = context?.login ?? "impersonated";
                operationid = context?.operationId ?? "";

                var xxx = new LogEventInfo(NLogLevel(logLevel), Logger.Name, s);
                xxx.Properties["schema"] = schema;
                xxx.Properties["login"] = login;
                xxx.Properties["operationId"] = operationid;
                Logger.Log(xxx);
            } else {
                // Immediate writes happen on the caller's thread and bypass the queue, so they can
                // land in the file before entries still waiting in the queue.
                if (writeImmediate) {
                    WriteLogEntry(le);
                } else {
                    if (logEntries == null) {
                        StartLog();
                    }
                    logEntries.Add(le);
                }
            }
        }

        private static bool IsAppServiceEnvironment() {
            return !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("WEBSITE_SITE_NAME"));
        }

        /// <summary>
        /// Maps the numeric levels: 0 Debug, 1 Info, 2 Warn; any other value, including negatives,
        /// becomes Error.
        /// </summary>
        static NLog.LogLevel NLogLevel(int i) {
            switch (i) {
            case 0:
                return LogLevel.Debug;
            case 1:
                return LogLevel.Info;
            case 2:
                return LogLevel.Warn;
            default:
                return LogLevel.Error;
            }
        }

        private static Dictionary<string, object> locker = new Dictionary<string, object>();
        private static object lockerPerformance = new object();
        private static object customLog = new object();

        public static void wlcustom(string key, string text, IContext context)
        {
        }

        public static void wl(object o, int logLevel = 0, IContext context = null)
        {
            wl(JSonUtils.SerializeObject(o, true), logLevel, context);
        }

        /// <summary>
        /// True when the queue was never started or holds nothing; an entry already taken by the
        /// worker but still being written counts as empty.
        /// </summary>
        public static bool IsQueueEmpty()
        {
            return logEntries == null || logEntries.Count == 0;
        }

        /// <summary>
        /// Starts a background worker that blocks on Take and writes entries one at a time, in the
        /// order they were queued.
        /// </summary>
        public static void StartLog()
        {
            logEntries = new BlockingCollection<LogEntry>();

            Task.Run(() =>
            {
                while (true) {
                    LogEntry entry = logEntries.Take();
                    try {
                        WriteLogEntry(entry);
                    } catch (Exception e) {
                        if (OutputConsole) {
                            Console.WriteLine(e.Message);
                            Console.WriteLine(e.StackTrace);
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Captures the process id when the entry is created, so a queued entry keeps its pid.
        /// </summary>
        private class LogEntry
        {
            public LogEntry(string s, int logLevel, IContext context)
            {
                this.msg = s;
                this.level = logLevel;
                this.context = context;
                this.pid = Process.GetCurrentProcess().Id;
            }

            public string msg
            {
                get;
                set;
            }
            public int level
            {
                get;
                set;
            }
            public IContext context
            {
                get;
                set;
            }
            public int pid
            {
                get;
                set;
            }
        }

        /// <summary>
        /// Writes one line of the form level|pid|timestamp|login|message|{{operationId}}, stamped
        /// with the time of writing, not the time wl was called.
        /// </summary>
        private static void WriteLogEntry(LogEntry le)
        {
            if (DisableLog) {
                return;
            }
            try {
                // Entries with no context are always written; otherwise the level must reach the
                // context's minLogLevelOutput.
                if ((le.context == null) || (le.context.minLogLevelOutput <= le.level)) {
                    string filename = GetLogFileName(le.context, YUtils.Now());
                    string login = le.context?.login ?? "";

                    string schema = le.context?.schemaName;
                    string operationid = le.context?.operationId ?? "";

                    String df = YUtils.Now().ToString("yyyy-MM-dd HH:mm:ss.fff");

                    // Line breaks become <br/> and pipes become commas, so one message stays one
                    // line with a fixed field count: "a|b\nc" is written as "a,b<br/>c".
                    string msg = le.msg.Replace("\r\n", "<br/>").Replace("\n", "<br/>").Replace("|", ",");
                    // The doubled braces in the last field produce literal braces: operation id
                    // "op7" is written as {{op7}}.
                    string text = $"{le.level}|{le.pid}|{df}|{login}|{msg}|{{{{{operationid}}}}}";

                    StreamWriter wri = LogFileManager.GetWriter(filename);

                    wri.WriteLine(text);
                    wri.Flush();
                }
            } catch (IOException ioException) {
                if (OutputConsole) {
                    Console.WriteLine(ioException.Message);
                    Console.WriteLine(ioException.StackTrace);
                }
            }
        }

        /// <summary>
        /// Builds path + key + FilePrefix + schema + "-" + date in yyyyMMdd form + ".log"; a null
        /// context gives schema "none", and a null FilePrefix adds nothing.
        /// </summary>
        public static string GetLogFileName(IContext context, DateTime date, string key = "")
        {
            string logpath = PathToLog(context);
            string logfile = (context == null ? "none" : context.schemaName) + "-" + date.ToString("yyyyMMdd");

            logfile = logpath + key + FilePrefix + logfile + ".log";
            return logfile;
        }

        public static string GetPerformanceFileName(IContext context, DateTime date)
        {
            string logpath = PathToLog(context);
            string logfile = "performance-" + date.ToString("yyyyMMdd");

            logfile = logpath + logfile + ".log";
            return logfile;
        }

        /// <summary>
        /// AggregateExceptions are split so each inner exception is logged on its own at level 3
        /// with its stack trace.
        /// </summary>
        public static void wl(string where, Exception ex, IContext context = null, int innerLevel = 0)
        {
            if (ex is AggregateException) {
                foreach (Exception e in ((AggregateException)ex).InnerExceptions) {
                    wl(where, e, context, innerLevel);
                }
            } else {
                wl("[" + where + "]" + ex.Message + ";Stacktrace:" + ex.StackTrace, 3, context);
                // Inner exceptions are followed at most three levels below the top one, each
                // tagged "(inner)".
                if (ex.InnerException != null && innerLevel < 3) {
                    wl("[" + where + "(inner)]", ex.InnerException, context, innerLevel + 1);
                }
            }
        }

        /// <summary>
        /// The first call that resolves a folder caches it, so the context passed by later callers
        /// no longer matters.
        /// </summary>
        public static string PathToLog(IContext context)
        {
            if (string.IsNullOrEmpty(pathtolog)) {
                // A LogPath app setting takes precedence; otherwise the folder comes from the
                // context's MapPath, or from the assembly folder when there is no context.
                string logpath = ConfigurationManager.AppSettings["LogPath"];

                if ( string.IsNullOrEmpty(logpath) ) {
                    if (context != null) {
                        logpath = context.MapPath(@"logs/");
                    } else {
                        // Every "\bin" is removed, so "C:\site\bin" becomes "C:\site\logs\"; the
                        // separator is the system's.
                        logpath = Path.Combine(AssemblyDirectory.Replace(@"\bin", ""), "logs") + Path.DirectorySeparatorChar;
                    }
                }

                if (!Directory.Exists(logpath)) {
                    try {
                        Directory.CreateDirectory(logpath);
                    } catch (Exception e) {
                        // Folder creation failures are rethrown as a plain Exception carrying the
                        // path and the original message.
                        throw new Exception("Unable to create log folder " + logpath + "Exception:" + e.Message);
                    }
                }

                pathtolog = logpath;
            }

            return pathtolog;
        }

        public static string AssemblyDirectory
        {
            get
            {
                // CodeBase is a URI, so its path is unescaped (e.g. %20 back to a space) before
                // the folder is taken.
                UriBuilder uri = new UriBuilder(System.Reflection.Assembly.GetExecutingAssembly().CodeBase);
                return Path.GetDirectoryName(Uri.UnescapeDataString(uri.Path));
            }
        }

        public static bool DisableLog {
            get;
            set;
        }

        public static string GetLog(IContext context, DateTime date)
        {
            string logfile = GetLogFileName(context, date);
            string contents;

            if (File.Exists(logfile)) {
                // Opened with FileShare.ReadWrite so a file that a writer still holds open can be
                // read.
                using(StreamReader sr = new StreamReader(new FileStream(logfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))) {
                    contents = sr.ReadToEnd();
                }
            } else {
                return "";
            }

            return contents;
        }

        /// <summary>
        /// Keeps only lines the filter accepts, each followed by "\n"; a missing file gives an
        /// empty string.
        /// </summary>
        public static string GetLog(IContext context, DateTime date, Func<string, bool> filter)
        {
            string logfile = GetLogFileName(context, date);
            string contents = "";
            string line;

            if (File.Exists(logfile)) {
                using(StreamReader sr = new StreamReader(new FileStream(logfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))) {
                    while ((line = sr.ReadLine()) != null) {
                        if (filter(line)) {
                            contents += line + "\n";
                        }
                    }
                }
            }

            return contents;
        }

        /// <summary>
        /// Appends timestamp|schema|login|type|milliseconds|message to the daily performance file;
        /// any exception while writing is discarded.
        /// </summary>
        public static void performance(string type, string message, TimeSpan timeSpan, IContext context)
        {
            // The duration is rounded to whole milliseconds with round-half-to-even, so 1234.6
            // gives 1235 and 2.5 gives 2.
            string log = $"{type}|{Math.Round(timeSpan.TotalMilliseconds).ToString()}|{message.Replace("\r\n", "<br/>").Replace("\n", "<br/>").Replace("|", ",")}";
            string logfile = GetPerformanceFileName(context, YUtils.Now());
            string login = (context == null ? "" : context.login);
            string schema = context == null ? "none" : context.schemaName;

            string text = $"{JsonConvert.SerializeObject(YUtils.Now()).Replace("\"", "")}|{schema}|{login}|{log}";

            try
            {
                // The lock serializes appends from threads of this process, since each call opens
                // the file anew.
                lock (lockerPerformance)
                {
                    using (StreamWriter sw = new StreamWriter(logfile, true))
                    {
                        sw.WriteLine(text);
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        public static string GetPerformance(IContext context, DateTime date)
        {
            string logfile = GetPerformanceFileName(context, date);
            string contents;

            if (File.Exists(logfile)) {
                using(StreamReader sr = new StreamReader(new FileStream(logfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))) {
                    contents = sr.ReadToEnd();
                }
            } else {
                return "";
            }

            return contents;
        }

        public static LogWatch BeginWatch()
        {
            return new LogWatch();
        }
    }

    /// <summary>
    /// Starts timing as soon as it is built; Stop reports the elapsed time without stopping the
    /// clock, so repeated calls report growing totals.
    /// </summary>
    public class LogWatch
    {
        private Stopwatch sw;

        public LogWatch()
        {
            this.sw = new Stopwatch();
            this.sw.Start();
        }

        public void Stop(string type, string message, IContext context)
        {
            Log.performance(type, message, sw.Elapsed, context);
        }

        public void LogWarningIfGreaterThan(int seconds, string warning, string operation, IContext context)
        {
            // Integer division truncates to whole seconds: with seconds = 5, 5999 ms gives 5 and
            // no warning, while 6000 ms gives 6 and a level 2 warning.
            if (sw.ElapsedMilliseconds / 1000 > seconds) {
                Log.wl(warning+ ": " + operation, 2, context);
            }
        }
    }
}
