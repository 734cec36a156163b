/*
 * Reduces any type name ending in "Text" to "Text" (for example, "RichText" becomes "Text") and
 * returns other values unchanged.
 */
namespace ElriZa.Robin.Utility
{
    public static class DataTypeUtil
    {
        public static string GetDataTypeFriendlyName(string dataType)
        {
            if (string.IsNullOrEmpty(dataType) || !dataType.EndsWith("Text"))
            {
                return dataType;
            }
            return "Text";
        }
    }
}
