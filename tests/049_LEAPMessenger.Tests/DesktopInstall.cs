using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace LEAPMessenger.Tests
{
    /// <summary>
    /// The desktop program's side, laid out on disk the way the automation core reads it: the registry values (in a
    /// Mono registry of its own), the product variant and version files, the user list, and a stand-in for the shell that starts
    /// the desktop program (it notes what it was asked to open). The messenger runs as its own process in it.
    /// </summary>
    public sealed class DesktopInstall : IDisposable
    {
        public const string UserGuid = "0b7e3c1a-5d2f-4c1e-9a8b-3f6d2e1c4b5a";
        /// <summary>The instance the desktop program last signed in to (Last.dat, in the machine-wide folder the other layouts share).</summary>
        public const string InstanceGuid = "3F1D2C4B-5A69-4E7D-8C1B-0A2B3C4D5E6F";
        public readonly string Root = Path.Combine(Path.GetTempPath(), "leapdesk-" + Guid.NewGuid().ToString("N"));
        public string RequestFolder => Path.Combine(Root, "local", "NordeDor", "CDE", UserGuid, "Office2LEAP", "Request");
        public string LaunchedFile => Path.Combine(Root, "launched.txt");

        public DesktopInstall()
        {
            var registry = Path.Combine(Root, "registry", "LocalMachine", "software");
            Values(Path.Combine(registry, "leap legal software"),
                new XElement("value", new XAttribute("name", "ElvoBexApp"), new XAttribute("type", "string"), Path.Combine(Root, "app")),
                new XElement("value", new XAttribute("name", "OfficeAutomationPath"), new XAttribute("type", "string"), Path.Combine(Root, "automation")),
                new XElement("value", new XAttribute("name", "ElvoBexAppType"), new XAttribute("type", "int"), "0"),
                new XElement("value", new XAttribute("name", "ElvoBexEXE"), new XAttribute("type", "string"), Path.Combine(Root, "app", "NordeDor.exe")));
            Save(Path.Combine(Root, "app", "Database", "Resources", "ProductVariants", "0", "ProductVariant.xml"),
                new XElement("ProductVariant", new XElement("ProductName", "LEAP")));
            Save(Path.Combine(Root, "app", "Version.xml"), new XElement("Version", new XElement("Number", "1.0.0")));
            Save(Path.Combine(Root, "local", "NordeDor", "Userlist.xml"),
                new XElement("Users", new XElement("LastUserId", UserGuid),
                    new XElement("User", new XElement("UserId", UserGuid), new XElement("InstanceGUID", InstanceGuid),
                        new XElement("Type", "AWS Test"), new XElement("UserName", "jsmith"), new XElement("Country", "0"), new XElement("Retire", "Never"))));
            Save(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "Net Client", "Last.dat"),
                new XElement("Last", new XElement("InstanceGuid", InstanceGuid)));
            var shell = Path.Combine(Directory.CreateDirectory(Path.Combine(Root, "bin")).FullName, "explorer.exe");
            File.WriteAllText(shell, "#!/bin/sh\necho \"$1\" >> '" + LaunchedFile + "'\n");
            Process.Start("chmod", "+x \"" + shell + "\"").WaitForExit();
        }

        private static void Values(string key, params XElement[] values)
        {
            Save(Path.Combine(key, "values.xml"), new XElement("values", values));
        }

        private static void Save(string path, XElement xml)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            xml.Save(path);
        }

        /// <summary>Runs the program as the URL handler does, with this install's folders and registry.</summary>
        public int Run(string exe, string arguments)
        {
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments) { UseShellExecute = false };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Root, "registry");
            psi.EnvironmentVariables["XDG_DATA_HOME"] = Path.Combine(Root, "local");
            psi.EnvironmentVariables["XDG_CONFIG_HOME"] = Path.Combine(Root, "config");
            psi.EnvironmentVariables["AppData"] = Path.Combine(Root, "config");
            psi.EnvironmentVariables["PATH"] = Path.Combine(Root, "bin") + ":" + Environment.GetEnvironmentVariable("PATH");
            using (var p = Process.Start(psi))
            {
                p.WaitForExit(120000);
                return p.ExitCode;
            }
        }

        public XElement[] Requests() =>
            Directory.Exists(RequestFolder)
                ? Directory.GetFiles(RequestFolder, "DocToLeap*.xml").OrderBy(f => f).Select(XElement.Load).ToArray()
                : new XElement[0];

        public void Dispose()
        {
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }
}
