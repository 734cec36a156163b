/*
 * Reads the fields of one precedent entry through GetOptional. It also carries the profile id
 * handed in by its owning list, since the record itself does not hold it.
 */
using System.Diagnostics.CodeAnalysis;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentListEntry : KeyedLeapData<string>
    {
        public string PrecedentId => XmlHelper.GetOptional<string>(Data, "PrecedentId");
        public string Class => XmlHelper.GetOptional<string>(Data, "Class");
        public int? DeleteCode => XmlHelper.GetOptional<int?>(Data, "DeleteCode");
        public string Code => XmlHelper.GetOptional<string>(Data, "Code");
        public string Name => XmlHelper.GetOptional<string>(Data, "Name");
        public string ParentPrecedentId => XmlHelper.GetOptional<string>(Data, "Parent_PrecedentId");
        public string MatterTypeMatterTypeId => XmlHelper.GetOptional<string>(Data, "MatterType_MatterTypeId");
        public string ShortcutPrecedentId => XmlHelper.GetOptional<string>(Data, "Shortcut_PrecedentId");
        public string Type => XmlHelper.GetOptional<string>(Data, "Type");
        public string FormNumber => XmlHelper.GetOptional<string>(Data, "FormNumber");
        public int? SortOrder => XmlHelper.GetOptional<int?>(Data, "SortOrder");
        public int? Locked => XmlHelper.GetOptional<int?>(Data, "Locked");
        /// <summary>
        /// Read from the child element named URL.
        /// </summary>
        public string Url => XmlHelper.GetOptional<string>(Data, "URL");
        public string Notification => XmlHelper.GetOptional<string>(Data, "Notification");

        //Not specified in Binding so assigned in constructor:-
        public string ProfileId { get; }

        /// <summary>
        /// ProfileId is fixed at construction, and PrecedentList passes its own ProfileId here.
        /// </summary>
        public PrecedentListEntry(XElement entryXml, string profileId)
            : base(entryXml)
        {
            ProfileId = profileId;
        }

        /// <summary>
        /// GetKey reads PrecedentId with Get, the required form, while the PrecedentId property
        /// uses GetOptional.
        /// </summary>
        public override string GetKey() { return XmlHelper.Get<string>(Data, "PrecedentId"); }

    }
}
