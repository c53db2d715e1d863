/*
 * Runs the service as a separate mono-service process and checks the event log entries it writes.
 * Start writes the given device names to a pnp.txt in this test's own temp folder, points the
 * service's PNP_ENTITIES at it and its event log into that folder, then launches it in the run
 * folder. Entries reads the log back in order, WaitFor polls it and Stop sends SIGTERM. Every test
 * calls Start, which sets the process field that Dispose reads.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace WBCsvc.Tests
{
    /// <summary>
    /// WBCsvc under mono-service, in the run folder of stubs/with-board.sh beside the board stand-in
    /// on COM5, with its event log in files.
    /// </summary>
    public class ServiceTests : IDisposable
    {
        // The test runner changes the working folder; the run folder holds the board's port.
        private static readonly string RunFolder = Path.GetDirectoryName(Environment.GetEnvironmentVariable("PNP_ENTITIES"));
        /// <summary>
        /// A new GUID per test instance keeps each test's lock file, device list and log apart.
        /// </summary>
        private readonly string log = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

        private Process service;

        public void Dispose()
        {
            if (!service.HasExited)
                service.Kill();
            service.Dispose();
        }

        private Process Start(params string[] devices)
        {
            Directory.CreateDirectory(log);
            var pnp = Path.Combine(log, "pnp.txt");
            File.WriteAllLines(pnp, devices);
            // The lock file goes into the same temp folder, so runs never share one.
            var start = new ProcessStartInfo("mono-service", "--debug -l:" + Path.Combine(log, "lock") + " \"" + typeof(WBCsvc).Assembly.Location + "\"")
            { UseShellExecute = false, WorkingDirectory = RunFolder };
            start.EnvironmentVariables["PNP_ENTITIES"] = pnp;
            // With the local event log type, entries are written as files under this folder, and
            // Entries reads them from there.
            start.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + log;
            return service = Process.Start(start);
        }

        private string[] Entries()
        {
            var dir = Path.Combine(log, "WBCsvcLog");
            // Files are sorted by their number, so 10.log comes after 9.log rather than after
            // 1.log. Only each file's last line is kept, with NUL characters trimmed from its
            // ends.
            return !Directory.Exists(dir) ? new string[0] : Directory.GetFiles(dir, "*.log")
                .OrderBy(f => int.Parse(Path.GetFileNameWithoutExtension(f)))
                .Select(f => File.ReadAllLines(f).LastOrDefault()?.Trim('\0')).ToArray();
        }

        private bool WaitFor(string entry, int seconds)
        {
            var watch = Stopwatch.StartNew();
            // Polls every 100 ms until the entry shows up or the time runs out.
            while (!Entries().Contains(entry) && watch.Elapsed.TotalSeconds < seconds)
                Thread.Sleep(100);
            // Checking once more lets an entry written right at the deadline still count.
            return Entries().Contains(entry);
        }

        private void Stop()
        {
            // SIGTERM lets the service log its own stop, which the first test checks as the last
            // entry.
            Process.Start("kill", "-TERM " + service.Id).WaitForExit();
            Assert.True(service.WaitForExit(10000));
        }

        [Fact]
        public void PingsTheBoardAsksItsVersionAndStopsOnSigterm()
        {
            Start("WBC USB Serial (COM5)");
            Assert.True(WaitFor("WBC reply: pong :)", 10));
            Assert.Equal(new[] { "Starting WBCsvc v1.0", "WBC found: COM5", "COM port opened",
                "sending ping #1 of 4 to WBC", "WBC reply: pong :)" }, Entries());
            // The version reply comes after the ping exchange, so it gets a longer wait.
            Assert.True(WaitFor("WBC hw/fw info: CyneNia WBC stand-in hw 1.0 fw 1.0", 15));
            Stop();
            Assert.Equal("Stopping WBCsvc", Entries().Last());
        }

        [Fact]
        public void WithNoBoardItLogsNotFoundAndStops()
        {
            Start("USB Serial Port (COM3)");
            Assert.True(WaitFor("Stopping WBCsvc", 10));
            Assert.Equal(new[] { "Starting WBCsvc v1.0", "WBC not found!", "Stopping WBCsvc" }, Entries());
        }

        [Fact]
        public void NoReplyLogsFourPingsThenComError()
        {
            // A socat that was killed leaves its link, which may lead to another pty.
            File.Delete(Path.Combine(RunFolder, "COM6"));
            // Creates a pty with a COM6 link in the run folder. With -u, data flows only from the
            // pty to /dev/null, so the service's pings get no reply.
            using (var silent = Process.Start(new ProcessStartInfo("socat", "-u PTY,link=COM6,rawer OPEN:/dev/null")
                   { UseShellExecute = false, WorkingDirectory = RunFolder }))
            {
                try
                {
                    // The service must not start before the link exists.
                    while (!File.Exists(Path.Combine(RunFolder, "COM6")))
                        Thread.Sleep(50);
                    Start("WBC USB Serial (COM6)");
                    Assert.True(WaitFor("Error: COM error", 10));
                    // Skip(3) passes the start, board found and port opened entries, leaving
                    // exactly four pings and then the error.
                    Assert.Equal(Enumerable.Range(1, 4).Select(n => "sending ping #" + n + " of 4 to WBC")
                        .Concat(new[] { "Error: COM error" }), Entries().Skip(3));
                }
                finally
                {
                    // Stops socat even when an assertion fails.
                    silent.Kill();
                }
            }
        }
    }
}
