/*
 * Connects to the desktop application over two named pipes. A background client on the PIPE2LEAP
 * pipe carries outgoing messages, and a server on a LEAP2 pipe with the host's affix appended
 * delivers incoming ones. Start must be called before either side runs. SendMessage only queues a
 * request on the client, and MessageReceived subscriptions go straight to the server's event.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.PipeCommunication;
using ElriZa.Services.DI;
using ElriZa.Services.RenraRia.Clients;
using ElriZa.Services.RenraRia.Helpers;
using ElriZa.Services.RenraRia.PipeCommunications;
using ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder;
using System;

namespace ElriZa.Services.PipeCommunication
{
    public class LeapCommunicationService : ILeapCommunicationService
    {
        private const string Auto2Desktop = "PIPE2LEAP";

        private const string Desktop2AutoPrefix = "LEAP2";

        /// <summary>
        /// 60 seconds in milliseconds, 60000, passed to the client as its timeout.
        /// </summary>
        private static readonly int DefaultTimeOut = (int)TimeSpan.FromSeconds(60.0).TotalMilliseconds;

        private readonly Logging.ILogger _logger;

        private readonly BackgroundPipeClient Auto2DesktopClient;

        private readonly LeapPipeServer Desktop2AutoServer;

        public CommunicationServiceType CommunicationServiceType => CommunicationServiceType.Default;

        public LeapCommunicationService(IHostApplicationOptions hostApplicationOptions)
        {
            _logger = Logging.LoggerFactory.Create<LeapCommunicationService>();
            Auto2DesktopClient = new BackgroundPipeClient(PipeNameHelper.BuildFullPipeName("PIPE2LEAP"), new LeapPipeMessageCoder(), DefaultTimeOut);
            Desktop2AutoServer = new LeapPipeServer(PipeNameHelper.BuildFullPipeName("LEAP2" + hostApplicationOptions.PipeNameAffix), new LeapPipeMessageCoder());
        }

        public void Start()
        {
            try
            {
                Auto2DesktopClient.Start();
                Desktop2AutoServer.Start();
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void SendMessage(string message)
        {
            Auto2DesktopClient.QueueRequest(message);
        }

        public event EventHandler<string> MessageReceived
        {
            add
            {
                Desktop2AutoServer.MessageReceived += value;
            }
            remove
            {
                Desktop2AutoServer.MessageReceived -= value;
            }
        }
    }
}
