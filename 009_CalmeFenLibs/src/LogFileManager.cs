/*
 * Keeps one shared append-mode StreamWriter per file name and creates it under a lock the first
 * time that name is requested. Later callers get the same writer. CloseAll flushes and closes
 * every writer and empties the map, so the next GetWriter opens a fresh one.
 */
using System.Collections.Generic;
using System.IO;

namespace CalmeFen.Libs
{
    public static class LogFileManager
    {
        private static readonly Dictionary<string, StreamWriter> writers = new();
        private static readonly object locker = new();

        public static StreamWriter GetWriter(string fileName)
        {
            lock (locker)
            {
                if (!writers.TryGetValue(fileName, out var writer))
                {
                    writer = new StreamWriter(fileName, append: true);
                    writers[fileName] = writer;
                }
                return writer;
            }
        }
        public static void CloseAll()
        {
            lock (locker)
            {
                foreach (var w in writers.Values)
                {
                    w.Flush();
                    w.Close();
                }
                writers.Clear();
            }
        }
    }
}
