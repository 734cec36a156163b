/*
 * Tag whose Type is read from the bookmark fields config element name on each access.
 */
using ElriZa.Content.Repository;

namespace ElriZa.Services.BookmarkField
{
    public class BookmarkFieldTag
    {
        public string Type => XmlConverterFactory.LeapBookmarkFieldsConfig.ElementName;

        public string Id { get; set;}
    }
}
