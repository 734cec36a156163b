using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    /// <summary>
    /// Body of a document-build call; PrecedentId, MatterId and DocumentName carry Required, so
    /// model validation rejects a request missing any of them.
    /// </summary>
    public class BuildDocumentRequestDTO
    {
        /// <summary>
        /// Gets or sets the precedent identifier.
        /// </summary>
        [Required]
        [JsonProperty(PropertyName = "precedentId")]
        public string PrecedentId {get; set;}

        /// <summary>
        /// Gets or sets the IsCustomPrecedent flag for whether the precedent is open in pmdâ€™s CustomPrecedentsDataController.
        /// </summary>
        [JsonProperty(PropertyName = "isCustomPrecedent")]
        public bool? IsCustomPrecedent {get; set;}
        
        /// <summary>
        /// Gets or sets the matter identifier.
        /// </summary>
        [Required]
        [JsonProperty(PropertyName = "matterId")]
        public string MatterId {get; set;}

        /// <summary>
        /// Gets or sets the default table identifier.
        /// </summary>
        [JsonProperty(PropertyName = "defaultTableId")]
        public string DefaultTableId {get; set;}

        /// <summary>
        /// Gets or sets the default table order.
        /// </summary>
        [JsonProperty(PropertyName = "defaultTableOrder")]
        public string DefaultTableOrder {get; set;}

        /// <summary>
        /// Gets or sets the default person instance.
        /// </summary>
        [JsonProperty(PropertyName = "defaultPersonInstance")]
        public string DefaultPersonInstance {get; set;}

        /// <summary>
        /// Gets or sets a value indicating whether the generated document should be saved to matter (MDM).
        /// When saving to the MDM the resultant Document Id is a 36 character GUID.
        /// </summary>
        [JsonProperty(PropertyName = "saveToMatter", NullValueHandling = NullValueHandling.Ignore)]
        public bool SaveToMatter {get; set;}

        /// <summary>
        /// Gets or sets a value indicating whether the generated document should be saved to SuperDiary Temporary Storage.
        /// When saving to SuperDiary the resultant Document Id has its first character replaced with the M character
        /// </summary>
        [JsonProperty(PropertyName = "saveToSuperDiaryTempStorage", NullValueHandling = NullValueHandling.Ignore)]
        public bool SaveToSuperDiaryTempStorage {get; set;}

        /// <summary>
        /// Gets or sets the URL on Upload API to upload saved document to.
        /// If this parameter is passed then doc builder checks if document length is less than configured size in PMD then returns Document content else uploads doc in chunks to Upload API.
        /// </summary>
        [JsonProperty(PropertyName = "saveToUploadUrl", NullValueHandling = NullValueHandling.Ignore)]
        public string SaveToUploadUrl {get; set;}

        /// <summary>
        /// Gets or sets the name of the document.
        /// </summary>
        [Required]
        [JsonProperty(PropertyName = "documentName")]
        public string DocumentName {get; set;}

        /// <summary>
        /// Gets or sets the staff initials.
        /// </summary>
        [JsonProperty(PropertyName = "staffInitials")]
        public string StaffInitials {get; set;}

        /// <summary>
        /// Gets or sets the parameters.
        /// </summary>
        [JsonProperty(PropertyName = "parameters")]
        public JObject Parameters { get; set; }

        /// <summary>
        /// Gets or sets the output document type.
        /// </summary>
        [JsonProperty(PropertyName = "outputType", NullValueHandling = NullValueHandling.Ignore)]
        public string OutputType { get; set; } = "pdf";
    }
}
