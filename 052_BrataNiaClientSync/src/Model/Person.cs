/*
 * Wraps one person record keyed by the Guid at Version/RecordId.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Person : UserData<Guid>
    {
        public Person(XElement personXml)
            : base(personXml)
        {
            // PersonGuid is read once here, so later edits to Data do not change it, while GetKey
            // rereads the element on each call.
            PersonGuid = XmlHelper.Get<Guid>(personXml, "Version/RecordId");
        }

        #region Properties

        public override Guid GetKey()
        {
            return XmlHelper.Get<Guid>(Data, "Version/RecordId");
        }

        public Guid PersonGuid { get; private set; }

        public string FileName { get; set; }
        #endregion
    }
}
