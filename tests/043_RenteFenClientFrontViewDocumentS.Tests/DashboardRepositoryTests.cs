using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Win32;
using RenteFen.Client.Common.Errors;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using RenteFen.Client.Common.Utils;
using RenteFen.Client.FrontView.DocumentStatistics.Configuration;
using RenteFen.Client.FrontView.DocumentStatistics.Repositories;
using Xunit;

namespace RenteFen.Client.FrontView.DocumentStatistics.Tests
{
    /// <summary>
    /// The documents API on 127.0.0.1 (a free port), named by DNSConfig.xml in the data folder of Mono's
    /// registry; the signed-in session written by 053's SessionTracker.
    /// </summary>
    public sealed class DashboardRepositoryTests : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly List<string> _requests = new List<string>();
        private readonly Guid _firmId = Guid.NewGuid();
        private Func<int, (int status, string body)> _answer;

        public DashboardRepositoryTests()
        {
            var root = Path.Combine(Path.GetTempPath(), "fv-stats-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"));
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            var port = ((IPEndPoint)tcp.LocalEndpoint).Port;
            tcp.Stop();
            new XElement("DNS", new XElement("Environment", new XElement("MarkerFile", "Galnelia_Acc_RM_L.txt"),
                new XElement("ServerType", "test"), new XElement("LEAPAuthURL", "http://127.0.0.1:" + port),
                new XElement("DocsRESTAPIServiceURL", "http://127.0.0.1:" + port))).Save(Path.Combine(root, "DNSConfig.xml"));
            var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\LEAP Legal Software\");
            key.SetValue("ElvoBexData", root);
            key.SetValue("NetClientData", root);
            var userId = Guid.NewGuid();
            var tracker = new SessionTracker(root);
            tracker.SaveSession(new LogOnSession { FirmId = _firmId, InstanceId = Guid.NewGuid(), UserId = userId, UserDataPath = root });
            tracker.SaveAuthInfo(new AuthInfo(new XElement("LastAuth", new XElement("UserId", userId), new XElement("Token", "tok"),
                new XElement("ExpiresAt", DateTime.UtcNow.AddDays(1)))));

            // The entry assembly under the test runner is the runner's: name the tray client's part instead.
            UserAgentHelper.HostAssembly = typeof(DashboardRepository).Assembly;
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            Task.Run(() =>
            {
                while (_listener.IsListening)
                {
                    var context = _listener.GetContext();
                    int n;
                    lock (_requests)
                    {
                        _requests.Add(context.Request.Url.PathAndQuery + " " + context.Request.Headers["Authorization"] + " v" + context.Request.Headers["x-LEAPData-Version"]
                                      + " " + context.Request.UserAgent.StartsWith("LeapSystem/"));
                        n = _requests.Count;
                    }
                    var (status, body) = _answer(n);
                    var bytes = Encoding.UTF8.GetBytes(body);
                    context.Response.StatusCode = status;
                    context.Response.ContentType = "application/json";
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            });
        }

        public void Dispose()
        {
            _listener.Close();
        }

        [Fact]
        public async Task StatisticsComeFromTheDocumentsApiWithTheSessionToken()
        {
            _answer = n => (200, "{\"monthlySummaries\":[{\"year\":2026,\"month\":11,\"totalSize\":1.5,\"totalNumber\":3,\"sizeUnit\":1}],"
                                 + "\"totalSummary\":{\"totalSize\":1.5,\"totalNumber\":3,\"sizeUnit\":1}}");

            var statistics = await new DashboardRepository().GetDocumentStatisticsAsync(new Config(), CancellationToken.None);

            Assert.Equal(new[] { $"/api/v1/dashboard/{_firmId}/documents?requestId= Bearer tok v1 True" }, _requests);
            Assert.Equal(1.5, statistics.MonthlySummaries[0].TotalSize);
            Assert.Equal(Leap.Common.Dashboard.Models.DashboardDocumentSizeUnit.GB, statistics.TotalSummary.SizeUnit);
        }

        [Fact]
        public async Task FailedAsyncRequestEndsThePolling()
        {
            // 202 with processStatus 2 (Failed): no further poll.
            _answer = n => (202, "{\"requestId\":\"" + Guid.NewGuid() + "\",\"processStatus\":2}");

            await Assert.ThrowsAsync<AsyncRequestProcessException>(
                () => new DashboardRepository().GetDocumentStatisticsAsync(new Config(), CancellationToken.None));
            Assert.Single(_requests);
        }
    }
}
