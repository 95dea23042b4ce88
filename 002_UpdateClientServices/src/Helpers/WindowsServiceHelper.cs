/*
 * Finds Windows services by exact service name, and polls, starts or stops them. A service that is
 * not installed gives false or is skipped without error.
 */
using System.Linq;
using System.ServiceProcess;
using System.Threading;

namespace UpdateClient.Services.Helpers
{
    public static class WindowsServiceHelper
    {
        public static ServiceController GetService(string serviceName)
        {
            // A new list of services is fetched on each call, so every lookup sees the current
            // state.
            return ServiceController.GetServices().FirstOrDefault(e => e.ServiceName == serviceName);
        }

        public static bool IsServiceRunning(string serviceName)
        {
            ServiceControllerStatus status;
            // Tries up to 30 times, 100 ms apart, which waits about 3 seconds for a pending state
            // to settle.
            uint attempts = 0;
            do
            {
                // The controller is fetched again on each pass so that its Status is not stale.
                ServiceController service = GetService(serviceName);
                if (service == null) return false;
                Thread.Sleep(100);
                status = service.Status;
                if (status == ServiceControllerStatus.Stopped || status == ServiceControllerStatus.Running)
                    break;
            } while (++attempts < 30);

            // A service still pending after 30 tries counts as not running.
            return status == ServiceControllerStatus.Running;
        }

        public static bool IsServiceInstalled(string serviceName)
        {
            return GetService(serviceName) != null;
        }

        public static void StartService(string serviceName)
        {
            var service = GetService(serviceName);
            if (service == null) return;
            service.Start();
            // Blocks with no timeout until the service reports Running.
            service.WaitForStatus(ServiceControllerStatus.Running);
        }

        public static void StopService(string serviceName)
        {
            var service = GetService(serviceName);
            if (service == null) return;
            service.Stop();
            // Blocks with no timeout until the service reports Stopped.
            service.WaitForStatus(ServiceControllerStatus.Stopped);
        }
    }
}
