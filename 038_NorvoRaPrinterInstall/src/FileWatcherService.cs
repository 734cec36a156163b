/*
 * Registers, starts and removes a Windows service whose executable sits next to this installer,
 * using the .NET managed installer helper. Installing also writes the watch directory to a
 * machine-wide registry value before the service is started. It then polls until the service
 * leaves the start-pending state.
 */
using System;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using Microsoft.Win32;

namespace NorvoRa.PrinterInstall
{
    class FileWatcherService
    {
        static string serviceName = "SolvoRo";
        static string serviceExe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LPFile.exe");
        internal static void InstallWatcher(string WatchDirectory)
        {
            ManagedInstallerClass.InstallHelper(new string[] { serviceExe });

            Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\LEAP Legal Software", "SolvoRoPath", WatchDirectory);

            var sc = new ServiceController(serviceName);
            sc.Start();
            sc.Refresh();
            // Polls every 250 ms. Any state other than Running once pending ends, such as Stopped,
            // raises an exception.
            while (sc.Status == ServiceControllerStatus.StartPending)
            {
                System.Threading.Thread.Sleep(250);
                sc.Refresh();
            }
            if (sc.Status != ServiceControllerStatus.Running)
                throw new InvalidOperationException("The watcher service did not start.");
            sc.WaitForStatus(ServiceControllerStatus.Running);

        }

        internal static void UninstallWatcher()
        {
            // Uninstalls only when a service with this exact name is registered, so it can be
            // called when nothing was installed.
            if (ServiceController.GetServices().Where(n => n.ServiceName == serviceName).Count() > 0)
            {
                InstallLog.LogEvent("Watcher is installed. Removing.");
                ManagedInstallerClass.InstallHelper(new string[] { "/u", serviceExe });

            }
        }

    }
}
