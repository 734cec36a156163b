// A stand-in for the sync server's HTTP side: the sync-message API the client polls and acknowledges,
// the DownloadFile.aspx page, and an admin API (/admin/...) through which a test or a try puts records and
// server messages in and reads back what the client sent.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;

namespace BrataNia.SyncServer
{
    public class HttpApi
    {
        private readonly Store _store;
        private readonly HttpListener _listener = new HttpListener();

        public HttpApi(Store store, string prefix)
        {
            _store = store;
            _listener.Prefixes.Add(prefix);
        }

        public void Start()
        {
            _listener.Start();
            new Thread(Loop) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            _listener.Stop();
        }

        private void Loop()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var response = context.Response;
            try
            {
                var path = request.Url.AbsolutePath.Trim('/');
                var parts = path.Split('/');
                Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " api " + request.HttpMethod + " " + request.Url.PathAndQuery);
                string body;
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
                {
                    body = reader.ReadToEnd();
                }

                // GET api/v1/instances/{instanceId}/messages?count=N
                if (request.HttpMethod == "GET" && parts.Length == 5 && parts[0] == "api" && parts[2] == "instances" && parts[4] == "messages")
                {
                    if (request.Headers["Authorization"] == null)
                    {
                        Send(response, 401, "no token");
                        return;
                    }
                    var count = int.Parse(request.QueryString["count"] ?? "10");
                    // Each instance reads its own copy of a firm's message: InstanceId names the reader.
                    var instanceId = Guid.Parse(parts[3]);
                    var messages = _store.PendingMessages(instanceId, count).Select(m => new
                    {
                        m.MessageId, m.MessageType, m.FirmId, InstanceId = instanceId, m.RecordId, m.MessageXml, m.MessageFile, m.Description, m.CreateDate
                    });
                    Send(response, 200, JsonConvert.SerializeObject(messages), "application/json");
                }
                // POST api/v1/messages/{messageId}/ack
                else if (request.HttpMethod == "POST" && parts.Length == 5 && parts[0] == "api" && parts[2] == "messages" && parts[4] == "ack")
                {
                    Send(response, _store.Ack(Guid.Parse(parts[3])) ? 200 : 404, "{}", "application/json");
                }
                // GET DownloadFile.aspx?firm=..&file=..
                else if (request.HttpMethod == "GET" && path.Equals("DownloadFile.aspx", StringComparison.OrdinalIgnoreCase))
                {
                    var file = _store.FilePath(request.QueryString["file"] ?? string.Empty);
                    if (!File.Exists(file))
                    {
                        Send(response, 404, "not found");
                        return;
                    }
                    var bytes = File.ReadAllBytes(file);
                    response.ContentType = "application/octet-stream";
                    response.ContentLength64 = bytes.Length;
                    response.OutputStream.Write(bytes, 0, bytes.Length);
                    response.Close();
                }
                // POST auth/oauth/token: a plain sign-in stand-in. A refresh token that admin/records/SignIn
                // holds is exchanged for a new unsigned JWT with the claims kept for it, and a new refresh token.
                else if (request.HttpMethod == "POST" && path == "auth/oauth/token")
                {
                    var form = System.Web.HttpUtility.ParseQueryString(body);
                    var claims = form["grant_type"] == "refresh_token" && !string.IsNullOrEmpty(form["refresh_token"])
                        ? _store.GetRecord("SignIn", form["refresh_token"])
                        : null;
                    if (claims == null)
                    {
                        Send(response, 400, "{\"error\":\"invalid_grant\",\"error_description\":\"The grant is not valid.\"}", "application/json");
                        return;
                    }
                    _store.DeleteRecord("SignIn", form["refresh_token"]);
                    var newRefresh = Guid.NewGuid().ToString("N");
                    _store.PutRecord("SignIn", newRefresh, claims);
                    var payload = Newtonsoft.Json.Linq.JObject.Parse(claims);
                    payload["exp"] = DateTimeOffset.UtcNow.AddHours(8).ToUnixTimeSeconds();
                    var jwt = Base64Url("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." + Base64Url(payload.ToString(Formatting.None)) + ".";
                    Send(response, 200, JsonConvert.SerializeObject(new { access_token = jwt, refresh_token = newRefresh }), "application/json");
                }
                // POST admin/messages: a server message for the firm's instances
                else if (request.HttpMethod == "POST" && path == "admin/messages")
                {
                    var message = _store.AddMessage(JsonConvert.DeserializeObject<StoredMessage>(body));
                    Send(response, 200, JsonConvert.SerializeObject(message), "application/json");
                }
                // PUT / GET admin/records/{type}/{key}
                else if (parts.Length == 4 && parts[0] == "admin" && parts[1] == "records")
                {
                    if (request.HttpMethod == "PUT")
                    {
                        _store.PutRecord(parts[2], parts[3], body);
                        Send(response, 200, "");
                    }
                    else
                    {
                        var content = _store.GetRecord(parts[2], parts[3]);
                        Send(response, content == null ? 404 : 200, content ?? "not found");
                    }
                }
                else
                {
                    Send(response, 404, "not served by the sync server stand-in");
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                try
                {
                    Send(response, 500, ex.Message);
                }
                catch (Exception)
                {
                }
            }
        }

        private static string Base64Url(string text)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(text)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        private static void Send(HttpListenerResponse response, int status, string text, string contentType = "text/plain")
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            response.StatusCode = status;
            response.ContentType = contentType;
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }
    }
}
