/*
 * Downloads a staff signature through the shared FileDownloadTask path and returns its bytes,
 * keeping one file service proxy per instance and rebuilding it once it has faulted.
 */
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using System;
using System.IO;
using System.ServiceModel;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Helper
{
    internal class StaffSignatureDownloadTask : FileDownloadTask
    {
        private IFileService _fileService;

        public byte[] DownloadStaffsignature(FileRequest request)
        {
            // The using block disposes the downloaded stream after its contents have been copied
            // into memory.
            using (var stream = DownloadFile(request))
            {
                var memoryStream = new MemoryStream();
                stream.CopyTo(memoryStream);
                memoryStream.Position = 0;
                return memoryStream.ToArray();
            }
        }

        /// <summary>
        /// The first call creates the proxy; later calls reuse it unless its WCF state is Faulted,
        /// in which case a new one replaces it.
        /// </summary>
        protected override IFileService GetFileService()
        {
            if (_fileService == null)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
                return _fileService;
            }

            var status = ((ICommunicationObject)_fileService).State;
            if (status == CommunicationState.Faulted)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
            }

            return _fileService;
        }
    }
}
