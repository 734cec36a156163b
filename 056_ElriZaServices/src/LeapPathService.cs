/*
 * Works out where each data file and folder of the selected user instance lives for the Windows
 * user running the code, reading Userlist.xml, Last.dat and a machine-wide registry key to decide.
 * The constructor fixes the roots that do not depend on the user. RefreshPaths then picks a user
 * element and derives instance, content, database, calc and localisation paths into private
 * fields. The properties and id-based methods only read those fields or combine them with a file
 * name. A non-empty LastContentFolder in the user list moves the class, table, rate table and
 * shadow folders and the main database to that folder. RefreshPaths must succeed before the
 * user-dependent members return usable values.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Win32;
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Services
{
    /// <summary>
    /// All paths are held in mutable fields, so calling RefreshPaths again reassigns them in place,
    /// and readers see whatever the last successful refresh produced.
    /// </summary>
    public class LeapPathService : ILeapPathService
    {
        private readonly ILogger _logger;

        /// <summary>
        /// Set once in the constructor and independent of which user is chosen.
        /// </summary>
        private readonly string _desktopVersionXmlPath;
        private readonly string _appDataFolderPath;
        private readonly string _localAppDataFolderPath;
        private readonly string _programDataFolderPath;

        /// <summary>
        /// The fields from here down are assigned inside RefreshPaths only when a user element is
        /// found, and until then each is null, or 0 for _country. The exceptions are
        /// _automationLogsPath, _prefsXMLFolderPath and _settingsXMLFolderPath, which the
        /// constructor already fills.
        /// </summary>
        private string _userInstanceFolderPath;
        private string _userCDEUserFolderPath;

        private string _firmXmlPath;
        private string _office2LEAPFolderPath;
        private string _classFolderPath;
        private string _calcTypingsPath;
        private string _region;
        private string _cardXMLFolderPath;
        private string _tablesXMLFolderPath;
        private string _legalRateTablesXMLFolderPath;
        private string _matterListXmlPath;
        private string _tableListXMLPath;
        private string _staffListXMLPath;
        private string _dnsConfigXMLPath;
        private string _prefRecordXMLPath;
        private string _automationSettingsXMLPath;
        private string _staffXMLFolderPath;
        private string _containerListXMLPath;
        private string _personXMLFolderPath;
        private string _leapServer;
        private string _username;
        private string _environment;

        private string _userDatabasePath;
        private string _leapDatabasePath;

        private string _userInstanceId;
        /// <summary>
        /// Parsed from the user's Country element and exposed unchanged as CountryCode.
        /// </summary>
        private int _country;
        private string _calcRequestFolderPath;
        private string _calcResponseFolderPath;
        private string _automationLogsPath;
        private string _desktopLocalisationXmlPath;
        private string _desktopLocalisationJsonPath;
        private string _officeAddinsWhitelistPath;

        private string _matterXMLFolderPath;
        private string _prefsXMLFolderPath;
        private string _settingsXMLFolderPath;
        private string _shadowXMLFolderPath;

        /// <summary>
        /// Full key name including the hive, in the form Registry.GetValue expects;
        /// PathFromRegistry reads named values beneath it.
        /// </summary>
        private const string REGISTRY_PATH_LEAP_LOCAL_MACHINE = @"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software";
        /// <summary>
        /// Builds only the machine-wide and per-Windows-user roots. Each folder passed through
        /// FileUtils.EnsureDirectoryExists is stored by the FullName it returns, so later
        /// Path.Combine calls start from an absolute path.
        /// </summary>
        public LeapPathService()
        {
            _logger = LoggerFactory.Create<LeapPathService>();
            // Roaming application data is stored as returned, without EnsureDirectoryExists, and
            // serves only as the parent of the settings folder below.
            _appDataFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
            _programDataFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud")).FullName;
            // Sits under the program data root, so that root has to be computed on the line
            // before.
            _automationLogsPath = FileUtils.EnsureDirectoryExists(Path.Combine(_programDataFolderPath, "Database", "AutomationEventLogs")).FullName;
            _localAppDataFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "NordeDor")).FullName;
            _settingsXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_appDataFolderPath, "LEAP Legal Software")).FullName;
            _prefsXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_programDataFolderPath, "Prefs")).FullName;
            // This path is only composed, never checked or created, so the file may be absent.
            _desktopVersionXmlPath = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles), "RenmeNia", "Cloud", "Version.xml");
        }

        /// <summary>
        /// Refreshes all the paths we are using by assigning them.
        /// This is nice to have as it allows us to break up our methods and
        /// streamline the matter opening process.
        /// </summary>
        public void RefreshPaths()
        {
            // GetUserXml can throw ApplicationException, which propagates out of RefreshPaths:
            // when the user cannot be identified or matched, when the user is retired, or when the
            // registry value behind Last.dat is empty. It returns null only when the user list
            // itself loaded as null.
            var userListXmL = GetUserListXml();
            var userXmL = GetUserXml(userListXmL);
            if (userXmL != null)
            {
                // Each Element(...).Value is read directly, so the chosen user element is expected
                // to carry UserId, InstanceGUID, Type, UserName and a numeric Country.
                var userId = userXmL.Element("UserId").Value;
                _userInstanceId = userXmL.Element("InstanceGUID").Value;
                _leapServer = userXmL.Element("Type").Value;
                _username = userXmL.Element("UserName").Value;
                _country = int.Parse(userXmL.Element("Country").Value);
                // Per-user folder under CDE named by the user id; the Office2LEAP, JSON and
                // OfficeAddins paths all hang off it.
                _userCDEUserFolderPath = Path.Combine(_localAppDataFolderPath, "CDE", userId);
                // Must follow the assignment of _leapServer, because GetEnvironment reads that
                // field.
                _environment = GetEnvironment();
                _office2LEAPFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userCDEUserFolderPath, "Office2LEAP")).FullName;
                _prefsXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_programDataFolderPath, "Prefs")).FullName;
                _prefRecordXMLPath = Path.Combine(_prefsXMLFolderPath, "Cloud.xml");

                // Both the calc request and response directory live here.
                var calcParentFolder = Path.Combine(_localAppDataFolderPath, "CDE");
                // The request and response folders are only composed, not created, and only the
                // response path adds an Automation subfolder.
                _calcRequestFolderPath = Path.Combine(calcParentFolder, "Calc", "Request");
                _calcResponseFolderPath = Path.Combine(calcParentFolder, "Calc", "Response", "Automation");

                // Lower-cased enum name, e.g. UK becomes "uk". It must be set before the
                // localisation path, because GetRegionAbbreviation consumes it there.
                _region = GetRegion().ToString().ToLower();

                // Worked example: region "uk" gives the resource folder en_gb.lproj, "us" gives
                // en.lproj and "ca" gives en_ca.lproj.
                _desktopLocalisationXmlPath = Path.Combine(
                    System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles),
                    "RenmeNia",
                    "Cloud",
                    "Database",
                    "Resources",
                    $"en{GetRegionAbbreviation(_region)}.lproj",
                    "_ui.xlf"
                );
                _desktopLocalisationJsonPath = Path.Combine(
                    System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles),
                    "RenmeNia",
                    "Cloud",
                    "Database",
                    "Resources",
                    "Mappings",
                    "Localisation.json"
                );

                // Read from the root of the user list, not from the chosen user element, so the
                // same value applies whichever user was selected.
                var lastContentFolderPath = GetLastContentFolder(userListXmL);

                // This path is used as default, should a Last Content path be unavailable.
                _userInstanceFolderPath = Path.Combine(_localAppDataFolderPath, "User", _userInstanceId);
                // Confirm this exists, it definitely will, but just in case.
                var userInstanceDatabaseFolder = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Database")).FullName;
                _automationLogsPath = FileUtils.EnsureDirectoryExists(Path.Combine(_programDataFolderPath, "Database", "AutomationEventLogs")).FullName;

                // When Content Development is switched on the Last Content Folder in Userlist.xml changes to point at your Content Development folder.
                // When you DON’T have Content Development switched on the Last Content Folder is not present, OR when it is present, it points at the SCMWorking copy used by the Designer.
                if (string.IsNullOrEmpty(lastContentFolderPath))
                {
                    _classFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "JavaScript", "Classes")).FullName;
                    _tablesXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Tables")).FullName;
                    _legalRateTablesXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Info")).FullName;
                    _shadowXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_localAppDataFolderPath, "RenraRia", "Shadow", _region)).FullName;
                    _leapDatabasePath = Path.Combine(userInstanceDatabaseFolder, "LEAP.db");
                }
                else
                {
                    // With a content folder, classes, tables and legal rate tables move under it
                    // and the shadow folder is the content folder itself. TableXmlPath's shadow
                    // candidate <content>\Tables\<id>.xml and its fallback then resolve to the
                    // same file.
                    _classFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(lastContentFolderPath, "JavaScript", "Classes")).FullName;
                    _tablesXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(lastContentFolderPath, "Tables")).FullName;
                    _legalRateTablesXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(lastContentFolderPath, "Info")).FullName;
                    _shadowXMLFolderPath = lastContentFolderPath;
                    var contentDevelopmentInstanceFolder = FileUtils.EnsureDirectoryExists(Path.Combine(lastContentFolderPath, "Database")).FullName;
                    // Content development uses RenraRia.db under the content folder instead of
                    // the instance's LEAP.db.
                    _leapDatabasePath = Path.Combine(contentDevelopmentInstanceFolder, "RenraRia.db");
                }

                // Matter, card, staff and person data always come from the instance folder,
                // whichever branch ran above.
                _matterXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Matters")).FullName;

                _cardXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Cards")).FullName;
                _staffXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Staff")).FullName;
                _personXMLFolderPath = FileUtils.EnsureDirectoryExists(Path.Combine(_userInstanceFolderPath, "Data", "Persons")).FullName;
                _firmXmlPath = Path.Combine(_userInstanceFolderPath, "Data", "Admin", "Firm.xml");
                _containerListXMLPath = Path.Combine(_userInstanceFolderPath, "Data", "Containers", "ContainerList.xml");

                // The typings file and the DNS config sit directly under the program data root,
                // whatever the user.
                _calcTypingsPath = Path.Combine(_programDataFolderPath, "ValbeLio", "valbelio.d.ts");
                _dnsConfigXMLPath = Path.Combine(_programDataFolderPath, "DNSConfig.xml");

                // These depend on _tablesXMLFolderPath and _staffXMLFolderPath, so they must stay
                // after the branch and after the staff folder assignment.
                _matterListXmlPath = Path.Combine(_tablesXMLFolderPath, "MatterList.xml");
                _tableListXMLPath = Path.Combine(_tablesXMLFolderPath, "TableList.xml");
                _staffListXMLPath = Path.Combine(_staffXMLFolderPath, "StaffList.xml");

                _automationSettingsXMLPath = Path.Combine(_settingsXMLFolderPath, "AutomationSettings.xml");
                // User.db always comes from the instance database folder, even when LEAP.db was
                // replaced by RenraRia.db.
                _userDatabasePath = Path.Combine(userInstanceDatabaseFolder, "User.db");
                _officeAddinsWhitelistPath = Path.Combine(_userCDEUserFolderPath, "OfficeAddins", "Whitelist.json");
            }
            else
            {
                // Reached only when the user list loaded as null; in that case the fields keep
                // whatever a previous refresh assigned.
                _logger.Error("Cannot get user data.");
            }
        }

        private string GetRegionAbbreviation(string region)
        {
            // Compares in lower case. A null region falls to the default case and yields "_"
            // alone, and any other code such as "ca" becomes "_ca".
            switch (region?.ToLower())
            {
                case "us":
                    return string.Empty;
                case "uk":
                    return "_gb";
                default:
                    return "_" + region;
            }
        }
        private string GetEnvironment()
        {
            // The checks run in order with case-sensitive Contains, so a value containing both
            // "Test" and "LiveB" reports "test". An empty, whitespace or unmatched value reports
            // "live".
            if (!string.IsNullOrWhiteSpace(_leapServer))
            {
                if (_leapServer.Contains("Test"))
                {
                    return "test";
                }
                if (_leapServer.Contains("Development"))
                {
                    return "development";
                }
                if (_leapServer.Contains("LiveB"))
                {
                    return "liveb";
                }
                return "live";
            }
            return "live";
        }

        /// <summary>
        /// Recomputed on every read from the local date, so the file name changes at local midnight
        /// and always carries eight digits in yyyyMMdd order.
        /// </summary>
        public string AutomationLogsTodayPath => Path.Combine(_automationLogsPath, $"AutomationEvents{DateTime.Today:yyyyMMdd}.xml");

        public string UserInstanceId => _userInstanceId;

        public string UserDatabasePath => _userDatabasePath;

        public string LeapDatabasePath => _leapDatabasePath;

        public string ContainerListXMLPath => _containerListXMLPath;

        public string MatterListXmlPath => _matterListXmlPath;

        public string CalcTypingsPath => _calcTypingsPath;

        public string CalcRequestFolderPath => _calcRequestFolderPath;

        public string CalcResponseFolderPath => _calcResponseFolderPath;

        public string Region => _region;

        public int CountryCode => _country;

        public string CDEUserFolderPath => _userCDEUserFolderPath;

        public string Office2LEAPFolderPath => _office2LEAPFolderPath;

        public string ClassFolderPath => _classFolderPath;

        public string FirmXMLPath => _firmXmlPath;

        public string DnsConfigXMLPath => _dnsConfigXMLPath;

        public string MatterXMLFolderPath => _matterXMLFolderPath;

        public string PrefsXMLFolderPath => _prefsXMLFolderPath;

        public string SettingsXMLFolderPath => _settingsXMLFolderPath;

        public string ShadowXMLFolderPath => _shadowXMLFolderPath;

        public string PrefRecordXMLPath => _prefRecordXMLPath;

        public string AutomationSettingsXMLPath => _automationSettingsXMLPath;

        public string StaffListXMLPath => _staffListXMLPath;

        public string LeapServer => _leapServer;
        public string UserName => _username;
        public string Environment => _environment;
        public string OfficeAddinsWhitelistPath => _officeAddinsWhitelistPath;

        /// <summary>
        /// The id-based builders insert the id verbatim into the file name and rely on folders set
        /// by RefreshPaths. Before a refresh the folder is null and Path.Combine throws
        /// ArgumentNullException.
        /// </summary>
        public string CardListXMLPath(string matterId)
        {
            return Path.Combine(_matterXMLFolderPath, $"{matterId}_CardList.xml");
        }

        public string CardRecordXMLPath(string cardId)
        {
            return Path.Combine(_cardXMLFolderPath, $"{cardId}.xml");
        }

        /// <summary>
        /// Person lists live beside card records in the card folder as
        /// &lt;cardId&gt;_PersonList.xml, while PersonRecordXMLPath uses the person folder.
        /// </summary>
        public string PersonListXMLPath(string cardId)
        {
            return Path.Combine(_cardXMLFolderPath, $"{cardId}_PersonList.xml");
        }

        public string PersonRecordXMLPath(string cardId)
        {
            return Path.Combine(_personXMLFolderPath, $"{cardId}.xml");
        }

        public string StaffRecordXMLPath(string staffId)
        {
            return Path.Combine(_staffXMLFolderPath, $"{staffId}.xml");
        }

        /// <summary>
        /// With content development on, the typings file is taken from the shadow folder. After a
        /// refresh with LastContentFolder set, that is the content folder root rather than its
        /// JavaScript\Classes subfolder.
        /// </summary>
        public string ClassTypingsPath(bool contentDevelopmentEnabled)
        {
            return contentDevelopmentEnabled ? Path.Combine(ShadowXMLFolderPath, "LEAPTypings.d.ts") : Path.Combine(_classFolderPath, "LEAPTypings.d.ts");
        }

        public string UserPrefsXMLPath(string userid)
        {
            return Path.Combine(_prefsXMLFolderPath, $"{userid}.xml");
        }

        public string TableListXMLPath => _tableListXMLPath;

        /// <summary>
        /// Built under the CDE user folder rather than the matter XML folder, e.g.
        /// &lt;CDE&gt;\&lt;userId&gt;\JSON\&lt;matterId&gt;.json.
        /// </summary>
        public string MatterJsonPath(string matterId) => Path.Combine(_userCDEUserFolderPath, "JSON", $"{matterId}.json");

        public string MatterXmlPath(string matterId)
        {
            return Path.Combine(_matterXMLFolderPath, $"{matterId}.xml");
        }

        public string CorrespondenceListXmlPath(string matterId)
        {
            return Path.Combine(_matterXMLFolderPath, $"{matterId}_DocList.xml");
        }

        public string FolderListXmlPath(string matterId)
        {
            return Path.Combine(_matterXMLFolderPath, $"{matterId}_Folders.xml");
        }

        /// <summary>
        /// The shadow copy is checked on disk and preferred only when content development is on.
        /// Otherwise, or when that copy is missing, the table folder path is returned without any
        /// existence check.
        /// </summary>
        public string TableXmlPath(string tableId, bool contentDevelopmentEnabled)
        {
            if (contentDevelopmentEnabled)
            {
                var sharedTable = new FileInfo(Path.Combine(_shadowXMLFolderPath, "Tables", $"{tableId}.xml"));
                if (sharedTable.Exists)
                {
                    return sharedTable.FullName;
                }
            }
            return Path.Combine(_tablesXMLFolderPath, $"{tableId}.xml");
        }

        public string LegalRateTableXmlPath(string tableId)
        {
            return Path.Combine(_legalRateTablesXMLFolderPath, $"{tableId}.xml");
        }

        /// <summary>
        /// Finds the path of the LAST.DAT file, this is the last file we want so we know which instance to open on as Windows users can have
        /// more than one LEAP instance and login. The NetClient key holds the folder of this file.
        /// </summary>
        /// <returns></returns>
        public string LastXMLPath => Path.Combine(PathFromRegistry("NetClient", "Server Communication Component"), "Last.dat");

        /// <summary>
        /// The UserListXmL is the base file that is used for all files below, which are specific to a user.
        /// </summary>
        /// <returns></returns>
        public string UserListXmlPath => Path.Combine(_localAppDataFolderPath, "Userlist.xml");

        /// <summary>
        /// Uses the instance folder set by RefreshPaths; the backslash in the literal makes the
        /// sub-path Windows-style.
        /// </summary>
        public string FeatureListPath => Path.Combine(_userInstanceFolderPath, "Preferences\\FeatureList.xml");

        public string DesktopLocalisationXmlPath => _desktopLocalisationXmlPath;

        public string DesktopLocalisationJsonPath => _desktopLocalisationJsonPath;

        public string DesktopVersionXmlPath => _desktopVersionXmlPath;


        /// <summary>
        /// Returns a valid path from the LEAP registry key in HKEY_LOCAL_MACHINE.
        /// </summary>
        /// <param name="key">Name of the registry label e.g. DataDirectory, ProgramDirectory</param>
        /// <param name="pathName"></param>
        /// <returns></returns>
        /// <exception cref="ApplicationException"></exception>
        public string PathFromRegistry(string key, string pathName)
        {
            // GetValue returns null when the key is absent and the supplied default (the empty
            // string) when the named value is absent. The single IsNullOrEmpty check covers both
            // cases, as well as a stored empty string.
            var value = string.Empty;
            // GetValue returns object so we need to cast it here as we are expecting a string.
            value = (string)Registry.GetValue(REGISTRY_PATH_LEAP_LOCAL_MACHINE, key, value);
            if (string.IsNullOrEmpty(value))
            {
                // The outer message names the caller's label for the folder, and the inner one
                // gives the full registry location that was read.
                throw new ApplicationException($"The path to the {pathName} directory was not found.", new ApplicationException($"The registry entry was empty: {REGISTRY_PATH_LEAP_LOCAL_MACHINE}\\{key}"));
            }
            return value;
        }

        /// <summary>
        /// Creates an instance ready to operate with the UserList.xml for the user.
        /// </summary>
        /// <returns></returns>
        private XElement GetUserListXml()
        {
            // A null result makes GetUserXml return null, which RefreshPaths reports by logging an
            // error rather than throwing.
            var file = XMLUtil.LoadXMLFile(UserListXmlPath);
            return file;
        }

        /// <summary>
        /// Gets the users data from the Userlist data file. We use the Instance GUID to
        /// get this data.
        /// </summary>
        /// <param name="userListXmL">UserListXML instance</param>
        /// <returns></returns>
        /// <exception cref="ApplicationException"></exception>
        private XElement GetUserXml(XElement userListXmL)
        {
            if (userListXmL is null) return null;
            // Find our current user in Userlist.xml, some Windows users might have multiple LEAP user instances.
            // Match them using the instance GUID from LAST.DAT, or else the last user ID in Userlist.xml.
            XElement user = null;
            var instanceGUID = string.Empty;
            // LastXMLPath goes through PathFromRegistry, so an empty NetClient value throws here
            // rather than falling back to LastUserId.
            var lastXmlFile = XMLUtil.LoadXMLFile(LastXMLPath);
            if (lastXmlFile != null)
            {
                // Lower-cased so that the comparison with each InstanceGUID below ignores case. A
                // missing element leaves the value null, which the next check treats like an empty
                // value.
                instanceGUID = lastXmlFile.Element("InstanceGuid")?.Value.ToLower();
            }
            if (string.IsNullOrEmpty(instanceGUID))
            {
                var userId = userListXmL.Element("LastUserId")?.Value.ToLower();
                if (string.IsNullOrEmpty(userId)) throw new ApplicationException($"Unable to identify the User ID");
                // Searches only the direct children of the user list root, comparing lower-cased
                // user ids; when several match, the first in document order wins.
                user = userListXmL.Elements().Where(a => a.Element("UserId")?.Value.ToLower() == userId).FirstOrDefault();
                if (user is null) throw new ApplicationException($"Unable to find a User with the ID: {userId}");
            }
            else
            {
                user = userListXmL.Elements().Where(a => a.Element("InstanceGUID")?.Value.ToLower() == instanceGUID).FirstOrDefault();
                if (user is null) throw new ApplicationException($"The instance GUID from LAST.DAT {instanceGUID} cannot be found in this Windows Users UserListXML. We will need to ask the user to login to LEAP.");
            }
            // An empty Retire value, or exactly "Never" compared case-sensitively, keeps the user;
            // any other value throws.
            if (!string.IsNullOrEmpty(user.Element("Retire").Value) && !user.Element("Retire").Value.Equals("Never")) throw new ApplicationException($"This Windows Users instance has been retired.  We will need to ask the user to login to LEAP.");
            return user;
        }

        private string GetLastContentFolder(XElement userListXmL) => userListXmL?.Element("LastContentFolder")?.Value;

        private ValbeLio.Api.Model.Region GetRegion()
        {
            // Stays at the enum's default value when no file matches or when listing the folder
            // fails.
            var region = default(ValbeLio.Api.Model.Region);
            // The region is given by the extension of a file in the ProgramData folder.
            var programDataDir = FileUtils.EnsureDirectoryExists(_programDataFolderPath);
            try
            {
                var files = programDataDir.GetFiles();
                foreach (var f in files)
                {
                    // Upper-cased so that ".uk" and ".UK" both match; files with any other
                    // extension are ignored.
                    var ext = Path.GetExtension(f.FullName).ToUpper();
                    switch (ext)
                    {
                        case ".UK":
                            region = ValbeLio.Api.Model.Region.UK;
                            // The loop keeps scanning after a match, so when several files match,
                            // the last one in the order GetFiles returns decides the region.
                            continue;
                        case ".US":
                            region = ValbeLio.Api.Model.Region.US;
                            continue;
                        case ".CA":
                            region = ValbeLio.Api.Model.Region.CA;
                            continue;
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged and the region found so far, or the default, is returned, so
                // the refresh carries on.
                _logger.Error(ex);
            }
            return region;
        }
    }
}
