/*
 * Request item created when its Version attribute is non-zero; GetVersion reads that attribute as
 * a 64-bit integer.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    public class VersionedRequestItem : RequestItem
    {
        public VersionedRequestItem(XElement itemXml) : base(itemXml)
        {
        }

        public long GetVersion()
        {
            return itemXml.GetAttr<Int64>("Version");
        }
    }
}
