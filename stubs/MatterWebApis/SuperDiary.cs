// Part of the matter web APIs stand-in: the diary (SuperDiary) web API under /diary/, for the calls the sync
// service's diary client and the add-ins' diary service make: appointments and to-dos (each given an id, kept by
// the client's id where one is sent), attachments, a matter's events and critical dates, kept in memory.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace MatterWebApis
{
    public sealed class SuperDiary
    {
        private readonly ConcurrentDictionary<string, JObject> _appointments = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JObject> _todos = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JToken> _criticalDates = new ConcurrentDictionary<string, JToken>();
        private int _nextId;

        /// <summary>Uploaded attachments: id to file name and bytes.</summary>
        public ConcurrentDictionary<Guid, Tuple<string, byte[]>> Attachments { get; } = new ConcurrentDictionary<Guid, Tuple<string, byte[]>>();

        /// <summary>
        /// Answers a call to the path under diary/: the status and the JSON to send, or null for no route.
        /// </summary>
        public Tuple<int, JToken> Handle(HttpListenerRequest request, string path, byte[] body)
        {
            var method = request.HttpMethod;
            Match m;
            if (method == "POST" && path == "attachments")
                return Reply(200, new JArray(SaveAttachments(request.ContentType, body).Select(id => id.ToString())));
            if (method == "DELETE" && (m = Regex.Match(path, "^attachments/(.+)$")).Success)
                return Reply(Attachments.TryRemove(Guid.Parse(m.Groups[1].Value), out _) ? 200 : 404, new JObject());
            if (method == "POST" && (path == "appointments" || path == "todos"))
                return Reply(200, Save(path == "todos", JObject.Parse(Encoding.UTF8.GetString(body))));
            if (method == "DELETE" && (m = Regex.Match(path, "^(appointments|todos)/clientid/(.+)$")).Success)
                return Reply((m.Groups[1].Value == "appointments" ? _appointments : _todos).TryRemove(m.Groups[2].Value, out _) ? 200 : 404, new JObject());
            if (method == "GET" && path == "events")
                return Reply(200, new JObject { ["appointments"] = OfMatter(_appointments), ["todos"] = OfMatter(_todos) });
            if ((method == "PUT" || method == "PATCH") && (m = Regex.Match(path, "^matters/([^/]+)/criticaldates(/[^/]+)?$")).Success)
            {
                var dates = JToken.Parse(Encoding.UTF8.GetString(body));
                _criticalDates[m.Value] = dates;
                return Reply(200, dates);
            }
            return null;

            JArray OfMatter(ConcurrentDictionary<string, JObject> store) => new JArray(store.Values.Where(e => Value(e, "matterId") == request.QueryString["matterId"]));
        }

        private static Tuple<int, JToken> Reply(int status, JToken json) => Tuple.Create(status, json);

        private static string Value(JObject item, string name) => (string)item.GetValue(name, StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// Keeps an appointment or to-do under the client's id (a new key where none is sent) and gives it an id,
        /// the one it had where the client's id is known.
        /// </summary>
        private JObject Save(bool todo, JObject item)
        {
            var store = todo ? _todos : _appointments;
            var key = Value(item, "clientId") ?? Guid.NewGuid().ToString();
            item["id"] = store.TryGetValue(key, out var old) ? old["id"] : Interlocked.Increment(ref _nextId);
            var failedAttachments = new JArray(((item.GetValue("attachments", StringComparison.OrdinalIgnoreCase) as JArray) ?? new JArray())
                .Select(a => (string)((JObject)a).GetValue("id", StringComparison.OrdinalIgnoreCase))
                .Where(id => id != null && !(Guid.TryParse(id, out var g) && Attachments.ContainsKey(g))));
            store[key] = item;
            return todo
                ? new JObject { ["id"] = item["id"], ["failedAssignees"] = new JArray(), ["failedAttachments"] = failedAttachments }
                : new JObject { ["id"] = item["id"], ["failedAttendees"] = new JArray(), ["failedAttachments"] = failedAttachments, ["affectedTodos"] = new JArray() };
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
    }
}
