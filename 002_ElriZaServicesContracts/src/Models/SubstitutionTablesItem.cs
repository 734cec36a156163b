/*
 * A Mandatory flag together with a nullable list of SubstitutionTable entries.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class SubstitutionTablesItem
    {
        public bool Mandatory { get; set; }

        public List<SubstitutionTable>? Tables { get; set; }
    }
}
