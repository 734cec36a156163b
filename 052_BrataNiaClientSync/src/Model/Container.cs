/*
 * Container wraps a record keyed by its Version/RecordId Guid and records at construction whether
 * that Guid is non-empty. Container2 exposes only the Precedent children of its element, under a
 * new Precedents root.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Model
{
    public class Container : KeyedLeapData<Guid>
    {
        public Container(XElement containerXml) : base(containerXml) 
        {
            // IsValid is computed once here, so later edits to Data do not update it.
            IsValid = containerXml.Get<Guid>("Version/RecordId") != Guid.Empty;
        }

        public string PrecedentId => Data.GetOptional<string>("PrecedentId");
        
        public Guid ContainerId => GetKey();

        public override Guid GetKey() => Data.Get<Guid>("Version/RecordId");

        public bool IsValid { get; private set; }

        public string FileName { get; set; }
    }

    public class Container2 : LeapData
    {
        public Container2(XElement container2Xml) : base(container2Xml)
        {
        }

        /// <summary>
        /// Each read builds a new Precedents wrapper around the Precedent children found in the
        /// stored element.
        /// </summary>
        public override XElement Data => new XElement("Precedents",base.Data.FindMany("Precedent"));
    }
}
