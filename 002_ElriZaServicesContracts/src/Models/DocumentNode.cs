using System;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// Document node from the document list.
    /// </summary>
    public class DocumentNode
    {
        /// <summary>
        /// Gets or sets the NodeId.
        /// </summary>
        public string? NodeId { get; set; }

        /// <summary>
        /// Gets or sets the Document Name.
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Gets or sets the Document Ext.
        /// </summary>
        public string? Ext { get; set; }

        /// <summary>
        /// Gets or sets the Document Type Id.
        /// </summary>
        public int? DocTypeId { get; set; }
        
        /// <summary>
        /// Gets or sets the Staff's Initials.
        /// </summary>
        public string? StaffInitials { get; set; }

        /// <summary>
        /// Gets or sets the created date.
        /// </summary>
        public DateTime? CreateDate { get; set; }
        /// <summary>
        /// Gets or sets the created by.
        /// </summary>
        public string? CreatedBy { get; set; }
        /// <summary>
        /// Gets or sets the last modified.
        /// </summary>
        public DateTime? LastModified { get; set; }
        /// <summary>
        /// Gets or sets the parent Id.
        /// </summary>
        public string? ParentId { get; set; }
        /// <summary>
        /// Gets or sets the latest version id.
        /// </summary>
        public string? LatestVersionId { get; set; }

        /// <summary>
        /// Gets or sets the document nodes - this is the flat hierarchy within a document list.
        /// </summary>
        public IList<DocumentNode>? DocumentNodes { get; set; }

        /// <summary>
        /// A node with no document type is treated as a folder, so a document with a null DocTypeId
        /// also counts as a folder.
        /// </summary>
        public bool IsFolder => DocTypeId == null; 

        /// <summary>
        /// Gets or sets the level of the document node in the folder structure.
        /// </summary>
        public int Level { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the node is a ObvoLio document.
        /// </summary>
        public bool IsObvoLio { get; set; }
    }
}
