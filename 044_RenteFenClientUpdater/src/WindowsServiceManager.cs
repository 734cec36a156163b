/*
 * Stops, starts and restarts Windows services found by exact service name through
 * ServiceController, waiting up to 30 seconds for each state change. StopService kills a process
 * named like the service when the stop times out, and RestartService calls KillProcess after every
 * successful stop. StopService and StartService do nothing when no service matches, while
 * RestartService logs an error.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.ServiceProcess;

namespace RenteFen.ClientUpdater
{
    internal class WindowsServiceManager
    {
        public void StopService(string serviceName)
        {
            foreach (var svc in ServiceController.GetServices())
                if (svc.ServiceName == serviceName)
                {
                    svc.Stop();
                    try
                    {
                        // If the service has not stopped within 30 seconds, the timeout is
                        // swallowed and a process with the same name as the service is killed
                        // instead.
                        svc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
                    }
                    catch (System.ServiceProcess.TimeoutException)
                    {
                        KillProcess(serviceName);
                    }
                    break;
                }
        }

        public void StartService(string serviceName)
        {
            foreach (var svc in ServiceController.GetServices())
                if (svc.ServiceName == serviceName)
                {
                    svc.Start();
                    try
                    {
                        // A start that times out is ignored, so callers cannot tell whether the
                        // service reached Running.
                        svc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
                    }
                    catch (System.ServiceProcess.TimeoutException)
                    {
                    }

                    break;
                }
        }

        public void RestartService(string serviceName)
        {
            ServiceController sc = ServiceController.GetServices().FirstOrDefault(c => c.ServiceName == serviceName);
            if (sc == null)
            {
                FileLog.Log.Error(new Exception("invalid service name " + serviceName));
                return;
            }

            try
            {
                sc.Stop();
                // Unlike in StopService, a timeout here is not caught locally; it goes to the
                // catch below, which logs it and skips both KillProcess and the restart.
                sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
                KillProcess(serviceName);
                // The service that was passed in is started again, waiting up to 30 seconds for it
                // to run.
                StartService(serviceName);
            }
            catch (Exception ex)
            {
                FileLog.Log.Error(ex);
            }
        }
        
        private static void StartProcess()
        {
            Process process = new Process();
            process.StartInfo.CreateNoWindow = true;
            process.StartInfo.FileName = "net.exe";
            process.StartInfo.Arguments = "start RenmeNiaXE";
            process.StartInfo.UseShellExecute = false;
            process.Start();
        }
        
        private static void KillProcess(string processName)
        {
            // Kills only the first process whose name matches exactly; ProcessName has no .exe
            // extension, so the name passed in must omit it too.
            foreach(var p in Process.GetProcesses())
                if (p.ProcessName == processName)
                {
                    p.Kill();
                    break;
                }
        }
    }
}
