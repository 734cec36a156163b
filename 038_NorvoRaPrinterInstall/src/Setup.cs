/*
 * Drives installation, removal and repair of the virtual printer from a single Config built in the
 * constructor, so an unsupported OS fails at construction. Install recreates the watch directory,
 * installs the driver if needed, adds a local port pointing at the output file, and adds a printer
 * on that port. It then hooks up a watcher through WMI or falls back to the service. Uninstall
 * restarts the spooler and removes the printer, the port and both kinds of watcher. Repair runs
 * Uninstall and then Install, and writes the log file whatever the outcome.
 */
using System;
using System.IO;

namespace NorvoRa.PrinterInstall
{
    public class Setup
    {
        Config config;
        public Setup()
        {
            config = new Config();
        }

        public void Install()
        {
            // Recursive delete removes files left from earlier prints. The directory is recreated
            // before the port that points into it is added.
            if (Directory.Exists(config.WatchDirectory))
            {
                InstallLog.LogEvent("Deleting Existing Watch Directory: {0}", config.WatchDirectory);
                Directory.Delete(config.WatchDirectory, true);
            }

            // The driver must exist before AddPrinter below, which refers to it by name.
            if (config.InstallDriver)
            {
                InstallLog.LogEvent("ReInstalling Driver: {0}", config.DriverName);
                Winspool.InstallWindowsPrinterDriver(config.DriverName);
            }

            InstallLog.LogEvent("Creating Watch Directory: {0}", config.WatchDirectory);
            Directory.CreateDirectory(config.WatchDirectory);

            InstallLog.LogEvent("Adding Local Port: {0}", config.PortName);
            Winspool.AddLocalPort(config.PortName);
            InstallLog.LogEvent("Adding Printer: {0}", config.PrinterName);
            InstallLog.LogEvent("With Driver: {0}", config.DriverName);
            Winspool.AddPrinter(config.PrinterName, config.PortName, config.DriverName, config.PrinterName);

            // A local copy lets a WMI failure switch to the service without changing config. When
            // config already asks for the service, the WMI step is skipped entirely.
            var InstallService = config.InstallWatchService;
            if (!config.InstallWatchService)
            {
                try
                {
                    InstallLog.LogEvent("Adding File Listener");
                    WMIFileWatcher.AddFileListener(config.WatchDirectory, config.PortName, config.ApplicationPath);
                }
                catch (Exception ex)
                {
                    InstallLog.LogEvent("Could not add watcher in WMI.");
                    InstallLog.LogEvent("Exception: " + ex.Message);
                    InstallLog.LogEvent("Subscribing to service");
                    // Any exception from the WMI step is logged and turns into a service install
                    // instead of stopping Install.
                    InstallService = true;
                }
            }

            if (InstallService)
            {
                FileWatcherService.InstallWatcher(config.WatchDirectory);
                InstallLog.LogEvent("Adding Watch Service");
            }

            Directory.CreateDirectory(config.WatchDirectory);
        }

        public void Uninstall()
        {
            InstallLog.LogEvent("Restarting Spooler");
            Winspool.RestartSpooler();

            // For this printer name, a printer and port both named "SolvoRo" are removed first as
            // well.
            if (config.PrinterName.Equals("Print To Valdalor"))
            {
                var lpFile = "SolvoRo";
                if (Winspool.PrinterIsInstalled(lpFile))
                {
                    InstallLog.LogEvent(lpFile);
                    Winspool.DeletePrinter(lpFile);
                }

                if (Winspool.LocalPortIsInstalled(Path.Combine(config.WatchDirectory, lpFile)))
                {
                    InstallLog.LogEvent("Deleting Local Port: {0}", Path.Combine(config.WatchDirectory, lpFile));
                    Winspool.DeleteLocalPort(Path.Combine(config.WatchDirectory, lpFile));
                }
            }
            
            // Each removal is guarded by an existence check. Uninstall therefore proceeds when
            // parts were never installed, which lets Repair run on a machine without a previous
            // install.
            if (Winspool.PrinterIsInstalled(config.PrinterName))
            {
                InstallLog.LogEvent("Deleting Printer: {0}", config.PrinterName);
                Winspool.DeletePrinter(config.PrinterName);
            }
            else
            {
                InstallLog.LogEvent("Printer not installed.");
            }

            if (Winspool.LocalPortIsInstalled(config.PortName))
            {
                InstallLog.LogEvent("Deleting Local Port: {0}", config.PortName);
                Winspool.DeleteLocalPort(config.PortName);
            }

            WMIFileWatcher.RemoveFileListener();

            FileWatcherService.UninstallWatcher();
        }

        public void Repair()
        {
            try
            {
                // Order matters: if Uninstall throws, Install is not attempted. Exceptions from
                // either step are logged and swallowed, so Repair itself does not throw.
                Uninstall();
                Install();
                InstallLog.LogEvent("Success");
            }
            catch (Exception ex)
            {
                InstallLog.LogEvent(ex.Message);
            }
            finally
            {
                // Runs after success or failure, so the log file is written in both cases.
                InstallLog.WriteLogToFile();
            }
        }
    }
}
