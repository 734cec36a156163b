/*
 * Wraps one tax code element and parses TaxCodeId as a Guid from its Id child on each read.
 */
using BrataNia.Common.Xml;
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class TaxCode : BaseData<XElement>
    {
        public TaxCode (XElement taxCodeXml): base (taxCodeXml) {

        }

        public Guid TaxCodeId
        {
            get { return XmlHelper.Get<Guid>(Data, "Id"); }
        }
    }
}
