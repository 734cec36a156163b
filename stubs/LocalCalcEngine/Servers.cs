// Stand-in transports of the local calculation engine: byte-mode named pipes (requests end with ETX; on Mono/Linux
// a pipe is a Unix socket /tmp/CoreFxPipe_<name>) and the request/response folders.
using Newtonsoft.Json;
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading;

namespace LocalCalcEngine
{
    public class PipeServer : IDisposable
    {
        private readonly CalcEngine _engine;
        private readonly string _pipe;
        private readonly bool _envelope;
        private volatile bool _stopped;
        private readonly Thread _thread;

        /// <summary>envelope: reply {StatusCode, Result(Base64)} ending with ETX (the named-pipe client); otherwise the bare JSON, then close (HTTP via named pipe).</summary>
        public PipeServer(CalcEngine engine, string pipe, bool envelope)
        {
            _engine = engine; _pipe = pipe; _envelope = envelope;
            _thread = new Thread(Serve) { IsBackground = true };
            _thread.Start();
        }

        private NamedPipeServerStream Listen() => new NamedPipeServerStream(_pipe, PipeDirection.InOut, 4, PipeTransmissionMode.Byte, PipeOptions.None);

        /// <summary>The next instance is made before the answered one closes, so the pipe never goes away between calls.</summary>
        private void Serve()
        {
            var server = Listen();
            while (!_stopped)
            {
                NamedPipeServerStream next = null;
                try
                {
                    server.WaitForConnection();
                    next = Listen();
                    if (_stopped) break;
                    var request = new MemoryStream();
                    int b;
                    while ((b = server.ReadByte()) != -1 && b != 0x03) request.WriteByte((byte)b);
                    var reply = _engine.Handle(Encoding.UTF8.GetString(request.ToArray()));
                    string text = !_envelope ? reply.Text : JsonConvert.SerializeObject(new
                    {
                        StatusCode = reply.StatusCode,
                        Result = reply.StatusCode == 200 ? Convert.ToBase64String(Encoding.UTF8.GetBytes(reply.Text)) : reply.Text
                    });
                    var bytes = Encoding.UTF8.GetBytes(text + (_envelope ? "\u0003" : ""));
                    server.Write(bytes, 0, bytes.Length);
                    server.Flush();
                }
                catch (IOException) { }
                finally
                {
                    server.Dispose();
                    server = next ?? Listen();
                }
            }
            server.Dispose();
        }

        public void Dispose()
        {
            _stopped = true;
            try { using (var c = new NamedPipeClientStream(".", _pipe)) c.Connect(500); } catch { }
            _thread.Join(2000);
        }
    }

    /// <summary>Answers each &lt;requestId&gt;.json dropped in the request folder with &lt;requestId&gt;.json {StatusCode, Result} in the response folder.</summary>
    public class FolderServer : IDisposable
    {
        private readonly Timer _timer;
        private readonly CalcEngine _engine;
        private readonly string _requests, _responses;

        public FolderServer(CalcEngine engine, string requestFolder, string responseFolder)
        {
            _engine = engine; _requests = requestFolder; _responses = responseFolder;
            _timer = new Timer(_ => Poll(), null, 100, 100);
        }

        private void Poll()
        {
            foreach (var file in Directory.GetFiles(_requests, "*.json"))
            {
                string json;
                try { json = File.ReadAllText(file); File.Delete(file); } catch (IOException) { continue; }
                var reply = _engine.Handle(json);
                File.WriteAllText(Path.Combine(_responses, Path.GetFileName(file)), JsonConvert.SerializeObject(new { reply.StatusCode, Result = reply.Text }));
            }
        }

        public void Dispose() => _timer.Dispose();
    }
}
