/*
 * Configures the global logger once with a dated JSON file under the common application data
 * folder, then hands out loggers tagged with a SourceContext.
 */
using Serilog;
using System;
using System.IO;
using ElriZa.Services.Utils;

namespace ElriZa.Services.Logging
{
    public static class LoggerFactory
    {
        static LoggerFactory()
        {
            // Each nested EnsureDirectoryExists creates its level before the next is combined; the
            // yyyyMMdd file name is fixed at first use.
            string path = Path.Combine(
                FileUtils.EnsureDirectoryExists(Path.Combine(
                    FileUtils.EnsureDirectoryExists(Path.Combine(
                            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), 
                            "Sample Office",
                            "Cloud")).FullName, 
                    "Database", 
                    "AutomationEventLogs")).FullName, 
                $"AutomationEvents{DateTime.Today:yyyyMMdd}.json");
            Log.Logger = Configuration.ConfigureLogger(path);
        }
        public static ILogger Create(Type type)
        {
            // Uses the short type name, unlike Create<T>, which uses the full namespace-qualified
            // name.
            return new Logger(Log.Logger).AddSourceContext(type.Name);
        }

        public static ILogger Create(string typeName)
        {
            return new Logger(Log.Logger).AddSourceContext(typeName);
        }

        public static ILogger Create<T>()
        {
            return new Logger(Log.Logger).AddSourceContext(typeof(T).FullName);
        }
    }
}
