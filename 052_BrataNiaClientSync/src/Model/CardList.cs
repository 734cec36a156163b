/*
 * Models a card index. CardList wraps a root of Card entries, finds and replaces them by their
 * guid attribute, and writes itself to a file with a timestamp attribute. CardListEntry is one
 * compact Card element, built from a full card record by FromCardXml, with chainable setters and
 * readers for its fields. The nested PersonList and PersonListEntry turn an entry's Persons
 * element into entries keyed by card id and person id together, and PersonListEntryKey gives those
 * keys value equality.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using System;
using System.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Model
{
    public class CardList : UserData
    {
        public CardList(XElement cardsXml) : base(cardsXml) { }

        /// <summary>
        /// Builds a new list of wrappers on every read, so each access walks the XML again.
        /// </summary>
        public List<CardListEntry> CardListEntries => Data.FindMany("Card").Select(record => new CardListEntry(record)).ToList();

        public void SetLastBuildDate(DateTime lastBuildDate)
        {
            // The "u" pattern writes the date as yyyy-MM-dd HH:mm:ssZ.
            Data.AddOrUpdateAttr("LastBuildDate", lastBuildDate.ToString("u"));
        }

        public CardListEntry Find(Guid cardGuid)
        {
            // Guid.ToString() gives the lowercase hyphenated form, the same text XAttribute writes
            // in FromCardXml, so entries built there are found. Returns null when no entry
            // matches.
            var cardElem = Data.Find($"Card[@guid='{cardGuid}']");
            if (cardElem == null) return null;
            return new CardListEntry(cardElem);
        }

        public void Flush(string cardListFile)
        {
            // Unlike Save, Flush rejects a blank path and leaves LastBuildDate unchanged.
            if (string.IsNullOrWhiteSpace(cardListFile))
            {
                throw new ArgumentException("cardListFile can not be null or empty.");
            }
            Data.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, cardListFile);
        }

        public void AddOrReplace(CardListEntry entry)
        {
            // Removing any entry with the same guid before appending keeps one Card per guid. A
            // replaced entry moves to the end of the list.
            var existingEntry = Data.Find($"Card[@guid=\"{entry.CardGuid}\"]");
            existingEntry?.Remove();
            Data.Add(entry.Data);
        }

        public void Save(string file)
        {
            // Save resets LastBuildDate to the current local time before it sets the timestamp and
            // writes the file. The save result is not returned.
            Data.SetAttr("LastBuildDate", DateTime.Now.ToString("u"));
            Data.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, file);
        }
    }

    public class CardListEntry : KeyedLeapData<string>
    {
        public CardListEntry(XElement entryXml) : base(entryXml) { }

        public string CardGuidAsString => CardGuid.ToString();
        public string CompanyName => Data.GetOptional<string>("CompanyName");
        public string TradingName => Data.GetOptional<string>("TradingName");
        public bool IsSupplier => Data.GetOptional<bool>("IsSupplier");
        public string PreviousShortName => Data.GetOptional<string>("PreviousShortName");
        public string PropertySuburb => Data.GetOptional<string>("PropertySuburb");
        public string InstanceGuid => Data.GetOptional<string>("InstanceGuid");
        public long? CardNumber => Data.GetOptional<long?>("CardNumber");
        /// <summary>
        /// With no Persons child, an empty Persons element is used, so the result is an empty list
        /// and nothing fails.
        /// </summary>
        public List<PersonListEntry> PersonListEntries => new PersonList(CardGuidAsString, Data.Element("Persons") ?? new XElement("Persons")).PersonListEntries;
        public Guid CardGuid => Data.GetAttr<Guid>("guid");
        
        /// <summary>
        /// Each setter writes through Data.Set and returns this, so calls chain, for example
        /// entry.SetDeleteCode(0).SetCardType(type).
        /// </summary>
        public CardListEntry SetDeleteCode(int deleteCode)
        {
            Data.Set("DeleteCode", deleteCode);
            return this;
        }

        public int DeleteCode => Data.Get<int>("DeleteCode");

        public CardListEntry SetCardType(string cardType)
        {
            Data.Set("Type", cardType);
            return this;
        }

        public string Type => Data.Get<string>("Type");

        public string ShortName => Data.GetOptional<string>("ShortName");

        public CardListEntry SetShortName(string shortName)
        {
            Data.Set("ShortName", shortName);
            return this;
        }

        public string FullName => Data.GetOptional<string>("FullName");

        public CardListEntry SetFullName(string fullName)
        {
            Data.Set("FullName", fullName);
            return this;
        }

        public int Version => Data.GetAttr<int>("ver");

        public override string GetKey()
        {
            return CardGuidAsString;
        }

        /// <summary>
        /// Builds a compact entry from a full card record, taking the guid and ver attributes from
        /// Version/RecordId and Version/BaseVersion and then copying selected children. A child
        /// that Find does not locate comes back null, and XContainer.Add ignores null, so absent
        /// fields are left out.
        /// </summary>
        public static CardListEntry FromCardXml(XElement cardXml)
        {
            if (cardXml == null) throw new ArgumentNullException(nameof(cardXml));
            var cardGuid = cardXml.Get<Guid>("Version/RecordId");
            var cardVer = cardXml.Get<long>("Version/BaseVersion");

            // elements
            XElement cardElem = new XElement("Card",
                new XAttribute("guid", cardGuid),
                new XAttribute("ver", cardVer)
            );

            // copy DeleteCode
            cardElem.Add(cardXml.Find("DeleteCode"));

            // copy Type
            cardElem.Add(cardXml.Find("Type"));

            // copy IsSupplier
            cardElem.Add(cardXml.Find("IsSupplier"));

            // copy card number if available
            cardElem.Add(cardXml.Find("CardNumber"));

            // copy suburb if available
            var streetAddress = cardXml.Find("Addresses/Address[Type='Street']");
            // PropertySuburb is written only when a Street address exists. A missing or null
            // Suburb then becomes an empty string.
            if (streetAddress != null)
            {
                cardElem.SetElementValue("PropertySuburb",
                    streetAddress.Find("Suburb") != null ? streetAddress.GetOptional<string>("Suburb") ?? string.Empty : string.Empty);
            }

            // copy short and full name
            cardElem.SetElementValue("ShortName", 
                cardXml.Find("ShortName") != null ? cardXml.GetOptional<string>("ShortName") : string.Empty);
            // As with ShortName above, FullName falls back to an empty string when the source
            // lacks the element.
            cardElem.SetElementValue("FullName", 
                cardXml.Find("FullName") != null ? cardXml.GetOptional<string>("FullName") : string.Empty);

            // copy defined tables
            var definedTablesElem = new XElement("Tables");
            cardElem.Add(definedTablesElem);
            // Each DefinableTableId value becomes a TableId element under Tables. A card with no
            // tables keeps an empty Tables element.
            foreach (var tidElem in cardXml.FindMany("DefinableTables/DefinableTable/DefinableTableId").Select(tid => new XElement("TableId") { Value = tid.Value }))
            {
                definedTablesElem.Add(tidElem);
            }

            // copy person id list
            cardElem.Add(cardXml.Find("Persons"));

            return new CardListEntry(cardElem);
        }

        /// <summary>
        /// Reads the RecordId children of a Persons element and tags each entry with the card id
        /// passed in.
        /// </summary>
        public class PersonList : UserData
        {
            public PersonList(string cardId, XElement personListXml) : base(personListXml)
            {
                CardId = cardId;
            }

            public string CardId { get; }

            public List<PersonListEntry> PersonListEntries => Data.FindMany("RecordId").Select(record => new PersonListEntry(CardId, record)).ToList();
        }

        /// <summary>
        /// The key combines card id and person id, so the same person under two cards gives two
        /// distinct keys.
        /// </summary>
        public class PersonListEntryKey
        {
            public string CardId { get; }
            public string PersonId { get; }

            public PersonListEntryKey(string cardId, string personId)
            {
                CardId = cardId;
                PersonId = personId;
            }

            public override bool Equals(object obj)
            {
                if (obj == null) return false;
                // Comparing exact types means an instance of a subclass never equals a base key.
                if (GetType() != obj.GetType()) return false;
                var other = (PersonListEntryKey)obj;
                return CardId == other.CardId && PersonId == other.PersonId;
            }

            public override int GetHashCode()
            {
                // Tuple hashing combines both ids and accepts nulls, so two keys that Equals calls
                // equal always hash the same.
                return Tuple.Create(CardId, PersonId).GetHashCode();
            }
        }

        public class PersonListEntry : KeyedLeapData<PersonListEntryKey>
        {
            public string CardId { get; }
            /// <summary>
            /// The person id is the element's own text value.
            /// </summary>
            public string PersonId => Data.Value;

            public PersonListEntry(string cardId, XElement entryXml) : base(entryXml)
            {
                CardId = cardId;
            }

            public override PersonListEntryKey GetKey()
            {
                return new PersonListEntryKey(CardId, PersonId);
            }
        }
    }
}
