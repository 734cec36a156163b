/*
 * Describes a table without JSON attributes, so Newtonsoft binds keys by property name, matched
 * case-insensitively when reading.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
    public class TableDTO
    {
        public string Id { get; set; }
        public string ClassName { get; set; }
        public string TableName { get; set; }
        public bool BasedOnCard { get; set; }
        public bool Singleton { get; set; }
        /// <summary>
        /// DeleteCode is a bool in this type.
        /// </summary>
        public bool DeleteCode { get; set; }
        public bool ApiTable { get; set; }
        public string TableType { get; set; }
    }
}
