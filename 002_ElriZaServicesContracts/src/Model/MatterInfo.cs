/*
 * Matter details flattened for display: descriptions, type, status, state, staff roles and access
 * flags.
 */
namespace ElriZa.Services.Contracts.Model
{
    public class MatterInfo
    {
        public string MatterId { get; set; }

        public string FileNumber { get; set; }

        public string FirstDescription { get; set; }

        public string FirstLongDescription { get; set; }

        public string SecondDescription { get; set; }

        public string CustomDescription { get; set; }

        public string MatterType { get; set; }

        public string MatterStatus { get; set; }

        public string MatterState { get; set; }

        public string StaffInitials { get; set; }

        public string StaffResponsible { get; set; }

        public string StaffCredit { get; set; }

        public string StaffActing { get; set; }

        public string StaffAssisting { get; set; }

        public bool IsArchived { get; set; }

        /// <summary>
        /// Nullable, so an unknown delete code stays null rather than reading as 0.
        /// </summary>
        public int? DeleteCode { get; set; }

        public bool Accessible { get; set; }

        public bool IsCurrent { get; set; }

        /// <summary>
        /// Falls back to MatterType when CustomDescription is null, empty or whitespace. For
        /// example, CustomDescription "  " with MatterType "Lease" gives "Lease".
        /// </summary>
        public string Description => !string.IsNullOrWhiteSpace(CustomDescription) ? CustomDescription : MatterType;
    }
}
