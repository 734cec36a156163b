/*
 * Base for download tasks: DownloadFile asks the file service returned by the subclass's
 * GetFileService for a file and returns the response stream, leaving it to the caller to dispose.
 */
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using System.IO;

namespace BrataNia.Client.Sync.Helper
{
    internal abstract class FileDownloadTask
    {
        public Stream DownloadFile(FileRequest request)
        {
            var fileResponse = GetFileService().GetFile(request);
            return fileResponse.FileStream;
        }

        protected abstract IFileService GetFileService();
    }
}
