/*
 * Reports whether the desktop program is running by looking for processes named after the program
 * recorded in the last logon session. The constructor reads a data folder from the local machine
 * registry and loads the session through a tracker rooted in that folder's Net Client subfolder.
 * ReloadSession refreshes the cached session.
 */
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace BrataNia.Client.Sync.Helper
{
    internal class DesktopProcess : IRunningProcess
    {
        private readonly ISessionTracker _sessionTracker;
        private LogOnSessionWithAuthInfo _lastLogin;

        public DesktopProcess() : this(null, null) { }

        public DesktopProcess(IRegistryFile registryFile, ISessionTracker sessionTracker)
        {
            var registryFileName = registryFile ?? new WindowsRegistryFile();
            var dataFolder = registryFileName.ReadLocalMachineRegistry(@"SOFTWARE\Leap Legal Software\", "ElvoBexData");

            _sessionTracker = sessionTracker ?? new SessionTracker(Path.Combine(dataFolder, "Net Client"));
            _lastLogin = _sessionTracker.GetSession();
        }

        public bool IsDesktopRunning()
        {
            var progName = _lastLogin.Pname;

            if (string.IsNullOrWhiteSpace(progName))
            {
                progName = "NordeDor.exe";
            }

            // Process.GetProcessesByName expects a name without its extension, so a name such as
            // "NordeDor.exe" becomes "NordeDor"; the extension check ignores case.
            if (progName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
            {
                progName = progName.Substring(0, progName.Length - 4);
            }
            return Process.GetProcessesByName(progName).Any();
        }

        public void ReloadSession()
        {
            _lastLogin = _sessionTracker.GetSession();
        }
    }
}
