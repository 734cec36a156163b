/*
 * Filter for a table query: lists of ids, names, JS names and doc names, plus optional flags and a
 * table type. Each property is left out of the serialized JSON while it is null, so an unset
 * filter never reaches the payload.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class TablesQueryRequest
    {
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public List<string> IdList { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public List<string> NameList { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public List<string> JsNameList { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public List<string> DocNameList { get; set; }

        /// <summary>
        /// Nullable so that an unspecified flag is omitted rather than sent as false. For example,
        /// with only NameList set, NameList is the only property written.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public bool? APITablesRequired { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public bool? LegalRatesRequired { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public bool? BasedOnCardRequired { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public bool? DefinableTableRequired { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string TableType { get; set; }
    }
}
