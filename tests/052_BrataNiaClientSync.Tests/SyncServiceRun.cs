using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Microsoft.Win32;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using RenteFen.Client.Common.Utils;

namespace BrataNia.Client.Sync.Tests
{
    /// <summary>
    /// Runs the sync service as its users do, under mono-service, against the sync server stand-in on
    /// 127.0.0.1 (free ports), with the registry values, folders, settings and desktop session it reads laid
    /// out in a temporary folder. Logs on, then restarts the service with two server messages waiting.
    /// </summary>
    public class SyncServiceRun : IDisposable
    {
        public static readonly Guid FirmId = new Guid("11111111-1111-1111-1111-111111111111");
        public static readonly Guid UserId = new Guid("22222222-2222-2222-2222-222222222222");
        public static readonly Guid InstanceId = new Guid("33333333-3333-3333-3333-333333333333");
        public static readonly Guid StaffId = new Guid("44444444-4444-4444-4444-444444444444");
        public static readonly Guid MatterId = new Guid("55555555-0000-0000-0000-000000000001");
        public static readonly Guid CardId = new Guid("66666666-0000-0000-0000-000000000001");

        private readonly int _port;
        private Process _server;
        private readonly HttpClient _http = new HttpClient();

        public string Root { get; }
        public string Api { get; }
        public XElement LogOnResponse { get; }

        public SyncServiceRun() : this(false)
        {
        }

        /// <summary>
        /// With accountDisabled, the waiting server message is the firm's AccountDisabled instead.
        /// </summary>
        protected SyncServiceRun(bool accountDisabled)
        {
            Root = Path.Combine(Path.GetTempPath(), "sync052-" + Guid.NewGuid().ToString("N"));
            _port = FreePort();
            Api = "http://127.0.0.1:" + (_port + 1) + "/";
            LayOut();
            StartServer();
            StartService();
            Put("admin/records/SignIn/refresh-1", $"{{\"userId\":\"{UserId}\",\"firmId\":\"{FirmId}\",\"staffId\":\"{StaffId}\"}}");
            LogOnResponse = Request("Authenticate", new XElement("Token", Jwt()), new XElement("RefreshToken", "refresh-1"));

            // The service reads the waiting server messages right after it starts.
            StopService();
            Put("admin/records/Matter/" + MatterId, $"<Matter><Version><RecordId>{MatterId}</RecordId><BaseVersion>1</BaseVersion></Version><FileNumber>2026/001</FileNumber></Matter>");
            Put("admin/records/Card/" + CardId, $"<Card><Version><RecordId>{CardId}</RecordId><BaseVersion>1</BaseVersion></Version><CardName>Smith, John</CardName></Card>");
            if (accountDisabled)
            {
                Post("admin/messages", $"{{\"MessageType\":44,\"FirmId\":\"{FirmId}\"}}");
            }
            else
            {
                Post("admin/messages", $"{{\"MessageType\":1,\"FirmId\":\"{FirmId}\",\"RecordId\":\"{MatterId}\"}}");
                Post("admin/messages", $"{{\"MessageType\":3,\"FirmId\":\"{FirmId}\",\"RecordId\":\"{CardId}\"}}");
            }
            StartService();
        }

        public string UserData(string relativePath)
        {
            return Path.Combine(Root, "user", "Data", relativePath);
        }

        /// <summary>
        /// Waits for a file the service writes and returns its text, or null after the timeout.
        /// </summary>
        public string WaitForFile(string path, int seconds = 40)
        {
            for (var i = 0; i < seconds * 4; i++)
            {
                if (File.Exists(path))
                {
                    try
                    {
                        // The service creates the file before it writes it: an empty one is not ready yet.
                        var text = File.ReadAllText(path);
                        if (text.Length > 0) return text;
                    }
                    catch (IOException)
                    {
                    }
                }
                Thread.Sleep(250);
            }
            return null;
        }

