/*
 * Reads the "logMode" app setting once, lazily, and caches it as a shared LogSettings. A missing
 * or empty value gives Simple, and "verbose" in any letter case gives Verbose. Any other value
 * leaves Mode at the enum's default.
 */
using System;
using System.Configuration;

namespace RenteFen.Client.FrontView.Util
{
    internal class LogSettings
    {
        public static LogSettings GetInstance()
        {
            return _instance.Value;
        }

        private static readonly Lazy<LogSettings> _instance = new Lazy<LogSettings>(Initialize);

        private LogSettings()
        {
        }

        private static LogSettings Initialize()
        {
            // Read only on the first GetInstance call; later changes to the config file are not
            // seen.
            var logSettingsParm = ConfigurationManager.AppSettings["logMode"];
            var logSettings = new LogSettings();
            if (string.IsNullOrEmpty(logSettingsParm))
            {
                logSettings.Mode = LogMode.Simple;
                return logSettings;
            }

            if (logSettingsParm.ToLower() == "verbose")
            {
                logSettings.Mode = LogMode.Verbose;
                return logSettings;
            }

            return logSettings;
        }

        public LogMode Mode { get; private set; }
    }
}
