namespace AutomationCore.Infrastructure.Services.Pipe;
/// <summary>
/// Sends queued strings to a named pipe from a dedicated thread. A new pipe connection is opened
/// for each message. Producers call QueueRequest or QueueRequests from any thread, since the queue
/// is locked. The listener loop handles at most one message per pass and then sleeps 200 ms, so ten
/// queued messages take at least about two seconds to drain. Start creates the thread and a fresh
/// cancellation source. Stop cancels the source and clears IsRunning, which ends the loop after its
/// current pass.
/// </summary>
public class BackgroundPipeClient : IDisposable
{
    private Queue<string> _messageQueue;
    public bool IsDisposed { get; private set; }
    public bool IsRunning { get; private set; }

    private CancellationTokenSource _cancelToken;
    private Thread _messageListenerThread;

    private readonly string _serverName;
    public readonly string _pipeName;
    protected readonly int _messageTimeoutMilliseconds;    

    public BackgroundPipeClient(string serverName, string pipeName, int messageTimeoutMilliseconds = 2000)
    {
        _messageQueue = new Queue<string>();
        _serverName = serverName;
        _pipeName = pipeName;
        _messageTimeoutMilliseconds = messageTimeoutMilliseconds;
    }

    public void Start()
    {
        // A restart stops the live thread and gives it up to 2 seconds to exit. It then recurses
        // into the else branch. If the join times out, the client stays stopped.
        if (_messageListenerThread?.IsAlive == true)
        {
            Stop();

            if (!_messageListenerThread.Join(2000))
            {
                Console.WriteLine("Failed to join pipe stream thread...");
                return;
            }

            Start();
        }
        else
        {
            // The previous source is disposed before it is replaced, so repeated restarts do not
            // pile up old sources.
            _cancelToken?.Dispose();
            _cancelToken = new CancellationTokenSource();
            IsRunning = true;
            _messageListenerThread = new Thread(async () => await MonitorMessageQueueAsync(_cancelToken.Token));
            _messageListenerThread.Start();
        }
    }

    public void Stop()
    {
        if (IsRunning)
        {
            _cancelToken?.Cancel();
            IsRunning = false;

            if (_messageListenerThread != null && _messageListenerThread.ThreadState != ThreadState.Running)
                _messageListenerThread.Join(2000);
        }
    }

    public void QueueRequest(string req)
    {
        lock (_messageQueue) _messageQueue.Enqueue(req);
    }

    public void QueueRequests(IEnumerable<string> requests)
    {
        lock (_messageQueue)
            foreach (var req in requests)
                _messageQueue.Enqueue(req);
    }

    private async Task MonitorMessageQueueAsync(CancellationToken ct)
    {
        // A do-while loop makes at least one pass even if Stop was called right after Start.
        do
        {
            await ProcessQueueAsync(ct);
            await Task.Yield();
            Thread.Sleep(200);
        }
        while (IsRunning && !ct.IsCancellationRequested);
    }

    private async Task ProcessQueueAsync(CancellationToken ct)
    {
        var messageAvailable = false;

        lock (_messageQueue)
            messageAvailable = _messageQueue.Any();

        if (messageAvailable)
        {
            var message = string.Empty;

            // The emptiness check is repeated under the lock so that Dequeue never runs on an
            // empty queue.
            lock (_messageQueue)
                if (_messageQueue.Any())
                    message = _messageQueue.Dequeue();

            // The message has already left the queue at this point. A blank message, a failed
            // connection or a send error drops it without requeueing.
            if (!string.IsNullOrWhiteSpace(message))
            {
                try
                {
                    using (LeapPipeClient client = new LeapPipeClient(_serverName, _pipeName))
                    {
                        if (await client.ConnectAsync(_messageTimeoutMilliseconds, ct))
                            await client.SendMessageAsync(message, ct);

                        client.Close();
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                }
            }
        }
    }

    /// <summary>
    /// Repeat calls do nothing.
    /// </summary>
    public void Dispose()
    {
        if (!IsDisposed)
        {
            Stop();
            _cancelToken?.Dispose();
            IsDisposed = true;
        }
    }
}
