/*
 * CommentaryList saves its element to a file after setting a timestamp attribute.
 * CommentaryListEntry is keyed by its CommentaryId child, read as a long.
 */
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class CommentaryList : LeapData
    {
        public CommentaryList(XElement commentaryListXml) : base(commentaryListXml) { }

        public void Save(string file)
        {
            Data.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, file);
        }
    }

    public class CommentaryListEntry : KeyedLeapData<long>
    {
        public CommentaryListEntry(XElement entryXml) : base (entryXml) { }

        public override long GetKey() { return Data.Get<long>("CommentaryId"); }
    }
}
