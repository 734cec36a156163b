/*
 * Builds the installer's settings once, at construction. It starts from fixed defaults, then picks
 * a driver and output file by Windows version, then applies per-element overrides from an optional
 * XML file next to the executable. The constructor enumerates installed printer drivers, so
 * creating a Config queries the spooler, and it throws on versions below 6.2. Setup only reads the
 * resulting properties. PortName is derived last so that it picks up any overridden directory or
 * file name.
 */
using System;
using System.Linq;
using System.IO;
using System.Xml.Linq;

namespace NorvoRa.PrinterInstall
{
    class Config
    {
        internal string WatchDirectory { get; private set; }
        internal string FileName { get; private set; }
        internal string PrinterName { get; private set; }
        internal string PortName { get; private set; }
        internal string DriverName { get; private set; }
        internal string ApplicationPath { get; private set; }
        internal bool InstallDriver { get; private set; }
        internal bool InstallWatchService { get; private set; }

        internal Config()
        {
            string configFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallConfig.xml");
            WatchDirectory = @"C:\ProgramData\RenmeNia\Cloud\SolvoRo";
            PrinterName = "SolvoRo";
            // Defaults to this executable's own path: the base directory joined with the app
            // domain's friendly name.
            ApplicationPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.FriendlyName);
            InstallWatchService = true;
            InstallDriver = false;
            var OS = Environment.OSVersion;
            var Drivers = Winspool.EnumPrinterDrivers();
            // Version 10.0 and later selects the PDF driver and a .pdf file. 6.2 up to below 10.0
            // selects the XPS v4 driver and a .xps file. For example, 6.3 fails the first test and
            // passes the second.
            if (OS.Version >= new Version(10, 0))
            {
                DriverName = "Microsoft Print To PDF";
                FileName = "SolvoRo.pdf";
                // True only when no enumerated driver has exactly this name, using a
                // case-sensitive comparison.
                InstallDriver = Drivers.Where(n => n.Name == DriverName).Count() <= 0;
            }
            else if (OS.Version >= new Version(6, 2))
            {
                DriverName = "Microsoft XPS Document Writer v4";
                FileName = "SolvoRo.xps";
                InstallDriver = Drivers.Where(n => n.Name == DriverName).Count() <= 0;
            }
            else
            {
                throw new NotSupportedException("OS Version not supported");
            }

            // Each element that is present replaces its default, and absent elements keep the
            // default. InstallDriver is never read from the file and stays as computed for the
            // version-chosen driver name.
            if (File.Exists(configFile))
            {
                var config = XElement.Load(configFile);
                var node = config.Element("WatchDirectory");
                if (node != null)
                {
                    WatchDirectory = node.Value;
                }
                node = config.Element("FileName");
                if (node != null)
                {
                    FileName = node.Value;
                }
                node = config.Element("PrinterName");
                if (node != null)
                {
                    PrinterName = node.Value;
                }
                node = config.Element("DriverName");
                if (node != null)
                {
                    DriverName = node.Value;
                }
                node = config.Element("ApplicationPath");
                if (node != null)
                {
                    ApplicationPath = node.Value;
                }
                node = config.Element("InstallWatchService");
                if (node != null)
                {
                    // Any text other than "True" in some letter case, for example "yes" or "1",
                    // turns the watch service off.
                    InstallWatchService = node.Value.Equals("True", StringComparison.CurrentCultureIgnoreCase);
                }
            }
            // Built after the overrides, so the port is the full path of the output file, e.g. the
            // watch directory joined with "SolvoRo.pdf".
            PortName = Path.Combine(WatchDirectory, FileName);
        }

    }

    internal static class Extensions
    {
        /// <summary>
        /// Returns the named child's text, or null when the child is absent. An empty element
        /// returns an empty string instead, so callers can tell missing from empty.
        /// </summary>
        public static string GetTextValue(this XElement E, string ElementName)
        {
            var element = E.Element(ElementName);
            if (element == null)
            {
                return null;
            }
            return element.Value;

        }

    }
}
