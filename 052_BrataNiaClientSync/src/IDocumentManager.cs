/*
 * Upload tracker contract: an observable list of documents with their upload status, a summary,
 * upload calls for records and binaries, and Clear and Save.
 */
using BrataNia.Client.Sync.Model;
using System.Collections.ObjectModel;

namespace BrataNia.Client.Sync
{
    public interface IDocumentManager
    {
        ObservableCollection<DocumentWithUploadStatus> Documents { get; }

        DocumentUploadSummary Summary { get; }

        void UploadDocumentRecord(DocumentRecord documentRecord);

        void UploadDocumentBinary(DocumentBinary documentBinary);

        void UpdateSummary(int pendingDocuments);

        void Clear();

        void Save();
    }
}
