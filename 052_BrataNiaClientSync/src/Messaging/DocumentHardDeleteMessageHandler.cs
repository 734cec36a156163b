/*
 * Hard-deletes a document on the client. The document is first removed from its matter's list.
 * Then, if the document's local XML record exists, every version and attachment file that the
 * record lists is deleted, and the record itself is deleted last. The message XML supplies only
 * the DocumentId and the MatterId.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Messaging
{
    public class DocumentHardDeleteMessageHandler : AbstractMessageHandler
    {

        public DocumentHardDeleteMessageHandler() : base(MessageType.DocumentHardDelete)
        {

        }


        public override void Handle(Message message)
        {
            XElement deletedElement = XElement.Parse(message.MessageXml);
            Guid documentId = XmlHelper.Get<Guid>(deletedElement, "DocumentId");
            Guid matterId = XmlHelper.Get<Guid>(deletedElement, "MatterId");

            var matterDocList = new MatterDocList(matterId);
            // The matter list is updated first, so the document leaves the list even when no local
            // XML record exists and the method returns early.
            matterDocList.RemoveAndFireChangeNotification(documentId);

            var storage = ContextManager.CurrentContext.Storage;
            string documentXmlFile = Path.Combine(storage.DocumentFolder, $"{documentId}.xml");

            if (!File.Exists(documentXmlFile))
            {
                return;
            }

            var documentXml = XmlFile.ExclusiveRead(documentXmlFile);
            var documentType = XmlHelper.Get<string>(documentXml, "Type");

            // Version files are named from DocumentVersionId plus the document Type, and
            // attachments from their GUID plus the extension of their Name. For example, version
            // id v1 with Type docx gives v1.docx, and an attachment named scan.pdf gives its GUID
            // followed by .pdf. ToList fixes the list before any file is deleted.
            var files = XmlHelper.FindMany(documentXml, "/DocumentVersions/DocumentVersion")
                                 .Select(version => XmlHelper.Get<string>(version, "DocumentVersionId") + "." + documentType)
                                   .Concat(XmlHelper.FindMany(documentXml, "/Attachments/Attachment")
                                       .Select(attachment => XmlHelper.Get<string>(attachment, "GUID") + Path.GetExtension(XmlHelper.Get<string>(attachment, "Name"))))
                                       .Select(filename => Path.Combine(storage.ImageAndDocumentsDirectory, filename))
                                       .ToList();

            foreach (string file in files)
            {
                FileHelper.TryDelete(file);
            }

            // The XML record is removed last because it is the only list of the files to delete;
            // removing it earlier would leave files with nothing pointing to them if the run
            // stopped midway.
            FileHelper.TryDelete(documentXmlFile);

        }
    }
}
