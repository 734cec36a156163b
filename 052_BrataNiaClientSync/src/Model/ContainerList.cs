/*
 * ContainerList saves its element to a file after setting a timestamp attribute.
 * ContainerListEntry is keyed by the text of its PrecedentId child.
 */
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class ContainerList : LeapData
    {
        public ContainerList(XElement containerListXml) : base(containerListXml) { }
        
        public void Save(string file)
        {
            Data.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, file);
        }
    }

    public class ContainerListEntry : KeyedLeapData<string>
    {
        public ContainerListEntry(XElement entryXml) : base(entryXml) { }

        public override string GetKey() { return Data.Get<string>("PrecedentId"); }
    }
}
