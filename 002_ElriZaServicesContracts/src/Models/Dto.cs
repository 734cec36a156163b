/*
 * Plain data shapes for JSON exchanged about matters, matter types, office apps, people and
 * tokens. Classes with JsonProperty attributes bind to explicit wire names.
 * MatterTypeChildrenData, MatterTypeData, MatterTypeState and PersonListDTO have none, so Json.NET
 * matches their property names directly, case-insensitively when reading. Loosely shaped sections
 * stay as JObject or JArray, so callers read their inner keys by name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// Four keys carry a double-underscore prefix (firm id, class name, id, substitution) and must
    /// be spelled that way in the JSON; most of the others are camelCase.
    /// </summary>
    public class MatterDTO
    {
        [JsonProperty("__firmId")]
        public string FirmId { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("typeAlias")]
        public string TypeAlias { get; set; }

        [JsonProperty("matterTypeId")]
        public string MatterTypeId { get; set; }

        [JsonProperty("fileNumber")]
        public string FileNumber { get; set; }

        [JsonProperty("credit")]
        public string Credit { get; set; }

        [JsonProperty("personResponsible")]
        public string PersonResponsible { get; set; }

        [JsonProperty("personActing")]
        public string PersonActing { get; set; }

        [JsonProperty("personAssisting")]
        public string PersonAssisting { get; set; }

        [JsonProperty("staffInitials")]
        public string StaffInitials { get; set; }

        [JsonProperty("title")]
        public string Title { get; set; }

        /// <summary>
        /// ACL, critical dates, accounting, archive, Teams and custom fields are kept as raw
        /// JObject, so no typed validation happens on deserialization.
        /// </summary>
        [JsonProperty("acl")]
        public JObject ACL { get; set; }

        [JsonProperty("criticalDates")]
        public JObject CriticalDates { get; set; }

        [JsonProperty("referrerCardId")]
        public string ReferrerCardId { get; set; }

        [JsonProperty("referrerPersonId")]
        public string ReferrerPersonId { get; set; }

        /// <summary>
        /// DeleteCode is an int here but a string in MatterTypeData and MatterTypeState, so values
        /// need conversion before being compared across these classes.
        /// </summary>
        [JsonProperty("deleteCode")]
        public int DeleteCode { get; set; }

        [JsonProperty("accounting")]
        public JObject Accounting { get; set; }

        [JsonProperty("archive")]
        public JObject Archive { get; set; }

        [JsonProperty("msTeams")]
        public JObject MsTeams { get; set; }

        [JsonProperty("fileLocation")]
        public string FileLocation { get; set; }

        [JsonProperty("definableTableList")]
        public JArray DefinableTableList { get; set; }

        /// <summary>
        /// The property name is lower-case, but the attribute fixes the JSON key, so renaming the
        /// property would not change serialization.
        /// </summary>
        [JsonProperty("cardList")]
        public JArray cardList { get; set; }

        [JsonProperty("state")]
        public string State { get; set; }

        /// <summary>
        /// The wire key is a capitalised RecordVersion, unlike the camelCase keys around it, and
        /// changing the attribute changes the written key.
        /// </summary>
        [JsonProperty("RecordVersion")]
        public int RecordVersion { get; set; }

        [JsonProperty("baseRecurringMatter")]
        public string BaseRecurringMatter { get; set; }

        [JsonProperty("workObtained")]
        public string WorkObtained { get; set; }

        [JsonProperty("titleClient")]
        public string TitleClient { get; set; }

        [JsonProperty("clientPrefix")]
        public string ClientPrefix { get; set; }

        [JsonProperty("clientSuffix")]
        public string ClientSuffix { get; set; }

        [JsonProperty("otherPrefix")]
        public string OtherPrefix { get; set; }

        [JsonProperty("otherSuffix")]
        public string OtherSuffix { get; set; }

        [JsonProperty("clientDefault")]
        public string ClientDefault { get; set; }

        [JsonProperty("otherDefault")]
        public string OtherDefault { get; set; }

        [JsonProperty("notificationStatus")]
        public string NotificationStatus { get; set; }

        /// <summary>
        /// These three flags and PercentageComplete are strings rather than bools or numbers, so
        /// their values pass through as text.
        /// </summary>
        [JsonProperty("onlyAllowPersonResponsible")]
        public string OnlyAllowPersonResponsible { get; set; }

        [JsonProperty("onlyAllowPersonActing")]
        public string OnlyAllowPersonActing { get; set; }

        [JsonProperty("onlyAllowPersonAssisting")]
        public string OnlyAllowPersonAssisting { get; set; }

        [JsonProperty("percentageComplete")]
        public string PercentageComplete { get; set; }

        [JsonProperty("billingMethod")]
        public string BillingMethod { get; set; }

        [JsonProperty("autoCustomDescription")]
        public bool AutoCustomDescription { get; set; }

        [JsonProperty("wealthMatId")]
        public string WealthMatId { get; set; }

        [JsonProperty("customFields")]
        public JObject CustomFields { get; set; }

        [JsonProperty("reportingGroupId")]
        public string ReportingGroupId { get; set; }

        [JsonProperty("__className")]
        public string ClassName { get; set; }

        [JsonProperty("__id")]
        public string Id { get; set; }

        /// <summary>
        /// SubstitutionDTO has no attributes, so its nested keys match its own property names.
        /// </summary>
        [JsonProperty("__substitution")]
        public SubstitutionDTO Substitution { get; set; }
    }

    /// <summary>
    /// Groups a matter type with its ancestors and children; members absent from the JSON stay
    /// null.
    /// </summary>
    public class MatterTypeChildrenData
    {
        public System.Collections.Generic.IEnumerable<MatterTypeData> Ancestors { get; set; }
        public System.Collections.Generic.IEnumerable<MatterTypeData> Children { get; set; }
        public MatterTypeData MatterType { get; set; }
    }

    public class MatterTypeData
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string ParentId { get; set; }
        public string ShortcutId { get; set; }
        public string CriticalDateSchemeId { get; set; }
        public string Type { get; set; }
        public string DeleteCode { get; set; }
        public string Path { get; set; }
        /// <summary>
        /// MatterCategoryId is the only int here, so a missing value deserializes as 0 rather than
        /// null.
        /// </summary>
        public int MatterCategoryId { get; set; }
        public string CategoryName { get; set; }
        public System.Collections.Generic.IEnumerable<MatterTypeState> States { get; set; }
        public string[] PrecedentProfiles { get; set; }
    }

    public class MatterTypeState
    {
        public string MatterTypeId { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Alias is a string-to-string dictionary with one entry per key in the JSON object.
        /// </summary>
        public System.Collections.Generic.Dictionary<string, string> Alias { get; set; }
        public string DeleteCode { get; set; }
    }

    public class OfficeAppInfo
    {
        [JsonProperty("appGroupId")]
        public string AppGroupId { get; set; }

        [JsonProperty("officeAppId")]
        public string OfficeAppId { get; set; }

        [JsonProperty("appName")]
        public string AppName { get; set; }
    }

    /// <summary>
    /// Both DeleteCode and Version are ints, so an absent value becomes 0.
    /// </summary>
    public class PersonListDTO
    {
        public string PersonId { get; set; }
        public string Salutation { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public int DeleteCode { get; set; }
        public int Version { get; set; }
    }

    /// <summary>
    /// Property names follow the snake_case OAuth 2.0 token response fields.
    /// </summary>
    public class RefreshTokenResponse
    {
        [JsonProperty("access_token")]
        public string AccessToken { get; set; }

        [JsonProperty("refresh_token")]
        public string RefreshToken { get; set; }

        /// <summary>
        /// ExpiresIn is an int; under OAuth 2.0, expires_in counts seconds, so 3600 means one hour.
        /// </summary>
        [JsonProperty("expires_in")]
        public int ExpiresIn { get; set; }

        [JsonProperty("token_type")]
        public string TokenType { get; set; }
    }
}
