/*
 * Wraps a precedent version list and saves it to a file, first setting the shared timestamp
 * attribute on the root.
 */
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentVersionSnapshot : LeapData
    {
        public PrecedentVersionSnapshot(XElement precedentVersionListXml)
            : base(precedentVersionListXml)
        {
        }

        #region string members
        public bool Save(string file)
        {
            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            // Passes back the bool from ExclusiveSave.
            return XmlFile.ExclusiveSave(Data, file);
        }
        #endregion
    }
}
