// Stand-in for Windows' service control (System.ServiceProcess.ServiceController), which Mono
// does not implement. A service NAME is installed when NAME.exe is in the folder that the
// environment variable SERVICES_DIR names; it runs under mono-service, with the caller's working
// folder and environment, and the lock file NAME.lock beside it holds its process id.
using System.Diagnostics;
using System.IO;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1,
        StartPending = 2,
        StopPending = 3,
        Running = 4,
        ContinuePending = 5,
        PausePending = 6,
        Paused = 7
    }

    public class ServiceController
    {
        private readonly string name;

        public ServiceController(string name)
        {
            this.name = name;
        }

        private string Dir => Environment.GetEnvironmentVariable("SERVICES_DIR") ?? "";

        private string LockFile => Path.Combine(Dir, name + ".lock");

        private string Exe
        {
            get
            {
                var exe = Path.Combine(Dir, name + ".exe");
                if (Dir == "" || !File.Exists(exe))
                    throw new InvalidOperationException("Service " + name + " was not found on computer '.'.");
                return exe;
            }
        }

        // Reading Exe throws where the service is not installed.
        public ServiceControllerStatus Status =>
            Exe != null && Pid() > 0 ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;

        public void Start()
        {
            if (Status == ServiceControllerStatus.Running)
                throw new InvalidOperationException("An instance of the service is already running.");
            // mono-service won't start beside a lock file that a killed instance left.
            File.Delete(LockFile);
            Run("mono-service", "-l:\"" + LockFile + "\" -d:\"" + Environment.CurrentDirectory + "\" \"" + Exe + "\"");
        }

        public void Stop()
        {
            if (Status != ServiceControllerStatus.Running)
                throw new InvalidOperationException("The service has not been started.");
            Run("kill", "-TERM " + Pid());
        }

        // The process id in the lock file, while that process lives; else 0.
        private int Pid()
        {
            int pid;
            return File.Exists(LockFile) && int.TryParse(File.ReadAllText(LockFile).Trim(), out pid)
                && Directory.Exists("/proc/" + pid) ? pid : 0;
        }

        private static void Run(string file, string arguments)
        {
            using (var p = Process.Start(new ProcessStartInfo(file, arguments) { UseShellExecute = false }))
                p.WaitForExit();
        }
    }
}
