using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    /// Word templates as files in the word template folder: VersionList.xml and one &lt;Id&gt;.xml per template.
    /// </summary>
    internal class FileWordTemplateRepository : IWordTemplateRepository
    {
        public const string VersionListFileName = "VersionList.xml";

        private static string Folder
        {
            get
            {
                var folder = ContextManager.CurrentContext.Storage.WordTemplateFolder;
                Directory.CreateDirectory(folder);
                return folder;
            }
        }

        /// <summary>
        /// False when the list could not be written.
        /// </summary>
        public bool SaveVersionListXml(XElement versionListXml, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(versionListXml, "versionListXml");
            var fileName = Path.Combine(Folder, VersionListFileName);
            var saved = XmlFile.ExclusiveSave(versionListXml, fileName);
            if (saved && notifyNordeDor)
            {
                ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>().Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> { fileName }
                });
            }
            return saved;
        }

        public void SaveWordTemplate(WordTemplate wordTemplateXml)
        {
            Arguments.EnsureNotNull(wordTemplateXml, "wordTemplateXml");
            XmlFile.ExclusiveSave(wordTemplateXml.Data, Path.Combine(Folder, wordTemplateXml.TemplateId + ".xml"));
        }
    }
}
