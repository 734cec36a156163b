/*
 * Carries the caller's settings for the bookmark-fields control; Mode defaults to
 * InsertFieldsMode.Text when not set.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services;

namespace ElriZa.Robin.BookmarkFields
{
    public class BookmarkFieldsUserControlInput
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public InsertFieldsMode Mode { get; set; } = InsertFieldsMode.Text;
        public bool ContentDevelopmentEnabled { get; set; }
    }
}
