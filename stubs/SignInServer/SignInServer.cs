// A stand-in for the sign-in (OAuth) service, with only the token calls the auth client makes:
// a plain HTTP server on 127.0.0.1 that issues unsigned JWT access tokens (user, staff member of that user, firm) and refresh tokens.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;

namespace SignInServer
{
    public sealed class SignInServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly ConcurrentDictionary<string, Guid> _refreshTokens = new ConcurrentDictionary<string, Guid>();
        private readonly ConcurrentDictionary<Guid, Guid> _staffIds = new ConcurrentDictionary<Guid, Guid>();
        private readonly Guid _firmId;

        /// <summary>Form fields of every token request, in order.</summary>
        public ConcurrentQueue<IDictionary<string, string>> Requests { get; } = new ConcurrentQueue<IDictionary<string, string>>();

        /// <summary>Authorization codes the server accepts, each for one user.</summary>
        public ConcurrentDictionary<string, Guid> Codes { get; } = new ConcurrentDictionary<string, Guid>();

        public SignInServer(int port, Guid firmId)
        {
            _firmId = firmId;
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
                string body;
                using (var reader = new StreamReader(context.Request.InputStream))
                    body = reader.ReadToEnd();
                var form = HttpUtility.ParseQueryString(body);
                var fields = new Dictionary<string, string>();
                foreach (string key in form) fields[key] = form[key];
                fields["path"] = context.Request.Url.AbsolutePath;
                Requests.Enqueue(fields);
                Answer(context.Response, fields);
            }
        }

        private void Answer(HttpListenerResponse response, IDictionary<string, string> fields)
        {
            Guid userId = Guid.Empty;
            fields.TryGetValue("grant_type", out var grant);
            var ok = grant == "authorization_code" && fields.TryGetValue("code", out var code) && Codes.TryRemove(code, out userId)
                     || grant == "refresh_token" && fields.TryGetValue("refresh_token", out var refresh) && _refreshTokens.TryRemove(refresh, out userId)
                     || grant == "implicit" && Guid.TryParse(fields["resource"].Replace("userId:", ""), out userId);
            string json;
            if (ok)
            {
                var refreshToken = Guid.NewGuid().ToString("N");
                _refreshTokens[refreshToken] = userId;
                json = $"{{\"access_token\":\"{AccessToken(userId)}\",\"refresh_token\":\"{refreshToken}\"}}";
                response.StatusCode = 200;
            }
            else
            {
                json = "{\"error\":\"invalid_grant\",\"error_description\":\"The grant is not valid.\"}";
                response.StatusCode = 400;
            }
            var bytes = Encoding.UTF8.GetBytes(json);
            response.ContentType = "application/json";
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        private string AccessToken(Guid userId)
        {
            var exp = DateTimeOffset.UtcNow.AddHours(1).ToUnixTimeSeconds();
            return Base64Url("{\"alg\":\"none\",\"typ\":\"JWT\"}") + "." +
                   Base64Url($"{{\"jti\":\"{Guid.NewGuid()}\",\"userId\":\"{userId}\",\"staffId\":\"{_staffIds.GetOrAdd(userId, _ => Guid.NewGuid())}\",\"firmId\":\"{_firmId}\",\"exp\":{exp}}}") + ".";
        }

        private static string Base64Url(string text)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(text)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        public void Dispose()
        {
            _listener.Close();
        }
    }
}
