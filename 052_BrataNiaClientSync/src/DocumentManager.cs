/*
 * Keeps a newest-first list of documents and their upload status, capped at 50 entries and stored
 * as Documents.json under the expanded shared data root. The constructor loads that file and falls
 * back to an empty list when the file is missing, blank, the literal null, or unparsable. Each
 * upload call and Clear rewrites the whole file. A record and a binary with the same
 * LatestVersionId end up in one entry. The summary is kept only in memory.
 */
using NLog;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace BrataNia.Client.Sync
{
    public class DocumentManager : IDocumentManager
    {
        private const int MaxDocuments = 50;

        private readonly string _fileLocation;
        private readonly Logger _log;
        public ObservableCollection<DocumentWithUploadStatus> Documents { get; }
        public DocumentUploadSummary Summary { get; }

        public DocumentManager()
        {
            _log = LogManager.GetLogger("DocumentManager");
            _fileLocation = Path.Combine(
                Environment.ExpandEnvironmentVariables(ContextManager.CurrentContext.Storage.SharedDataRoot),
                "Documents.json"
            );
            if (File.Exists(_fileLocation))
            {
                var json = File.ReadAllText(_fileLocation);
                try
                {
                    // Unparsable contents are logged together with the file text and the list
                    // starts empty, so a corrupt file is overwritten on the next Save.
                    if (!string.IsNullOrWhiteSpace(json) && json != "null")
                        Documents =
                            JsonConvert.DeserializeObject<
                                ObservableCollection<DocumentWithUploadStatus>>(json);
                }
                catch (Exception ex)
                {
                    _log.Error(ex.Message + ";\r\nContents of Documents.json: " + json);
                }
            }

            if (Documents == null)
                Documents = new ObservableCollection<DocumentWithUploadStatus>();

            Summary = new DocumentUploadSummary();
        }

        public void UploadDocumentRecord(DocumentRecord documentRecord)
        {
            // SingleOrDefault throws if two entries share a version id, so the list relies on each
            // LatestVersionId appearing only once.
            var document = Documents.SingleOrDefault(d => d.LatestVersionId == documentRecord.LatestVersionId);
            if (document == null)
            {
                document = new DocumentWithUploadStatus(documentRecord.FileName);
                Add(document);
            }
            document.DocumentRecord = documentRecord;
            Save();
        }

        public void UploadDocumentBinary(DocumentBinary documentBinary)
        {
            var document = Documents.SingleOrDefault(d => d.LatestVersionId == documentBinary.LatestVersionId);
            if (document == null)
            {
                document = new DocumentWithUploadStatus(documentBinary.FileName);
                Add(document);
            }
            document.DocumentBinary = documentBinary;
            Save();
        }

        public void UpdateSummary(int pendingDocuments)
        {
            Summary.PendingDocuments = pendingDocuments;
        }

        public void Clear()
        {
            Documents.Clear();
            Save();
        }

        public void Save()
        {
            if (Documents == null) return;

            File.WriteAllText(_fileLocation, JsonConvert.SerializeObject(Documents));
        }

        private void Add(DocumentWithUploadStatus doc)
        {
            Documents.Insert(0, doc);
            // New entries go to the front and the tail is trimmed: with 50 entries, adding one
            // makes 51, and the last entry, which is the oldest, is removed.
            while (Documents.Count > MaxDocuments)
                Documents.RemoveAt(Documents.Count - 1);
        }
    }
}
