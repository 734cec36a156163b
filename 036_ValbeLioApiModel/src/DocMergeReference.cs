/*
 * Names a document merge field by its document table and field names and pairs it with a path
 * string.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class DocMergeReference
    {
        [JsonProperty("docTableName")]
        public string DocTableName { get; set; }

        [JsonProperty("docFieldName")]
        public string DocFieldName { get; set; }

        [JsonProperty("path")]
        public string Path { get; set; }
    }
}
