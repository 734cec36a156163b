using System;

namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// Document correspondence info.
    /// </summary>
    public class DocumentCorrespondenceInfo
    {
        /// <summary>
        /// Gets or sets the DocumentId.
        /// </summary>
        public string? DocumentId { get; set; }

        /// <summary>
        /// Gets or sets the Document Name.
        /// </summary>
        public string? DocName { get; set; }

        /// <summary>
        /// Gets or sets the Document Ext.
        /// </summary>
        public string? Ext { get; set; }

        /// <summary>
        /// Gets or sets the Document Type Id.
        /// </summary>
        public int DocumentTypeId { get; set; }

        /// <summary>
        /// Gets or sets the Staff's Initials.
        /// </summary>
        public string? StaffInitials { get; set; }

        /// <summary>
        /// Gets or sets the user's Id.
        /// </summary>
        public string? UserId { get; set; }

        /// <summary>
        /// Gets or sets the created date.
        /// </summary>
        public DateTime? CreateDate { get; set; }

        /// <summary>
        /// Gets or sets the last modified.
        /// </summary>
        public DateTime? LastModified { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the document has been deleted.
        /// </summary>
        public bool DeleteCode { get; set; }

        /// <summary>
        /// Gets or sets the latest version.
        /// </summary>
        public string? LatestVersion { get; set; }

        /// <summary>
        /// Gets or sets the order date.
        /// </summary>
        public DateTime? OrderDate { get; set; }

        /// <summary>
        /// Gets or sets the order.
        /// </summary>
        public string? OrderBy { get; set; }

        /// <summary>
        /// Gets or sets the created by app id.
        /// </summary>
        public string? CreatedByAppId { get; set; }
    }
}
