/*
 * Launches the central server as a child `dotnet` process with a per-instance temporary data
 * folder and a fixed pairing key, then polls a no-op endpoint until the server answers. The
 * constructor picks a free loopback port once, before the first `Start`. `Url` and `DataFolder`
 * are fixed for the instance, so `Stop` followed by `Start` relaunches against the same port and
 * folder. `Dispose` only stops the process; this code never deletes the folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;

namespace CalmeFen.Tests
{
    /// <summary>
    /// Starts the central server stand-in (stubs/CentralServer) on a free loopback port, with a
    /// fresh copy of its seed data; Stop and Start again keep the port and the data.
    /// </summary>
    public sealed class CentralServerFixture : IDisposable
    {
        public static readonly string Root = FindRoot();
        public const string PairingKey = "test-pairing-key";
        public string Url { get; }
        public string DataFolder { get; } = Path.Combine(Path.GetTempPath(), "central-" + Guid.NewGuid());
        private Process process;

        public CentralServerFixture()
        {
            // Binding to port 0 lets the OS choose a free port. The listener is stopped right away
            // so the server can bind that port itself.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Url = "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Start();
        }

        public void Start()
        {
            var dll = Path.Combine(Root, "stubs", "CentralServer", "bin", "Debug", "net10.0", "CentralServer.dll");
            process = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --urls {Url} --data \"{DataFolder}\" --pairing-key {PairingKey}")
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            });
            // Starting an asynchronous read with an empty handler keeps consuming standard output,
            // so the child does not block writing to a full pipe.
            process.OutputDataReceived += (s, e) => { };
            process.BeginOutputReadLine();
            // Polls up to 100 times with 200 ms pauses, about 20 seconds plus request time. A
            // refused connection surfaces from `.Result` as an `AggregateException` and counts as
            // not ready, as does a non-success status.
            using (var http = new HttpClient())
                for (var i = 0; i < 100; i++)
                {
                    try
                    {
                        if (http.GetAsync(Url + "/api/accountapi/nop/").Result.IsSuccessStatusCode) return;
                    }
                    catch (AggregateException) { }
                    Thread.Sleep(200);
                }
            // The exception text carries whatever the server wrote to standard error.
            throw new Exception("The central server stand-in did not start: " + process.StandardError.ReadToEnd());
        }

        public void Stop()
        {
            // Returns early when nothing was started or the process already ended, so `Dispose`
            // after `Stop` does nothing. `Kill(true)` ends the whole process tree, and
            // `WaitForExit` returns only once it is gone.
            if (process == null || process.HasExited) return;
            process.Kill(true);
            process.WaitForExit();
        }

        public void Dispose() => Stop();

        private static string FindRoot()
        {
            var dir = new DirectoryInfo(AppContext.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "CalmeFen.slnx"))) dir = dir.Parent;
            return dir.FullName;
        }
    }
}
