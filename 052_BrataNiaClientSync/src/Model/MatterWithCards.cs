/*
 * Pairs a matter with its cards and converts a card list into the Cards element used in a matter's
 * list entry. ToCardsForMatterListEntry walks each Card child of the stored XML. It skips cards
 * without a RecordId and rebuilds the rest with a fixed set of children.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;
using XmlHelper = BrataNia.Common.Xml.XmlHelper;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Plain holder with no checks, so either property may be null.
    /// </summary>
    public class MatterWithCards
    {
        public Matter Matter { get; set; }
        public MatterCardList Cards { get; set; }
    }

    public class MatterCardList
    {
        private readonly XElement _matterCardListXml;

        public MatterCardList(XElement matterCardListXml)
        {
            _matterCardListXml = matterCardListXml;
        }

        public XElement ToCardsForMatterListEntry()
        {
            var cards = new XElement(XName.Get("Cards"));
            foreach (var onlineCard in _matterCardListXml.FindMany("Card"))
            {
                var recordid = onlineCard.Get<Guid?>("RecordId");

                // A card without a RecordId is dropped rather than copied with an empty id.
                if (!recordid.HasValue)
                    continue;

                // Takes the table id from Table_TableId when present, otherwise from TableId.
                var tableid = onlineCard.GetOptional<string>("Table_TableId") ?? onlineCard.GetOptional<string>("TableId");
                var description = onlineCard.GetOptional<string>("Table/Description");

                // Missing optional values produce empty elements. Table gets a Description child
                // only when one was found, so a card without one yields an empty Table element.
                var c = new XElement(XName.Get("Card"),
                                     new XElement(XName.Get("TableId"), tableid),
                                     new XElement(XName.Get("RecordId"), recordid.Value),
                                     new XElement(XName.Get("MatterCardId"), onlineCard.GetOptional<string>("MatterCardId")),
                                     new XElement(XName.Get("DisplaySequence"), onlineCard.GetOptional<string>("DisplaySequence")),
                                     new XElement(XName.Get("Order"), onlineCard.GetOptional<string>("Order")),
                                     new XElement(XName.Get("Table"), description != null ? new XElement(XName.Get("Description"), description) : null));

                cards.Add(c);
            }
            return cards;
        }
    }
}
