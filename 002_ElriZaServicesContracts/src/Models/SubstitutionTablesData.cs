/*
 * Holds one SubstitutionTablesItem for each of four roles: client, other side, other side
 * solicitor and other side insurer.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class SubstitutionTablesData
    {
        public SubstitutionTablesItem? Client { get; set; }
        public SubstitutionTablesItem? OtherSide { get; set; }
        public SubstitutionTablesItem? OtherSideSolicitor { get; set; }
        public SubstitutionTablesItem? OtherSideInsurer { get; set; }
    }
}
