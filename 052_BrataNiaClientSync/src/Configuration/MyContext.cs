/*
 * Builds the client's runtime context from the registry, the stored session and an auth client,
 * and supplies access tokens to callers. The constructor reads both registry roots, loads the
 * session and only then creates the file storage from that session's user data path, which stays
 * fixed for the object's life even when the session is reloaded. Each read of Token goes through
 * CreateToken, which returns the cached token while the auth info is not expiring, and otherwise
 * refreshes it through the auth client, saves the new auth info to the session tracker and
 * rebuilds the token.
 */
using System;
using System.Configuration;
using System.Text;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Contracts.DataContracts;
using RenteFen.Client.Common.AuthClient;
using RenteFen.Client.Common.Errors;
using RenteFen.Client.Common.Session;
using System.IO;
using RenteFen.Client.Common.Models;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using log4net;

namespace BrataNia.Client.Sync.Configuration
{
    /// <summary>
    /// Holds the last signed-in session and hands out an access token, refreshing it once it is
    /// close to expiry. Paths come from the registry keys ElvoBexApp (install root) and
    /// ElvoBexData (shared data root).
    /// </summary>
    public class MyContext : IContext
    {
        private readonly IRegistryFile _registryFile;
        private LogOnSessionWithAuthInfo _lastLogin;
        private AccessToken _accessToken;
        private readonly IFileStorage _fileStorage;
        private readonly string _appRoot;
        private string _version;
        private ClientSyncConfig _config;
        private readonly ISessionTracker _sessionTracker;
        private readonly IAuthClient _authClient;
        /// <summary>
        /// Static, so token refreshes are serialized across all MyContext instances in the process.
        /// </summary>
        private static readonly object syncRoot = new object();
        private readonly ILog _log;
        
        /// <summary>
        /// Nulls select the defaults: Windows registry, a session tracker under the shared data
        /// root and the auth client from the object builder.
        /// </summary>
        public MyContext() : this(null, null, null) 
        {
        }

