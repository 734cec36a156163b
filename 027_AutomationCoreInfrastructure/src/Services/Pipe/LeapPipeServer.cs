/*
 * Hosts one end of a named pipe on a dedicated thread that loops over client connections. Each
 * round waits for a client, reads one delimiter-terminated batch of bytes and decodes it into
 * messages raised through MessageReceived. It then writes back at most one request queued through
 * QueueRequest or QueueRequests, and flushes and disconnects before a 500 ms pause. The pipe
 * instance, cancellation source and queue are shared between that thread and callers; the queue is
 * guarded by locking on itself, and CreateServer rebuilds the pipe when waiting for a client
 * fails.
 */
using System.IO.Pipes;
using System.Linq;

namespace AutomationCore.Infrastructure.Services.Pipe;

public class LeapPipeServer : IAsyncDisposable, IDisposable
{
    #region properties

    public readonly string _serverName;
    /// <summary>
    /// Size of each raw read from the pipe, and the starting capacity of the byte list that a read
    /// collects into.
    /// </summary>
    private const int _readBufferSize = 1024;
    /// <summary>
    /// Requests waiting to go to the connected client; callers add under a lock on the queue, and
    /// the monitor thread takes them under the same lock.
    /// </summary>
    private Queue<string> _messageQueue { get; set; }// consumer
    /// <summary>
    /// CreateServer replaces this instance after a failure, so methods read the field rather than
    /// keeping their own copy.
    /// </summary>
    private NamedPipeServerStream _automationCorePipe { get; set; }
    private CancellationTokenSource _pipeCancelToken { get; set; }
    private Thread _pipeStreamThread;
    private LeapPipeMessageCoder _messageCoder { get; set; }

    public event EventHandler<string> MessageReceived;

    public bool IsDisposed { get; private set; } = false;
    public bool IsRunning { get; private set; } = false;

    #endregion

    public LeapPipeServer(string serverName)
    {
        _serverName = serverName;
        CreateServer(_serverName);
        _messageCoder = new();
        _messageQueue = new();
    }

    #region Process

    public void Start()
    {
        // When a monitor thread is still alive, Start calls Stop and waits up to 2 seconds for the
        // thread to end. If it has not ended, nothing is started; otherwise Start runs again and
        // takes the fresh-start path below.
        if (_pipeStreamThread?.IsAlive is true)
        {
            Stop();

            bool stopped = _pipeStreamThread.Join(2000);
            if (!stopped)
            {
                return;
            }

            Start();
            return;
        }

        // Each run gets its own token source, and the previous one is disposed first.
        _pipeCancelToken?.Dispose();
        _pipeCancelToken = new();

        // Cancellation of the thread.
        _pipeCancelToken.Token.Register(() =>
        {
            // Disconnecting on cancel breaks a blocking Read in ReadAsync, which takes no token
            // and would not see the cancellation otherwise.
            if (_automationCorePipe.IsConnected)
            {
                _automationCorePipe.Disconnect();
            }
        });

        // Set before the thread starts, because the monitor loop's exit condition checks it.
        IsRunning = true;

        _pipeStreamThread = new(async () =>
        {
            try
            {
                await MonitorPipeStreamAsync(_pipeCancelToken.Token);
            }
            catch (Exception)
            {
                // An exception escaping the monitor loop marks the server as not running.
                IsRunning = false;
            }
        });
        _pipeStreamThread.Start();
    }

    public void Stop()
    {
        // Acts only when a monitor thread exists and has already ended; with no thread, or a live
        // one, this does nothing.
        if (_pipeStreamThread?.IsAlive is false)
        {
            IsRunning = false;

            _pipeCancelToken?.Cancel();
        }
    }

    public void QueueRequest(string req)
    {
        lock (_messageQueue)
        {
            _messageQueue.Enqueue(req);
        }
    }

    public void QueueRequests(IEnumerable<string> requests)
    {
        lock (_messageQueue)
        {
            foreach (var request in requests)
            {
                _messageQueue.Enqueue(request);
            }
        }
    }

    /// <summary>
    /// Each round serves one client connection. The loop exits once IsRunning is cleared or the
    /// token is cancelled, and the 500 ms delay also paces rounds where no client was found.
    /// </summary>
    private async Task MonitorPipeStreamAsync(CancellationToken ct)
    {
        do
        {
            if (await FoundConnectionAsync(_automationCorePipe, ct))
            {
                var ldMsgs = await ReadMessagesAsync(_automationCorePipe, ct);
                foreach (var msg in ldMsgs)
                {
                    ProcessMessage(msg);
                }
                await ProcessQueueAsync(ct);

                await CleanupConnectionAsync(_automationCorePipe, ct);
            }
            await Task.Delay(500);
        }
        while (IsRunning && ct.IsCancellationRequested is not true);

        IsRunning = false;
    }

    /// <summary>
    /// An IOException rebuilds the pipe and reports false, and cancellation reports false. An
    /// ObjectDisposedException rebuilds the pipe and falls through to check the new instance, which
    /// has no client yet.
    /// </summary>
    private async Task<bool> FoundConnectionAsync(NamedPipeServerStream pipe, CancellationToken ct)
    {
        if (pipe.IsConnected is false && ct.IsCancellationRequested is not true)
        {
            try
            {
                await pipe.WaitForConnectionAsync(ct);
            }
            catch (IOException)
            {
                CreateServer(_serverName);
                return false;
            }
            catch (TaskCanceledException)
            {
                return false;
            }
            catch (OperationCanceledException)
            {
                return false;
            }
            catch (ObjectDisposedException)
            {
                CreateServer(_serverName);
            }
        }

        // Reads the field, not the parameter, so after a rebuild it reflects the new instance.
        return _automationCorePipe.IsConnected;
    }

