/*
 * Holds the identity data that accompanies authenticated requests: user, firm, instance, app
 * version, optional meta XML and token string. AccessTokenMetaInfo parses a meta XML string once
 * in its constructor and exposes a few values read from it.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Linq;

namespace BrataNia.Contracts.DataContracts
{
    [DataContract]
    public class AccessToken
    {
        [DataMember(IsRequired = true)]
        public System.Guid UserId { get; set; }

        [DataMember(IsRequired = true)]
        public System.Guid FirmId { get; set; }

        [DataMember(IsRequired = true)]
        public System.Guid InstanceId { get; set; }

        [DataMember(IsRequired = true)]
        public string AppVersion { get; set; }

        [DataMember(IsRequired = false)]
        public string MetaInfoXml { get; set; }

        [DataMember(IsRequired = false)]
        public string Token { get; set; }
    }

    public class AccessTokenMetaInfo
    {
        /// <summary>
        /// XElement.Parse throws on null or malformed text. The three string values come from
        /// GetOptional, so a missing or empty element leaves the property null instead of throwing.
        /// </summary>
        public AccessTokenMetaInfo(string metaXml)
        {
            _metaXml = XElement.Parse(metaXml);

            MachineName = _metaXml.GetOptional<string>("MachineName");
            DomainName = _metaXml.GetOptional<string>("UserDomainName");
            CurrentVersion = _metaXml.GetOptional<string>("Version");
            // Find returns the Environment element itself, or null, so callers get the whole
            // subtree rather than its text.
            ClientEnviornment = _metaXml.Find("Environment");
        }

        private readonly XElement _metaXml;

        public string MachineName { get; }

        public string DomainName { get; }

        public string CurrentVersion { get; }

        public XElement ClientEnviornment { get; }
    }
}
