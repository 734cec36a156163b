/*
 * Carries a search id and its source and target matter ids. Each is written as a child element and
 * read back under the same name.
 */
using BrataNia.Common.Xml;
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Requests
{
    public class MoveSearchToMatterRequest : Request
    {

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            requestXml.Add(new XElement("ToMatterId", ToMatterId));
            requestXml.Add(new XElement("FromMatterId", FromMatterId));
            requestXml.Add(new XElement("SearchId", SearchId));
        }

        protected override void ReadOtherInfo(XElement requestXml)
        {

            // All three elements are required reads via XmlHelper.Get, unlike the GetOptional
            // reads used for some ReconfigRequest fields.
            ToMatterId = XmlHelper.Get<Guid>(requestXml, "ToMatterId");
            FromMatterId = XmlHelper.Get<Guid>(requestXml, "FromMatterId");
            SearchId = XmlHelper.Get<Guid>(requestXml, "SearchId");
        }

        public Guid ToMatterId { get; set; }
        public Guid FromMatterId { get; set; }
        public Guid SearchId { get; set; }
    }
}
