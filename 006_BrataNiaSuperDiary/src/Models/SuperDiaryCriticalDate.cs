/*
 * Pairs a critical date id with an optional date, using the JSON keys id and value.
 */
using System;
using Newtonsoft.Json;

namespace BrataNia.SuperDiary.Models
{
    public class SuperDiaryCriticalDate
    {
        [JsonProperty("id")]
        public string CriticalDateId { get; set; }
        [JsonProperty("value")]
        public DateTime? Date { get; set; }
    }
}
