/*
 * Holds a layout's "descriptionField" value, bound by its JSON name.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
    public class LayoutDTO
    {
        [JsonProperty(PropertyName = "descriptionField")]
        public string DescriptionField { get; set; }
    }
}
