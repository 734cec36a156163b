using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.BookmarkFields
{
    public class BookmarkFieldsUserControlInput
    {
        /// <summary>
        /// Fields are inserted as text unless the caller chooses another mode.
        /// </summary>
        public InsertFieldsMode Mode { get; set; } = InsertFieldsMode.Text;
        public bool ContentDevelopmentEnabled { get; set; }
    }
}
