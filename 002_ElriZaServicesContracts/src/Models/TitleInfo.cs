/*
 * Title text for the client and for the other side, each with prefix and suffix flags that default
 * to false.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class TitleInfo
    {
        public string? Client { get; set; }
        public bool ClientPrefix { get; set; }
        public bool ClientSuffix { get; set; }
        public string? Other { get; set; }
        public bool OtherPrefix { get; set; }
        public bool OtherSuffix { get; set; }
    }
}
