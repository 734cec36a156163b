/*
 * Represents one person in the person list, keyed by its guid attribute. FromPerson builds an
 * entry from a full Person record: it copies selected child elements, derives a phone number and a
 * complete name, and takes the guid and version from the Person's Version element. AddCard then
 * records linked card ids under Cards without duplicates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PersonListEntry : KeyedLeapData<string>
    {
        public PersonListEntry(XElement entryXml)
            : base(entryXml)
        { }

        #region Properties

        public override string GetKey()
        {
            return PersonGuidAsString;
        }

        /// <summary>
        /// Parsed from the guid attribute, so the key given by GetKey is the standard Guid text
        /// form.
        /// </summary>
        public Guid PersonGuid => XmlHelper.GetAttr<Guid>(Data, "guid");

        public string PersonGuidAsString => PersonGuid.ToString();

        public string Salutation => XmlHelper.GetOptional<string>(Data, "Salutation");

        public string FirstName => XmlHelper.GetOptional<string>(Data, "FirstName");

        public string MiddleName => XmlHelper.GetOptional<string>(Data, "MiddleName");

        public string LastName => XmlHelper.GetOptional<string>(Data, "LastName");

        public int DeleteCode => XmlHelper.GetOptional<int>(Data, "DeleteCode");

        public int Version
        {
            // Held in the ver attribute. FromPerson writes it from the long BaseVersion, so
            // reading it here needs a value that fits in an int.
            get => XmlHelper.GetAttr<int>(Data, "ver");
            set => XmlHelper.SetAttr(Data, "ver", value);
        }

        public int PersonId
        {
            get => XmlHelper.Get<int>(Data, "PersonId");
            set => XmlHelper.Set(Data, "PersonId", value);
        }

        #endregion

        #region Public Members

        public PersonListEntry AddCard(Guid cardGuid)
        {
            // When no Cards element exists, one is created with this id as its first child.
            var cards = XmlHelper.Find(Data, "Cards");
            if (cards == null)
            {
                cards = new XElement(XName.Get("Cards"), new XElement(XName.Get("RecordId"), cardGuid));
                Data.Add(cards);
                return this;
            }
            // Otherwise the id is appended only if no RecordId with the same text exists, so
            // calling AddCard twice with one guid leaves a single entry.
            if (XmlHelper.Find(cards, $"RecordId[.='{cardGuid}']") == null)
                cards.Add(new XElement(XName.Get("RecordId"), cardGuid));
            // Returning the entry lets calls be chained.
            return this;
        }

        #endregion

        public static PersonListEntry FromPerson(Person person)
        {
            Arguments.EnsureNotNull(person, nameof(person));

            // These are the Person's own elements. LINQ to XML copies an element that already has
            // a parent when it is added below, and null content for a missing element is ignored.
            var personId = XmlHelper.Find(person.Data, "PersonId");
            var salutation = XmlHelper.Find(person.Data, "Salutation");
            var firstName = XmlHelper.Find(person.Data, "FirstName");
            var middleName = XmlHelper.Find(person.Data, "MiddleName");
            var lastName = XmlHelper.Find(person.Data, "LastName");
            // Takes the value of the phone entry whose Type is Phone, or an empty string, so
            // PhoneNumber is always written.
            var phone = person.Data.GetOptional<string>("PhoneNumbers/PhoneNumber[Type=\"Phone\"]/Value") ?? string.Empty;

            // Empty or missing parts are dropped before joining. Salutation Dr and LastName Lee
            // with the others missing give the CompleteName "Dr Lee".
            var nameComponents = new List<string>
            {
                person.Data.GetOptional<string>("Salutation"),
                person.Data.GetOptional<string>("FirstName"),
                person.Data.GetOptional<string>("MiddleName"),
                person.Data.GetOptional<string>("LastName")
            }.Where(s => !string.IsNullOrEmpty(s));

            var name = string.Join(" ", nameComponents);

            var fileTypes = XmlHelper.Find(person.Data, "FileTypes");
            var deleteCode = XmlHelper.Find(person.Data, "DeleteCode");
            var cards = XmlHelper.Find(person.Data, "Cards");

            return new PersonListEntry(
                new XElement("Person",
                    new XAttribute("guid", person.Data.Get<Guid>("Version/RecordId")),
                    new XAttribute("ver", person.Data.Get<long>("Version/BaseVersion")),
                    personId,
                    salutation,
                    firstName,
                    middleName,
                    lastName,
                    new XElement("PhoneNumber", phone),
                    new XElement("CompleteName", name),
                    fileTypes,
                    cards,
                    deleteCode
                )
            );
        }
    }
}
