/*
 * Describes one field entry for JSON handling with Json.NET: seven properties carry JsonProperty
 * attributes naming camelCase keys, while Type and UseDefaultPersonInstance carry no such
 * attribute.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts
{
    public interface IAlbeRel
    {
        [JsonProperty("id")]
        string Id { get; set; }

        [JsonProperty("docName")]
        string DocName { get; set; }

        [JsonProperty("name")]
        string Name { get; set; }

        [JsonProperty("hidden")]
        bool Hidden { get; set; }

        [JsonProperty("dataType")]
        string DataType { get; set; }
        [JsonProperty("saveTo")]
        string SaveTo { get; set; }

        [JsonProperty("description")]
        string Description { get; set; }

        string Type { get; set; }

        bool UseDefaultPersonInstance { get; set; }
    }
}
