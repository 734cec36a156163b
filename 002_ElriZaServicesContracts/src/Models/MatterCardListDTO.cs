/*
 * Flat view of a matter card with matter, record, table and card ids, a description, a string
 * order and a string-to-string Substitution map.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterCardListDTO
    {
        public string? MatterId { get; set; }

        public string? RecordId { get; set; }

        public string? Table_TableId { get; set; }

        public string? DisplaySequence { get; set; }

        public string? MatterCardId { get; set; }

        public string? Description { get; set; }

        public string? Order { get; set; }

        public Dictionary<string, string>? Substitution { get; set; }
    }
}
