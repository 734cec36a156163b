using System;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Wraps one local precedent change record; the id and base precedent id are read once at
    /// construction, so later edits to the XML do not change them.
    /// </summary>
    public class LocalPrecedentChange : BaseData<XElement>
    {
        public LocalPrecedentChange(XElement localPrecedentChangeXml) : base(localPrecedentChangeXml)
        {
            // The base constructor checks for null too, but it runs first.
            if (localPrecedentChangeXml == null) 
                throw new ArgumentNullException("localPrecedentChangeXml");

            // use key to support fast query/dictionary/distinct
            PrefId = localPrecedentChangeXml.Get<Guid>("Version/RecordId");

            // Base precedent id
            BasePrecedentId = localPrecedentChangeXml.Get<string>("BasePrecedentId");
        }

        public Guid PrefId { get; private set; }
        public string BasePrecedentId { get; private set; }

        /// <summary>
        /// Gets the Local precedent's modified Xml that needs to be sent
        /// </summary>
        public XElement LocalPrecedentChangeXml
        {
            get { return Data; }
        }

        /// <summary>
        /// Builds a list entry from the private precedent changes
        /// </summary>
        /// <returns>a list entry for the given local precedent</returns>
        public XElement ToListEntry()
        {
            // Flattens the record into a "Local" entry; the children of Change are lifted to the
            // top level alongside the ids, delete code and instance guid.
            return new XElement("Local", LocalPrecedentChangeXml.Find("Version/RecordId"), LocalPrecedentChangeXml.Find("BasePrecedentId"), LocalPrecedentChangeXml.Find("Change").Elements(), LocalPrecedentChangeXml.Find("DeleteCode"), LocalPrecedentChangeXml.Find("Version/InstanceGuid"));
        }

        /// <summary>
        /// test the local precedent change is valid or invalid
        /// </summary>
        /// <returns>true if valid</returns>
        public bool IsValid()
        {
            // A change with no base precedent id, or only whitespace, is treated as invalid.
            return !string.IsNullOrWhiteSpace(BasePrecedentId);
        }

        public string FileName { get; set; }
    }
}
