/*
 * Reads pending local requests from XML files in a request folder and turns each one into a
 * Request through RequestFactory. A file that fails to parse or is rejected as a bad request is
 * moved into a "Poison" subfolder and logged. When its file name is a GUID, the file is also
 * answered with a BadRequest response through the response manager. Delete removes a handled
 * request by id, so it depends on request files being named "{requestId}.xml". The folder and the
 * response manager fall back to the storage context and a new FileResponseManager.
 */
using System;
using System.Collections.Generic;

using System.IO;
using System.Xml;
using log4net;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileLocalRequestRepository: ILocalRequestRepository
    {
        private readonly string _requestFolder;
        private readonly IResponseManager _responseManager;
        private readonly ILog _log;

        public FileLocalRequestRepository() : this(null, null)
        {
        }

        public FileLocalRequestRepository(string requestFolder, IResponseManager responseManager)
        {
            _requestFolder = requestFolder ?? ContextManager.CurrentContext.Storage.LocalRequestFolder;

            _responseManager = responseManager ?? new FileResponseManager();
            _log = LogManager.GetLogger(GetType().Name);
        }

        public IEnumerable<Request> GetRequests()
        {
            var requestFactory = new RequestFactory();
            // Only top-level *.xml files are listed, so files already moved into the Poison
            // subfolder are not read again.
            var requestFiles = Directory.GetFiles(_requestFolder, "*.xml");

            var requests = new List<Request>();

            foreach (var requestFile in requestFiles)
            {
                // Exceptions other than BadRequestException and XmlException are not caught here
                // and end the whole scan.
                try
                {
                    var request = requestFactory.Create(XmlFile.ExclusiveRead(requestFile));
                    requests.Add(request);
                }
                catch (BadRequestException ex)
                {
                    SaveToPoison(requestFile);
                    Guid result;
                    var requestId = Path.GetFileNameWithoutExtension(requestFile);
                    // The request id can only come from the file name, so a file not named as a
                    // GUID is still poisoned but gets no response.
                    if (requestId != null && Guid.TryParse(requestId, out result))
                    {
                        _responseManager.Send(new Response
                                              {
                                                  RequestId = result,
                                                  ResponseDate = DateTime.Now,
                                                  Result = RequestActionResult.BadRequest
                                              });
                    }
                    _log.Error(ex);
                }
                catch (XmlException ex)
                {
                    Guid guid;
                    var requestId = Path.GetFileNameWithoutExtension(requestFile);
                    if (requestId != null && Guid.TryParse(requestId, out guid))
                    {
                        _responseManager.Send(new Response
                                              {
                                                  RequestId = guid,
                                                  ResponseDate = DateTime.Now,
                                                  Result = RequestActionResult.BadRequest
                                              });
                    }
                    SaveToPoison(requestFile);
                    _log.Error(ex);
                }
            }
            return requests;
        }

        private void SaveToPoison(string requestFile)
        {
            try
            {
                string filename = Path.GetFileName(requestFile);

                if (filename == null)
                    return;

                string poisonFolder = Path.Combine(_requestFolder, "Poison");
                if (!Directory.Exists(poisonFolder))
                {
                    Directory.CreateDirectory(poisonFolder);
                }

                string filePath = Path.Combine(poisonFolder, filename);

                // Copying with overwrite and then deleting replaces any earlier poison file of the
                // same name. An IOException is only logged, so the original may stay behind and be
                // read again on the next scan.
                File.Copy(requestFile, filePath, true);
                File.Delete(requestFile);
            }
            catch (IOException ex)
            {
                _log.Error(ex);
            }
        }

        public void Delete(Guid requestId)
        {
            // A Guid is formatted with hyphens by default, for example
            // "3f2504e0-4f89-11d3-9a0c-0305e82c3301.xml", which matches the names GetRequests
            // parses.
            string requestFile = Path.Combine(_requestFolder, requestId + ".xml");
            FileHelper.TryDeleteOnce(requestFile);
        }

        public IRepository New()
        {
            // Returns this same instance, so callers share its folder and response manager.
            return this;
        }
    }
}
