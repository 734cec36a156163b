/*
 * One table entry of a matter type, with ids, type, order, a Default flag and a string DeleteCode.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class Table
    {
        public string? MatterTypeId { get; set; }
        public string? TableId { get; set; }
        public string? Type { get; set; }
        public int Order { get; set; }
        public bool Default { get; set; }
        public string? DeleteCode { get; set; }
    }
}
