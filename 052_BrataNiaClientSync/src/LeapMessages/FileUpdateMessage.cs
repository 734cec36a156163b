/*
 * A message with the base action and namespace plus a list of file paths, serialized as
 * "filePaths".
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BrataNia.Client.Sync.LeapMessages
{
    public class FileUpdateMessage : BaseMessage
    {
        [JsonProperty("filePaths")]
        public List<string> FilePaths { get; set; }
    }
}
