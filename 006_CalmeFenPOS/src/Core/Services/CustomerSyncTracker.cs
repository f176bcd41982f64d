/*
 * Keeps customer synchronization to one run at a time and persists each run's state per schema. An
 * atomic gate flag, taken by TryBegin and released by End, marks an active run. RegisterRun
 * separately records the run's Task so that WaitForCurrentRun can wait on it, and it polls the
 * gate when no task was registered. MarkStarted saves a fresh state and MarkCompleted or
 * MarkFailed update and save it. Load reads it back from a remote file cache when DatabasePath is
 * set, else from a local one. A TryBegin that returns true must be matched by End, or every later
 * TryBegin returns false.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Control de las corridas de la sincronización de clientes: una sola a la vez y su
    /// estado persistido como <see cref="CustomerSyncState"/>.
    /// </summary>
    public static class CustomerSyncTracker
    {
        public const string CACHE_NAME_PREFIX = "CustomerSyncState-";

        /// <summary>
        /// 0 means free and 1 means a run holds the gate; it is only written through Interlocked
        /// and read through Volatile.
        /// </summary>
        private static int running;

        /// <summary>
        /// Guarded by runLock. End does not clear it, so it may point to a finished run, which
        /// WaitForCurrentRun treats as done.
        /// </summary>
        private static Task currentRun;

        private static readonly object runLock = new object();

        public static bool IsRunning
        {
            get { return Volatile.Read(ref running) != 0; }
        }

        /// <summary>Toma la marca de corrida; <c>false</c> si ya hay una en curso.</summary>
        public static bool TryBegin()
        {
            // Atomically swaps 0 to 1; only the caller that saw 0 gets true, so concurrent callers
            // cannot both begin.
            return Interlocked.CompareExchange(ref running, 1, 0) == 0;
        }

        public static void End()
        {
            // Releases unconditionally, even for a caller that never began.
            Interlocked.Exchange(ref running, 0);
        }

        public static void RegisterRun(Task run)
        {
            lock (runLock)
            {
                currentRun = run;
            }
        }

        /// <summary>
        /// Espera a que termine la corrida en curso. <c>false</c> si se agotó el tiempo.
        /// </summary>
        public static bool WaitForCurrentRun(TimeSpan timeout)
        {
            Task run;
            lock (runLock)
            {
                // Takes the snapshot under the lock and waits outside it, so RegisterRun is not
                // blocked during a long wait.
                run = currentRun;
            }

            if (run == null)
                return WaitForGate(timeout);

            if (run.IsCompleted)
                return true;

            try
            {
                // Returns false on timeout; a faulted or cancelled task throws AggregateException
                // instead.
                return run.Wait(timeout);
            }
            catch (AggregateException)
            {
                // La corrida terminó con error: igual terminó.
                return true;
            }
        }

        private static bool WaitForGate(TimeSpan timeout)
        {
            DateTime limite = DateTime.UtcNow.Add(timeout);
            // Polls every 100 ms, so a 1 s timeout makes about ten checks and can overrun the
            // limit by up to one sleep.
            while (IsRunning)
            {
                if (DateTime.UtcNow >= limite)
                    return false;

                Thread.Sleep(100);
            }
            return true;
        }

        public static void ResetForTests()
        {
            Interlocked.Exchange(ref running, 0);
            lock (runLock)
            {
                currentRun = null;
            }
        }

        public static CustomerSyncState Load(IContext context, ClientConfiguration clientConfiguration)
        {
            try
            {
                CustomerSyncState state;
                string cacheName = GetCacheName(clientConfiguration);
                // Save applies the same DatabasePath rule, so reads and writes target the same
                // store.
                if (clientConfiguration.DatabasePath != null)
                {
                    CalmeFen.Libs.Application.TryGetRemoteFileCache<CustomerSyncState>(cacheName, out state, context, clientConfiguration.DatabasePath);
                }
                else
                {
                    FileSystemManager.TryGetFileCache<CustomerSyncState>(cacheName, out state, context, false);
                }
                return state;
            }
            catch (Exception ex)
            {
                Log.wl("[CustomerSyncTracker.Load]", ex, context, 0);
                // Read errors come back as null, and the exception is only logged.
                return null;
            }
        }

        public static CustomerSyncState MarkStarted(IContext context, ClientConfiguration clientConfiguration)
        {
            // outcome and finishedAt start null, so IsInterrupted is true until a Mark call saves
            // again. A process that dies mid-run therefore leaves an interrupted record.
            var state = new CustomerSyncState { startedAt = DateTime.Now };
            Save(state, context, clientConfiguration);
            return state;
        }

        public static void MarkCompleted(CustomerSyncState state, long recordsProcessed, IContext context, ClientConfiguration clientConfiguration)
        {
            // A null state is ignored and nothing is written.
            if (state == null)
                return;

            state.finishedAt = DateTime.Now;
            state.outcome = CustomerSyncState.OUTCOME_COMPLETED;
            state.recordsProcessed = recordsProcessed;
            // Keeps a completed state free of any error text.
            state.error = null;
            Save(state, context, clientConfiguration);
        }

        public static void MarkFailed(CustomerSyncState state, string error, IContext context, ClientConfiguration clientConfiguration)
        {
            if (state == null)
                return;

            state.finishedAt = DateTime.Now;
            // recordsProcessed keeps whatever value it already had.
            state.outcome = CustomerSyncState.OUTCOME_FAILED;
            state.error = error;
            Save(state, context, clientConfiguration);
        }

        private static void Save(CustomerSyncState state, IContext context, ClientConfiguration clientConfiguration)
        {
            try
            {
                string cacheName = GetCacheName(clientConfiguration);
                if (clientConfiguration.DatabasePath != null)
                {
                    CalmeFen.Libs.Application.SaveRemoteFileCache(cacheName, state, context, clientConfiguration.DatabasePath);
                }
                else
                {
                    FileSystemManager.SaveLocalFileCache(cacheName, state, context);
                }
            }
            catch (Exception ex)
            {
                // Write failures are logged and swallowed, so the Mark methods never report that
                // persistence failed.
                Log.wl("[CustomerSyncTracker.Save]", ex, context, 0);
            }
        }

        private static string GetCacheName(ClientConfiguration clientConfiguration)
        {
            // For example, SchemaId 42 gives "CustomerSyncState-42", one state per schema.
            return CACHE_NAME_PREFIX + clientConfiguration.SchemaId.ToString();
        }
    }
}
