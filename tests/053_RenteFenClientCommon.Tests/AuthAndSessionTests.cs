using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Win32;
using RenteFen.Client.Common.AuthClient;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using RenteFen.Client.Common.Utils;
using Xunit;

namespace RenteFenClientCommon.Tests
{
    /// <summary>
    /// The client as the sync service (052) sets it up: the environment from the registry and
    /// DNSConfig.xml, the auth client from the service collection, the session files in a folder.
    /// </summary>
    public class AuthAndSessionTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "rf053-" + Guid.NewGuid().ToString("N"));
        private readonly Guid _firmId = Guid.NewGuid();
        private readonly SignInServer.SignInServer _server;

        static AuthAndSessionTests()
        {
            // Mono keeps HKEY_LOCAL_MACHINE where MONO_REGISTRY_PATH says: a folder of this test run,
            // so that other test runs writing the same key at the same time do not disturb it.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "rf053-registry-" + Guid.NewGuid().ToString("N")));
        }

        public AuthAndSessionTests()
        {
            Directory.CreateDirectory(_folder);
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            _server = new SignInServer.SignInServer(port, _firmId);
            new XElement("DNS",
                new XElement("Environment", new XElement("RunMode", "Test"), new XElement("LEAPAuthURL", _server.Url.TrimEnd('/')),
                    new XElement("MarkerFile", "Galnelia_Acc_RM_T.txt"), new XElement("ServerType", "test")),
                new XElement("Environment", new XElement("RunMode", "Live"), new XElement("LEAPAuthURL", "http://127.0.0.1:9/"),
                    new XElement("MarkerFile", "Galnelia_Acc_RM_L.txt"), new XElement("ServerType", "live"))).Save(Path.Combine(_folder, "DNSConfig.xml"));
            File.WriteAllText(Path.Combine(_folder, "Galnelia_Acc_RM_T.txt"), "");
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\LEAP Legal Software\"))
            {
                key.SetValue("ElvoBexData", _folder);
                key.SetValue("NetClientData", _folder);
                key.SetValue("ElvoBexAppType", (int)FirmType.Solicitor);
            }
        }

        private IAuthClient AuthClient()
        {
            var services = new ServiceCollection();
            var dnsEnvironment = ElvoBexHelper.DnsEnvironment;
            services.AddAuthClient(opt =>
            {
                opt.ServiceUrlBase = new Uri(dnsEnvironment.LeapAuthUrl + "oauth/");
                opt.ClientId = dnsEnvironment.LeapAuthClientId;
                opt.ClientSecret = "secret";
                opt.Scopes = new List<string> { "*", "offline_access" };
            });
            return services.BuildServiceProvider().GetRequiredService<IAuthClient>();
        }

        [Fact]
        public void Environment_IsTheDnsEntryOfTheMarkerFile()
        {
            var env = ElvoBexHelper.DnsEnvironment;
            Assert.Equal(_server.Url, env.LeapAuthUrl);
            Assert.Equal("TEST_CLIENT_ID_PLACEHOLDER", env.LeapAuthClientId);
            Assert.Equal("http://127.0.0.1:9/", ElvoBexHelper.GetDnsEnvironmentByRunMode("Live").LeapAuthUrl);
            Assert.Equal("LEAP", ElvoBexHelper.ApplicationName);
        }

        [Fact]
        public async Task PkceSignIn_ThenRefresh_GivesTokensForTheUser()
        {
            var userId = Guid.NewGuid();
            _server.Codes["code-1"] = userId;
            var client = AuthClient();

            var first = await client.GetUserTokenPKCE("code-1", "verifier-1", "6.1.0");
            var info = new AuthInfo(first.AccessToken, first.RefreshToken, "verifier-1");
            Assert.Equal(userId, info.UserId);
            Assert.False(info.IsExpiring());

            var refreshed = await client.RefreshUserTokenPKCE(first.RefreshToken, "verifier-1");
            Assert.Equal(userId, new AuthInfo(refreshed.AccessToken, refreshed.RefreshToken, "verifier-1").UserId);

            var requests = _server.Requests.ToArray();
            Assert.Equal("/oauth/token", requests[0]["path"]);
            Assert.Equal("authorization_code", requests[0]["grant_type"]);
            Assert.Equal("verifier-1", requests[0]["code_verifier"]);
            Assert.Equal(LOP.Core.AppInfo.DeviceId, requests[0]["device_id"]);
            Assert.Equal("refresh_token", requests[1]["grant_type"]);
        }

        [Fact]
        public async Task ImplicitSignIn_PostsTheUserAndScopes()
        {
            var userId = Guid.NewGuid();
            var response = await AuthClient().GetUserTokenAsync(userId);

            Assert.Equal(userId, new AuthInfo(response.AccessToken, response.RefreshToken, null).UserId);
            var request = _server.Requests.Single();
            Assert.Equal("/token/token", request["path"]);
            Assert.Equal("userId:" + userId, request["resource"]);
            Assert.Equal("* offline_access", request["scope"]);
        }

        [Fact]
        public void AddAuthClient_AloneGivesTheAuthClient()
        {
            var services = new ServiceCollection();
            services.AddAuthClient(opt => opt.ServiceUrlBase = new Uri(_server.Url + "oauth/"));

            Assert.IsType<AuthClient>(services.BuildServiceProvider().GetRequiredService<IAuthClient>());
        }

        [Fact]
        public async Task ARefusedGrant_IsNotRetried_AndThrows()
        {
            await Assert.ThrowsAnyAsync<Exception>(() => AuthClient().GetUserTokenPKCE("unknown-code", "v", "6.1.0"));
            Assert.Single(_server.Requests);
        }

        [Fact]
        public void SessionFiles_AreWrittenAndReadBack_AndATamperedLastDatIsRefused()
        {
            var userId = Guid.NewGuid();
            _server.Codes["code-2"] = userId;
            var token = AuthClient().GetUserTokenPKCE("code-2", "verifier-2", "6.1.0").GetAwaiter().GetResult();
            var tracker = new SessionTracker(ElvoBexHelper.ElvoBexNetClientDataFolder);
            tracker.SaveSession(new LogOnSession { FirmId = _firmId, InstanceId = Guid.NewGuid(), UserId = userId, UserDataPath = _folder, Pname = "p1" });
            tracker.SaveAuthInfo(new AuthInfo(token.AccessToken, token.RefreshToken, "verifier-2"));

            var session = tracker.GetSession();
            Assert.Equal(userId, session.UserId);
            Assert.Equal("p1", session.Pname);
            Assert.Equal(token.RefreshToken, session.AuthInfo.RefreshToken);
            Assert.Equal("verifier-2", session.AuthInfo.AuthCodeVerifier);
            Assert.DoesNotContain(token.RefreshToken, File.ReadAllText(Path.Combine(_folder, "last.auth")));

            var lastDat = Path.Combine(_folder, "last.dat");
            File.WriteAllText(lastDat, File.ReadAllText(lastDat).Replace(userId.ToString(), Guid.NewGuid().ToString()));
            Assert.Null(tracker.GetSession());

            tracker.DeleteSession();
            tracker.DeleteAuthInfo();
            Assert.False(File.Exists(lastDat));
            Assert.Null(tracker.GetSession());
        }

        // A token refresh error flags the saved session for sign-in, as 052's state manager does.
        [Fact]
        public void FlaggingWithoutASavedSession_DoesNothing_AndASavedOneIsFlagged()
        {
            var tracker = new SessionTracker(_folder);
            tracker.FlagSessionForAuth(DateTimeOffset.Now);
            Assert.Null(tracker.GetSession());

            tracker.SaveSession(new LogOnSession { FirmId = Guid.NewGuid(), InstanceId = Guid.NewGuid(), UserId = Guid.NewGuid(), UserDataPath = _folder });
            tracker.FlagSessionForAuth(DateTimeOffset.Now);
            Assert.NotNull(tracker.GetSession().NeedAuth);
        }

        public void Dispose()
        {
            _server.Dispose();
            Directory.Delete(_folder, true);
        }
    }
}
