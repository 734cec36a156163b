/*
 * Wraps matter XML keyed by Version/RecordId and lets a card list be merged into it.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Matter : UserData<Guid>
    {
        public Matter(XElement matterXml) : base(matterXml)
        {
        }

        public string FileName { get; set; }

        public override Guid GetKey()
        {
            return Data.Get<Guid>("Version/RecordId");

        }


        /// <summary>
        /// MatterGuid reads the same path as GetKey, so both return the same value.
        /// </summary>
        public Guid MatterGuid
        {
            get { return Data.Get<Guid>("Version/RecordId"); }
        }

        public Guid? InstanceGuid
        {
            get { return Data.GetOptional<Guid?>("Version/InstanceGuid"); }
        }

        /// <summary>
        /// Strips the ModifiedUserId and InstanceGuid attributes from the card list before
        /// appending it, so the merged copy carries neither. The caller's element is changed in
        /// place and then added as the last child of Data.
        /// </summary>
        public void MergeCardListXml(XElement cardListXml)
        {
            var modifiedAttribute = cardListXml.Attribute("ModifiedUserId");
            if (modifiedAttribute != null)
            {
                modifiedAttribute.Remove();
            }

            var cardListXmlInstanceGuid = cardListXml.Attribute("InstanceGuid");

            if (cardListXmlInstanceGuid != null)
            {
                cardListXmlInstanceGuid.Remove();
            }

            Data.Add(cardListXml);
        }
    }
}
