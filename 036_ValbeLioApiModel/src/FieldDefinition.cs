/*
 * Field reference usable wherever an IFieldRef is expected. It names a field by table id and field
 * id and selects a file order and an instance, both of which default to 0.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class FieldDefinition : IFieldRef
    {
        [JsonProperty(PropertyName = "tableId")]
        public string TableId { get; set; }
        [JsonProperty(PropertyName = "fieldId")]
        public string FieldId { get; set; }
        [JsonProperty(PropertyName = "fileOrder")]
        public int FileOrder { get; set; }
        [JsonProperty(PropertyName = "instance")]
        public int Instance { get; set; }
    }
}
