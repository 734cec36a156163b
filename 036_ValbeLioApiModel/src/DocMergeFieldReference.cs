/*
 * Identifies a document merge field by its table and field ids and by its document table and field
 * names. It then narrows the match with file order and instance numbers, both of which default to
 * 0.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class DocMergeFieldReference
    {
        [JsonProperty("tableId")]
        public string TableId { get; set; }

        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("docTableName")]
        public string DocTableName { get; set; }

        [JsonProperty("docFieldName")]
        public string DocFieldName { get; set; }

        [JsonProperty("fileOrder")]
        public int FileOrder { get; set; }

        [JsonProperty("instance")]
        public int Instance { get; set; }
    }
}