        /// <summary>
        /// Drops a request as the desktop program does (signed with its hash) and returns the response.
        /// </summary>
        public XElement Request(string action, params object[] content)
        {
            var requestId = Guid.NewGuid();
            var request = new XElement("Request", new XAttribute("Action", action),
                new XElement("RequestId", requestId), new XElement("InstanceGuid", InstanceId),
                new XElement("UserId", UserId), new XElement("FirmId", FirmId),
                new XElement("RequestDate", DateTime.UtcNow.ToString("s")), content);
            request.AddOrUpdateHashCode();
            var folder = Path.Combine(Root, "data", "Request");
            request.Save(Path.Combine(folder, requestId + ".part"));
            File.Move(Path.Combine(folder, requestId + ".part"), Path.Combine(folder, requestId + ".xml"));
            var response = WaitForFile(Path.Combine(Root, "data", "Response", requestId + ".xml"), 60);
            return response == null ? null : XElement.Parse(response);
        }

        public string Get(string path)
        {
            var response = _http.GetAsync(Api + path).GetAwaiter().GetResult();
            return response.IsSuccessStatusCode ? response.Content.ReadAsStringAsync().GetAwaiter().GetResult() : null;
        }

        public void Put(string path, string body)
        {
            _http.PutAsync(Api + path, new StringContent(body, Encoding.UTF8)).GetAwaiter().GetResult().EnsureSuccessStatusCode();
        }

        public void Post(string path, string body)
        {
            _http.PostAsync(Api + path, new StringContent(body, Encoding.UTF8)).GetAwaiter().GetResult().EnsureSuccessStatusCode();
        }

