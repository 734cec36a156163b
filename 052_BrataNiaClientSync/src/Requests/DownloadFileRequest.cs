/*
 * Download request whose item type is a file extension, with an optional Entity element that is
 * read on parse and written back only when set. RequestedFileNames appends the extension to each
 * item id and adds a dot if it is missing: id "a1" with type "pdf" or ".pdf" gives "a1.pdf".
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class DownloadFileRequest
        : Request
    {
        public string FileExtension { get { return this.RequestItems.ItemType; } }
        public string EntityName { get; private set; }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            if (this.EntityName != null)
            {
                requestXml.Add(new XElement("Entity", this.EntityName));
            }
        }

        protected override void ReadOtherInfo(XElement requestXml)
        {
            this.EntityName = XmlHelper.GetOptional<string>(requestXml, "Entity");
        }

        public IEnumerable<string> RequestedFileNames
        {
            get
            {
                return from i in RequestItems.ItemKeyList
                       select i.GetId<string>() + (FileExtension.StartsWith(".") ? FileExtension : "." + FileExtension);
            }
        }
    }
}
