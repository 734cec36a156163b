namespace ElriZa.Services.Utils
{
    /// <summary>
    /// An empty field is written as a single space so its bookmark keeps a range (see
    /// AlbeRelBookmarkService); reading it back gives the empty value again.
    /// </summary>
    public static class FieldUtil
    {
        public const string Filler = " ";

        public static string ReturnFillerOnEmpty(string value)
        {
            return string.IsNullOrEmpty(value) ? Filler : value;
        }

        public static string ReturnEmptyIfFiller(string text)
        {
            return text == null || text == Filler || text == Filler + "\r" ? string.Empty : text;
        }
    }
}
