/*
 * Connects the host to the RenraRia side over two named pipes. Outgoing text is queued on a
 * background pipe client with a fixed pipe name. Incoming text arrives through a pipe server whose
 * name includes the host's pipe affix. Both endpoints are built in the constructor and start work
 * only when Start is called.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.PipeCommunication;
using ElriZa.Services.DI;
using ElriZa.Services.RenraRia.Clients;
using ElriZa.Services.RenraRia.Helpers;
using ElriZa.Services.RenraRia.PipeCommunications;
using ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder;
using ElriZa.Services.Logging;
using System;
using System.IO.Pipes;

namespace ElriZa.Services.RenraRia
{
    public class RenraRiaCommunicationService : ILeapCommunicationService
    {
        /// <summary>
        /// Sixty seconds in milliseconds (60000), handed to the outgoing client as its timeout.
        /// </summary>
        private static readonly int DefaultTimeOut = (int)TimeSpan.FromSeconds(60).TotalMilliseconds;
        private const string AUTO2DESIGNPipeName = "AUTO2DESIGN";
        private const string DESIGN2AUTOPipeNamePrefix = "DESIGN2";

        private readonly ILogger _logger;
        private readonly BackgroundPipeClient AUTO2DESIGNClient;

        private readonly LeapPipeServer DESIGN2AUTOServer;

        public RenraRiaCommunicationService(IHostApplicationOptions hostApplicationOptions)
        {
            _logger = LoggerFactory.Create<RenraRiaCommunicationService>();

            AUTO2DESIGNClient = new BackgroundPipeClient(
                PipeNameHelper.BuildFullPipeName(AUTO2DESIGNPipeName),
                new LeapPipeMessageCoder(),
                DefaultTimeOut);

            // The server name is the prefix plus the host-supplied affix, so affix "A" gives
            // "DESIGN2A" before BuildFullPipeName is applied. Hosts with different affixes
            // therefore listen on separate pipes.
            DESIGN2AUTOServer = new LeapPipeServer(PipeNameHelper.BuildFullPipeName(DESIGN2AUTOPipeNamePrefix + hostApplicationOptions.PipeNameAffix), new LeapPipeMessageCoder());
        }

        public CommunicationServiceType CommunicationServiceType => CommunicationServiceType.RenraRia;

        /// <summary>
        /// Handlers are attached directly to the server's event, so the server raises them, not
        /// this class.
        /// </summary>
        public event EventHandler<string> MessageReceived
        {
            add => DESIGN2AUTOServer.MessageReceived += value;
            remove => DESIGN2AUTOServer.MessageReceived -= value;
        }

        public void Start()
        {
            _logger.Debug("Starting");
            AUTO2DESIGNClient.Start();
            DESIGN2AUTOServer.Start();
        }

        public void SendMessage(string message)
        {
            // This only queues the message; the background client does the sending.
            AUTO2DESIGNClient.QueueRequest(message);
        }


    }
}
