/*
 * Entry point that takes a service name plus a source folder and a destination folder, stops that
 * service, copies the source folder's files over the destination and starts the service again.
 * Given only a service name, it just restarts the service. Log entries accumulate in the shared
 * FileLog and are written out by a single Flush at the end of each handled case.
 */
using System;
using System.IO;
using System.Linq;

namespace RenteFen.ClientUpdater
{
    // Usage: updater [svcname] [source] [dest]
    // [params]
    // svcname = service name
    // source = update dll folder
    // dest = client executable path
    internal class Program
    {
        // ReSharper disable once InconsistentNaming
        private static FileLog _log;
        private static void Main(string[] args)
        {
            _log = FileLog.Log;

            if (args == null || args.Length == 0)
            {
                _log.Info("Usage : svcname sourcedir destdir");
                _log.Flush();
                return;
            }

            if (args.Length == 1)
            {
                RestartServiceOnly(args[0]);
                _log.Flush();
                return;
            }

            // Two arguments, or more than three, match no branch, so nothing is logged or flushed.
            if (args.Length == 3)
            {
                // Builds a bracketed list for the log; for example, args a, b, c give "[a] [b] [c]
                // ".
                var argstr = args.Aggregate("", (current, t) => current + $"[{t}] ");
                _log.Info("args: " + argstr);
                var serviceName = args[0];
                var source = args[1];
                var dest = args[2];
                CopyAndRestartService(serviceName, source, dest);
                _log.Flush();
            }
        }

        private static void RestartServiceOnly(string serviceName)
        {
            WindowsServiceManager windowsServiceManager = new WindowsServiceManager();
            windowsServiceManager.RestartService(serviceName);
        }

        private static void CopyAndRestartService(string serviceName, string source, string dest)
        {
            
            if (!Directory.Exists(source))
            {
                _log.Info(source + " does not exist.");
                return;
            }

            // The destination must be an existing directory; the copy only writes files into it
            // and never creates it.
            if (!Directory.Exists(dest))
            {
                _log.Info(dest + " does not exist.");
                return;
            }

            WindowsServiceManager windowsServiceManager = new WindowsServiceManager();
            try
            {
                windowsServiceManager.StopService(serviceName);
                CopyFiles(source, dest);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
            finally
            {
                // Runs in finally, so the service is started again even when stopping or copying
                // threw. The exception is only logged, not rethrown.
                windowsServiceManager.StartService(serviceName);
            }
        }

        private static void CopyFiles(string sourceFolder, string destFolder)
        {
            // Only files directly in the source folder are copied, not subfolders, and existing
            // files of the same name are overwritten. An IOException on one file is logged and the
            // loop moves on to the next file; other exception types leave the loop and reach the
            // catch in CopyAndRestartService.
            foreach (var file in Directory.GetFiles(sourceFolder))
            {
                try
                {
                    var filename = Path.GetFileName(file);
                    if (filename == null) continue;
                    var destination = Path.Combine(destFolder, filename);
                    File.Copy(file, destination, /* overwrite */ true);
                }
                catch (IOException ex)
                {
                    _log.Error(ex);
                }
            }
        }
    }
}
