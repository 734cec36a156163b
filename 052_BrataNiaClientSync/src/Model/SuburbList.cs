/*
 * Wraps a suburb list element whose Name, Version and AreaId attributes give the country name, the
 * list version and the long key.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class SuburbList : KeyedLeapData<long>
    {
        public SuburbList(XElement suburbListXml) : base(suburbListXml)
        {
        }

        public string CountryName => XmlHelper.GetAttr<string>(Data, "Name");
        public long Version => XmlHelper.GetAttr<long>(Data, "Version");

        /// <summary>
        /// AreaId and GetKey read the same attribute.
        /// </summary>
        public long AreaId => GetKey();

        public override long GetKey()
        {
            return XmlHelper.GetAttr<long>(Data, "AreaId");
        }
    }
}
