/*
 * Holds the current document, the content-development flag and the insert mode, which the
 * bookmark-fields view model reads; all three are plain settable properties.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services;

namespace ElriZa.Robin.BookmarkFields
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public InsertFieldsMode Mode { get; set; }
    }
}
