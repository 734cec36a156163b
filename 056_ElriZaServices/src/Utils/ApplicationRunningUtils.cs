/*
 * Reports whether any listed host application has a process running in the current user session,
 * matching by process name.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace ElriZa.Services.Utils
{
    public static class ApplicationRunningUtils
    {
        /// <summary>
        /// Only the values are used, as process names; the keys are labels, so "4D Client" is found
        /// as the process "4DClient".
        /// </summary>
        private static readonly Dictionary<string, string>  HostApplications = new Dictionary<string, string>
        {
            { "4D",     "4D"},
            { "4D Client", "4DClient" },
            { "LEAP Expedite", "LEAP Expedite"},
            { "NordeDor", "NordeDor" },
            { "LEAP Cloud", "LEAP Cloud" }
        };

        public static bool IsHostApplicationRunning()
        {
            return HostApplications.Any(app => IsProcessRunning(app.Value));
        }

        private static bool IsProcessRunning(string processName)
        {
            var running = false;
            try
            {
                // Limiting to the current session ignores the same program run by other logged-on
                // users; any exception counts as not running.
                var processes = Process.GetProcessesByName(processName).Where(p => p.SessionId.Equals(Process.GetCurrentProcess().SessionId));
                running = processes.FirstOrDefault() is not null;
            }
            catch
            {
                // ignored
            }

            return running;
        }
    }
}