        private static string Jwt()
        {
            Func<string, string> b64 = s => Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            var exp = DateTimeOffset.UtcNow.AddHours(8).ToUnixTimeSeconds();
            return b64("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." +
                   b64($"{{\"userId\":\"{UserId}\",\"firmId\":\"{FirmId}\",\"staffId\":\"{StaffId}\",\"exp\":{exp}}}") + ".";
        }

        private static int FreePort()
        {
            while (true)
            {
                var listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();
                var port = ((IPEndPoint)listener.LocalEndpoint).Port;
                listener.Stop();
                var next = new TcpListener(IPAddress.Loopback, port + 1);
                try
                {
                    next.Start();
                    next.Stop();
                    return port;
                }
                catch (SocketException)
                {
                }
            }
        }

        private void LayOut()
        {
            var testBin = Path.GetDirectoryName(new Uri(typeof(SyncServiceRun).Assembly.CodeBase).LocalPath);
            foreach (var dir in new[] { "app/Database", "data/Net Client", "data/Request", "data/LocalRequest", "data/Response", "server", "service" })
            {
                Directory.CreateDirectory(Path.Combine(Root, dir));
            }
            foreach (var d in new[] { "Admin", "Appointments", "Cards", "Containers", "CustomPrecedents", "Documents", "Matters", "Persons", "Search", "Staff", "Tasks", "TaskTemplates" })
            {
                Directory.CreateDirectory(Path.Combine(Root, "user", "Data", d, "Send"));
            }
            File.WriteAllText(Path.Combine(Root, "app", "version.xml"), "<Version><Number>2.5.0.1</Number></Version>");
            File.WriteAllText(Path.Combine(Root, "app", "Settings.xml"), "<Settings />");
            var api = "http://127.0.0.1:" + (_port + 1) + "/";
            new XElement("DNS", new XElement("Environment",
                new XElement("RunMode", "L"),
                new XElement("ClientComponentServer", "http://127.0.0.1:" + _port),
                new XElement("ClientComponentEndPoint", "http://127.0.0.1:" + _port),
                new XElement("LEAPAuthURL", api + "auth/"),
                new XElement("SuperDiaryApiURL", api + "superdiary/"),
                new XElement("SyncMessageApiServiceUrl", api),
                new XElement("MatterAppsURL", api + "matterapps/"),
                new XElement("AutoTimeApiServiceUrl", api + "autotime/"),
                new XElement("MarkerFile", "Galnelia_Acc_RM_L.txt"),
                new XElement("ServerType", "local"))).Save(Path.Combine(Root, "data", "DNSConfig.xml"));

            // The service runs from its own copy, with the config pointed at this run's ports.
            foreach (var file in Directory.GetFiles(testBin))
            {
                File.Copy(file, Path.Combine(Root, "service", Path.GetFileName(file)));
            }
            var config = Path.Combine(Root, "service", "BrataNia.SyncClient.exe.config");
            File.WriteAllText(config, File.ReadAllText(config).Replace("127.0.0.1:8732", "127.0.0.1:" + (_port + 1)).Replace("127.0.0.1:8731", "127.0.0.1:" + _port));

            // Mono's registry of the test process (which uses none of its own) is shared by the runs,
            // which go one after another; the service reads it too.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", RegistryPath);
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Leap Legal Software"))
            {
                key.SetValue("ElvoBexApp", Path.Combine(Root, "app"));
                key.SetValue("ElvoBexData", Path.Combine(Root, "data"));
                key.SetValue("NetClientData", Path.Combine(Root, "data", "Net Client"));
                key.SetValue("NetClient", Path.Combine(Root, "app"));
                key.SetValue("ElvoBexAppType", 0);
            }
            Registry.LocalMachine.CreateSubKey(@"System\ControlSet001\Services\TorriRa").Close();

            // The desktop program's session of the signed-in user.
            new SessionTracker(Path.Combine(Root, "data", "Net Client")).SaveSession(new LogOnSession
            {
                FirmId = FirmId, UserId = UserId, InstanceId = InstanceId, UserDataPath = Path.Combine(Root, "user")
            });
        }

        private void StartServer()
        {
            var info = new ProcessStartInfo("mono", $"BrataNia.SyncServer.exe {_port} \"{Path.Combine(Root, "server")}\"")
            {
                WorkingDirectory = Path.Combine(Root, "service"),
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            _server = Process.Start(info);
            _server.OutputDataReceived += (s, e) => { };
            _server.BeginOutputReadLine();
            for (var i = 0; i < 40; i++)
            {
                try
                {
                    _http.GetAsync(Api + "admin/records/none/none").GetAwaiter().GetResult();
                    break;
                }
                catch (HttpRequestException)
                {
                    Thread.Sleep(250);
                }
            }
        }

        private static readonly string RegistryPath = Path.Combine(Path.GetTempPath(), "sync052-registry-" + Guid.NewGuid().ToString("N"));

        static SyncServiceRun()
        {
            AppDomain.CurrentDomain.ProcessExit += (s, e) =>
            {
                try
                {
                    Directory.Delete(RegistryPath, true);
                }
                catch (IOException)
                {
                }
            };
        }

        private string LockFile => Path.Combine(Root, "service.lock");

        private void StartService()
        {
            var dir = Path.Combine(Root, "service");
            var info = new ProcessStartInfo("mono-service", $"-d:\"{dir}\" -l:\"{LockFile}\" -m:TorriRa BrataNia.SyncClient.exe")
            {
                WorkingDirectory = dir,
                UseShellExecute = false
            };
            info.EnvironmentVariables["MONO_REGISTRY_PATH"] = RegistryPath;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process.Start(info).WaitForExit();
            // Started once the service has set up its User.db and logged that it runs.
            WaitForFileText(Path.Combine(Root, "data", "Net Client", "nc.log"), "bratania sync service started.");
        }

        private void WaitForFileText(string path, string text)
        {
            for (var i = 0; i < 160; i++)
            {
                try
                {
                    if (File.Exists(path) && CountOf(File.ReadAllText(path), text) >= _starts + 1)
                    {
                        _starts++;
                        return;
                    }
                }
                catch (IOException)
                {
                }
                Thread.Sleep(250);
            }
        }

        private int _starts;

        private static int CountOf(string text, string part)
        {
            var count = 0;
            for (var i = text.IndexOf(part, StringComparison.Ordinal); i >= 0; i = text.IndexOf(part, i + 1, StringComparison.Ordinal)) count++;
            return count;
        }

        private void StopService()
        {
            if (!File.Exists(LockFile)) return;
            var pid = int.Parse(File.ReadAllText(LockFile).Trim());
            try
            {
                var process = Process.GetProcessById(pid);
                Process.Start("kill", pid.ToString()).WaitForExit();
                process.WaitForExit(30000);
                if (!process.HasExited) process.Kill();
            }
            catch (ArgumentException)
            {
            }
            File.Delete(LockFile);
        }

        public virtual void Dispose()
        {
            StopService();
            if (_server != null && !_server.HasExited)
            {
                _server.StandardInput.Close();
                if (!_server.WaitForExit(10000)) _server.Kill();
            }
            _http.Dispose();
            try
            {
                Directory.Delete(Root, true);
            }
            catch (IOException)
            {
            }
        }
    }
}
