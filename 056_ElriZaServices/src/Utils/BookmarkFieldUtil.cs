using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.Utils
{
    /// <summary>
    /// A bookmark field's Word bookmark is named after its id: Word names must start with a
    /// letter and hold only letters, digits and underscores, so the id's hyphens are dropped.
    /// </summary>
    public static class BookmarkFieldUtil
    {
        private const string BookmarkPrefix = "LEAP";

        public static string GetBookmarkName(string bookmarkFieldId)
        {
            return BookmarkPrefix + (bookmarkFieldId ?? string.Empty).Replace("-", string.Empty);
        }

        /// <summary>
        /// Null when the document holds no bookmark of that name.
        /// </summary>
        public static Bookmark GetBookmark(Bookmarks bookmarks, string bookmarkFieldId)
        {
            var name = GetBookmarkName(bookmarkFieldId);
            return bookmarks != null && bookmarks.Exists(name) ? bookmarks[name] : null;
        }
    }
}