    private async Task CleanupConnectionAsync(NamedPipeServerStream pipe, CancellationToken ct)
    {
        if (pipe.IsConnected)
        {
            // Flushing before Disconnect lets written data reach the client before the connection
            // drops.
            await pipe.FlushAsync(ct);
            pipe.Disconnect();
        }
    }

    /// <summary>
    /// Returns an empty collection when there is no client or the token is cancelled, so the caller
    /// raises no events.
    /// </summary>
    private async Task<ICollection<string>> ReadMessagesAsync(NamedPipeServerStream pipe, CancellationToken ct)
    {
        if (pipe.IsConnected && ct.IsCancellationRequested is false)
        {
            var readBytes = await ReadAsync(pipe, ct);

            var messages = _messageCoder.Decode(readBytes);
            return messages;
        }
        else
        {
            return new string[0];
        }
    }

    private async Task<ICollection<byte>> ReadAsync(NamedPipeServerStream pipe, CancellationToken ct)
    {
        if (pipe.IsConnected is false)
        {
            return await Task.FromResult(new byte[0]);
        }

        // The loop blocks on synchronous Read, so it runs on the thread pool.
        return await Task.Run(() =>
        {
            List<byte> collection = new(_readBufferSize);
            try
            {
                byte[] buffer = new byte[_readBufferSize];
                int lastReadSize = 0;
                byte delimiter = (byte)_messageCoder.Delimiter;

                do
                {
                    // A read of 0 bytes ends the loop, since the client has closed its end.
                    lastReadSize = pipe.Read(buffer, 0, buffer.Length);
                    var chunk = buffer.Take(lastReadSize).ToList();
                    // Reading stops at the first chunk holding a delimiter, and only the bytes
                    // before that chunk's last delimiter are kept. For chunk bytes A, delim, B,
                    // delim, C, the kept bytes are A, delim, B, and C is dropped; earlier
                    // delimiters stay in the bytes passed to Decode.
                    var delimiterIndex = chunk.LastIndexOf(delimiter);
                    if (delimiterIndex != -1)
                    {
                        collection.AddRange(chunk.Take(delimiterIndex));
                        break;
                    }
                    else
                    {
                        collection.AddRange(chunk);
                    }

                } while (lastReadSize > 0 && ct.IsCancellationRequested is false);

                // A cancelled or failed read yields no bytes, so partial data is never decoded.
                if (ct.IsCancellationRequested)
                {
                    collection.Clear();
                }
            }
            catch (Exception)
            {
                collection.Clear();
            }

            return collection;
        });
    }

    /// <summary>
    /// Blank or whitespace-only messages raise no event.
    /// </summary>
    private void ProcessMessage(string message)
    {
        if (string.IsNullOrWhiteSpace(message) is false)
        {
            MessageReceived?.Invoke(this, message);
        }
    }

    /// <summary>
    /// At most one queued request is sent per connection. The lock covers only the dequeue, so
    /// writing does not block callers that are adding requests.
    /// </summary>
    private async Task ProcessQueueAsync(CancellationToken ct)
    {
        if (_automationCorePipe.IsConnected)
        {
            string request = string.Empty;
            lock (_messageQueue)
            {
                if (_messageQueue.Any())
                {
                    request = _messageQueue.Dequeue();
                }
            }

            if (string.IsNullOrWhiteSpace(request) is false)
            {
                var data = _messageCoder.Encode(request);
                await WriteAsync(_automationCorePipe, data, ct);
            }
        }
    }

    /// <summary>
    /// Reports false on I/O, cancellation, timeout or disposal failures instead of throwing.
    /// </summary>
    private async Task<bool> WriteAsync(NamedPipeServerStream pipe, byte[] data, CancellationToken ct)
    {
        try
        {
            await pipe.WriteAsync(data, 0, data.Length, ct);
        }
        catch (IOException)
        {
            return false;
        }
        catch (TaskCanceledException)
        {
            return false;
        }
        catch (TimeoutException)
        {
            return false;
        }
        catch (ObjectDisposedException)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Disposes any previous instance, disconnecting a connected client first; an already disposed
    /// instance is ignored.
    /// </summary>
    private void CreateServer(string serverName)
    {
        if (_automationCorePipe is not null)
        {
            try
            {
                if (_automationCorePipe.IsConnected)
                {
                    _automationCorePipe.Disconnect();
                }
                _automationCorePipe.Dispose();
            }
            catch (ObjectDisposedException)
            {
            }
        }

        // Message mode (byte mode where the platform has none; reads frame on the delimiter) with
        // asynchronous options; a new instance is made each time the previous one faults or is disposed.
        _automationCorePipe = new(
          serverName
         , PipeDirection.InOut
         , NamedPipeServerStream.MaxAllowedServerInstances
         , OperatingSystem.IsWindows() ? PipeTransmissionMode.Message : PipeTransmissionMode.Byte
         , PipeOptions.Asynchronous
      );
    }

    #region IAsyncDisposable

    /// <summary>
    /// IsDisposed makes repeated disposal a no-op. Both disposal paths call Stop, then release the
    /// pipe and the token source.
    /// </summary>
    public async ValueTask DisposeAsync()
    {
        if (IsDisposed is false)
        {
            Stop();
            _automationCorePipe.Dispose();
            _pipeCancelToken?.Dispose();
            IsDisposed = true;
        }
    }

    public void Dispose()
    {
        if (IsDisposed is false)
        {
            Stop();
            _automationCorePipe.Dispose();
            _pipeCancelToken?.Dispose();
            IsDisposed = true;
        }
    }

    #endregion

    #endregion
}
