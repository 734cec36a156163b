/*
 * Saves query result XML as "{request id}.xml" in a result folder, which defaults to the storage
 * request folder. New returns this same instance.
 */
using System.IO;

using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileQueryResultRepository : IQueryResultRespository
    {
        private readonly string resultFolder;

        public FileQueryResultRepository() : this(null)
        {
        }
        public FileQueryResultRepository(string resultFolder)
        {
            this.resultFolder = resultFolder ?? ContextManager.CurrentContext.Storage.RequestFolder;
        }

        public void Save(QueryResultData queryResultData)
        {
            // A second result for the same request id overwrites the first.
            string resultFile = Path.Combine(resultFolder, queryResultData.RequestId + ".xml");
            XmlFile.ExclusiveSave(queryResultData.Data, resultFile);
        }

        public IRepository New()
        {
            return this;
        }


    }
}
