using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// Defines the LEAP Matter Contact and the LEAP Contact details
    /// </summary>
    public class LeapContact
    {
        /// <summary>
        /// Starts as an empty list. Deserialization adds to it, or replaces it if JSON null is
        /// sent.
        /// </summary>
        public List<string>? Addresses { get; set; } = new List<string>();
        public string? Description { get; set; }
        public string? Role { get; set; }
        public string? LEAPRole { get; set; }
        public bool IsClient { get; set; }
        /// <summary>
        /// A long here, while other card types use an int or a string for Order.
        /// </summary>
        public long Order { get; set; }
        public string TableId { get; set; }
        public string DisplaySequence { get; set; }
        public string RecordId { get; set; }
    }
}
