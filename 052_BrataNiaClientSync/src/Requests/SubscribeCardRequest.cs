/*
 * A request that carries the id of a card to subscribe to. ReadOtherInfo parses CardId from a
 * CardId child element, and AttachOtherInfoXml writes it back under the same name.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class SubscribeCardRequest : Request
    {
        protected override void ReadOtherInfo(XElement requestXml)
        {
            CardId = XmlHelper.Get<Guid>(requestXml, "CardId");
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            requestXml.Add(new XElement("CardId", CardId));
        }

        /// <summary>
        /// Gets the card id.
        /// </summary>
        /// <value>The card id.</value>
        public Guid CardId { get; private set; }
        /// <summary>
        /// These pass straight through to the header, so they add no XML of their own.
        /// </summary>
        public Guid UserId
        {
            get { return Header.UserId; }
        }
        public Guid FirmId
        {
            get { return Header.FirmId; }
        }

        /// <summary>
        /// Gets the instance id.
        /// </summary>
        /// <value>The instance id.</value>
        public Guid InstanceId
        {
            get { return Header.InstanceId; }
        }
    }
}
