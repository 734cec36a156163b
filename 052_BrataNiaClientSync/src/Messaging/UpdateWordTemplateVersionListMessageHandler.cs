/*
 * Handles UpdateWordTemplateVersionList messages by parsing the message XML and saving it as the
 * version list through the word template repository, which defaults to the file-based one.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    internal class UpdateWordTemplateVersionListMessageHandler : AbstractMessageHandler
    {
        private readonly IWordTemplateRepository _repo;

        // just to let ninject to resolve dependency;	
        public UpdateWordTemplateVersionListMessageHandler()
            : this(null)
        { }

        public UpdateWordTemplateVersionListMessageHandler(IWordTemplateRepository repo)
            : base(MessageType.UpdateWordTemplateVersionList)
        {
            _repo = repo ?? new FileWordTemplateRepository();
        }

        public override void Handle(Message message)
        {
            // XML that fails to parse throws an XmlException to the caller before anything is
            // saved.
            XElement templateXml = XElement.Parse(message.MessageXml);
            _repo.SaveVersionListXml(templateXml, true);
        }
    }
}
