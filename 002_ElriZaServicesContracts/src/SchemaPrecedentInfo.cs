/*
 * Precedent node read from JSON, with value equality across all fourteen properties.
 */
using Newtonsoft.Json;
using System;
using System.Linq;

namespace ElriZa.Services.Contracts
{
    public class SchemaPrecedentInfo : IEquatable<SchemaPrecedentInfo>
    {
        [JsonProperty("id")] public string Id { get; set; }

        [JsonProperty("name")] public string Name { get; set; }

        [JsonProperty("code")] public string Code { get; set; }

        [JsonProperty("type")] public string Type { get; set; }

        [JsonProperty("parentId")] public string ParentId { get; set; }

        [JsonProperty("customPrecedentId")] public string CustomPrecedentId { get; set; }

        [JsonProperty("isFirmPrecedent")] public bool IsFirmPrecedent { get; set; }

        /// <summary>
        /// Binds from the key isCustomisedPrecedent, not isCustomPrecedent.
        /// </summary>
        [JsonProperty("isCustomisedPrecedent")]
        public bool IsCustomPrecedent { get; set; }

        [JsonProperty("sortOrder")] public int SortOrder { get; set; }

        [JsonProperty("matterTypeId")] public string MatterTypeId { get; set; }

        [JsonProperty("states")] public State[] States { get; set; }

        [JsonProperty("class")] public string Class { get; set; }

        /// <summary>
        /// A string here, unlike the nullable int DeleteCode on MatterInfo.
        /// </summary>
        [JsonProperty("deleteCode")] public string DeleteCode { get; set; }

        [JsonProperty("shortcutId")] public string ShortcutId { get; set; }

        /// <summary>
        /// Strings compare ordinally with ==. States must be non-null on both sides and are matched
        /// position by position with State.Equals, so the same states in another order make two
        /// precedents unequal. MatterTypeChildrenInfo.Equals relies on this method when it compares
        /// Precedents arrays.
        /// </summary>
        public bool Equals(SchemaPrecedentInfo other) =>
            Id == other.Id &&
            Name == other.Name &&
            Code == other.Code &&
            Type == other.Type &&
            ParentId == other.ParentId &&
            CustomPrecedentId == other.CustomPrecedentId &&
            IsFirmPrecedent == other.IsFirmPrecedent &&
            IsCustomPrecedent == other.IsCustomPrecedent &&
            SortOrder == other.SortOrder &&
            MatterTypeId == other.MatterTypeId &&
            States.SequenceEqual(other.States) &&
            Class == other.Class &&
            DeleteCode == other.DeleteCode &&
            ShortcutId == other.ShortcutId;
    }
}
