/*
 * Reads the client's install settings: the install root from a local-machine registry value, then
 * credentials and document paths from Settings.xml under that root, and the version from
 * version.xml. The parsed XML is loaded on first need and kept for the instance's lifetime, and
 * the user, both paths and the version are each cached after their first successful read. Reset
 * clears those cached values but not the parsed XML, so later reads take fresh values from the
 * same document. GetUser calls GetVersion, so a missing version.xml makes user loading throw as
 * well.
 */
using System;
using System.IO;
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;


namespace BrataNia.Client.Sync.Configuration
{

    internal class ClientSettingsReader : ISettingsReader
    {
        private readonly IRegistryFile _registryFile;
        private readonly string _appRoot;
        private readonly string _settingsFile;
        private XElement _settingsXml;
        private User _user;
        private bool _userInfoLoaded;
        private string _userDataPath;
        private string _savedDocPath;
        private string _versionNumber;

        public ClientSettingsReader() : this(null)
        {
            
        }

        public ClientSettingsReader(IRegistryFile registryFile)
        {
            // A null registry reader, as passed by the parameterless constructor, falls back to
            // the Windows registry.
            _registryFile = registryFile ?? new WindowsRegistryFile();
            _appRoot = _registryFile.ReadLocalMachineRegistry(@"SOFTWARE\Leap Legal Software\", "ElvoBexApp");
            _settingsFile = Path.Combine(_appRoot, "Settings.xml");
        }

        private XElement SettingsXml()
        {
            return _settingsXml ?? (_settingsXml = XmlFile.ExclusiveRead(_settingsFile));
        }

        public User GetUser()
        {
            if (_userInfoLoaded)
            {
                return _user;
            }

            var userId = XmlHelper.GetOptional<Guid?>(SettingsXml(), @"Credential/UserId");
            // A missing UserId, FirmId or InstanceGuid returns null without setting the loaded
            // flag, so every later call repeats the lookup against the cached XML.
            if (userId == null)
            {
                return null;
            }

            var firmId = XmlHelper.GetOptional<Guid?>(SettingsXml(), @"Credential/FirmId");
            if (firmId == null)
            {
                return null;
            }

            var instanceId = XmlHelper.GetOptional<Guid?>(SettingsXml(), @"Credential/InstanceGuid");
            if (instanceId == null)
            {
                return null;
            }

            var username = XmlHelper.GetOptional<string>(SettingsXml(), @"Credential/UserName");
            var password = XmlHelper.GetOptional<string>(SettingsXml(), @"Credential/Password");

            var token = new AccessToken
            {
                UserId = userId.Value,
                FirmId = firmId.Value,
                InstanceId = instanceId.Value,
                AppVersion  = GetVersion()
            };

            _user = new User
            {
                Password = password,
                Username = username,
                Token = token
            };

            _userInfoLoaded = true;

            return _user;
        }

        public string GetAppRoot()
        {
            return _appRoot;
        }

        public string GetUserDataPath()
        {
            if (_userDataPath == null)
            {
                // A missing Data element becomes empty, and Path.Combine with an empty second part
                // yields the app root itself; an absolute Data value replaces the root entirely.
                var dataLocation = XmlHelper.GetOptional<string>(SettingsXml(), @"DocumentPaths/Data") ?? string.Empty;
                dataLocation = Path.Combine(_appRoot, dataLocation);

                // Dirty hack because the Settings.xml point to other locations but should point to 'Data'
                // but users are reluctant to move their files, we have to live with the DocumentPaths 
                var xmlPath = XmlHelper.Get<string>(SettingsXml(), @"DocumentPaths/XMLPath");
                // Example: app root C:\App, Data "Data" and XMLPath "'Data'\Xml" give
                // C:\App\Data\Xml; only the quoted token, quotes included, is replaced.
                _userDataPath = xmlPath.Replace(@"'Data'", dataLocation);
            }

            return _userDataPath;
        }

        public string GetSavedDocPath()
        {
            if (_savedDocPath == null)
            {
                // SavedDocPath is based on the full user data path, not the bare data location, so
                // 'Data' here expands to the already substituted XMLPath result.
                var dataLocation = GetUserDataPath();

                // Dirty hack because the Settings.xml point to other locations but should point to 'Data'
                // but users are reluctant to move their files, we have to live with the DocumentPaths 
                var savedDocPath = XmlHelper.Get<string>(SettingsXml(), @"DocumentPaths/SavedDocPath");
                // Example: user data path C:\App\Data\Xml and SavedDocPath "'Data'\Saved" give
                // C:\App\Data\Xml\Saved.
                _savedDocPath = savedDocPath.Replace(@"'Data'", dataLocation);
            }
            return _savedDocPath;
        }

        public bool IsUserInformationAvailable()
        {
            var filename = Path.Combine(GetAppRoot(), "UserList.xml");
            // Only checks that UserList.xml exists in the app root; its contents are not read.
            return File.Exists(filename);
        }

        public string GetVersion()
        {
            if (_versionNumber == null)
            {
                var filename = Path.Combine(_appRoot, "version.xml");

                if (!File.Exists(filename))
                {
                    // Nothing is cached on failure, so every call throws again while the file is
                    // missing.
                    throw new InvalidOperationException("fatal error. version file not found.");
                }

                var xml = XmlFile.ExclusiveRead(filename);
                _versionNumber = XmlHelper.Get<string>(xml, "Number");
            }
            return _versionNumber;
        }

        public void Reset()
        {
            _versionNumber = null;
            _savedDocPath = null;
            _userDataPath = null;
            _userInfoLoaded = false;
            _user = null;
        }
    }
}
