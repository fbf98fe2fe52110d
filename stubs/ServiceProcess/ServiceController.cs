// Stand-in for Windows' service control manager, which this machine lacks: the members of
// System.ServiceProcess.ServiceController that the monitor calls, driving Debian's mono-service.
// A service is installed when <name>.exe lies in the working folder; it is Running while the pid
// in <name>.lock (mono-service's lock file) is alive, else Stopped.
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
        private readonly string cName;

        public ServiceController(string name)
        {
            cName = name;
        }

        private string Folder
        {
            get { return Directory.GetCurrentDirectory(); }
        }

        private int Pid
        {
            get
            {
                int pid;
                string lockFile = Path.Combine(Folder, cName + ".lock");
                return File.Exists(lockFile) && int.TryParse(File.ReadAllText(lockFile).Trim(), out pid) ? pid : 0;
            }
        }

        /// <summary>Throws InvalidOperationException when the service is not installed.</summary>
        public ServiceControllerStatus Status
        {
            get
            {
                if (!File.Exists(Path.Combine(Folder, cName + ".exe")))
                {
                    throw new InvalidOperationException("Service " + cName + " was not found on computer '.'.");
                }
                return Pid > 0 && Directory.Exists("/proc/" + Pid) ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
            }
        }

        /// <summary>Status is read afresh each time, so there is nothing to refresh.</summary>
        public void Refresh()
        {
        }

        /// <summary>Starts the service as the README's start line does.</summary>
        public void Start()
        {
            var info = new ProcessStartInfo("mono-service", "-l:" + cName + ".lock -d:. " + cName + ".exe")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false
            };
            Process.Start(info);
        }

        /// <summary>SIGTERM makes mono-service run the service's OnStop.</summary>
        public void Stop()
        {
            Process.Start(new ProcessStartInfo("kill", "-TERM " + Pid) { UseShellExecute = false }).WaitForExit();
        }
    }
}
