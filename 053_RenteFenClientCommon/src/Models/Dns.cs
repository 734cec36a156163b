/*
 * XML model of DNSConfig.xml: a DNS root holding one DnsEnvironment for each Environment element,
 * read by XmlSerializer in ElvoBexHelper. Each environment lists service endpoints plus the marker
 * file and run mode used to select it.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RenteFen.Client.Common.Models
{
    [Serializable]
    [XmlRoot("DNS")]
    public class Dns
    {
        [XmlElement("Environment")]
        public List<DnsEnvironment> Items { get; set; }
    }
    
    [Serializable]
    public class DnsEnvironment
    {
        #region public fields

        [XmlElement("RunMode")]
        public string RunMode { get; set; }
        [XmlElement("ClientComponentServer")]
        public string ClientComponentServer { get; set; }
        [XmlElement("ClientComponentEndPoint")]
        public string ClientComponentEndPoint { get; set; }
        [XmlElement("DocsRESTAPIServiceURL")]
        public string DocsRestApiServiceUrl { get; set; }
        [XmlElement("LEAPAuthURL")]
        public string LeapAuthUrl { get; set; }
        [XmlElement("SuperDiaryApiURL")]
        public string SuperDiaryApiURL { get; set; }
        [XmlElement("SyncMessageApiServiceUrl")]
        public string SyncMessageApiServiceUrl { get; set; }
        [XmlElement("MatterAppsURL")]
        public string MatterAppsUrl { get; set; }
        [XmlElement("AutoTimeApiServiceUrl")]
        public string AutoTimeApiServiceUrl { get; set; }
        /// <summary>
        /// These three properties have no XmlElement attribute, so the serializer uses the property
        /// names as element names; LeapAuthClientId is overwritten by ElvoBexHelper after loading.
        /// </summary>
        public string MarkerFile { get; set; }
        public string ServerType { get; set; }
        public string LeapAuthClientId { get; set; }
        #endregion
    }
}
