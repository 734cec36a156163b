/*
 * Exposes a suburb XML element's name, state, postcode and country, each read from the XML on
 * every access.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Suburb : LeapData
    {
        public Suburb(XElement suburbXml) : base(suburbXml)
        {
        }

        public string Name => XmlHelper.Get<string>(Data, "Name");

        /// <summary>
        /// Enum.Parse is case-sensitive here and throws ArgumentException when the State text names
        /// no AustraliaStat member.
        /// </summary>
        public AustraliaStat State => (AustraliaStat)Enum.Parse(typeof(AustraliaStat), XmlHelper.Get<string>(Data, "State"));

        public string PostCode => XmlHelper.Get<string>(Data, "PostCode");

        public string Country => XmlHelper.Get<string>(Data, "Country");
    }
}
