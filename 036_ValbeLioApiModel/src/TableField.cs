/*
 * Models merge-field lookup responses: a TableField pairs a merge field path with the table and
 * field it maps to, plus a status string. The response wrappers hold either one TableField or an
 * array of them, each with a type string.
 */
using Newtonsoft.Json;
using System;

namespace ValbeLio.Api.Model
{
    public class TableField : IEquatable<TableField>
    {
        [JsonProperty("mergeField")]
        public MergeField MergeField { get; set; }

        [JsonProperty("result")]
        public Result Result { get; set; }

        [JsonProperty("status")] 
        public string Status { get; set; }
        
        /// <summary>
        /// Compares path, field id, table id and table name in that order using ordinal,
        /// case-sensitive string equality, and returns false at the first mismatch; Status is
        /// ignored. A null other gives false, because each ?. chain yields null and
        /// string.Equals(null) is false. Example: two items with the same path and ids but
        /// different table names are not equal.
        /// </summary>
        public bool Equals(TableField other)
        {
            if (MergeField.Path.Equals(other?.MergeField?.Path))
            {
                if (Result.FieldId.Equals(other?.Result?.FieldId))
                {
                    if (Result.TableId.Equals(other?.Result?.TableId))
                    {
                        return Result.TableName.Equals(other?.Result?.TableName);
                    }
                }
            }

            return false;
        }
    }


    public class MergeField
    {
        [JsonProperty("path")]
        public string Path { get; set; }
    }


    public class Result
    {
        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("tableId")]
        public string TableId { get; set; }

        [JsonProperty("tableName")]
        public string TableName { get; set; }
    }


    public class TableFieldResponse
    {
        [JsonProperty("data")]
        public TableField Data { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }
    }


    public class TableFieldsResponse
    {
        [JsonProperty("data")]
        public TableField[] Data { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }
    }
}
