/*
 * Input for the partial update methods of ICustomXmlPartService, carrying only the asks, functions
 * and template data XML rather than every field kind. Json.NET's JsonRequired makes
 * deserialization fail when MatterId is missing or null, unlike the data-annotation Required used
 * elsewhere. DocumentCreationDate is a non-nullable DateTime, so when it is omitted it holds
 * DateTime.MinValue.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class UpdateCustomXmlPartsPartialRequest
    {
        [JsonRequired]
        public string MatterId { get; set; }

        public string DefaultTableId { get; set; }
        public string DefaultTableOrder { get; set; }
        public string DefaultPersonInstance { get; set; }
        public JObject Parameters { get; set; }
        public string LeapAsksXml { get; set; }
        public string LeapFunctionsXml { get; set; }
        public string LeapTemplateDataXml { get; set; }

        public string SessionId { get; set; }
        public string DocumentId { get; set; }

        public string MatterJson { get; set; }

        public string FirmJson { get; set; }

        public DateTime DocumentCreationDate { get; set; }

        public string DocumentNumber { get; set; }

        public bool AddDocument { get; set; }
        
        public List<string> ChangedFields { get; set; }
    }
}
