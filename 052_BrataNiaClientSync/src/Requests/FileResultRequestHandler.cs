/*
 * Downloads each result file named by a request result into the sync folder, unzips it there and
 * returns the full local paths of the unpacked entries. Derived handlers supply the file and
 * compression services used for this.
 */
using Leap.Common.Serialization;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
 using BrataNia.Client.Sync.Errors;
 using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Services;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common;

namespace BrataNia.Client.Sync.Requests
{
    abstract class FileResultRequestHandler : RequestHandler
    {
        protected abstract ISyncFileService FileService { get; }
        protected abstract ICompressionService CompressionService { get; }

        protected IEnumerable<string> GetResultFiles(Guid firmId, RequestResult result )
        {
            var resultFiles=new List<string>();
            string syncDir = ContextManager.CurrentContext.Storage.SyncFolder;

            foreach (string remoteFile in result.ResultFiles)
            {
                String fileName = Path.GetFileName(remoteFile);
                // Path.GetFileName returns null only for a null path. Other paths keep just their
                // last segment, so "out/r1.zip" is saved as "r1.zip" in the sync folder.
                if (fileName == null)
                    throw new InvalidOperationException("remote file {" + remoteFile + "} is invalid");

                string localFile = Path.Combine(syncDir, fileName);
                FileService.DownloadFile(firmId, remoteFile, localFile);
                // Entries are listed before unzipping and mapped onto the sync folder, so an entry
                // "a.xml" comes back as the sync folder path joined with "a.xml". Any exception
                // ends the loop, and later result files are not fetched.
                var zipEntries = CompressionService.GetEntries(localFile);
                CompressionService.Unzip(localFile, syncDir, true);
                resultFiles.AddRange(zipEntries.Select(e => Path.Combine(syncDir, e)));
            }
            return resultFiles;
        }
     }

}
