/*
 * Wraps one matter-type XML record, keyed by its MatterTypeId text, and turns it into a list
 * entry. CreateListEntry copies a fixed set of child values into a new MatterType element and
 * wraps the result in a MatterTypeListEntry, which MatterTypeList can then add or replace by id.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterType : KeyedLeapData<string>
    {
        public MatterType(XElement matterTypeXml)
            : base(matterTypeXml)
        {
        }

        public override string GetKey()
        {
            return XmlHelper.Get<string>(Data, "MatterTypeId");
        }

        public string MatterTypeId => GetKey();

        public MatterTypeListEntry CreateListEntry()
        {
            // Accepts either a State or a States element and prefers State. The element found is
            // copied whole with its own name and children.
            var state = XmlHelper.Find(Data, "State") ?? XmlHelper.Find(Data, "States");
            // With neither element present no entry can be built, so a FormatException naming the
            // record's id is thrown before anything is created.
            if (state == null)
                throw new FormatException("Missing 'State' or 'States' element in MatterType " + XmlHelper.Get<string>(Data, "MatterTypeId"));
            // Each listed child is always written, even when its value is absent. ParentId and
            // Shortcut fall back to the text 0 when GetOptional gives null, so a record without
            // ParentId yields a ParentId element holding 0.
            return new MatterTypeListEntry(
                new XElement("MatterType",
                             new XElement("MatterTypeId", XmlHelper.Get<string>(Data, "MatterTypeId")),
                             new XElement("OSUnique", XmlHelper.GetOptional<int>(Data, "OSUnique")),
                             new XElement("ParentId", XmlHelper.GetOptional<string>(Data, "ParentId") ?? "0"),
                             new XElement("MatterCategory_MatterCategoryId", XmlHelper.Get<string>(Data, "MatterCategory_MatterCategoryId")),
                             new XElement("Name", XmlHelper.GetOptional<string>(Data, "Name")),
                             new XElement("Aliases", XmlHelper.GetOptional<string>(Data, "Aliases")),
                             new XElement("DefaultPrecedentProfile", XmlHelper.GetOptional<string>(Data, "DefaultPrecedentProfile")),
                             new XElement(state),
                             new XElement("DeleteCode", XmlHelper.GetOptional<int>(Data, "DeleteCode")),
                             new XElement("Shortcut", XmlHelper.GetOptional<string>(Data, "Shortcut") ?? "0"),
                             new XElement("Application", XmlHelper.GetOptional<string>(Data, "Application"))
                    ));
        }
    }
}
