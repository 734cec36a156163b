using System;
using System.Data.SQLite;
using System.Drawing;
using System.IO;
using System.Xml.Linq;
using Dapper;
using ElriZa.Services.DI;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Win32;
using Xunit;

namespace ElriZa.Services.Tests
{
    /// <summary>
    /// A desktop install made on disk the way the services read it (user list, Last.dat through
    /// the registry, instance folder with XML and the two SQLite files, DNSConfig.xml), then the
    /// services joined as a host does: AddAutomationServices, then ServiceLocator.
    /// </summary>
    public class LeapHost : IDisposable
    {
        public const string InstanceGuid = "5c1e1d7e-0b8a-4f6e-9d3c-2a7b8e0f1a11";
        public const string UserId = "U1";
        public readonly string Root = Path.Combine(Path.GetTempPath(), "leaphost-" + Guid.NewGuid().ToString("N"));
        public readonly string InstanceFolder;
        public readonly string DnsConfigPath;
        public readonly IServiceProvider Services;
        /// <summary>The sign-in server and the web APIs (documents, schema, content, diary), on 127.0.0.1.</summary>
        public readonly SignInServer.SignInServer SignIn = new SignInServer.SignInServer(FreePort(), Guid.NewGuid());
        public readonly MatterWebApis.MatterWebApiServer Apis = new MatterWebApis.MatterWebApiServer();

        private class AppMeta : IAppMetaOptions
        {
            public Icon ApplicationIcon { get; set; }
            public string ApplicationName { get; set; } = "Tests";
            public string ApplicationVersion { get; set; } = "1.0";
        }

