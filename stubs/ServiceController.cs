// STAND-IN for the Windows service manager (System.ServiceProcess.ServiceController throws under Mono):
// the members DownloadMySQL calls. Start marks the named service running for this process, and throws,
// as Windows does, when it already runs; WaitForStatus returns once the status is reached and throws on timeout.
using System.Collections.Generic;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, StartPending = 2, StopPending = 3, Running = 4 }

    public class TimeoutException : SystemException
    {
        public TimeoutException(string message) : base(message) { }
    }

    public class ServiceController
    {
        static readonly Dictionary<string, ServiceControllerStatus> services = new Dictionary<string, ServiceControllerStatus>(StringComparer.OrdinalIgnoreCase);

        public string MachineName { get; set; }
        public string ServiceName { get; set; }

        public ServiceControllerStatus Status
        {
            get { lock (services) return services.TryGetValue(ServiceName, out var s) ? s : ServiceControllerStatus.Stopped; }
        }

        public void Start()
        {
            lock (services)
            {
                if (Status == ServiceControllerStatus.Running)
                    throw new InvalidOperationException("Cannot start service " + ServiceName + " on computer '.'.");
                services[ServiceName] = ServiceControllerStatus.Running;
            }
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            DateTime end = DateTime.UtcNow + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.UtcNow >= end) throw new TimeoutException("Time out has expired and the operation has not been completed.");
                Thread.Sleep(100);
            }
        }
    }
}
