/*
 * Read-only view over one MatterType element in the shape built by MatterType.CreateListEntry,
 * keyed by MatterTypeId. Every property rereads Data on each access, so it reflects later edits to
 * the element.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterTypeListEntry : KeyedLeapData<string>
    {
        public MatterTypeListEntry(XElement entryXml)
            : base(entryXml)
        {
        }
        public override string GetKey()
        {
            return MatterTypeId;
        }

        #region Properties

        /// <summary>
        /// ParentId, Name, DefaultPrecedentProfile, DeleteCode and MatterTypeId use Get rather than
        /// GetOptional, and CreateListEntry always writes these children.
        /// </summary>
        public string ParentId => XmlHelper.Get<string>(Data, "ParentId");

        public string Name => XmlHelper.Get<string>(Data, "Name");

        public string DefaultPrecedentProfile => XmlHelper.Get<string>(Data, "DefaultPrecedentProfile");

        public string State => XmlHelper.Get<string>(Data, "State");

        /// <summary>
        /// Parsed as an int from the DeleteCode element's text.
        /// </summary>
        public int DeleteCode => XmlHelper.Get<int>(Data, "DeleteCode");

        public string Shortcut => XmlHelper.GetOptional<string>(Data, "Shortcut");

        public string MatterTypeId => XmlHelper.Get<string>(Data, "MatterTypeId");

        public string MatterCategoryMatterCategoryId => XmlHelper.GetOptional<string>(Data, "MatterCategory_MatterCategoryId");

        public string Application => XmlHelper.GetOptional<string>(Data, "Application");


        #endregion
    }
}
