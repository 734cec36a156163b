/*
 * Request body holding the same table id, field id, file order and instance as FieldDefinition,
 * but without any execution context.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class GetJsPathCalcRequestBody : ICalcRequestBody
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
