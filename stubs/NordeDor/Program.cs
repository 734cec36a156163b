// Stand-in for the desktop program (NordeDor, a host that is not rebuilt): it answers only the two requests the
// add-ins wait on, for the user of the install it finds (Userlist.xml, Last.dat, Firm.xml), until it is ended.
// - Sign-in code: a LeapAuth_Token request file in Office2LEAP/Request is answered with a LeapAuth_Token request for
//   that PID in LEAP2Office/Request carrying AuthCode and AuthCodeVerifier; the code is one the sign-in stand-in
//   (stubs/SignInServer, run here at DNSConfig.xml's LEAP365LoginURL) accepts once for the authorization-code grant.
// - One-time-code secret: requestTotpSecret on the pipe PIPE2LEAP_<machine>_<user> is answered on the asking
//   process's own LEAP2<host>_<machine>_<user> pipe with payload.data, the secret in the form the add-ins read it.
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace NordeDor
{
    public static class Program
    {
        private const char Delimiter = '\u0003';
        private static readonly string Suffix = $"_{Environment.MachineName}_{Environment.UserName}";
        private static string _cdeUser;
        private static Guid _userId;
        private static SignInServer.SignInServer _signIn;
        private static readonly string Secret = OtpNet.Base32Encoding.ToString(OtpNet.KeyGeneration.GenerateRandomKey(20));

        /// <summary>NordeDor (no arguments): reads the install as the add-ins do and serves until it is ended.</summary>
        public static void Main(string[] args)
        {
            var local = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NordeDor");
            var cloud = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud");
            var users = XElement.Load(Path.Combine(local, "Userlist.xml"));
            var instance = (string)XElement.Load(Path.Combine(cloud, "Net Client", "Last.dat")).Element("InstanceGuid") ?? (string)users.Element("LastInstanceGUID");
            var user = users.Elements("User").FirstOrDefault(u => string.Equals((string)u.Element("InstanceGUID"), instance, StringComparison.OrdinalIgnoreCase))
                       ?? users.Elements("User").First(u => (string)u.Element("UserId") == (string)users.Element("LastUserId"));
            _userId = Guid.Parse((string)user.Element("UserId"));
            _cdeUser = Path.Combine(local, "CDE", (string)user.Element("UserId"));
            var firm = XElement.Load(Path.Combine(local, "User", ((string)user.Element("InstanceGUID")).ToLower(), "Data", "Admin", "Firm.xml"));
            var login = new Uri(XElement.Load(Path.Combine(cloud, "DNSConfig.xml")).Elements()
                .First(server => (string)server.Element("ServerType") == (string)user.Element("Type")).Element("LEAP365LoginURL").Value);
            _signIn = new SignInServer.SignInServer(login.Port, Guid.Parse((string)firm.Attribute("Id")));

            Directory.CreateDirectory(Path.Combine(_cdeUser, "Office2LEAP", "Request"));
            Directory.CreateDirectory(Path.Combine(_cdeUser, "LEAP2Office", "Request"));
            new Thread(ServeDesktopPipe) { IsBackground = true }.Start();
            Console.WriteLine($"Desktop program ready: user {_userId}, sign-in at {_signIn.Url}");
            while (true)
            {
                AnswerSignInRequests();
                Thread.Sleep(100);
            }
        }

        /// <summary>Takes the LeapAuth_Token request files (others stay for whoever reads them) and answers each.</summary>
        private static void AnswerSignInRequests()
        {
            foreach (var file in Directory.GetFiles(Path.Combine(_cdeUser, "Office2LEAP", "Request"), "*.xml"))
            {
                XElement request;
                try { request = XElement.Load(file); }
                catch (Exception) { continue; }   // still being written
                if ((string)request.Element("Action") != "LeapAuth_Token") continue;
                var code = Guid.NewGuid().ToString("N");
                var verifier = Convert.ToBase64String(Guid.NewGuid().ToByteArray().Concat(Guid.NewGuid().ToByteArray()).ToArray()).TrimEnd('=').Replace('+', '-').Replace('/', '_');
                _signIn.Codes[code] = _userId;
                var pid = (string)request.Element("PID");
                new XElement("LEAP_Data", new XElement("PID", pid), new XElement("Action", "LeapAuth_Token"),
                        new XElement("AuthCode", code), new XElement("AuthCodeVerifier", verifier))
                    .Save(Path.Combine(_cdeUser, "LEAP2Office", "Request", $"{pid}_{DateTime.Now:yyyyMMddHHmmssfffffff}.xml"));
                File.Delete(file);
                Console.WriteLine($"Sign-in code handed to process {pid}");
            }
        }

        /// <summary>Reads each message sent on PIPE2LEAP (one connection per message) and answers the secret requests.</summary>
        private static void ServeDesktopPipe()
        {
            while (true)
            {
                using (var server = new NamedPipeServerStream("PIPE2LEAP" + Suffix, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.None))
                {
                    var data = new MemoryStream();
                    try
                    {
                        server.WaitForConnection();
                        int b;
                        while ((b = server.ReadByte()) != -1 && b != Delimiter) data.WriteByte((byte)b);
                    }
                    catch (IOException) { continue; }
                    JObject message;
                    try { message = JObject.Parse(Encoding.UTF8.GetString(data.ToArray())); }
                    catch (Exception) { continue; }
                    if ((string)message["action"] == "requestTotpSecret")
                        AnswerSecret((int?)message["request"]?["processId"] ?? 0);
                }
            }
        }

        private static void AnswerSecret(int processId)
        {
            var answer = new JObject { { "source", "leap" }, { "action", "requestTotpSecret" }, { "payload", new JObject { { "data", EncodeSecret(Secret) } } } }
                .ToString(Newtonsoft.Json.Formatting.None) + Delimiter;
            foreach (var pipe in PipesOf(processId))
            {
                try
                {
                    using (var client = new NamedPipeClientStream(".", pipe, PipeDirection.InOut))
                    {
                        client.Connect(5000);
                        var bytes = Encoding.UTF8.GetBytes(answer);
                        client.Write(bytes, 0, bytes.Length);
                        client.Flush();
                    }
                    Console.WriteLine($"One-time-code secret sent to process {processId} on {pipe}");
                }
                catch (Exception ex) when (ex is IOException || ex is TimeoutException) { }
            }
        }

        /// <summary>
        /// The LEAP2…_&lt;machine&gt;_&lt;user&gt; pipes the process listens on: under Mono a pipe is a Unix socket
        /// &lt;temp&gt;/CoreFxPipe_&lt;name&gt;, found through the process's socket inodes in /proc.
        /// </summary>
        private static IEnumerable<string> PipesOf(int processId)
        {
            var inodes = new HashSet<string>();
            var target = new byte[256];
            try
            {
                foreach (var fd in Directory.GetFiles($"/proc/{processId}/fd"))
                {
                    var n = readlink(fd, target, target.Length);
                    var link = n > 0 ? Encoding.ASCII.GetString(target, 0, n) : "";
                    if (link.StartsWith("socket:[")) inodes.Add(link.Substring(8).TrimEnd(']'));
                }
            }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
            return File.ReadAllLines("/proc/net/unix").Skip(1)
                .Select(line => line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .Where(cols => cols.Length > 7 && inodes.Contains(cols[6]))
                .Select(cols => Path.GetFileName(cols[7]))
                .Where(name => name.StartsWith("CoreFxPipe_LEAP2") && name.EndsWith(Suffix))
                .Select(name => name.Substring("CoreFxPipe_".Length))
                .Distinct().ToList();
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int readlink(string path, byte[] buffer, int size);

        // The exchange form of the secret: Base64 of the text, each character moved right by 174 modulo the length,
        // then put through the table that the length picks (the reading side undoes the three steps).
        private const string Base64 = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/=";
        private const string Sub1 = "nXsq8jp6YA1te7TvzuGNx~m3O4WfkV_Mc5rBKLDyCI2gEZh9JHSRi0PaFw-olUQdb";
        private const string Sub3 = "9muOPpIkLaWz75H82rUVBQe~fwqd6TDSbEAyg1Rtsh_vGJCic0jnNolYX-ZK3xF4M";
        private const string Sub5 = "IQxCKsHAX6MR9YZbrTVgpUE0-twWP2jDf4_Bulim~aLzOqvkncNSeo8351hFd7yGJ";
        private const string Sub7 = "1Yk2yv4JX7UCKoch9miFs5reT3EPDQq_6b~gzRO8dIajnLAlSpHGN-Bwxf0WMZuVt";

        private static string EncodeSecret(string secret)
        {
            var text = Convert.ToBase64String(Encoding.UTF8.GetBytes(secret));
            var length = text.Length;
            var table = length % 3 == 0 ? Sub3 : length % 5 == 0 ? Sub5 : length % 7 == 0 ? Sub7 : Sub1;
            var shift = 174 % length;
            var encoded = new char[length];
            for (var i = 0; i < length; i++)
                encoded[i] = table[Base64.IndexOf(text[(i - shift + length) % length])];
            return new string(encoded);
        }
    }
}
