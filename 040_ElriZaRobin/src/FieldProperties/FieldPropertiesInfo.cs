/*
 * Holds values read from one content control's Tag, with the mapping type as a display name, plus
 * the control itself for writing back.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Robin.FieldProperties
{
    public class FieldPropertiesInfo
    {
        public string Id { get; set; }
        public string FieldType { get; set; }
        public string MappingType { get; set; }
        public string Mapping { get; set; }
        public string Index { get; set; }
        public ContentControl ContentControl { get; set; } 
    }
}
