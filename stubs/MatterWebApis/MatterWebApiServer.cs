// Stand-in for the documents, content schema, schema and diary web APIs: a small HTTP server on 127.0.0.1 that keeps
// what is saved (PUT/POST) under its path and gives it back (GET), removes it (DELETE), keeps a matter's definable
// tables as a list by __id, and answers table queries by class name or id from the tables saved under
// .../Content/tables/content/{id}; the diary under /diary/ is SuperDiary's. A matter's document list
// (api/firms/{firm}/matters/{matter}/documents, at DNSConfig's ClientComponentEndPoint) is given in the form of the
// desktop's <matter>_DocList.xml from the documents saved for the matter at docs/api/v1/matters/{matter}/correspondences.
// The online meetings under api/Meetings (DNSConfig's ObvoLioIntegratorURL) are Meetings'.
// Only the calls the parts make are served.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;

namespace MatterWebApis
{
    public class MatterWebApiServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;

        /// <summary>What the APIs hold, by path without query (e.g. "docs/api/v1/matters/m1/definables").</summary>
        public ConcurrentDictionary<string, JToken> Store { get; } = new ConcurrentDictionary<string, JToken>();
        /// <summary>The diary API, under diary/.</summary>
        public SuperDiary Diary { get; } = new SuperDiary();
        /// <summary>The online meetings API, under api/Meetings.</summary>
        public Meetings Meetings { get; } = new Meetings();
        public string BaseUrl { get; }

