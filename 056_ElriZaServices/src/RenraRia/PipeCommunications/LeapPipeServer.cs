/*
 * Hosts the server end of a named pipe and serves one client at a time from a background loop.
 * Each cycle waits for a connection and reads bytes until a chunk holds the coder's delimiter. It
 * then raises MessageReceived for each decoded message, writes back at most one queued message,
 * and flushes and disconnects before a 500 ms pause. RenraRiaPipe is shared state: the loop reads
 * it every cycle and replaces it through CreateServer when an IOException or
 * ObjectDisposedException breaks it. Start and Stop control the loop through Running and a
 * CancellationTokenSource.
 */
using ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace ElriZa.Services.RenraRia.PipeCommunications
{
    public class LeapPipeServer : IAsyncDisposable, IDisposable
    {
        private Task PipeStreamTask;

        /// <summary>
        /// Raised on the background loop thread, once per non-blank decoded message; handlers run
        /// inline, so a slow handler delays the disconnect and the next accept.
        /// </summary>
        public event EventHandler<string> MessageReceived;

        public bool IsDisposed { get; private set; }

        public readonly string ServerName;
        /// <summary>
        /// Chunk size for each Read; a longer message is gathered over several reads.
        /// </summary>
        private const int ReadBufferSize = 1024;
        private readonly ILogger _logger;

        private NamedPipeServerStream RenraRiaPipe { get; set; }
        private CancellationTokenSource PipeCancelToken { get; set; }

        public bool Running { get; private set; }

        private ILeapPipeMessageCoder MessageCoder { get; set; }

        private Queue<string> SendQueue { get; set; }

        public LeapPipeServer(string serverName, ILeapPipeMessageCoder coder)
        {
            _logger = LoggerFactory.Create<LeapPipeServer>();

            this.ServerName = serverName;
            // Called while RenraRiaPipe is still null, so CreateServer has no old pipe to tear
            // down.
            this.RenraRiaPipe = CreateServer(ServerName);
            this.MessageCoder = coder;
            this.SendQueue = new Queue<string>();
        }

        /// <summary>
        /// Restarts when already running: Stop ends the old loop, then a new token source replaces
        /// the old one, and Running is set before the task starts because the loop checks it first.
        /// </summary>
        public void Start()
        {
            if (Running)
            {
                Stop();
                PipeStreamTask?.Wait(2000);
            }

            PipeCancelToken?.Dispose();
            PipeCancelToken = new CancellationTokenSource();
            var token = PipeCancelToken.Token;

            Running = true;
            // The Func<Task> cast selects the Task.Run overload that unwraps the async lambda, so
            // PipeStreamTask completes only when the whole loop ends.
            PipeStreamTask = Task.Run((Func<Task>)(async () =>
            {
                try
                {
                    await MonitorPipeStreamAsync(token);
                }
                catch (OperationCanceledException)
                {
                    _logger.Error("Pipe stream task was cancelled.");
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
            }), token);
        }

        /// <summary>
        /// Cancels the loop and waits up to 2000 ms for it, then disconnects any client still
        /// attached so the pipe instance can accept again after a later Start.
        /// </summary>
        public void Stop()
        {
            if (!Running) return;

            Running = false;
            PipeCancelToken?.Cancel();

            try
            {
                PipeStreamTask?.Wait(2000);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            if (RenraRiaPipe.IsConnected)
            {
                try
                {
                    RenraRiaPipe.Disconnect();
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
            }
        }

        /// <summary>
        /// Queue a request to be sent over the pipe.
        /// </summary>
        /// <param name="req"></param>
        public void QueueRequest(string req)
        {
            // don't care about the runner status here
            // since it's a seperate thread that will forever be trying to send messages

            lock (SendQueue)
            {
                // Entries wait here until a client connects; each connection sends back at most
                // one, in arrival order.
                SendQueue.Enqueue(req);
            }
        }

        /// <summary>
        /// Queue multiple requests to be sent over the pipe.
        /// </summary>
        /// <param name="requests"></param>
        public void QueueRequests(IEnumerable<string> requests)
        {
            // don't care about the runner status here
            // since it's a seperate thread that will forever be trying to send messages
            lock (SendQueue)
            {
                // Enqueued under one lock so the batch stays contiguous and the loop cannot
                // dequeue in the middle of it.
                foreach (var req in requests)
                {
                    SendQueue.Enqueue(req);
                }
            }
        }

        /// <summary>
        /// One cycle per client connection; while nobody connects, the cycle waits inside
        /// FoundConnectionAsync rather than in the 500 ms delay.
        /// </summary>
        private async Task MonitorPipeStreamAsync(CancellationToken ct)
        {
            // keep running until the messagelistener task ends
            while (Running && !ct.IsCancellationRequested)
            {
                // FoundConnectionAsync may replace RenraRiaPipe, so the field is passed again on
                // each cycle.
                if (await FoundConnectionAsync(RenraRiaPipe, ct))
                {
                    // read incoming messages from the pipe
                    var messages = await ReadMessagesAsync(RenraRiaPipe, ct);
                    // Messages are handled in the order they were written, before any reply is
                    // sent.
                    foreach (var m in messages)
                    {
                        ProcessMessage(m);
                    }

                    // Sends at most one queued message per connection, so three queued messages
                    // need three separate client connections.
                    await ProcessQueueAsync(ct);
                    // Disconnecting ends this client's session so the same pipe instance can wait
                    // for the next one.
                    await CleanupConnectionAsync(RenraRiaPipe, ct);
                }

                // When Stop cancels, this delay throws and the Running = false below is skipped;
                // Stop has already cleared Running in that case.
                await Task.Delay(500, ct);
            }

            // ensure the runner is flagged as off
            Running = false;
        }

        /// <summary>
        /// Returns true straight away when a client is already attached; otherwise it waits for
        /// one, and on an IOException or ObjectDisposedException it swaps in a new pipe and reports
        /// false so the loop tries again after its delay.
        /// </summary>
        private async Task<bool> FoundConnectionAsync(NamedPipeServerStream pipe, CancellationToken ct)
        {
            if (!pipe.IsConnected && !ct.IsCancellationRequested)
            {
                try
                {
                    await pipe.WaitForConnectionAsync(ct);
                }
                catch (IOException ioe)
                {
                    _logger.Error(ioe);
                    RenraRiaPipe = CreateServer(ServerName);
                    return false;
                }
                // do not resurrect the pipe here if the request was cancelled
                catch (OperationCanceledException oce)
                {
                    _logger.Error(oce);
                    return false;
                }
                catch (ObjectDisposedException ode)
                {
                    _logger.Error(ode);
                    RenraRiaPipe = CreateServer(ServerName);
                    return false;
                }
            }

            // After a successful wait this is the same pipe that was passed in, so the result is
            // true unless the client has already gone.
            return RenraRiaPipe.IsConnected;
        }

        /// <summary>
        /// Flushes any reply written in this cycle before ending the session.
        /// </summary>
        private async Task CleanupConnectionAsync(NamedPipeServerStream pipe, CancellationToken ct)
        {
            if (pipe.IsConnected)
            {
                try
                {
                    await pipe.FlushAsync(ct);
                    pipe.Disconnect();
                }
                catch (IOException ioe)
                {
                    _logger.Error(ioe);
                    // A broken pipe is replaced with a fresh instance so the next cycle can accept
                    // again.
                    RenraRiaPipe = CreateServer(ServerName);
                }
            }
        }

        /// <summary>
        /// Returns an empty array rather than null when nothing can be read, so the caller's
        /// foreach needs no check.
        /// </summary>
        private async Task<ICollection<string>> ReadMessagesAsync(NamedPipeServerStream pipe, CancellationToken ct)
        {
            if (pipe.IsConnected && !ct.IsCancellationRequested)
            {
                var data = await ReadAsync(pipe, ct);
                // Decode splits on every delimiter, so the bytes "a", delimiter, "b" give ["a",
                // "b"], while no bytes give one empty string, which ProcessMessage ignores.
                return MessageCoder.Decode(data);
            }

            return new string[0];
        }

        /// <summary>
        /// Runs the blocking Read loop on a pool thread; the token is checked only between reads,
        /// so a Read already waiting for data is not interrupted by cancellation.
        /// </summary>
        private Task<ICollection<byte>> ReadAsync(NamedPipeServerStream pipe, CancellationToken ct)
        {
            if (!pipe.IsConnected)
            {
                return System.Threading.Tasks.Task.FromResult((ICollection<byte>)new byte[0]);
            }

            return Task.Run((Func<ICollection<byte>>)(() =>
            {
                var data = new List<byte>(ReadBufferSize);
                try
                {
                    var buffer = new byte[ReadBufferSize];
                    var cnt = 0;
                    // The char is narrowed to one byte, so the delimiter must encode to that
                    // single byte in UTF-8, as any ASCII char does.
                    var termChar = (byte)MessageCoder.Delimiter;
                    do
                    {
                        // Read returns 0 when the client has closed its end, which ends the loop
                        // with whatever was collected so far.
                        cnt = pipe.Read(buffer, 0, buffer.Length);
                        var ar = buffer.Take(cnt).ToList();
                        // Uses the last delimiter in the chunk: for chunk bytes "a", D, "b", D,
                        // "c" the data becomes "a", D, "b" and reading stops.
                        var finalCharIndex = ar.LastIndexOf(termChar);
                        if (finalCharIndex != -1)
                        {
                            data.AddRange(ar.Take(finalCharIndex));
                            break;
                        }

                        data.AddRange(ar);
                    } while (cnt > 0 && !ct.IsCancellationRequested);

                    // A cancelled read returns no bytes rather than a partial message.
                    if (ct.IsCancellationRequested) data.Clear();
                }
                // if something wrong happens, abandon data
                catch (Exception ex)
                {
                    _logger.Error(ex);
                    // The caller then decodes an empty buffer into one blank message, which
                    // ProcessMessage ignores.
                    data.Clear();
                }

                return data;
            }));
        }

        /// <summary>
        /// Blank messages, including the empty string from an empty read, are dropped before the
        /// event.
        /// </summary>
        private void ProcessMessage(string message)
        {
            if (string.IsNullOrWhiteSpace(message))
                return;

            // simply needs to get passed through
            MessageReceived?.Invoke(this, message);
        }

        private async Task ProcessQueueAsync(CancellationToken ct)
        {
            // Returns without touching the queue when no client is attached, so queued items stay
            // put.
            if (!RenraRiaPipe.IsConnected) return;

            string msg = string.Empty;

            lock (SendQueue)
            {
                if (SendQueue.Any())
                {
                    msg = SendQueue.Dequeue();
                }
            }

            if (!string.IsNullOrWhiteSpace(msg))
            {
                // Encode appends the delimiter so the receiving side can split on it.
                var msgBytes = MessageCoder.Encode(msg);
                // The message left the queue before this write, so a failed write is not retried.
                await WriteAsync(RenraRiaPipe, msgBytes, ct);
            }
        }

        /// <summary>
        /// Common pipe failures are logged and reported as false; any other exception type
        /// propagates through the loop and ends it.
        /// </summary>
        private async Task<bool> WriteAsync(NamedPipeServerStream pipe, byte[] data, CancellationToken ct)
        {
            try
            {
                await pipe.WriteAsync(data, 0, data.Length, ct);
            }
            catch (IOException ioe)
            {
                _logger.Error(ioe);
                return false;
            }
            catch (TaskCanceledException tce)
            {
                _logger.Error(tce);
                return false;
            }
            catch (TimeoutException te)
            {
                _logger.Error(te);
                return false;
            }
            catch (ObjectDisposedException ode)
            {
                _logger.Error(ode);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Tears down the pipe currently in the field before building a new one, since callers
        /// assign the result back to RenraRiaPipe; during teardown only ObjectDisposedException is
        /// tolerated.
        /// </summary>
        private NamedPipeServerStream CreateServer(string serverName)
        {
            if (RenraRiaPipe != null)
            {
                try
                {
                    if (RenraRiaPipe.IsConnected)
                    {
                        RenraRiaPipe.Disconnect();
                    }
                    RenraRiaPipe.Dispose();
                }
                catch (ObjectDisposedException ode)
                {
                    _logger.Error(ode);
                }
            }

            // Message mode lets several instances share the name; the reader still relies on the
            // delimiter, not on message boundaries, so where the platform has no message mode
            // (Unix) byte mode carries the same messages.
            var transmissionMode = System.Environment.OSVersion.Platform == PlatformID.Win32NT ? PipeTransmissionMode.Message : PipeTransmissionMode.Byte;
            // MaxAllowedServerInstances lifts the instance cap, so a new server with the same name
            // can be created while another instance still exists.
            return new NamedPipeServerStream(serverName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances, transmissionMode, PipeOptions.Asynchronous);
        }

        /// <summary>
        /// Stop runs before the pipe is disposed so the loop is asked to end first; IsDisposed
        /// makes repeat calls from either dispose method no-ops.
        /// </summary>
        public async ValueTask DisposeAsync()
        {
            if (IsDisposed)
                return;

            Stop();
            RenraRiaPipe.Dispose();
            PipeCancelToken?.Dispose();
            IsDisposed = true;
        }

        public void Dispose()
        {
            if (IsDisposed)
                return;

            Stop();
            RenraRiaPipe.Dispose();
            PipeCancelToken?.Dispose();
            IsDisposed = true;
        }
    }
}
