/*
 * Replaces one named section of Options.xml in the admin folder and, when asked, tells the
 * communicator that the file changed.
 */
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    internal class OptionRepository : IOptionRepository
    {
        private readonly log4net.ILog _log;
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public IRepository New()
        {
            return new OptionRepository();
        }

        public OptionRepository()
        {
            _log = LogManager.GetLogger(GetType().Name);
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        private static string AdminFolder
        {
            get { return ContextManager.CurrentContext.Storage.AdminFolder; }
        }

        /// <summary>
        /// The section is named by the root element name of xml. The match Find returns is removed,
        /// and the new section is appended at the end, so a replaced section moves to the end of
        /// the file. When the read yields null, the method starts from an empty Options root.
        /// </summary>
        public void AddOrUpdateSection(XElement xml, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(xml, "xml");

            var sectionName = xml.Name.ToString();

            var optionPath = Path.Combine(AdminFolder, "Options.xml");
            var xmlDoc = XmlFile.ExclusiveRead(optionPath) ?? new XElement("Options");
            xmlDoc.Find(sectionName)?.Remove();
            xmlDoc.Add(xml);

            // The notification is sent only when the save succeeded and notifyNordeDor is set.
            if (XmlFile.ExclusiveSave(xmlDoc, optionPath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new[] { optionPath }.Select(path => path.ToString()).ToList()
                });
            }
        }
    }
}
