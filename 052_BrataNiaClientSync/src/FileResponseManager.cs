/*
 * Writes each sent response to disk as an XML file named after its request id, in the folder given
 * to the constructor or, when that is null, the current context's response folder.
 */
using System.IO;
using System.Xml.Linq;
using RenteFen.Client.Common.Utils;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Responses;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync
{
    internal class FileResponseManager : IResponseManager
    {
        private readonly string _responseFolder;
        public FileResponseManager() : this(null)
        {
        }
        public FileResponseManager(string responseFolder)
        {
            _responseFolder = responseFolder ?? ContextManager.CurrentContext.Storage.ResponseFolder;
        }
        
        public void Send(Response response)
        {
            Arguments.EnsureNotNull(response, "response");
            string outputFile = Path.Combine(_responseFolder, response.RequestId + ".xml");
            XElement xe = response.ToXml();
            // The hash goes onto the element after ToXml and before the save, so the written file
            // carries it.
            HashHelper.AddOrUpdateHashCode(xe);
            XmlFile.ExclusiveSave(xe, outputFile);
        }

    }
}
