using System.Collections.Generic;
using ElriZa.Content.Models;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    /// <summary>
    /// One content control found by a bindings fixer, with what its tag maps to; the validator
    /// sets IsValid and Value, the fixer then binds valid ones.
    /// </summary>
    public class ContentControlFieldBundle
    {
        public ContentControl ContentControl { get; set; }
        public IField Field { get; set; }
        public string Xpath { get; set; }
        public string MappingType { get; set; }
        public string Mapping { get; set; }
        public string Format { get; set; }
        public Newtonsoft.Json.Linq.JObject Tag { get; set; }
        public IList<ColumnBundle> Columns { get; set; } = new List<ColumnBundle>();
        public bool IsValid { get; set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// One column of a repeating section: the cell's content control and the field it shows.
    /// </summary>
    public class ColumnBundle
    {
        public string ColumnName { get; set; }
        public ContentControl ContentControl { get; set; }
        public string Xpath { get; set; }
        public string Format { get; set; }
    }
}
