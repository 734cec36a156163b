using System;
using System.Drawing;
using System.IO;
using System.Xml.Linq;
using ElriZa.Services.DI;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Win32;
using Xunit;

namespace ElriZa.Robin.Tests
{
    /// <summary>
    /// Fills the service locator the way an add-in does before it opens a pane: the automation
    /// services, with user data under a temporary folder.
    /// </summary>
    public class RobinHost : IDisposable
    {
        private const string InstanceGuid = "5c1e1d7e-0b8a-4f6e-9d3c-2a7b8e0f1a11";
        private static readonly string DnsConfigPath = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml");
        private readonly bool _wroteDnsConfig;
        private readonly string _root = Path.Combine(Path.GetTempPath(), "robinhost-" + Guid.NewGuid().ToString("N"));

        private class AppMeta : IAppMetaOptions
        {
            public Icon ApplicationIcon { get; set; }
            public string ApplicationName { get; set; } = "Tests";
            public string ApplicationVersion { get; set; } = "1.0";
        }

        public RobinHost()
        {
            // Mono: LocalApplicationData and ApplicationData follow the XDG folders, HKLM lives
            // under MONO_REGISTRY_PATH. The desktop program's user list and last instance.
            System.Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_root, "local"));
            System.Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_root, "config"));
            System.Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(_root, "registry"));
            var nordeDor = Directory.CreateDirectory(Path.Combine(_root, "local", "NordeDor")).FullName;
            new XElement("Users", new XElement("LastUserId", "U1"),
                new XElement("User", new XElement("UserId", "U1"), new XElement("InstanceGUID", InstanceGuid), new XElement("Type", "AWS Test"),
                    new XElement("UserName", "jsmith"), new XElement("Country", "0"), new XElement("Retire", "Never")))
                .Save(Path.Combine(nordeDor, "Userlist.xml"));
            var netClient = Directory.CreateDirectory(Path.Combine(_root, "netclient")).FullName;
            new XElement("Last", new XElement("InstanceGuid", InstanceGuid.ToUpper())).Save(Path.Combine(netClient, "Last.dat"));
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "NetClient", netClient);
            // The cloud address list sits in CommonApplicationData (/usr/share under Mono); it is
            // written only when missing and removed again only by the host that wrote it.
            if (!File.Exists(DnsConfigPath))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(DnsConfigPath));
                new XElement("DNSConfig", new XElement("Server", new XElement("ServerType", "AWS Test"),
                    new XElement("DocsRESTAPIServiceURL", "http://127.0.0.1:5001"))).Save(DnsConfigPath);
                _wroteDnsConfig = true;
            }
            var services = new ServiceCollection();
            services.AddAutomationServices("AUD", new AppMeta());
            ServiceLocator.ServiceProvider = services.BuildServiceProvider();
        }

        public void Dispose()
        {
            (ServiceLocator.ServiceProvider as IDisposable)?.Dispose();
            if (_wroteDnsConfig) File.Delete(DnsConfigPath);
            try { Directory.Delete(_root, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("host")]
    public class HostCollection : ICollectionFixture<RobinHost>
    {
    }
}
