/*
 * Lazily created singleton that writes IPC messages as JSON bytes through one IIpcCommunicator,
 * opened in its private constructor. Send logs and swallows every exception, so a failed write
 * never reaches the caller.
 */
using RenteFen.Client.IPC;
using RenteFen.Client.IPC.Message;
using System;
using log4net;

namespace BrataNia.Client.Sync.Channel
{
    public class IpcMessageChannel : IIpcMessageChannel
    {
        private readonly IIpcCommunicator _communicator;

        private readonly ILog _log;

        /// <summary>
        /// Lazy's default mode runs Initialize at most once across threads; if the constructor
        /// throws, that exception is cached and every GetInstance call rethrows it.
        /// </summary>
        private static readonly Lazy<IpcMessageChannel> _channel =
                            new Lazy<IpcMessageChannel>(Initialize);
        public static IpcMessageChannel GetInstance()
        {
            return _channel.Value;
        }

        private IpcMessageChannel()
        {
            _communicator = IpcCommunicatorFactory.Create("Global\\ElvoBexIPC", 8192L, 4096, 0);

            _log = LogManager.GetLogger("IpcMessageChanel");
        }

        private static IpcMessageChannel Initialize()
        {
            return new IpcMessageChannel();
        }

        public void Send(IpcMessage message)
        {

            try
            {
                _log.Info($"send message to front view.");
                _communicator.Write(message.ToJsonBytes());


            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }
    }
}
