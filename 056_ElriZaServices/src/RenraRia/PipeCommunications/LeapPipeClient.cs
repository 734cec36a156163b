/*
 * Wraps the client end of one named pipe connection for sending. The constructor creates the
 * stream, ConnectAsync retries the connection, and SendMessageAsync writes a string encoded by the
 * injected coder, which appends its delimiter so the receiver can find the end.
 * BackgroundPipeClient creates one instance per message, and Close or either dispose method
 * releases the stream.
 */
using ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder;
using ElriZa.Services.Logging;
using System;
using System.IO.Pipes;
using System.Threading;
using System.Threading.Tasks;

namespace ElriZa.Services.RenraRia.PipeCommunications
{
    public class LeapPipeClient : IAsyncDisposable, IDisposable
    {
        private readonly string PipeName;
        private readonly string ServerName;
        private const int ReadBufferSize = 1024;

        private readonly ILogger _logger;

        public bool IsDisposed { get; private set; }
        private NamedPipeClientStream Pipe { get; set; }
        private ILeapPipeMessageCoder MessageCoder { get; set; }
        
        public LeapPipeClient(string serverName, ILeapPipeMessageCoder coder) : this(".", serverName, coder)
        {
            _logger = LoggerFactory.Create<LeapPipeClient>();
        }

        /// <summary>
        /// NamedPipeClientStream takes the server machine first and the pipe name second, so
        /// pipeName ("." from BackgroundPipeClient) is the machine and serverName is the pipe;
        /// Asynchronous enables asynchronous I/O for ConnectAsync and WriteAsync.
        /// </summary>
        public LeapPipeClient(string pipeName, string serverName, ILeapPipeMessageCoder coder)
        {
            _logger = LoggerFactory.Create<LeapPipeClient>();

            this.PipeName = pipeName;
            this.ServerName = serverName;
            this.MessageCoder = coder;

            this.Pipe = new NamedPipeClientStream(pipeName, serverName, PipeDirection.InOut, PipeOptions.Asynchronous);
        }

        /// <summary>
        /// Returns right after the first attempt that does not throw. Each throwing attempt, such
        /// as a TimeoutException after milliTimeout, is logged and followed by a 5000 ms delay.
        /// With milliTimeout 2000, five failures take about 5 × 7 s = 35 s before false.
        /// </summary>
        public async Task<bool> ConnectAsync(int milliTimeout, CancellationToken ct)
        {
            var numberOfRetries = 0;

            while (!Pipe.IsConnected && numberOfRetries < 5)
            {
                try
                {
                    if (!Pipe.IsConnected)
                    {
                        await Pipe.ConnectAsync(milliTimeout, ct);
                    }

                    return Pipe.IsConnected;
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                    numberOfRetries++;
                }

                // A cancelled token makes this delay throw, so cancellation leaves the method by
                // exception rather than by returning false.
                await Task.Delay(5000, ct);
            }

            return false;
        }

        /// <summary>
        /// Whitespace messages are rejected without writing; write failures are logged and reported
        /// as false instead of thrown.
        /// </summary>
        public async Task<bool> SendMessageAsync(string msg, CancellationToken ct)
        {
            if (string.IsNullOrWhiteSpace(msg))
                return false;

            try
            {
                var msgBytes = MessageCoder.Encode(msg);
                await Pipe.WriteAsync(msgBytes, 0, msgBytes.Length, ct);
                return true;
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                return false;
            }
        }

        public void Close()
        {
            Pipe.Close();
        }

        public async ValueTask DisposeAsync()
        {
            if (!IsDisposed)
            {
                Pipe.Dispose();
                IsDisposed = true;
            }
        }

        public void Dispose()
        {
            if (!IsDisposed)
            {
                Pipe.Dispose();
                IsDisposed = true;
            }
        }
    }
}
