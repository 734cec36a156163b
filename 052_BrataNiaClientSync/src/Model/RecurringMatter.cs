using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// A recurring matter record, keyed by its RecurringMatterId element.
    /// </summary>
    public class RecurringMatter : UserData<Guid>
    {
        public RecurringMatter(XElement recurringMatterXml) : base(recurringMatterXml)
        {
        }

        public Guid RecurringMatterId => XmlHelper.Get<Guid>(Data, "RecurringMatterId");

        /// <summary>
        /// The queue file this record was read from.
        /// </summary>
        public string Filename { get; set; }

        public override Guid GetKey()
        {
            return RecurringMatterId;
        }
    }
}
