using System.IO;
using System.Linq;
using System.Management;

namespace NorvoRa.PrinterInstall
{
    /// <summary>
    /// Watches the printer's folder through a WMI permanent event subscription: a filter for files created in
    /// the watch folder, a command-line consumer that starts the application with the port's file, and the
    /// binding of the two. All three are named "SolvoRo", so RemoveFileListener finds them again.
    /// </summary>
    static class WMIFileWatcher
    {
        const string Name = "SolvoRo";

        static ManagementScope Scope => new ManagementScope(@"\\.\root\subscription");

        internal static void AddFileListener(string watchDirectory, string portName, string applicationPath)
        {
            RemoveFileListener();

            var drive = Path.GetPathRoot(watchDirectory).TrimEnd('\\');
            var folder = (watchDirectory.Substring(drive.Length).TrimEnd('\\') + "\\").Replace("\\", "\\\\");

            var filter = NewInstance("__EventFilter");
            filter["Name"] = Name;
            filter["QueryLanguage"] = "WQL";
            filter["EventNamespace"] = @"root\cimv2";
            filter["Query"] = $"SELECT * FROM __InstanceCreationEvent WITHIN 5 WHERE TargetInstance ISA 'CIM_DataFile' AND TargetInstance.Drive = '{drive}' AND TargetInstance.Path = '{folder}'";
            var filterPath = filter.Put();

            var consumer = NewInstance("CommandLineEventConsumer");
            consumer["Name"] = Name;
            consumer["ExecutablePath"] = applicationPath;
            consumer["CommandLineTemplate"] = $"\"{applicationPath}\" \"{portName}\"";
            var consumerPath = consumer.Put();

            var binding = NewInstance("__FilterToConsumerBinding");
            binding["Filter"] = filterPath.Path;
            binding["Consumer"] = consumerPath.Path;
            binding.Put();
        }

        internal static void RemoveFileListener()
        {
            // The binding goes first, as it refers to the other two.
            Delete("SELECT * FROM __FilterToConsumerBinding", o => ((string)o["Filter"] ?? "").Contains("\"" + Name + "\""));
            Delete($"SELECT * FROM CommandLineEventConsumer WHERE Name = '{Name}'", o => true);
            Delete($"SELECT * FROM __EventFilter WHERE Name = '{Name}'", o => true);
        }

        static void Delete(string query, System.Func<ManagementObject, bool> match)
        {
            using (var searcher = new ManagementObjectSearcher(Scope, new ObjectQuery(query)))
            {
                foreach (var item in searcher.Get().Cast<ManagementObject>().Where(match))
                {
                    item.Delete();
                }
            }
        }

        static ManagementObject NewInstance(string className)
        {
            return new ManagementClass(Scope, new ManagementPath(className), null).CreateInstance();
        }
    }
}
