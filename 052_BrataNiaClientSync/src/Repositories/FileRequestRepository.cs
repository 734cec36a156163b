/*
 * Turns XML files in a request folder into request objects that are waiting to be handled. Each
 * file goes through RequestFactory. A file that fails in any way is moved into a Poison subfolder,
 * and when its name is a GUID a BadRequest response with that id goes out through the response
 * manager. Delete removes a request's file by id once the request has been handled, which keeps it
 * out of the next scan.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    /// this class is used to request sync to pull from desktop or SQL
    /// </summary>
    internal class FileRequestRepository : IRequestRepository
    {
        /// <summary>
        /// Both the folder that is scanned and the parent of the Poison folder; a trailing "Poison"
        /// folder is not scanned, because only top-level files are listed.
        /// </summary>
        protected string requestFileFolder;
        private readonly ILog _logger = LogManager.GetLogger("FileRequestRepository");
        private readonly IResponseManager _responseManager;

        /// <summary>
        /// Falls back to the current context's request folder and a new FileResponseManager.
        /// </summary>
        public FileRequestRepository() : this(null, null) { }

        /// <summary>
        /// Constructs a new request repository
        /// </summary>
        /// <param name="requestFileFolder"></param>
        /// <param name="responseManager"></param>
        public FileRequestRepository(string requestFileFolder, IResponseManager responseManager)
        {
            this.requestFileFolder = requestFileFolder ?? ContextManager.CurrentContext.Storage.RequestFolder;
            _responseManager = responseManager ?? new FileResponseManager();
        }

        /// <summary>
        /// Builds the whole list before returning. A bad file is handled and skipped, so the files
        /// after it are still read. For example, one valid file and one malformed file named
        /// "&lt;guid&gt;.xml" give a list of one, a BadRequest response for that GUID, and the
        /// malformed file in Poison.
        /// </summary>
        public IEnumerable<Request> GetPendingRequests()
        {
            //create a request serializer
            RequestFactory serializer = new RequestFactory();

            //get all the requests in the selected folder
            string[] allRequestsFiles = Directory.GetFiles(requestFileFolder, "*.xml");

            //convert each entry to a request object
            var requests = new List<Request>();
            foreach (string file in allRequestsFiles)
            {
                try
                {
                    Request request = serializer.Create(XmlFile.ExclusiveRead(file));
                    requests.Add(request);
                }
                catch (BadRequestException badRequestException)
                {
                    SaveToPoison(file);

                    // The request id comes only from the file name. A file whose name is not a
                    // GUID is still poisoned, but no response is sent for it.
                    if(Guid.TryParse(Path.GetFileNameWithoutExtension(file), out Guid requestId))
                    {
                        _responseManager.Send(new Response
                        {
                            RequestId = requestId,
                            ResponseDate = DateTime.Now,
                            Result = RequestActionResult.BadRequest,
                        });
                    }

                    _logger.Error(badRequestException);
                }
                catch (XmlException xmlException)
                {
                    if(Guid.TryParse(Path.GetFileNameWithoutExtension(file), out Guid requestId))
                    {
                        _responseManager.Send(new Response
                        {
                            RequestId = requestId,
                            ResponseDate = DateTime.Now,
                            Result = RequestActionResult.BadRequest,
                        });
                    }

                    SaveToPoison(file);
                    _logger.Error(xmlException);
                }
                catch(Exception e)
                {
                    if(Guid.TryParse(Path.GetFileNameWithoutExtension(file), out Guid requestId))
                    {
                        _responseManager.Send(new Response
                        {
                            RequestId = requestId,
                            ResponseDate = DateTime.Now,
                            Result = RequestActionResult.BadRequest,
                        });
                    }

                    SaveToPoison(file);
                    _logger.Error(e);
                }
            }

            return requests;
        }

        /// <summary>
        /// Copies with overwrite and then deletes, so a poisoned file of the same name is replaced.
        /// If this fails, the error is only logged and the original may stay in the folder to be
        /// read again on the next call.
        /// </summary>
        private void SaveToPoison(string requestFile)
        {
            try
            {
                string fileName = Path.GetFileName(requestFile);
                if (fileName == null)
                {
                    return;
                }

                string poisonDir = Path.Combine(this.requestFileFolder, "Poison");
                if (!Directory.Exists(poisonDir))
                {
                    Directory.CreateDirectory(poisonDir);
                }

                string destFile = Path.Combine(poisonDir, fileName);
                File.Copy(requestFile, destFile, true);
                File.Delete(requestFile);
            }
            catch (IOException exception) 
            {
                _logger.Error(exception);
            }
            catch (UnauthorizedAccessException unauthorize)
            {
                _logger.Error(unauthorize);
            }
        }

        /// <summary>
        /// The path uses the same "&lt;guid&gt;.xml" naming that GetPendingRequests parses.
        /// File.Delete does not throw when the file is already gone, and other I/O or permission
        /// errors are logged rather than rethrown.
        /// </summary>
        public void Delete(Guid requestId)
        {
            string requestFile = Path.Combine(requestFileFolder, requestId + ".xml");
            _logger.Debug("deleting request file " + requestFile);
            try
            {
                File.Delete(requestFile);
            }
            catch (IOException ioException)
            {
                _logger.Error(ioException);
            }
            catch (UnauthorizedAccessException unauthorize)
            {
                _logger.Error(unauthorize);
            }
        }

        /// <summary>
        /// Returns a repository built with the default folder and response manager; a folder or
        /// manager passed to this instance is not carried over.
        /// </summary>
        public IRepository New()
        {
            return new FileRequestRepository();
        }
    }
}
