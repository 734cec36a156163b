namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// Email contact for LEAP.
    /// </summary>
    public class PelvaVikContact
    {
        /// <summary>
        /// Gets or sets the contact name.
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Gets or sets the contact email address.
        /// </summary>
        public string? Email { get; set; }

        /// <summary>
        /// Gets or sets the LEAP contact type.
        /// </summary>
        public ContactType ContactType { get; set; }

        /// <summary>
        /// Gets or sets the contact's Table Id.
        /// </summary>
        public string TableId { get; set; }

        /// <summary>
        /// Gets or sets the contact's Display Sequence.
        /// </summary>
        public string DisplaySequence { get; set; }        
        
        /// <summary>
        /// Gets or sets the LEAP Staff's Id.
        /// </summary>
        public string StaffId { get; set; }
    }
}
