using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace Leap.Common.ApiClient.Tests
{
    /// <summary>A little HTTP server on 127.0.0.1 and a free port; each request is answered by the handler.</summary>
    public sealed class LocalServer : IDisposable
    {
        public sealed class Request { public string Method, Path, Body; }

        private readonly HttpListener _listener = new HttpListener();
        private readonly Func<Request, (int status, string body)> _handler;
        public ConcurrentQueue<Request> Requests { get; } = new ConcurrentQueue<Request>();
        public Uri BaseUri { get; }

        public LocalServer(Func<Request, (int status, string body)> handler)
        {
            _handler = handler;
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUri = new Uri($"http://127.0.0.1:{port}/api/");
            _listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            _listener.Start();
            Task.Run(Loop);
        }

        private async Task Loop()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = await _listener.GetContextAsync(); } catch { return; }
                string body;
                using (var reader = new StreamReader(ctx.Request.InputStream)) body = reader.ReadToEnd();
                var request = new Request { Method = ctx.Request.HttpMethod, Path = ctx.Request.Url.PathAndQuery, Body = body };
                Requests.Enqueue(request);
                var (status, reply) = _handler(request);
                ctx.Response.StatusCode = status;
                var bytes = Encoding.UTF8.GetBytes(reply ?? "");
                ctx.Response.ContentType = "application/json";
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        public void Dispose() { _listener.Close(); }
    }
}
