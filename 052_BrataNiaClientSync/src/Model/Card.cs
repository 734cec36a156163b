/*
 * Wraps one card record keyed by its Version/RecordId Guid, yields the RecordId Guid of each
 * person under Persons, and lets a person list element be appended.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using BrataNia.Common.Xml;
using System;

namespace BrataNia.Client.Sync.Model
{
    public class Card : UserData<Guid>
    {
        public Card(XElement cardXml) : base(cardXml) { }

        public IEnumerable<Guid> CardPersonIdList => Data.FindMany("Persons/Person").Select(p => p.Get<Guid>("RecordId"));

        public void MergePersonList(XElement personListXml)
        {
            // Appends the element as a further child; existing person data stays in place.
            Data.Add(personListXml);
        }

        public Guid CardGuid => Data.Get<Guid>("Version/RecordId");

        public override Guid GetKey() => CardGuid;
                
        public string FileName { get; set; }
    }
}
