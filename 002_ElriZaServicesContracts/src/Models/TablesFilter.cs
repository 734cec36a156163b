/*
 * Five independent boolean table filters; all default to false, so a new instance sets none of
 * them.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class TablesFilter
    {
        public bool CardBasedTablesOnly { get; set; }
        public bool UniqueTablesOnly { get; set; }
        public bool NonSingletonOnly { get; set; }
        public bool BookMarkFieldsOnly { get; set; }
        public bool ApiTablesOnly { get; set; }
    }
}
