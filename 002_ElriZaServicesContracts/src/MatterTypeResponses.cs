/*
 * JSON envelopes for precedent and matter-type lookups, plus the Ancestor and State types shared
 * with MatterTypeInfo and SchemaPrecedentInfo. Equality is by value. Ancestor and State compare
 * every property, and MatterTypeChildrenInfo compares its precedents and ancestors element by
 * element in order.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Services.Contracts
{
    public class SchemaPrecedentChildrenInfoResponse
    {
        [JsonProperty("data")] public SchemaPrecedentInfo[] Data { get; set; }

        [JsonProperty("ancestors")] public Dictionary<string, Ancestor> Ancestors { get; set; }

        [JsonProperty("totalRows")] public int TotalRows { get; set; }
    }

    public class SchemaMatterTypeInfoResponse
    {
        [JsonProperty("data")] public MatterTypeInfo Data { get; set; }

        [JsonProperty("ancestors")] public Dictionary<string, Ancestor> Ancestors { get; set; }
    }

    public class MatterTypeChildrenInfo : IEquatable<MatterTypeChildrenInfo>
    {
        public SchemaPrecedentInfo[] Precedents { get; set; }
        public List<Ancestor> Ancestors { get; set; }

        /// <summary>
        /// Both sides' Precedents and Ancestors must be non-null. SequenceEqual pairs elements by
        /// position, so the same items in a different order are unequal.
        /// </summary>
        public bool Equals(MatterTypeChildrenInfo other) =>
            Precedents.SequenceEqual(other.Precedents) && Ancestors.SequenceEqual(other.Ancestors);
    }

    public class Ancestor : IEquatable<Ancestor>
    {
        [JsonProperty("id")] public string Id { get; set; }

        [JsonProperty("name")] public string Name { get; set; }

        [JsonProperty("sortOrder")] public int SortOrder { get; set; }

        /// <summary>
        /// Has no JsonProperty, so JSON binds it by the property name Type.
        /// </summary>
        public string Type { get; set; }

        [JsonProperty("matterTypeId")] public string MatterTypeId { get; set; }

        public bool Equals(Ancestor other) =>
            Id == other.Id &&
            Name == other.Name &&
            SortOrder == other.SortOrder &&
            Type == other.Type &&
            MatterTypeId == other.MatterTypeId;
    }

    public class State : IEquatable<State>
    {
        [JsonProperty("name")] public string Name { get; set; }

        [JsonProperty("alias")] public Dictionary<string, string> Alias { get; set; }

        /// <summary>
        /// Both Alias dictionaries must be non-null. Pairs are compared in enumeration order, by
        /// key and by value.
        /// </summary>
        public bool Equals(State other) =>
            Name == other.Name &&
            Alias.SequenceEqual(other.Alias);
    }

    public class SchemaPrecedentInfoResponse
    {
        [JsonProperty("data")] public SchemaPrecedentInfo Data { get; set; }
    }

    public class SchemaMatterTypesTreeInfoResponse
    {
        [JsonProperty("data")] public MatterTypeInfo[] Data { get; set; }

        [JsonProperty("type")] public string Type { get; set; }
    }
}
