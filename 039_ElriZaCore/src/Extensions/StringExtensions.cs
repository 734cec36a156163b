namespace ElriZa.Core.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Writes each tab of the XML text as the character reference &amp;#9;, so that tabs in attribute values
        /// survive XML parsing (which turns a literal tab in an attribute into a space).
        /// </summary>
        public static string EncodeHtmlTabCharacters(this string xml)
        {
            return xml?.Replace("\t", "&#9;");
        }
    }
}
