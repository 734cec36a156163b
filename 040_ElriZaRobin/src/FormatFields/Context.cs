/*
 * Holds the values the format window and its view models share, filled from FormatFieldsInput by
 * AutoMapper.
 */
namespace ElriZa.Robin.FormatFields
{
    public class Context : IContext
    {
        public string WindowTitle { get ; set ; }
        public bool IsFieldTypeBoolean { get ; set ; }
        public int ContentControlsCount { get ; set ; }
        public int MergeFieldsCount { get ; set ; }
        public string FormatString { get; set; }
    }
}
