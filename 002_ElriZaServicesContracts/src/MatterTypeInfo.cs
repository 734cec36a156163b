/*
 * Matter type read from JSON, with value equality that ignores blank aliases. Equals first reduces
 * both sides' States with StatesWithAliases. It then uses ExclusiveStates to find state names
 * present on only one side and compares the remaining states in name order. Ancestors are compared
 * in order, and the five scalar properties exactly.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Services.Contracts
{
    public class MatterTypeInfo : IEquatable<MatterTypeInfo>
    {
        [JsonProperty("id")] public string Id { get; set; }

        [JsonProperty("name")] public string Name { get; set; }

        [JsonProperty("type")] public string Type { get; set; }

        [JsonProperty("region")] public string Region { get; set; }

        [JsonProperty("matterCategoryId")] public string MatterCategoryId { get; set; }

        [JsonProperty("ancestors")] public List<Ancestor> Ancestors { get; set; }

        [JsonProperty("states")] public State[] States { get; set; }

        public bool Equals(MatterTypeInfo other)
        {
            bool result = false;
            // Both States arrays must be non-null, and so must every state's Alias, because both
            // are enumerated directly. Example: A has QLD {k:"v"} and NSW {k:" "}, while B has
            // only QLD {k:"v"}. NSW drops out because it has no non-blank alias, so both lists
            // become [QLD] and the states match.
            var aStates = StatesWithAliases(States);
            var bStates = StatesWithAliases(other.States);

            if (aStates.Count == 0 && bStates.Count == 0)
            {
                result = true;
            }
            else
            {
                var exclusiveA = ExclusiveStates(aStates, bStates);
                // The comparison continues only when the states unique to A pass this test;
                // otherwise result stays false.
                if (exclusiveA.Count() == 0 || exclusiveA.All(s => s.Alias.Count() == 0))
                {
                    var exclusiveB = ExclusiveStates(bStates, aStates);
                    if (exclusiveB.Count() == 0 || exclusiveB.All(s => s.Alias.Count() == 0))
                    {
                        // Ordering by name makes declaration order irrelevant. SequenceEqual then
                        // applies State.Equals, which also compares aliases in dictionary order.
                        result = aStates.Except(exclusiveA).OrderBy(a => a.Name)
                            .SequenceEqual(bStates.Except(exclusiveB).OrderBy(b => b.Name));
                    }
                }
            }

            var ancestorsEqual = false;
            // Two null lists match and one null list never does; otherwise the lists are compared
            // position by position with Ancestor.Equals.
            if (Ancestors == null && other.Ancestors == null)
            {
                ancestorsEqual = true;
            }
            else
            {
                ancestorsEqual = Ancestors != null && other.Ancestors != null &&
                    Ancestors.SequenceEqual(other.Ancestors);
            }

            return !(Id != other.Id ||
                Name != other.Name ||
                Type != other.Type ||
                Region != other.Region ||
                MatterCategoryId != other.MatterCategoryId ||
                !ancestorsEqual ||
                !result);
        }

        /// <summary>
        /// Returns the states in collectionA whose Name appears nowhere in collectionB; only names
        /// are compared, not aliases.
        /// </summary>
        private List<State> ExclusiveStates(IEnumerable<State> collectionA, IEnumerable<State> collectionB)
        {
            return collectionA.Where(thisState => !collectionB.Any(b => b.Name == thisState.Name)).ToList();
        }

        private List<State> StatesWithAliases(IEnumerable<State> states)
        {
            // Builds copies, so the original Alias dictionaries are left as they were. Any state
            // left with no non-blank alias value is dropped.
            var sWA = new List<State>();
            foreach (var s in states)
            {
                var sWA2 = new State
                {
                    Name = s.Name,
                    Alias = s.Alias.Where(a => !string.IsNullOrWhiteSpace(a.Value)).ToDictionary(a => a.Key, a => a.Value)
                };
                if (sWA2.Alias.Count > 0)
                {
                    sWA.Add(sWA2);
                }
            }

            return sWA;
        }
    }
}