        public LeapHost()
        {
            // Mono: LocalApplicationData and ApplicationData follow the XDG folders, HKLM lives
            // under MONO_REGISTRY_PATH.
            System.Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "local"));
            System.Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
            System.Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));

            var nordeDor = Directory.CreateDirectory(Path.Combine(Root, "local", "NordeDor")).FullName;
            new XElement("Users",
                new XElement("LastUserId", UserId),
                new XElement("User", new XElement("UserId", UserId), new XElement("InstanceGUID", InstanceGuid),
                    new XElement("Type", "AWS Test"), new XElement("UserName", "jsmith"), new XElement("Country", "0"), new XElement("Retire", "Never")))
                .Save(Path.Combine(nordeDor, "Userlist.xml"));
            var netClient = Directory.CreateDirectory(Path.Combine(Root, "netclient")).FullName;
            new XElement("Last", new XElement("InstanceGuid", InstanceGuid.ToUpper())).Save(Path.Combine(netClient, "Last.dat"));
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "NetClient", netClient);

            InstanceFolder = Path.Combine(nordeDor, "User", InstanceGuid);
            var data = Path.Combine(InstanceFolder, "Data");
            Write(Path.Combine(data, "Admin", "Firm.xml"), new XElement("Firm", new XElement("ByLawyers", "true"), new XElement("AccountingIntegration", new XElement("Id", "1"))));
            Write(Path.Combine(data, "Containers", "ContainerList.xml"), new XElement("Containers",
                Container("Container", "17", "Letterhead", "docx", hide: false, deleteCode: "0", customGuid: ""),
                Container("Precedent", "0", "Firm memo", "dotx", hide: false, deleteCode: "0", customGuid: "c0ffee00-0000-4000-8000-000000000001"),
                Container("Container", "18", "Hidden fax", "docx", hide: true, deleteCode: "0", customGuid: ""),
                Container("Container", "19", "Old letter", "docx", hide: false, deleteCode: "1", customGuid: ""),
                Container("Container", "20", "Budget", "xlsx", hide: false, deleteCode: "0", customGuid: "")));
            Write(Path.Combine(Root, "config", "LEAP Legal Software", "AutomationSettings.xml"),
                new XElement("AutomationSettings", new XElement("Word", new XElement("ShadeContentControlFields", "false"), new XElement("ShowPrintDialog", "true"))));

            var database = Directory.CreateDirectory(Path.Combine(data, "Database")).FullName;
            using (var leap = new SQLiteConnection("Data Source=" + Path.Combine(database, "LEAP.db")))
            {
                leap.Open();
                leap.Execute(@"CREATE TABLE MatterList (MatterId TEXT, Type TEXT, State TEXT, DeleteCode INTEGER, LastUpdate TEXT, OtherRefs TEXT,
                    FileNumber TEXT, Status TEXT, Staff TEXT, Responsible TEXT, ResponsibleAccess INTEGER, Acting TEXT, ActingAccess INTEGER,
                    Assisting TEXT, AssistingAccess INTEGER, Credit TEXT, CreditAccess INTEGER, InstructionDate TEXT, DescriptionFirst TEXT,
                    DescriptionSecond TEXT, DescriptionLong TEXT, CustomDescription TEXT, SubstitutionClient TEXT, SubstitutionOtherSide TEXT,
                    SubstitutionOtherSideSolicitor TEXT, SubstitutionOtherSideInsurer TEXT, ACLEnabled INTEGER, IsCurrent INTEGER, TaxFree INTEGER,
                    BillingCategoryId TEXT, LABillingMode INTEGER, LABillingStage INTEGER, LAIsLegalAidMatter INTEGER, DefaultTaxCode_IncomeGST TEXT,
                    DefaultTaxCode_ExpenseGST TEXT, DefaultTaxCode_GST TEXT, InstanceGuid TEXT, Version INTEGER)");
                leap.Execute("CREATE TABLE Staff (StaffId TEXT, UserId TEXT, Name TEXT, Initials TEXT, DeleteCode INTEGER)");
                leap.Execute("INSERT INTO Staff VALUES ('S1', 'U1', 'Jo Smith', 'JS', 0), ('S2', 'U2', 'Al Brown', 'AB', 0)");
                AddMatter(leap, "M1", "2024/001", "S1", acl: 0, deleteCode: 0);
                AddMatter(leap, "M2", "2024/002", "S2", acl: 1, deleteCode: 0);
                AddMatter(leap, "M3", "2024/003", "S1", acl: 0, deleteCode: 1);
                // Matter M1's client card C1 with its two people.
                leap.Execute("CREATE TABLE `Table` (RecordId TEXT, Name TEXT, JSName TEXT); INSERT INTO `Table` VALUES ('3', 'Client', 'client')");
                leap.Execute("CREATE TABLE CardList (CardId TEXT); INSERT INTO CardList VALUES ('C1')");
                leap.Execute("CREATE TABLE MatterCards (MatterId TEXT, CardId TEXT, TableId TEXT, SubstitutionTableId TEXT); INSERT INTO MatterCards VALUES ('M1', 'C1', '3', NULL)");
                leap.Execute("CREATE TABLE PersonList (PersonId TEXT, Salutation TEXT, FirstName TEXT, LastName TEXT, DeleteCode INTEGER, Version INTEGER)");
                leap.Execute("INSERT INTO PersonList VALUES ('P1', 'Mr', 'Tom', 'Ng', 0, 1), ('P2', 'Ms', 'Ann', 'Ng', 0, 1)");
                leap.Execute("CREATE TABLE CardPerson (CardId TEXT, PersonId TEXT); INSERT INTO CardPerson VALUES ('C1', 'P1'), ('C1', 'P2')");
            }
            using (var user = new SQLiteConnection("Data Source=" + Path.Combine(database, "User.db")))
            {
                user.Open();
                user.Execute("CREATE TABLE MatterAccessControl (MatterId TEXT, AllowedAdditionalStaffId TEXT)");
            }

            // CommonApplicationData is fixed under Mono (/usr/share): the file goes where the
            // service looks and is removed again.
            DnsConfigPath = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml");
            Write(DnsConfigPath, new XElement("DNSConfig",
                new XElement("Server", new XElement("ServerType", "AWS Live"), new XElement("DocsRESTAPIServiceURL", "https://docs.live.example")),
                new XElement("Server", new XElement("ServerType", "AWS Test"), new XElement("DocsRESTAPIServiceURL", Apis.BaseUrl + "docs/"),
                    new XElement("SytaRenURL", Apis.BaseUrl + "schema/"), new XElement("SuperDiaryApiURL", Apis.BaseUrl + "diary/"),
                    new XElement("RenraRiaAPI", Apis.BaseUrl + "content/"), new XElement("LEAP365LoginURL", SignIn.Url))));

            var services = new ServiceCollection();
            services.AddMediatR(configuration => configuration.RegisterServicesFromAssemblyContaining<LeapHost>());
            services.AddAutomationServices("AUD", new AppMeta());
            services.AddSingleton<ElriZa.Services.Contracts.ITotpService>(new SignInCodes());
            ServiceLocator.ServiceProvider = services.BuildServiceProvider();
            Services = ServiceLocator.ServiceProvider;
        }

        /// <summary>
        /// Plain stand-in for the sign-in side: the one-time code the desktop program's secret
        /// would give (the engine stand-in takes any).
        /// </summary>
        public class SignInCodes : ElriZa.Services.Contracts.ITotpService
        {
            public const string Code = "246810";
            public string GenerateTOTP() => Code;
            public void UpdateTOTPSecret(string totpSecret) { }
            public void CheckForTotpSecret() { }
        }

        private static XElement Container(string kind, string id, string name, string type, bool hide, string deleteCode, string customGuid) =>
            new XElement(kind, new XElement("ContainerId", id), new XElement("Name", name), new XElement("DocumentType", type),
                new XElement("Hide", hide ? "1" : "0"), new XElement("DeleteCode", deleteCode), new XElement("CustomGUID", customGuid));

        private static int FreePort()
        {
            var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            probe.Start();
            var port = ((System.Net.IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>
        /// What the desktop program does once the user has signed in: hands over an
        /// authorization code (here one the sign-in server will accept).
        /// </summary>
        public void SignInUser()
        {
            var code = Guid.NewGuid().ToString("N");
            SignIn.Codes[code] = Guid.NewGuid();
            ServiceLocator.Resolve<ElriZa.Services.Contracts.ITokenService>().UpdateCurrentToken(code, Guid.NewGuid().ToString());
        }

        public static void Write(string path, XElement xml)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            xml.Save(path);
        }

        private static void AddMatter(SQLiteConnection leap, string id, string fileNumber, string responsible, int acl, int deleteCode)
        {
            leap.Execute(@"INSERT INTO MatterList (MatterId, Type, State, DeleteCode, LastUpdate, FileNumber, Status, Staff, Responsible, ResponsibleAccess,
                Acting, ActingAccess, AssistingAccess, CreditAccess, DescriptionFirst, ACLEnabled, IsCurrent, TaxFree, LABillingMode, LABillingStage,
                LAIsLegalAidMatter, Version) VALUES (@id, 'Conveyancing', 'NSW', @deleteCode, '2024-05-01 10:00:00', @fileNumber, 'Open', 'XX',
                @responsible, 1, '', 0, 0, 0, 'Sale of ' || @id, @acl, 1, 0, 0, 0, 0, 1)",
                new { id, fileNumber, responsible, acl, deleteCode });
        }

        public void Dispose()
        {
            (ServiceLocator.ServiceProvider as IDisposable)?.Dispose();
            SignIn.Dispose();
            Apis.Dispose();
            File.Delete(DnsConfigPath);
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("host")]
    public class HostCollection : ICollectionFixture<LeapHost>
    {
    }
}
