/*
 * Defines a POS log record and the static helpers every caller uses to log. Each WriteToLog
 * overload always writes to CalmeFen.Libs.Log. Messages at or above the persist threshold are also
 * stored as a PosLogEntry through RepPosLogEntry. A failed save is caught and logged rather than
 * passed to the caller. Of the IInstance members, only entityName and key work; the rest throw
 * NotImplementedException.
 */
using System;
using Newtonsoft.Json;
using CalmeFen.Interfaces;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Model
{
    public class PosLogEntry : IInstance
    {
        //CAMBIAR SI SE QUIERE LOGUEAR LOS LOGS DE DEBUG
        private const int MIN_LOG_LEVEL_PERSIST = 3;

        [JsonProperty("POLE_ID")]
        public Nullable<Int64> id { get; set; }

        [JsonProperty("POLE_DATE")]
        public String date { get; set; }

        [JsonProperty("POLE_LEVEL")]
        public Int32 level { get; set; }

        [JsonProperty("POLE_MESSAGE")]
        public String message { get; set; }

        [JsonProperty("POLE_HOST")]
        public String host { get; set; }

        [JsonProperty("POLE_WINDOWS_USER")]
        public String windowsUser { get; set; }

        [JsonProperty("POLE_POS_VERSION")]
        public String posVersion { get; set; }

        public String entityName { get { return "POS_LOG_ENTRY"; } }

        /// <summary>
        /// The key comes from the formatted date, which is only precise to the second. Two entries
        /// saved in the same second therefore get equal keys.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, date); } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }

        public static void WriteToLog(Object clase, String s, int logLevel = 0, IContext context = null)
        {
            // Prefixes the message with the caller's runtime type name in brackets, with no space:
            // "[Foo]" + "bar" gives "[Foo]bar". A null clase throws before anything is logged.
            WriteToLog($"[{clase.GetType().Name}]" + s, logLevel, context);
        }

        public static void WriteToLog(String s, int logLevel = 0, IContext context = null)
        {
            // With the threshold at 3 and a default level of 0, levels 0 to 2 reach only the local
            // log. Levels 3 and above are also saved.
            if (MIN_LOG_LEVEL_PERSIST <= logLevel)
            {
                try
                {
                    SaveLog(s, logLevel, context);
                }
                catch (Exception ex)
                {
                    CalmeFen.Libs.Log.wl("WriteToLog SaveLog failed", ex, context);
                }
            }

            // The local log is written after the save attempt and for every level, whether or not
            // the save succeeded.
            CalmeFen.Libs.Log.wl(s, logLevel, context);
        }

        public static void WriteToLogAndTrace(String s, int logLevel = 0, IContext context = null)
        {
            WriteToLog(s, logLevel, context);
            // Logs as usual, then passes the same text to the Tracker singleton.
            CalmeFen.POS.Business.Tracker.Instance.TrackLog(s);
        }

        public static void WriteToLog(String where, Exception ex, IContext context = null, int innerLevel = 0)
        {
            try
            {
                // Exceptions are always saved, at the threshold level. Only the where text is
                // stored; the exception itself goes only to the local log.
                SaveLog(where, MIN_LOG_LEVEL_PERSIST, context);
            }
            catch (Exception e)
            {
                CalmeFen.Libs.Log.wl("writeToLog", e, context);
            }

            CalmeFen.Libs.Log.wl(where, ex, context, innerLevel);
        }

        private static void SaveLog(String msg, int logLevel, IContext context = null)
        {
            PosLogEntry entry = new PosLogEntry();
            // Uses local time with day-first order and second precision; this string also becomes
            // the entry's key.
            entry.date = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss");
            // SaveLog fills machine, user, level, message and date; it leaves id and posVersion
            // unset.
            entry.host = System.Environment.MachineName;
            entry.level = logLevel;
            entry.message = msg;
            entry.windowsUser = System.Environment.UserName;

            RepPosLogEntry repPosLogEntry = new RepPosLogEntry();
            repPosLogEntry.SaveInstance(entry, context, false);
        }
    }
}
