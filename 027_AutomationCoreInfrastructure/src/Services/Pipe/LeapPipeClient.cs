/*
 * Wraps one asynchronous, two-way NamedPipeClientStream for a single connect-then-send exchange.
 * It writes messages as UTF-8 followed by the delimiter character from LeapPipeMessageCoder.
 * Disposal happens once, through either interface.
 */
using System.IO.Pipes;

namespace AutomationCore.Infrastructure.Services.Pipe;
public class LeapPipeClient : IAsyncDisposable, IDisposable
{
    public bool IsDisposed { get; private set; }

    private NamedPipeClientStream _pipe { get; set; }
    private LeapPipeMessageCoder _messageCoder { get; set; }

    private string _pipeName {get; set;}

    public LeapPipeClient(string serverName, string pipeName)
    {
        _messageCoder = new LeapPipeMessageCoder();

        _pipe = new NamedPipeClientStream(
            serverName, pipeName, PipeDirection.InOut, PipeOptions.Asynchronous);

        _pipeName = pipeName;
    }

    public void Close() => _pipe.Close();

    public async Task<bool> ConnectAsync(
        int timeoutMilliseconds, CancellationToken ct)
    {
        int numberOfRetries = 0;

        // Each attempt waits up to timeoutMilliseconds, and the first attempt that does not throw
        // returns. After a failure the method pauses 5 seconds and tries again, up to 5 failures.
        // With the 60000 ms timeout used by LeapPipeMessageService, the worst case is about 5 ×
        // (60 + 5) = 325 seconds. Cancelling ct during the pause throws rather than returning
        // false.
        while (!_pipe.IsConnected && numberOfRetries < 5)
        {
            try
            {

                if (!_pipe.IsConnected)
                    await _pipe.ConnectAsync(timeoutMilliseconds, ct);

                return _pipe.IsConnected;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message + "");
                numberOfRetries++;
            }
            await Task.Delay(5000, ct);

        }
        return false;
    }

    public async Task SendMessageAsync(string message, CancellationToken ct)
    {
        // Blank messages are not written.
        if (string.IsNullOrWhiteSpace(message)) return;

        try
        {
            Console.WriteLine("Sending " + message + " to " + _pipeName);

            byte[] messageBytes = _messageCoder.Encode(message);
            await _pipe.WriteAsync(
            messageBytes, 0, messageBytes.Length, ct);
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.Message + "");
        }
    }

    private void DisposePipe()
    {
        if (!IsDisposed)
        {
            _pipe.Dispose();
            IsDisposed = true;
        }
    }

    /// <summary>
    /// Disposal runs synchronously; the returned ValueTask is already complete.
    /// </summary>
    public async ValueTask DisposeAsync() => DisposePipe();
    public void Dispose() => DisposePipe();
}
