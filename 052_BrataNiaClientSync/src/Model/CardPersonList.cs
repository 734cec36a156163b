/*
 * Wraps a card's person list element together with the Guid of the card it belongs to. Select is
 * deferred, so each enumeration of GetPersonIdList reads the Person RecordIds again.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class CardPersonList : UserData
    {
        public CardPersonList(Guid cardGuid, XElement cardPersonXml) : base(cardPersonXml)
        {
            CardGuid = cardGuid;
        }

        public Guid CardGuid { get; private set; }

        public IEnumerable<Guid> GetPersonIdList() => Data.FindMany("Person").Select(p => p.Get<Guid>("RecordId"));
    }
}
