using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// The metadata of a saved document as the desktop program drops it (JSON) for upload; sent on to
    /// the tray client once the record has reached the server.
    /// </summary>
    public class DocumentRecord
    {
        public Guid DocumentId { get; set; }
        public Guid LatestVersionId { get; set; }
        public Guid MatterId { get; set; }
        public string FileName { get; set; }
        public string Description { get; set; }
        public DateTime? SavedAt { get; set; }
        public bool Uploaded { get; set; }
        public DateTime? UploadedAt { get; set; }

        public void SetUploadStatus(bool uploaded)
        {
            Uploaded = uploaded;
            UploadedAt = uploaded ? DateTime.Now : (DateTime?)null;
        }
    }

    /// <summary>
    /// Progress of a document's file upload. The file is named after the document's latest version
    /// id, so the name tells which document it belongs to.
    /// </summary>
    public class DocumentBinary
    {
        public DocumentBinary()
        {
        }

        public DocumentBinary(string fileName, bool uploaded, long length)
        {
            FileName = fileName;
            Uploaded = uploaded;
            TotalBytes = length;
            BytesSent = uploaded ? length : 0;
        }

        public DocumentBinary(string fileName, long totalBytesToSend, long bytesSent)
        {
            FileName = fileName;
            TotalBytes = totalBytesToSend;
            BytesSent = bytesSent;
            Uploaded = false;
        }

        public string FileName { get; set; }
        public bool Uploaded { get; set; }
        public long TotalBytes { get; set; }
        public long BytesSent { get; set; }

        [JsonIgnore]
        public Guid LatestVersionId
        {
            get
            {
                Guid id;
                return Guid.TryParse(Path.GetFileNameWithoutExtension(FileName ?? string.Empty), out id) ? id : Guid.Empty;
            }
        }
    }

    /// <summary>
    /// One row of the tray client's document upload list: the record and the binary of a document.
    /// </summary>
    public class DocumentWithUploadStatus : INotifyPropertyChanged
    {
        private DocumentRecord _documentRecord;
        private DocumentBinary _documentBinary;

        public DocumentWithUploadStatus()
        {
        }

        public DocumentWithUploadStatus(string fileName)
        {
            FileName = fileName;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public string FileName { get; set; }

        public Guid LatestVersionId
        {
            get
            {
                if (DocumentRecord != null) return DocumentRecord.LatestVersionId;
                return DocumentBinary?.LatestVersionId ?? Guid.Empty;
            }
        }

        public DocumentRecord DocumentRecord
        {
            get { return _documentRecord; }
            set { _documentRecord = value; OnPropertyChanged(); OnPropertyChanged(nameof(Uploaded)); }
        }

        public DocumentBinary DocumentBinary
        {
            get { return _documentBinary; }
            set { _documentBinary = value; OnPropertyChanged(); OnPropertyChanged(nameof(Uploaded)); }
        }

        /// <summary>
        /// A document is uploaded once both its record and its binary have reached the server.
        /// </summary>
        [JsonIgnore]
        public bool Uploaded => DocumentRecord != null && DocumentRecord.Uploaded && DocumentBinary != null && DocumentBinary.Uploaded;

        /// <summary>
        /// Tells the list that every shown value may have changed (the tray's timed refresh).
        /// </summary>
        public void Invalidate()
        {
            OnPropertyChanged(string.Empty);
        }

        private void OnPropertyChanged([CallerMemberName] string name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }

    /// <summary>
    /// The count of documents still waiting to be uploaded.
    /// </summary>
    public class DocumentUploadSummary : INotifyPropertyChanged
    {
        private int _pendingDocuments;

        public event PropertyChangedEventHandler PropertyChanged;

        public int PendingDocuments
        {
            get { return _pendingDocuments; }
            set
            {
                _pendingDocuments = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(PendingDocuments)));
            }
        }
    }
}
