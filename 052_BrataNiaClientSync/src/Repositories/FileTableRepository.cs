using System.Collections.Generic;
using System.IO;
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
    /// Tables as files in the table folder: one &lt;TableId&gt;.xml per table and TableList.xml for the list.
    /// </summary>
    internal class FileTableRepository : ITableRepository
    {
        public const string TableListFileName = "TableList.xml";

        public void Save(Table table)
        {
            Arguments.EnsureNotNull(table, "table");
            var folder = ContextManager.CurrentContext.Storage.TableFolder;
            Directory.CreateDirectory(folder);
            var fileName = Path.Combine(folder, table.TableId + ".xml");
            if (XmlFile.ExclusiveSave(table.Data, fileName))
                Notify(fileName);
        }

        public void SaveTableList(TableList tableList, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(tableList, "tableList");
            var folder = ContextManager.CurrentContext.Storage.TableFolder;
            Directory.CreateDirectory(folder);
            var fileName = Path.Combine(folder, TableListFileName);
            if (tableList.Save(fileName) && notifyNordeDor)
                Notify(fileName);
        }

        private static void Notify(string fileName)
        {
            ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>().Enqueue(new FileUpdateMessage
            {
                Action = LeapMessages.Action.FileChange,
                FilePaths = new List<string> { fileName }
            });
        }

        public IRepository New()
        {
            return new FileTableRepository();
        }
    }
}
