/*
 * Parses FirmInfo from an UpdateFirmInfo message's XML and saves it with the flag true via the
 * common data repository, which defaults to a FileCommonLeapDataRepository.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateFirmInfoMessageHandler:AbstractMessageHandler
    {
        private readonly ICommonLeapDataRepository _commonDataRepo;
        public UpdateFirmInfoMessageHandler(ICommonLeapDataRepository commonDataRepository):base(MessageType.UpdateFirmInfo)
        {
            _commonDataRepo = commonDataRepository ?? new FileCommonLeapDataRepository();
        }

        public UpdateFirmInfoMessageHandler()
            : this((ICommonLeapDataRepository) null)
        {
        }

        /// <summary>
        /// There are no null or type checks and no catch here, so parse and save errors reach the
        /// caller.
        /// </summary>
        public override void Handle(Message message)
        {
            var firmInfoXml = XElement.Parse(message.MessageXml);
            var firmInfo = new FirmInfo(firmInfoXml);
            _commonDataRepo.SaveFirmInfo(firmInfo,true);
        }
    }
}
