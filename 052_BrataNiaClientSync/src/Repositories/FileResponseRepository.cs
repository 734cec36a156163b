/*
 * Saves each response as "<RequestId>.xml" in a response folder, which defaults to the current
 * context's folder at construction. Any failure, including a null response, is logged and not
 * thrown to the caller.
 */
using System.IO;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Responses;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    class FileResponseRepository : IResponseRepository
    {
        private readonly string _responseFolder;

        public FileResponseRepository(): this(null)
        {}

        public FileResponseRepository(string responseFolder)
        {
            _responseFolder = responseFolder ?? ContextManager.CurrentContext.Storage.ResponseFolder;
        }

        public void Save(Response response)
        {
            try
            {
                Arguments.EnsureNotNull(response, "response");
                var fileName = Path.Combine(_responseFolder, response.RequestId + ".xml");
                XmlFile.ExclusiveSave(response.ToXml(), fileName);
            }
            catch (System.Exception ex)
            {
                LogManager.GetLogger(GetType()).Debug("Fatal error: failed to write response");
                LogManager.GetLogger(GetType()).Error(ex);
            }
        }
        
        public IRepository New()
        {
            return new FileResponseRepository();
        }
    }
}
