/*
 * Describes one child of a relation: its id, its table, whether it is a definable-table record,
 * and its 1-based order among siblings from the same table.
 */
using ElriZa.Services.Contracts;

namespace ElriZa.Services
{
    public class ChildCardInfo : IChildCardInfo
    {
        public string TableId { get; set; }

        public string MatterCardId { get; set; }

        public bool IsDefinable { get; set; }

        public int Order { get; set; }
    }
}