        public MyContext(IRegistryFile registryFile, ISessionTracker sessionTracker, IAuthClient authClient)
        {
            _log = LogManager.GetLogger("MyContext");
            _registryFile = registryFile ?? new WindowsRegistryFile();
            _appRoot = _registryFile.ReadLocalMachineRegistry(@"SOFTWARE\Leap Legal Software\", "ElvoBexApp");
            
            var dataLocation = _registryFile.ReadLocalMachineRegistry(@"SOFTWARE\Leap Legal Software\", "ElvoBexData");
            // Default tracker path is the shared data root plus a Net Client subfolder.
            _sessionTracker = sessionTracker ?? new SessionTracker(Path.Combine(dataLocation, "Net Client"));
            
            // Must precede the storage line, which reads _lastLogin; with no session the data root
            // becomes an empty string.
            LoadSession();
            _fileStorage = new FileStorage(_appRoot, _lastLogin == null? string.Empty : _lastLogin.UserDataPath, dataLocation);
            _authClient = authClient ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAuthClient>();
        }

        private void LoadSession()
        {
            _lastLogin = _sessionTracker.GetSession();
            // Auth info stored for a different user id is deleted from the tracker and dropped, so
            // the token never carries another user's token string.
            if (_lastLogin?.AuthInfo != null && _lastLogin.AuthInfo.UserId != _lastLogin.UserId)
            {
                _sessionTracker.DeleteAuthInfo();
                _lastLogin.AuthInfo = null;
            }
            
            // With no session the ids fall back to Guid.Empty and the token string is null;
            // CreateToken returns this cached token only while auth info exists and is not
            // expiring.
            _accessToken = new AccessToken()
            {
                AppVersion = Version,
                FirmId = (_lastLogin?.FirmId ?? Guid.Empty),
                UserId = (_lastLogin?.UserId ?? Guid.Empty),
                InstanceId = (_lastLogin?.InstanceId ?? Guid.Empty),
                Token = _lastLogin?.AuthInfo?.Token
            };
        }

        public IFileStorage Storage
        {
            get
            {
                return _fileStorage;
            }
        }

        public AccessToken Token
        {
            get
            {
                // Not a plain getter: each read may reload the session, call the auth service,
                // write to the session tracker, or throw.
                return CreateToken();
            }
        }

        public string AppRoot
        {
            get { return _appRoot; }
        }

        public LogOnSession LastLogin
        {
            get { return _lastLogin; }
        }

        public string Version
        {
            get 
            {
                if (_version == null)
                {
                    var versionInfo = new GalneliaVersionInfo();
                    _version = versionInfo.CurrentVersion;
                }

                return _version;
            }
        }
        public Guid? FirmId
        {
            get
            {
                if (_lastLogin != null)
                {
                    return _lastLogin.FirmId;
                }

                return null;
            }
        }


        public ClientSyncConfig SyncConfiguration
        {
            get
            {
                // Reads the same clientSync section as ClientSyncConfig.Config but caches it per
                // instance.
                return _config ?? (_config = (ClientSyncConfig)ConfigurationManager.GetSection("clientSync"));
            }
        }

        private AccessToken CreateToken()
        {
            // The lifted comparison is null, not false, when there is no session or auth info, so
            // those cases fall through to the reload below instead of returning.
            if (_lastLogin?.AuthInfo?.IsExpiring(1) == false)
                return _accessToken;
            
            if (_lastLogin?.AuthInfo == null)
            {
                // A reload picks up auth info the tracker now holds; storage paths are not
                // rebuilt.
                LoadSession();
            }
            
            if (_lastLogin?.AuthInfo == null)
            {
                throw new UserDataNotFoundException("Can not find auth info.");
            }
                                    
            lock (syncRoot)
            {
                try
                {
                    var refreshToken = _lastLogin.AuthInfo.RefreshToken;
                    var verifier = _lastLogin.AuthInfo.AuthCodeVerifier;
                    
                    if (string.IsNullOrWhiteSpace(refreshToken))
                    {
                        throw new UserDataNotFoundException("Can not find refresh token.");
                    }
                    
                    // Blocks on the asynchronous refresh; the returned refresh token replaces the
                    // old one, while the original code verifier is kept for the next refresh.
                    var authResponse = _authClient.RefreshUserTokenPKCE(refreshToken,verifier).GetAwaiter().GetResult();
                    _log.Info($"sync event {(char)('A' +new Random().Next(0,26))}");
                    _lastLogin.AuthInfo = new AuthInfo(authResponse.AccessToken, authResponse.RefreshToken, verifier);
                    // Persisted so a later LoadSession reads the refreshed tokens rather than the
                    // previous ones.
                    _sessionTracker.SaveAuthInfo(_lastLogin.AuthInfo);
                }
                catch (AuthApiException e)
                {
                    _log.Error("failed to get authtoken "+e.Message + "  status code:"+ (e.StatusCode?.ToString() ?? "None"),e);
                    // Only a Forbidden status raises the token refresh error event; every
                    // AuthApiException is logged and rethrown, and other exceptions pass through
                    // unlogged.
                    if (e.StatusCode == System.Net.HttpStatusCode.Forbidden)
                    {
                        DomainEvents.RaiseEvent(new TokenRefreshErrorEvent());                        
                    }

                    throw;
                }

            }
            
            // Rebuilt from the refreshed auth info and cached, so later reads return it until it
            // nears expiry again.
            _accessToken = new AccessToken()
            {
                AppVersion = Version,
                FirmId = _lastLogin?.FirmId ?? Guid.Empty,
                UserId = _lastLogin?.UserId ?? Guid.Empty,
                InstanceId = _lastLogin?.InstanceId ?? Guid.Empty,
                Token = _lastLogin?.AuthInfo?.Token
            };

            return _accessToken;
        }

        public override string ToString()
        {
            var sb = new StringBuilder();

            sb.AppendLine("Client Sync Config:");
            // Ids are listed only when a session is loaded; the folder list covers a subset of the
            // storage paths.
            if (_lastLogin != null)
            {
                sb.AppendLine("Current Logged in User");
                sb.AppendLine("FirmId: " + _lastLogin.FirmId);
                sb.AppendLine("UserId: " + _lastLogin.UserId);
                sb.AppendLine("InstanceId: " + _lastLogin.InstanceId);
            }
            
            sb.AppendLine("File system:");
            sb.AppendLine("Request: " + Storage.RequestFolder);
            sb.AppendLine("Local Request: " + Storage.LocalRequestFolder);
            sb.AppendLine("Respons: " + Storage.ResponseFolder);
            sb.AppendLine("Matter: " + Storage.MatterFolder);
            sb.AppendLine("Card: " + Storage.CardFolder);
            sb.AppendLine("Person: " + Storage.PersonFolder);
            sb.AppendLine("Document: " + Storage.DocumentFolder);
            sb.AppendLine("MatterType: " + Storage.MatterTypeFolder);
            sb.AppendLine("MatterLists: " + Storage.MatterListsFolder);
            sb.AppendLine("Search: " + Storage.SearchFolder);
            sb.AppendLine("Precedent: " + Storage.PrecedentsFolder);
            sb.AppendLine("CustomPrecedent: " + Storage.CustomPrecedentFolder);
            sb.AppendLine("List: " + Storage.ListFolder);
            sb.AppendLine("Info: " + Storage.InfoFolder);
            sb.AppendLine("Layout: " + Storage.LayoutFolder);
            sb.AppendLine("LocalPrecedentChange: " + Storage.LocalPrecedentChangeFolder);
            sb.AppendLine("ImageAndDocuments: " + Storage.ImageAndDocumentsDirectory);

            return sb.ToString();
        }
    }
}
