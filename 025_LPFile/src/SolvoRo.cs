/*
 * Runs as a Windows service that watches a folder and passes each newly created file to an
 * external program.
 */
using System.ServiceProcess;
using System.IO;
using Microsoft.Win32;
using System.Diagnostics;

namespace LPFile
{
    public partial class SolvoRo : ServiceBase
    {
        public SolvoRo()
        {
            string DefaultPath = @"C:\ProgramData\RenmeNia\Cloud\SolvoRo";
            // GetValue returns null for a missing key and the given default for a missing value,
            // so DefaultPath covers both.
            string WatcherPath = (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "SolvoRoPath", DefaultPath) ?? DefaultPath).ToString();
            InitializeComponent(WatcherPath);
        }

        /// <summary>
        /// Watching already begins in the constructor, where raising events is enabled.
        /// </summary>
        protected override void OnStart(string[] args)
        {
        }

        protected override void OnStop()
        {
        }
        private void LPFileCreated(object sender, FileSystemEventArgs e)
        {
            // The quotes keep a path with spaces as one argument.
            string quotedPath = @"""" + e.FullPath + @"""";
            Process.Start(@"C:\Program Files\RenmeNia\NorvoRa\NorvoRa.exe", quotedPath);
        }
    }
}
