/*
 * Wraps a matter's document folder XML, reading MatterId from a root attribute and keeping a
 * filename alongside it, outside the XML.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterDocFolder : UserData
    {
        public MatterDocFolder(XElement matterDocFolderXml) : base(matterDocFolderXml)
        {
        }

        public Guid MatterId
        {
            get { return Data.GetAttr<Guid>("MatterId"); }
        }

        private string _fileName;

        /// <summary>
        /// Returns this so the filename can be set in the same expression that creates the folder.
        /// </summary>
        public MatterDocFolder SetFileName(string fileName)
        {
            _fileName = fileName;
            return this;
        }

        public string GetFileName()
        {
            return _fileName;
        }
    }
}
