/*
 * Typed envelope listing TableListItemScheme entries.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class TablesQueryResponse
    {
        public string Type { get; set; }

        public List<TableListItemScheme> Data { get; set; }
    }
}
