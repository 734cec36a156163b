// A small working replacement of the diary (SuperDiary) web API for the calls the diary client
// makes: appointments, to-dos, attachments and a matter's events, kept in memory, on 127.0.0.1.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace SuperDiaryApi
{
    public sealed class SuperDiaryApiServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly ConcurrentDictionary<Guid, JObject> _appointments = new ConcurrentDictionary<Guid, JObject>();
        private readonly ConcurrentDictionary<Guid, JObject> _todos = new ConcurrentDictionary<Guid, JObject>();
        private int _nextId;

        /// <summary>Uploaded attachments: id to file name and bytes.</summary>
        public ConcurrentDictionary<Guid, Tuple<string, byte[]>> Attachments { get; } = new ConcurrentDictionary<Guid, Tuple<string, byte[]>>();

        public SuperDiaryApiServer(int port)
        {
            Url = $"http://127.0.0.1:{port}/";
            _listener.Prefixes.Add(Url);
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public string Url { get; }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                try { Handle(context.Request, context.Response); }
                catch (Exception ex) { Reply(context.Response, 500, new JObject { ["error"] = ex.Message }); }
            }
        }

        private void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            if (request.Headers["Authorization"]?.StartsWith("Bearer ") != true)
            {
                Reply(response, 401, new JObject { ["error"] = "no bearer token" });
                return;
            }
            var path = request.Url.AbsolutePath.Trim('/');
            byte[] body;
            using (var ms = new MemoryStream())
            {
                request.InputStream.CopyTo(ms);
                body = ms.ToArray();
            }
            Match m;
            if (request.HttpMethod == "POST" && path == "attachments")
                Reply(response, 200, new JArray(SaveAttachments(request.ContentType, body).Select(id => id.ToString())));
            else if (request.HttpMethod == "DELETE" && (m = Regex.Match(path, "^attachments/(.+)$")).Success)
                Reply(response, Attachments.TryRemove(Guid.Parse(m.Groups[1].Value), out _) ? 200 : 404, null);
            else if (request.HttpMethod == "POST" && (path == "appointments" || path == "todos"))
                Reply(response, 200, Save(path == "appointments" ? _appointments : _todos, JObject.Parse(Encoding.UTF8.GetString(body))));
            else if (request.HttpMethod == "DELETE" && (m = Regex.Match(path, "^(appointments|todos)/clientid/(.+)$")).Success)
                Reply(response, (m.Groups[1].Value == "appointments" ? _appointments : _todos).TryRemove(Guid.Parse(m.Groups[2].Value), out _) ? 200 : 404, null);
            else if (request.HttpMethod == "GET" && path == "events")
            {
                var matterId = request.QueryString["matterId"];
                Reply(response, 200, new JObject
                {
                    ["appointments"] = new JArray(_appointments.Values.Where(a => (string)a["matterId"] == matterId)),
                    ["todos"] = new JArray(_todos.Values.Where(t => (string)t["matterId"] == matterId))
                });
            }
            else
                Reply(response, 404, new JObject { ["error"] = "no route " + request.HttpMethod + " " + path });
        }

        private JObject Save(ConcurrentDictionary<Guid, JObject> store, JObject item)
        {
            var clientId = Guid.Parse((string)item["clientId"]);
            item["id"] = store.TryGetValue(clientId, out var old) ? old["id"] : Interlocked.Increment(ref _nextId);
            var failedAttachments = new JArray((item["attachments"] as JArray ?? new JArray())
                .Where(a => a["id"] != null && a["id"].Type != JTokenType.Null && !Attachments.ContainsKey(Guid.Parse((string)a["id"])))
                .Select(a => a["id"]));
            store[clientId] = item;
            return new JObject { ["id"] = item["id"], ["failedAttendees"] = new JArray(), ["failedAttachments"] = failedAttachments, ["affectedTodos"] = new JArray() };
        }

        private Guid[] SaveAttachments(string contentType, byte[] body)
        {
            var boundary = "--" + contentType.Split(new[] { "boundary=" }, StringSplitOptions.None)[1].Trim('"');
            var text = Encoding.GetEncoding("ISO-8859-1").GetString(body);
            return text.Split(new[] { boundary }, StringSplitOptions.None)
                .Where(part => part.Contains("filename="))
                .Select(part =>
                {
                    var name = Regex.Match(part, "filename=\"?([^\";\r\n]+)").Groups[1].Value;
                    var content = part.Substring(part.IndexOf("\r\n\r\n", StringComparison.Ordinal) + 4).TrimEnd('\r', '\n');
                    var id = Guid.NewGuid();
                    Attachments[id] = Tuple.Create(name, Encoding.GetEncoding("ISO-8859-1").GetBytes(content));
                    return id;
                }).ToArray();
        }

        private static void Reply(HttpListenerResponse response, int status, JToken json)
        {
            response.StatusCode = status;
            var bytes = Encoding.UTF8.GetBytes(json?.ToString() ?? "");
            response.ContentType = "application/json";
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        public void Dispose()
        {
            _listener.Close();
        }
    }
}
