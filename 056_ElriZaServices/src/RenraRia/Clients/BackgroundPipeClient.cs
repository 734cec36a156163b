/*
 * Sends strings to a named pipe from a background loop. Callers add to SendQueue from any thread.
 * After Start, a task polls that queue every 200 ms, takes at most one message per cycle and sends
 * it over a new LeapPipeClient connection that is closed straight after. SendQueue is the only
 * state shared between callers and the loop, and every access to it holds its own lock. Start and
 * Stop take _lock against each other and drive the loop through Running and a
 * CancellationTokenSource, and Dispose runs Stop before releasing the token source.
 */
using ElriZa.Services.RenraRia.PipeCommunications;
using ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services.RenraRia.Clients
{
    public class BackgroundPipeClient : IDisposable
    {
        private readonly ILogger _logger;
        /// <summary>
        /// Guards Start and Stop against each other; Start calls Stop while already holding it,
        /// which works because Monitor locks are re-entrant on the same thread.
        /// </summary>
        private readonly object _lock = new object();

        /// <summary>
        /// Passed as the first argument to LeapPipeClient, which hands it to
        /// NamedPipeClientStream's server-machine slot, so "." means the local machine.
        /// </summary>
        protected readonly string PipeName = ".";
        /// <summary>
        /// The name of the pipe each send connects to; both constructors overwrite this
        /// initializer.
        /// </summary>
        public readonly string TargetPipeName = "PIPE2LEAP";

        private Queue<string> SendQueue { get; set; }

        private Task MessageListenerTask;
        private CancellationTokenSource PipeCancelToken { get; set; }
        /// <summary>
        /// Connect timeout handed to each LeapPipeClient.ConnectAsync attempt.
        /// </summary>
        protected readonly int MessageTimeoutMilli;
        protected ILeapPipeMessageCoder MessageCoder { get; private set; }
        public bool IsDisposed { get; private set; }
        public bool Running { get; private set; }

        /// <summary>
        /// Chains to the full constructor with "." so sends go to a pipe on the local machine.
        /// </summary>
        public BackgroundPipeClient(string targetPipeName, ILeapPipeMessageCoder messageCoder, int messageTimeoutMilli = 2000)
            : this(".", targetPipeName, messageCoder, messageTimeoutMilli)
        {
        }

        public BackgroundPipeClient(string pipeName, string targetPipeName, ILeapPipeMessageCoder messageCoder,
            int messageTimeoutMilli = 2000)
        {
            _logger = LoggerFactory.Create<BackgroundPipeClient>();

            SendQueue = new Queue<string>();

            this.PipeName = pipeName;
            this.TargetPipeName = targetPipeName;
            this.MessageCoder = messageCoder;
            this.MessageTimeoutMilli = messageTimeoutMilli;

            _logger.Info($"Initialized BackgroundPipeClient for target pipe: {targetPipeName}");
        }

        /// <summary>
        /// When already running, the old loop is stopped first and the token source is replaced, so
        /// the new loop does not inherit the old cancellation; Running is set before the task
        /// starts because the loop exits as soon as it reads false.
        /// </summary>
        public void Start()
        {
            lock (_lock)
            {
                if (Running)
                {
                    Stop();
                    MessageListenerTask?.Wait(2000);
                }

                PipeCancelToken?.Dispose();
                PipeCancelToken = new CancellationTokenSource();
                // Captured as a local so the lambda keeps this run's token even if a later Start
                // swaps PipeCancelToken.
                var token = PipeCancelToken.Token;

                Running = true;

                // The token is also given to Task.Run, so a cancellation before the task starts
                // leaves it Canceled without running the body.
                MessageListenerTask = Task.Run(async () =>
                {
                    try
                    {
                        await MonitorMessageQueueAsync(token);
                    }
                    catch (OperationCanceledException)
                    {
                        // Stop's cancellation usually surfaces here from the Task.Delay in the
                        // polling loop, and it is logged at error level.
                        _logger.Error("Message listener task was cancelled.");
                    }
                    catch (Exception ex)
                    {
                        _logger.Error(ex, "Error in listener.");
                    }
                }, token);
            }
        }

        /// <summary>
        /// Running is cleared before cancelling so the loop condition fails even between awaits;
        /// the wait is capped at 2000 ms, after which Stop returns whether or not the task has
        /// finished.
        /// </summary>
        public void Stop()
        {
            lock (_lock)
            {
                if (!Running) return;

                Running = false;
                PipeCancelToken?.Cancel();

                try
                {
                    // Wait throws an AggregateException if the task ended Canceled, for instance
                    // when the token fired before it started; that is logged instead of escaping
                    // Stop.
                    MessageListenerTask?.Wait(2000);
                }
                catch (Exception ex)
                {
                    _logger.Error(ex, "Error waiting for listener to stop.");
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
                // Null or whitespace entries are accepted here but are later consumed by the loop
                // without being sent.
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
                // The whole batch is added under one lock, so the loop cannot dequeue in the
                // middle of it and other callers cannot interleave with it.
                foreach (var req in requests)
                {
                    SendQueue.Enqueue(req);
                }
            }
        }

        /// <summary>
        /// Monitor message queue and send requests to the target pipe.
        /// </summary>
        /// <param name="ct"></param>
        /// <returns></returns>
        private async Task MonitorMessageQueueAsync(CancellationToken ct)
        {
            // keep running until the messagelistener task ends
            while (Running && !ct.IsCancellationRequested)
            {
                // At most one message goes out per cycle, so with five queued messages the fifth
                // is sent only after four 200 ms delays, about 800 ms plus connect time.
                await ProcessQueueAsync(ct);
                // Throws OperationCanceledException when Stop cancels, which ends the loop through
                // the catch in Start.
                await Task.Delay(200, ct);
            }
        }

        private async Task ProcessQueueAsync(CancellationToken ct)
        {
            string message = null;

            // Only the dequeue holds the lock; the slower connect and send run outside it so
            // QueueRequest callers are not blocked.
            lock (SendQueue)
            {
                if (SendQueue.Any())
                {
                    message = SendQueue.Dequeue();
                }
            }

            // Once dequeued, the message is not put back, so a failed connect or send is not
            // retried by this class.
            if (!string.IsNullOrWhiteSpace(message))
            {
                // One connection per message; the using disposes it even if ConnectAsync throws,
                // for example on cancellation.
                using var client = new LeapPipeClient(PipeName, TargetPipeName, MessageCoder);

                // ConnectAsync returns false after its retries run out, and the message is then
                // skipped.
                if (await client.ConnectAsync(MessageTimeoutMilli, ct))
                {
                    await client.SendMessageAsync(message, ct);
                }

                client.Close();
            }
        }

        /// <summary>
        /// IsDisposed makes repeat calls no-ops; Stop runs first so the loop is asked to end before
        /// the token source it watches is disposed.
        /// </summary>
        public void Dispose()
        {
            if (IsDisposed) return;

            Stop();
            PipeCancelToken?.Dispose();
            IsDisposed = true;
        }
    }
}
