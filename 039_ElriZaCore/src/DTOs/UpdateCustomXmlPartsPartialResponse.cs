/*
 * Result of a partial update. It echoes the matter, default table and parameters values and
 * returns the asks and functions XML and the available paths. It also holds a ChangedLists of
 * changed identifiers grouped by kind.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class UpdateCustomXmlPartsPartialResponse
    {
        public string MatterId { get; set; }
        public string DefaultTableId { get; set; }
        public string DefaultTableOrder { get; set; }
        public JObject Parameters { get; set; }
        public string LeapAsksXml { get; set; }
        public string LeapFunctionsXml { get; set; }
        public List<string> AvailablePaths { get; set; }
        
        public ChangedLists ChangedFields { get; set; }
    }
}
