// Stand-in for System.ServiceProcess.ServiceController (the Windows Service Control Manager),
// whose Mono version throws NotImplementedException. A service here is one run by mono-service
// with the lock file <temp folder>/<ServiceName>.lock: it is Running while the pid in that file
// lives, StartPending while a mono-service started here has not yet written it, and Stopped
// otherwise. Only the members that VelviRo and BusinessSysLog call.
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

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

    public class ServiceController : IDisposable
    {
        // mono-service processes started here whose lock file may not be written yet.
        private static readonly Dictionary<string, Process> Starting = new Dictionary<string, Process>();

        public ServiceController(string name)
        {
            ServiceName = name;
        }

        public string ServiceName { get; set; }

        private string LockFile => Path.Combine(Path.GetTempPath(), ServiceName + ".lock");

        public ServiceControllerStatus Status
        {
            get
            {
                if (LockPid() > 0) return ServiceControllerStatus.Running;
                lock (Starting)
                    if (Starting.TryGetValue(ServiceName, out var p) && !p.HasExited)
                        return ServiceControllerStatus.StartPending;
                return ServiceControllerStatus.Stopped;
            }
        }

        /// <summary>The pid in the lock file when that process lives, else 0.</summary>
        private int LockPid()
        {
            try
            {
                int pid = int.Parse(File.ReadAllText(LockFile).Trim());
                return kill(pid, 0) == 0 ? pid : 0;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        public void Refresh()
        {
        }

        public void Start()
        {
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            // In the foreground (--no-daemon, the mono-service script would fork it off at once) so
            // that StartPending lasts until the service holds its lock; in its own session, like a
            // daemon, so that it outlives this program; its output is not this program's.
            var info = new ProcessStartInfo("setsid",
                "mono-service --no-daemon -l:" + LockFile + " " + Path.Combine(folder, ServiceName + ".exe"))
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            // mono-service does not start while the lock file of a service that died is there.
            if (LockPid() == 0) File.Delete(LockFile);
            lock (Starting) Starting[ServiceName] = Process.Start(info);
        }

        /// <summary>mono-service stops the service on SIGTERM and removes its lock file.</summary>
        public void Stop()
        {
            int pid = LockPid();
            if (pid == 0) throw new InvalidOperationException("Service " + ServiceName + " is not running.");
            kill(pid, 15);
        }

        public void Close()
        {
        }

        public void Dispose()
        {
        }

        public static ServiceController[] GetServices()
        {
            return Directory.GetFiles(Path.GetTempPath(), "*.lock")
                .Select(f => new ServiceController(Path.GetFileNameWithoutExtension(f))).ToArray();
        }

        /// <summary>Only this machine's services can be seen here.</summary>
        public static ServiceController[] GetServices(string machineName)
        {
            return GetServices();
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int kill(int pid, int sig);
    }
}
