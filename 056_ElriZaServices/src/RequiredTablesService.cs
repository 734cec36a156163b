/*
 * Builds the list of table identifiers the program requires: a fixed global set followed by the
 * entries for the region reported by ILeapPathService. The regional lookup is rebuilt on every
 * call, so each call returns a new list that the caller can change without affecting later calls.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts;

namespace ElriZa.Services
{
    public class RequiredTablesService : IRequiredTablesService
    {
        private readonly ILeapPathService _leapPathService;

        public RequiredTablesService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;
        }

        /// <summary>
        /// Global entries always come first, then regional ones. For example, region "uk" yields 8
        /// + 3 = 11 entries, and an unknown or null region yields just the 8 global ones.
        /// </summary>
        public List<string> GetRequiredTablesList()
        {
            var globalTableMappings = new List<string>
            {
                "-3",
                "1",
                "2",
                "3",
                "4",
                "7",
                "109",
                "193"
            };

            globalTableMappings.AddRange(GetRequiredRegionalTablesList());

            return globalTableMappings;
        }

        /// <summary>
        /// Gets table mappings that are regional specific.
        /// </summary>
        private List<string> GetRequiredRegionalTablesList()
        {
            Dictionary<string, List<string>> regionalTableMappings = new Dictionary<string, List<string>>
            {
                {
                    "uk", new List<string>
                    {
                        "1076",
                        "1078",
                        "1081"
                    }
                },
                {
                    "us", new List<string>
                    {
                        "683",
                        "762",
                        "660",
                        "674",
                        "100964",
                        "4def9411-8936-49bf-9648-b51590f28bd8",
                        "774",
                        "0aa598c0-79c8-4bd9-bc6a-483d5281d33d"
                    }
                },
                {
                    "au", new List<string>
                    {
                        "272",
                        "591",
                        "632",
                        "672",
                        "817",
                        "870",
                        "875",
                        "941",
                        "948"
                    }
                }
            };
            // Region "au" with country code 5 gets this one-item list in place of the nine "au"
            // entries, so the total becomes 8 + 1 = 9.
            if (_leapPathService.Region == "au" && _leapPathService.CountryCode == 5)
            {
                return new List<string>
                {
                    "d690b69f-d6d1-4718-8407-2f17ff2a8afa"
                };
            }
            // Region keys match case-sensitively, so "UK" or "Au" fall through to the empty list.
            // The null check comes first because a dictionary lookup with a null key throws.
            return _leapPathService.Region != null && regionalTableMappings.ContainsKey(_leapPathService.Region)
                ? regionalTableMappings[_leapPathService.Region]
                : new List<string>();
        }
    }
}
