/*
 * Declares a disposable contract for fetching firm files to local paths. Each Download method
 * takes the firm Guid, what to fetch and a local file path.
 */
using System;
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Services
{
    public interface ISyncFileService : IDisposable
    {
        void DownloadFile(Guid firmGuid, string remoteFile, string localFile);

        void DownloadTables(Guid firmGuid, List<string> tableIds, string localFile);
        
        void DownloadDocument(Guid firmGuid, string remoteFile, string localFile);

        void DownloadDocumentRegistry(Guid firmGuid, string remoteFile, string localFile);

        void DownloadContentApp(Guid firmGuid, string remoteFile, string localFile);

        /// <summary>
        /// This member takes no firm Guid and returns a URL string for a file name.
        /// </summary>
        string GetContentDatabaseUrl(string filename);
    }
}
