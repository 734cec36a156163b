/*
 * Holds the settings of a reconfiguration: data path, firm, user and instance ids, version,
 * whether the instance is new, an environment element and two optional strings. Values are set
 * only by parsing, through private setters.
 */
using System;
using System.Net.Sockets;
using System.Xml.Linq;
using BrataNia.Common.Xml;


namespace BrataNia.Client.Sync.Requests
{
    internal class ReconfigRequest : Request
    {
        protected override void ReadOtherInfo(XElement requestXml)
        {
            // Some element names differ from property names: DataPath fills UserDataPath and
            // InstanceGuid fills InstanceId. Version, Pname and Pid may be absent. The other
            // values are read with required getters.
            UserDataPath = XmlHelper.Get<string>(requestXml, "DataPath");
            FirmId = XmlHelper.Get<Guid>(requestXml, "FirmId");
            UserId = XmlHelper.Get<Guid>(requestXml, "UserId");
            InstanceId = XmlHelper.Get<Guid>(requestXml, "InstanceGuid");
            Version = XmlHelper.GetOptional<string>(requestXml, "Version");
            IsNewInstance = XmlHelper.Get<bool>(requestXml, "IsNewInstance");
            EnvironmentXml = XmlHelper.Find(requestXml, "Environment");
            Pname = XmlHelper.GetOptional<string>(requestXml, "Pname");
            Pid = XmlHelper.GetOptional<string>(requestXml, "Pid");
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            // Only DataPath and FirmId are written when serialising.
            requestXml.Add(new XElement("DataPath", UserDataPath));
            requestXml.Add(new XElement("FirmId", FirmId));
        }

        public string UserDataPath { get; private set; }
        public Guid FirmId { get; private set; }
        public Guid UserId { get; private set; }
        public Guid InstanceId { get; private set; }
        public string Version { get; private set; }
        public bool IsNewInstance { get; private set; }
        public XElement EnvironmentXml { get; private set; }
        public string Pname { get; private set; }
        public string Pid { get; private set; }
    }
}
