/*
 * Describes one table of field information: ids and names, fields as a JSON array, an optional
 * JSON schema, a count and type, and AlbeRel entries.
 */
namespace ElriZa.Robin.Common.FieldInfoList
{
    public interface LEAPTable
    {
        string tableName { get; set; }
        string id { get; set; }
        string docName { get; set; }
        string fileOrder { get; set; }
        Newtonsoft.Json.Linq.JArray fields { get; set; }
        string className { get; set; }
        Newtonsoft.Json.Schema.JSchema apiSchema { get; set; }
        int tableCount { get; set; }
        bool apiTable { get; set; }
        string tableType { get; set; }
        /// <summary>
        /// Get-only, so callers can change the list's contents but cannot assign a new list.
        /// </summary>
        System.Collections.Generic.List<AlbeRel> AlbeRels { get; }

        LEAPTable Copy();
    }
}
