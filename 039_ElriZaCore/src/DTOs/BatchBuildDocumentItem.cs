/*
 * Describes one document to build in a batch: the precedent and matter it comes from, optional
 * table, order and person defaults, where the result is saved, extra drafting parameters and the
 * output format. Its members match BuildDocumentRequest apart from ReturnFileContent, and
 * MappingProfile maps both onto BuildDocumentRequestDTO.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace ElriZa.Core.DTOs
{
    public class BatchBuildDocumentItem
    {
        /// <summary>
        /// Required only takes effect where DataAnnotations validation runs; Newtonsoft
        /// deserialization alone leaves a missing precedentId as null.
        /// </summary>
        [Required]
        [JsonProperty(PropertyName = "precedentId")]
        public string PrecedentId { get; set; }

        [JsonProperty(PropertyName = "isCustomPrecedent")]
        public bool? IsCustomPrecedent { get; set; }

        [Required]
        [JsonProperty(PropertyName = "matterId")]
        public string MatterId { get; set; }

        [JsonProperty(PropertyName = "defaultTableId")]
        public string DefaultTableId { get; set; }   // To support reports that can act on different data

        [JsonProperty(PropertyName = "defaultTableOrder")]
        public string DefaultTableOrder { get; set; }  // To support drafting reports, defautl to order 0

        [JsonProperty(PropertyName = "defaultPersonInstance")]
        public string DefaultPersonInstance { get; set; }   // To support drafting reports for specific person

        /// <summary>
        /// A missing saveToMatter leaves the flag false, and because a bool is never null the
        /// Ignore setting never drops it on output.
        /// </summary>
        [JsonProperty(PropertyName = "saveToMatter", NullValueHandling = NullValueHandling.Ignore)]
        public bool SaveToMatter { get; set; }

        [JsonProperty(PropertyName = "saveToSuperDiaryTempStorage", NullValueHandling = NullValueHandling.Ignore)]
        public bool SaveToSuperDiaryTempStorage { get; set; }

        [JsonProperty(PropertyName = "saveToUploadUrl", NullValueHandling = NullValueHandling.Ignore)]
        public string SaveToUploadUrl { get; set; }

        [Required]
        [JsonProperty(PropertyName = "documentName")]
        public string DocumentName { get; set; }

        [JsonProperty(PropertyName = "staffInitials")]
        public string StaffInitials { get; set; }

        [JsonProperty(PropertyName = "parameters")]
        public JObject Parameters { get; set; }  // Pass in an optional drafting report parameter

        /// <summary>
        /// With NullValueHandling.Ignore, an explicit null outputType in incoming JSON is skipped,
        /// so the "pdf" initializer survives just as when the key is missing.
        /// </summary>
        [JsonProperty(PropertyName = "outputType", NullValueHandling = NullValueHandling.Ignore)]
        public string OutputType { get; set; } = "pdf";  // Default to a 'pdf' return
    }
}