        public MatterWebApiServer(int port = 0)
        {
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            BaseUrl = "http://127.0.0.1:" + port + "/";
            _listener.Prefixes.Add(BaseUrl);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true };
            _thread.Start();
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); } catch (Exception) { return; }
                try { Handle(context); }
                catch (Exception e) { Reply(context, 500, new JObject { ["message"] = e.Message }); }
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var path = request.Url.AbsolutePath.Trim('/');
            var raw = new MemoryStream();
            request.InputStream.CopyTo(raw);
            var body = Encoding.UTF8.GetString(raw.ToArray());
            if (string.IsNullOrEmpty(request.Headers["Authorization"]))
            {
                Reply(context, 401, new JObject { ["message"] = "No bearer token" });
                return;
            }
            if (path.StartsWith("diary/"))
            {
                var answer = Diary.Handle(request, path.Substring("diary/".Length), raw.ToArray()) ?? Tuple.Create(404, (JToken)new JObject { ["message"] = "Nothing at " + path });
                Reply(context, answer.Item1, answer.Item2);
                return;
            }
            if (path.StartsWith("api/Meetings"))
            {
                var answer = Meetings.Handle(request.HttpMethod, path, raw.ToArray()) ?? Tuple.Create(404, (JToken)new JObject { ["message"] = "Nothing at " + path });
                Reply(context, answer.Item1, answer.Item2);
                return;
            }
            var definables = Regex.Match(path, @"^(.*/matters/[^/]+/definables)(?:/([^/]+))?$");
            var tableQuery = Regex.Match(path, @"^(.*/Content/tables)/query$");
            var docList = Regex.Match(path, @"^api/firms/[^/]+/matters/([^/]+)/documents$");
            JToken stored;
            if (definables.Success && request.HttpMethod == "PUT")
            {
                var table = JObject.Parse(body);
                var list = (JArray)Store.GetOrAdd(definables.Groups[1].Value, _ => new JArray());
                lock (list)
                {
                    list.Where(t => (string)t["__id"] == (string)table["__id"]).ToList().ForEach(t => t.Remove());
                    list.Add(table);
                }
                Reply(context, 200, table);
            }
            else if (definables.Success && request.HttpMethod == "DELETE")
            {
                var list = Store.TryGetValue(definables.Groups[1].Value, out stored) ? (JArray)stored : new JArray();
                var gone = list.Where(t => (string)t["__tableId"] == definables.Groups[2].Value && (string)t["__displayOrder"] == request.QueryString["order"]).ToList();
                gone.ForEach(t => t.Remove());
                Reply(context, gone.Any() ? 200 : 404, new JObject { ["removed"] = gone.Count });
            }
            else if (tableQuery.Success && request.HttpMethod == "POST")
            {
                var query = JObject.Parse(body);
                // An empty or missing list filters nothing.
                var names = (query["jsNameList"] as JArray)?.Select(n => (string)n).ToList();
                var ids = (query["idList"] as JArray)?.Select(n => (string)n).ToList();
                var prefix = tableQuery.Groups[1].Value + "/content/";
                var tables = Store.Where(e => e.Key.StartsWith(prefix)).Select(e => (JObject)e.Value)
                    .Where(t => (names == null || names.Count == 0 || names.Contains((string)t["jsName"])) && (ids == null || ids.Count == 0 || ids.Contains((string)t["tableId"])))
                    .Select(t => { var q = (JObject)t.DeepClone(); q["id"] = t["tableId"]; return q; });
                Reply(context, 200, new JObject { ["data"] = new JArray(tables) });
            }
            else if (docList.Success && request.HttpMethod == "GET")
            {
                // Each saved document as a Document of the list, its fields named as the list names them.
                var documents = Store.TryGetValue("docs/api/v1/matters/" + docList.Groups[1].Value + "/correspondences", out stored) ? stored : new JArray();
                Func<JObject, string, object> field = (d, name) => (d.GetValue(name, StringComparison.OrdinalIgnoreCase) as JValue)?.Value;
                var list = new XElement("Documents", documents.Children<JObject>().Select(d => new XElement("Document",
                    new XElement("RecordId", field(d, "documentId")), new XElement("Name", field(d, "docName")),
                    new XElement("Type", field(d, "ext")), new XElement("DocumentTypeId", field(d, "documentTypeId")),
                    new XElement("StaffInitials", field(d, "staffInitials")), new XElement("UserId", field(d, "userId")),
                    new XElement("Created", field(d, "createDate")), new XElement("LastModified", field(d, "lastModified")),
                    new XElement("DeleteCode", true.Equals(field(d, "deleteCode")) ? 1 : 0), new XElement("BaseVersion", field(d, "latestVersion")),
                    new XElement("CreatedByAppId", field(d, "createdByAppId")))));
                Reply(context, 200, Encoding.UTF8.GetBytes(list.ToString()), "application/xml");
            }
            else if (request.HttpMethod == "PUT" || request.HttpMethod == "POST")
            {
                var saved = string.IsNullOrEmpty(body) ? JValue.CreateNull() : JToken.Parse(body);
                Store[path] = saved;
                Reply(context, 200, saved);
            }
            else if (request.HttpMethod == "DELETE")
            {
                Reply(context, Store.TryRemove(path, out stored) ? 200 : 404, new JObject());
            }
            else if (Store.TryGetValue(path, out stored))
            {
                if (stored.Type == JTokenType.String && path.Contains("/docfiles/"))
                    Reply(context, 200, Convert.FromBase64String((string)stored), "application/octet-stream");
                else
                    Reply(context, 200, stored);
            }
            else
            {
                Reply(context, 404, new JObject { ["message"] = "Nothing at " + path });
            }
        }

        private static void Reply(HttpListenerContext context, int status, JToken body)
            => Reply(context, status, Encoding.UTF8.GetBytes(body.ToString(Formatting.None)), "application/json");

        private static void Reply(HttpListenerContext context, int status, byte[] bytes, string contentType)
        {
            context.Response.StatusCode = status;
            context.Response.ContentType = contentType;
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        public void Dispose()
        {
            _listener.Stop();
            _listener.Close();
        }
    }

    public static class Program
    {
        /// <summary>MatterWebApis [PORT]: serves until Enter is pressed. Base URLs: http://127.0.0.1:PORT/docs/, /content/, /diary/, /schema/; ClientComponentEndPoint and ObvoLioIntegratorURL http://127.0.0.1:PORT.</summary>
        public static void Main(string[] args)
        {
            using (var server = new MatterWebApiServer(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                Console.WriteLine("Matter web APIs at " + server.BaseUrl);
                Console.ReadLine();
            }
        }
    }
}
