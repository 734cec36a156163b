/*
 * Describes files to transfer, each as a File element holding a LocalPath and a RemotePath.
 * Parsing wraps each Files/File element in a FileItem. Serialising writes the same structure back
 * from those items.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Common.Utils;
using BrataNia.Common;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Configuration;

namespace BrataNia.Client.Sync.Requests
{
    class PutFileRequest : Request
    {
        private readonly List<FileItem> fileItems = new List<FileItem>();

        protected override void ReadOtherInfo(XElement requestXml)
        {
            fileItems.AddRange(XmlHelper.FindMany(requestXml, "Files/File").Select(f => new FileItem(f)));
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            // Produces Files/File elements with LocalPath and RemotePath children, the paths that
            // ReadOtherInfo and FileItem read.
            requestXml.Add(new XElement("Files", Files.Select(f =>
                new XElement("File", 
                    new XElement("LocalPath", f.LocalPath), 
                    new XElement("RemotePath", f.RemotePath)))));
        }

        public IEnumerable<FileItem> Files
        {
            get { return fileItems; }
        }
    }

    /// <summary>
    /// FileItem keeps the element and reads each path from it on every property access. Values are
    /// not cached.
    /// </summary>
    class FileItem
    {
        private readonly XElement fileItemXml;

        public FileItem(XElement fileItemXml)
        {
            this.fileItemXml = fileItemXml;
        }

        public string LocalPath
        {
            get
            {
                return XmlHelper.Get<string>(fileItemXml, "LocalPath");
            }
        }
        public string RemotePath
        {
            get
            {
                return XmlHelper.Get<string>(fileItemXml, "RemotePath");
            }
        }
    }
    
}
