/*
 * Describes a document entry by type, byte size, count and action date, and sorts file extensions
 * into dashboard document types. FirmId, Year and Month are left out of JSON output, because
 * Newtonsoft skips members marked [JsonIgnore].
 */
using Newtonsoft.Json;
using System;

namespace Leap.Common.Dashboard.Models
{
    public class DashboardDocumentRecord
    {
        public DashboardDocumentType DocumentType { get; set; }

        [JsonIgnore]
        public Guid FirmId { get; set; }

        public long SizeInBytes { get; set; }

        public int Number { get; set; }

        [JsonIgnore]
        public int Year { get; set; }

        [JsonIgnore]
        public int Month { get; set; }

        public DateTime ActionDate { get; set; }

        public static DashboardDocumentType GetDocumentTypeFromExtension(string extension)
        {
            // Matching ignores case because the input is lowercased first. The cases have no
            // leading dot, so "PDF" gives PDF but ".pdf" falls through to Other. A null extension
            // throws at this call.
            switch (extension.ToLowerInvariant())
            {
                case "doc":
                case "docx":
                case "ofm":
                case "ofmx":
                case "rtf":
                case "txt":
                case "xls":
                case "xlsx":
                    return DashboardDocumentType.Documents;
                case "pdf":
                    return DashboardDocumentType.PDF;
                case "bmp":
                case "gif":
                case "jpe":
                case "jpeg":
                case "jpg":
                case "png":
                case "raw":
                case "tif":
                case "tiff":
                    return DashboardDocumentType.Images;
                case "eml":
                case "msg":
                case "oft":
                    return DashboardDocumentType.Emails;
                case "3gp":
                case "aac":
                case "amr":
                case "mp3":
                case "mp4":
                case "ogg":
                case "wav":
                case "wma":
                    return DashboardDocumentType.Media;
                // Any extension not listed maps to Other instead of throwing.
                default:
                    return DashboardDocumentType.Other;
            }
        }
    }
}
