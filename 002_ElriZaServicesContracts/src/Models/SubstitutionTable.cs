/*
 * Pairs a table id with a Default flag that starts false.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class SubstitutionTable
    {
        public string? TableId { get; set; }

        public bool Default { get; set; }
    }
}
