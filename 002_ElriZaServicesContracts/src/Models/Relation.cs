/*
 * Links a parent table id to a child table id, with an order and a Singleton flag.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class Relation
    {
        public string? ParentTableId { get; set; }
        public string? ChildTableId { get; set; }
        public int Order { get; set; }
        public bool Singleton { get; set; }
    }
}
