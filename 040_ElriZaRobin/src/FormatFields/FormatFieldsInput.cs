/*
 * Caller-supplied settings for the format window; AutoMapper copies its same-named properties onto
 * Context when the window starts.
 */
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.FormatFields
{
    public class FormatFieldsInput : WindowInputBase, IContext
    {
        public int ContentControlsCount { get; set; }
        public int MergeFieldsCount { get; set; }
        public bool IsFieldTypeBoolean { get; set; }
        public string FormatString { get; set; }
    }
}
