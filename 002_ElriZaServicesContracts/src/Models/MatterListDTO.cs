/*
 * Describes one matter in a list through its ids, state, staff roles, descriptions, substitution
 * text, billing and tax settings, and flags. No JSON attributes are set, so keys bind by property
 * name.
 */
using System;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterListDTO
    {
        public string? MatterId { get; set; }

        public string? Type { get; set; }

        public string? State { get; set; }

        /// <summary>
        /// DeleteCode is an int here, but a string in MatterTypeScheme and Table and a nullable int
        /// in DocumentRecordDTO.
        /// </summary>
        public int DeleteCode { get; set; }

        /// <summary>
        /// LastUpdateTime is a non-nullable DateTime, so a missing value reads as
        /// DateTime.MinValue, while InstructionDate below stays null.
        /// </summary>
        public DateTime LastUpdateTime { get; set; }

        public string? OtherRefs { get; set; }

        public string? FileNumber { get; set; }

        public string? Status { get; set; }

        public string? Staff { get; set; }

        /// <summary>
        /// Each staff role string is followed by a matching Access flag, such as Responsible with
        /// ResponsibleAccess, and those flags default to false.
        /// </summary>
        public string? Responsible { get; set; }
        public bool ResponsibleAccess { get; set; }

        public string? Acting { get; set; }
        public bool ActingAccess { get; set; }

        public string? Assisting { get; set; }
        public bool AssistingAccess { get; set; }

        public string? Credit { get; set; }
        public bool CreditAccess { get; set; }

        public DateTime? InstructionDate { get; set; }

        public string? DescriptionFirst { get; set; }

        public string? DescriptionSecond { get; set; }

        public string? DescriptionLong { get; set; }

        public string? CustomDescription { get; set; }

        public string? SubstitutionClient { get; set; }

        public string? SubstitutionOtherSide { get; set; }

        public string? SubstitutionOtherSideSolicitor { get; set; }

        public string? SubstitutionOtherSideInsurer { get; set; }

        public bool ACLEnabled { get; set; }

        public bool IsCurrent { get; set; }

        public bool TaxFree { get; set; }

        public string? BillingCategoryId { get; set; }

        /// <summary>
        /// The legal aid mode and stage are plain ints that read as 0 when absent.
        /// </summary>
        public int LABillingMode { get; set; }

        public int LABillingStage { get; set; }

        public bool LAIsLegalAidMatter { get; set; }

        public string? DefaultTaxCodeIncomeGST { get; set; }

        public string? DefaultTaxCodeExpenseGST { get; set; }

        public string? DefaultTaxCodeGST { get; set; }

        public string? InstanceGuid { get; set; }

        /// <summary>
        /// Version is a non-nullable int, so it reads as 0 when absent.
        /// </summary>
        public int Version { get; set; }

        public bool IsArchived { get; set; }

        public bool Accessible { get; set; }
    }
}
