using System;
using System.IO;
using System.Reflection;
using log4net;
using BrataNia.Client.Sync.Configuration;

namespace BrataNia.Client.Sync.Model
{
    public class GalneliaVersionInfo
    {
        public GalneliaVersionInfo(): this(null)
        {
        }

        public GalneliaVersionInfo(string galneliaExecutableFile)
        {
            _galneliaExecutableFile = galneliaExecutableFile;
        }




        public bool ForceUpdate(AppUpgradeInfo upgradeInfo)
        {
            var current = AppVersion.Parse(this.CurrentVersion);
            var minimumVersion = upgradeInfo.MinimumVersion;

            return current < minimumVersion;
        }

        public string CurrentVersion
        {
            get
            {
                if (_currentVersion == null)
                {
                    string directoryFolder = System.IO.Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
                    LogManager.GetLogger("GalneliaVersionInfo").Debug("entry assembly location " + directoryFolder);
                    if (directoryFolder == null)
                    {
                        throw new Exception("");
                    }
                    // The file is looked for beside the entry assembly's folder, so an entry
                    // assembly in C:\App\bin resolves to a file under C:\App\Database.
                    string path = System.IO.Path.Combine(Directory.GetParent(directoryFolder).FullName, "Database\\LEAP Cloud.4DC");
                    if (File.Exists(path))
                    {
                        _currentVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(path).ProductVersion;
                        if (string.IsNullOrWhiteSpace(_currentVersion))
                        {
                            _currentVersion = "1.0.0.0";
                        }
                    }
                    else
                    {
                        _currentVersion = "1.0.0.0";
                    }
                    LogManager.GetLogger("GalneliaVersionInfo").Debug("LEAP Cloud Version " + _currentVersion);
                }
            
                return _currentVersion;
            }
        }

        private string _galneliaExecutableFile;
        private string _currentVersion;
    }


}
