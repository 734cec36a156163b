/*
 * On parse, reads the RemoteFileUrl and LocalFile elements into RemoteFileUri and LocalFileUri.
 * Serialization writes them back under the same element names, so the request round-trips through
 * XML despite the differing property names.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetFileRequest
        : BrataNia.Client.Sync.Requests.Request
    {
        protected override void ReadOtherInfo(System.Xml.Linq.XElement requestXml)
        {
            this.RemoteFileUri = XmlHelper.Get<string>(requestXml, "RemoteFileUrl");
            this.LocalFileUri = XmlHelper.Get<string>(requestXml, "LocalFile");
        }

        protected override void AttachOtherInfoXml(System.Xml.Linq.XElement requestXml)
        {
            requestXml.Add(new XElement("RemoteFileUrl", this.RemoteFileUri));
            requestXml.Add(new XElement("LocalFile", this.LocalFileUri));
        }

        public string RemoteFileUri { get; private set; }
        public string LocalFileUri { get; private set; }
    }
}
