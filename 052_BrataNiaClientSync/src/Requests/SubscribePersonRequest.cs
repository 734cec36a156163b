/*
 * A request carrying a PersonId, which is read from and written back to a PersonId child element
 * of the request XML.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class SubscribePersonRequest : Request
    {
        protected override void ReadOtherInfo(XElement requestXml)
        {
            PersonId = XmlHelper.Get<Guid>(requestXml, "PersonId");
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            requestXml.Add(new XElement("PersonId", PersonId));
        }

        public Guid PersonId { get; private set; }    
    }
}
