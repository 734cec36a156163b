/*
 * Result of the mapping window: the chosen LeapValue, or IsCancelled set.
 */
using ElriZa.Content.Models;

namespace ElriZa.Robin.Mapping
{
    public class MappingOutput
    {
        public LeapValue SelectedMapping { get; set; }
        public bool IsCancelled { get; set; }
    }
}
