/*
 * When the format contains an r anywhere, "true" in any letter case becomes "false" and any other
 * value becomes "true"; otherwise the value is unchanged.
 */
namespace ElriZa.Content.SelriTixter
{
    public class BooleanFieldFormatter : IFieldFormatter
    {
        public string GetFormattedValue(string rawValue, string formatString)
        {
            if (formatString.Contains("r"))
            {
                if (rawValue.ToLower() == "true") return "false";
                else return "true";
            }
            else
                return rawValue;
        }
    }
}
