/*
 * Handles UpdateStaffInfo messages by parsing the message XML into a Staff record and saving it,
 * then saving a staff list entry built from the same XML.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    internal class UpdateStaffInfoMessageHandler : AbstractMessageHandler
    {
        private readonly IStaffRepository _staffRepo;

        // just to let ninject to resolve dependency;	
        public UpdateStaffInfoMessageHandler()
            : this(null)
        { }

        public UpdateStaffInfoMessageHandler(IStaffRepository staffRepo)
            : base(MessageType.UpdateStaffInfo)
        {
            _staffRepo = staffRepo ?? new FileStaffRepository();
        }

        public override void Handle(Message message)
        {
            // Parse and save errors are not caught here and reach the caller; if the first save
            // throws, the list entry is not saved.
            XElement staffXml = XElement.Parse(message.MessageXml);
            _staffRepo.Save(new Staff(staffXml), true);

            StaffListEntry entry = StaffListEntry.FromStaffXml(staffXml);
            _staffRepo.SaveStaffListEntry(entry);
        }
    }
}
