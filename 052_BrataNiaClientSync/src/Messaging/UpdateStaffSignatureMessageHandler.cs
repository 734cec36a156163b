/*
 * Handles a staff message by storing the staff member's signature and profile. It parses the staff
 * XML and downloads the signature image when one is named. The image is stored as base64 through
 * the signature repository, and then the full staff record and its list entry are saved through
 * the file staff repository. Null constructor arguments fall back to the SQLite and file
 * repositories and a file service proxy.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    class UpdateStaffSignatureMessageHandler : AbstractMessageHandler
    {
        private readonly IStaffSignatureRepository _dbStaffRepo;
        private readonly IStaffRepository _staffFileRepo;
        IFileService _fileService;
        public UpdateStaffSignatureMessageHandler()
            : this(null, null, null)
        {
        }
        public UpdateStaffSignatureMessageHandler(IStaffSignatureRepository staffDbRepo, IStaffRepository staffFileRepo, IFileService fileService)
            : base(MessageType.Staff)
        {
            _dbStaffRepo = staffDbRepo ?? new SQLiteStaffRepository();
            _staffFileRepo = staffFileRepo ?? new FileStaffRepository();
            // GetFileService runs while _fileService is still null, so it always creates a new
            // proxy in this path.
            _fileService = fileService ?? GetFileService();
        }
        public override void Handle(Message message)
        {
            XElement staff = XElement.Parse(message.MessageXml);

            var staffSignature = StaffSignature.FromStaffXml(staff);
            // Only a non-empty signature name triggers a download. Otherwise
            // Base64EncodedSignature stays as built from the XML.
            if (!string.IsNullOrEmpty(staffSignature.Signature))
            {
                var downloadTask = new StaffSignatureDownloadTask();
                // The image is requested by firm and staff ids under the staffsignature path. For
                // example, a signature named sig.png gives staffsignature/sig.png.
                byte[] image = downloadTask.DownloadStaffsignature(new FileRequest {
                    FirmGuid = message.FirmId,
                    StaffGuid = staffSignature.StaffId,
                    RelativePath = $"staffsignature/{staffSignature.Signature}",
                    CanHandleUrls = false
                });
                // The raw bytes are stored as a base64 string on the signature object.
                staffSignature.Base64EncodedSignature = Convert.ToBase64String(image);
            }
            
            // The signature store is updated before the staff file and list entry, so a failure
            // there stops the later saves.
            _dbStaffRepo.UpdateStaffSignature(staffSignature);

            
            _staffFileRepo.Save(new Model.Staff(staff), true);

            var entry = StaffListEntry.FromStaffXml(staff);

            _staffFileRepo.SaveStaffListEntry(entry);
        }

        /// <summary>
        /// Creates a file service proxy when none exists and replaces one whose WCF channel is
        /// Faulted, because a faulted channel cannot be reused.
        /// </summary>
        IFileService GetFileService()
        {
            if (_fileService == null)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
                return _fileService;
            }

            if (((System.ServiceModel.ICommunicationObject)_fileService).State == System.ServiceModel.CommunicationState.Faulted)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
            }

            return _fileService;
        }
    }
}
