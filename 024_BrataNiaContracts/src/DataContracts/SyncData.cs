using System.Runtime.Serialization;
using System.Xml.Linq;

namespace BrataNia.Contracts.DataContracts
{
    /// <summary>
    /// One record handed between client and server: its id and kind, carried as XML or as a file.
    /// </summary>
    [DataContract]
    [KnownType(typeof(XmlSyncData))]
    [KnownType(typeof(FileSyncData))]
    [KnownType(typeof(JsonSyncData))]
    public class SyncData
    {
        [DataMember(IsRequired = true)]
        public object Id { get; set; }

        [DataMember(IsRequired = true)]
        public SyncDataType Type { get; set; }
    }

    [DataContract]
    public class XmlSyncData : SyncData
    {
        [DataMember]
        public string SyncXml { get; set; }

        public XElement GetXml()
        {
            return XElement.Parse(SyncXml);
        }
    }

    /// <summary>
    /// File is the server-side relative path of the file to download.
    /// </summary>
    [DataContract]
    public class FileSyncData : SyncData
    {
        [DataMember]
        public string File { get; set; }
    }

    [DataContract]
    public class JsonSyncData : SyncData
    {
        [DataMember]
        public string JsonContent { get; set; }
    }
}
