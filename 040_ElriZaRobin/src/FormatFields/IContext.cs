/*
 * Context for formatting fields: a boolean-type flag, content control and merge field counts,
 * window title and format string.
 */
namespace ElriZa.Robin.FormatFields
{
    public interface IContext
    {
        bool IsFieldTypeBoolean { get; set; }

        int ContentControlsCount { get; set; }

        int MergeFieldsCount { get; set; }

        string WindowTitle { get; set; }

        string FormatString { get; set; }
    }
}
