/*
 * Matter record read from JSON, with lower-case keys mapped onto clearer property names through
 * JsonProperty. Every string starts empty, so a key missing from the payload leaves "" rather than
 * null. An explicit JSON null still sets null, because that is the serializer's default handling.
 */
using Newtonsoft.Json;

public class GetMatterResponse
{
    /// <summary>
    /// Has no JsonProperty, so it binds by its own name. It stays true unless the payload supplies
    /// a value.
    /// </summary>
    public bool IsArchivedMatter { get; set; } = true;

    [JsonProperty("matterId")] public string Id { get; set; } = string.Empty;

    [JsonProperty("accessible")] public bool UserHasAccess { get; set; }

    [JsonProperty("responsibleuserid")] public string Responsible { get; set; } = string.Empty;

    [JsonProperty("actinguserid")] public string Acting { get; set; } = string.Empty;

    [JsonProperty("assistinguserid")] public string Assisting { get; set; } = string.Empty;

    [JsonProperty("credituserid")] public string Credit { get; set; } = string.Empty;

    [JsonProperty("customdesc")] public string CustomDescription { get; set; } = string.Empty;

    [JsonProperty("firstdesc")] public string FirstDescription { get; set; } = string.Empty;

    [JsonProperty("firstdesclong")] public string FirstDescriptionLong { get; set; } = string.Empty;

    [JsonProperty("seconddesc")] public string SecondDescription { get; set; } = string.Empty;

    [JsonProperty("filenumber")] public string FileNumber { get; set; } = string.Empty;

    [JsonProperty("mattertype")] public string Type { get; set; } = string.Empty;

    [JsonProperty("state")] public string State { get; set; } = string.Empty;

    [JsonProperty("staffinitials")] public string Staff { get; set; } = string.Empty;

    [JsonProperty("matterstatus")] public string Status { get; set; } = string.Empty;
}
