/*
 * Queues messages from any thread and, once started, drains the queue every second on a timer
 * thread. It serializes each message to JSON and writes it to a local named pipe while the desktop
 * process is running. Enqueue works before Start, and messages wait in the queue until the first
 * tick. Each message gets up to three pipe attempts before it is discarded.
 */
using System;
using System.IO.Pipes;
using System.Security.Principal;
using Microsoft.Win32;
using System.Diagnostics;
using BrataNia.Client.Sync.Model;
using log4net;
using BrataNia.Client.Sync.LeapMessages;
using RenteFen.Client.Common;
using Newtonsoft.Json;
using System.Collections.Concurrent;
using System.Threading;
using System.Timers;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Channel
{
    class NordeDorCommunicator : INordeDorCommunicator
    {
        private readonly ConcurrentQueue<BaseMessage> _queue;

        private readonly IRunningProcess _desktopProcess;

        private readonly ILog _log;

        private readonly System.Timers.Timer _timer;

        private bool _isStarted;

        public NordeDorCommunicator()
        {
            _queue = new ConcurrentQueue<BaseMessage>();
            _log = LogManager.GetLogger("NordeDorCommunicator");
            // AutoReset keeps Elapsed firing every Interval (1000 ms) until Stop; Elapsed runs
            // Send on a thread-pool thread.
            _timer = new System.Timers.Timer { AutoReset = true };
            _timer.Elapsed += Send;
            _timer.Interval = 1000;
            _isStarted = false;
            _desktopProcess = new DesktopProcess();
        }

        public void Enqueue(BaseMessage message)
        {
            _queue.Enqueue(message);
        }

        public void Start()
        {
            _log.Info($"Starting {nameof(NordeDorCommunicator)}...");

            _desktopProcess.ReloadSession();

            // _isStarted is set before the timer starts and cleared by Stop; the finally block in
            // Send reads it to decide whether to restart a timer it halted.
            _isStarted = true;
            _timer.Start();

            _log.Info($"{nameof(NordeDorCommunicator)} started.");
        }

        public void Stop()
        {
            _log.Info($"Stopping {nameof(NordeDorCommunicator)}...");

            _isStarted = false;
            _timer.Stop();

            _log.Info($"{nameof(NordeDorCommunicator)} stopped.");
        }

        private void Send(object sender, ElapsedEventArgs e)
        {
            while (_queue.TryDequeue(out var message))
            {
                var messageString = JsonConvert.SerializeObject(message);

                var retry = 3;
                // retry counts attempts: after three failures a warning is logged, the loop ends
                // and the message is lost, while success sets retry to 0. If IsDesktopRunning is
                // false, the loop body never runs and the dequeued message is dropped.
                while (retry > 0 && _desktopProcess.IsDesktopRunning())
                {
                    try
                    {
                        using (var pipeClient = new NamedPipeClientStream(".", "PIPE2LEAP",
                        PipeDirection.InOut, PipeOptions.None,
                        TokenImpersonationLevel.Impersonation))
                        {
                            // Connect waits up to 1200 ms; a timeout throws and counts as one
                            // failed attempt.
                            pipeClient.Connect(1200);
                            var pipeStream = new StreamString(pipeClient);
                            pipeStream.WriteString(messageString);
                        }

                        retry = 0;
                    }
                    catch (Exception ex)
                    {
                        // The timer is halted during the 500 ms back-off so that no further ticks
                        // are raised while this one sleeps; the finally block restarts it only
                        // while the communicator is started.
                        _timer.Stop();
                        retry--;

                        _log.Debug($"Failed message: {messageString}");

                        if (retry == 0)
                        {
                            _log.Warn("Failed to send message to NordeDor. Discarding the message.", ex);
                        }

                        Thread.Sleep(500);
                    }
                    finally
                    {
                        if (!_timer.Enabled && _isStarted)
                        {
                            _timer.Start();
                        }
                    }
                }
            }
        }
    }
}
