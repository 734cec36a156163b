/*
 * Wraps a trimmed Staff XML element that serves as a staff list entry, keyed by StaffId as a
 * string. FromStaffXml builds that element from a full staff record, copying selected child
 * elements and composing a display Name. The properties then read their values from the stored XML
 * on each access.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class StaffListEntry : KeyedLeapData<string>
    {
        public StaffListEntry(XElement staffEntryXml) : base(staffEntryXml)
        {
        }

        public Guid StaffId => XmlHelper.Get<Guid>(Data, "StaffId");
        public string StaffIdAsString => StaffId.ToString();
        public string UserId => XmlHelper.GetOptional<string>(Data, "UserId");
        public string Name => XmlHelper.GetOptional<string>(Data, "Name");
        public string Initials => XmlHelper.GetOptional<string>(Data, "Initials");
        public int DeleteCode => XmlHelper.GetOptional<int>(Data, "DeleteCode");

        public string Signature => XmlHelper.GetOptional<string>(Data, "StaffSignature");

        public string SignatureHash => XmlHelper.GetOptional<string>(Data, "StaffSignatureHash");

        /// <summary>
        /// The key is the StaffId Guid in its default string form, so two entries with the same
        /// StaffId share a key.
        /// </summary>
        public override string GetKey()
        {
            return StaffIdAsString;
        }

        public static StaffListEntry FromStaffXml(XElement staffXml)
        {
            if (staffXml == null)
            {
                throw new ArgumentNullException("staffXml");
            }

            // LINQ to XML ignores null content, so absent optional elements are simply left out;
            // only DeleteCode gets a default, 0. Elements that already have a parent are copied,
            // which leaves the source record unchanged.
            var staffEntryXml = new XElement("Staff",
                XmlHelper.Find(staffXml, "StaffId"),
                XmlHelper.Find(staffXml, "UserId"),
                new XElement("Name", GetFullName(staffXml)),
                XmlHelper.Find(staffXml, "Initials"),
                XmlHelper.Find(staffXml, "DeleteCode") ?? new XElement("DeleteCode", 0),
                XmlHelper.Find(staffXml, "IsRemoteStaff"),
                XmlHelper.Find(staffXml, "StaffSignature"),
                XmlHelper.Find(staffXml, "StaffSignatureHash")
            );

            return new StaffListEntry(staffEntryXml);
        }

        private static string GetFullName(XElement staffXml)
        {
            var middleName = XmlHelper.GetOptional<string>(staffXml, "MiddleName");
            var first = XmlHelper.Get<string>(staffXml, "FirstName");
            var last = XmlHelper.Get<string>(staffXml, "LastName");
            // FirstName and LastName are read with Get and MiddleName with GetOptional. For
            // example, First, Mid and Last give "First Mid Last", and without a middle name the
            // result is "First Last".
            return first + (middleName == null ? string.Empty : " " + middleName) + " " + last;
        }
    }
}
