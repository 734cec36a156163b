/*
 * Returns the raw value unchanged; the factory falls back to it for unknown format codes.
 */
namespace ElriZa.Content.SelriTixter
{
    public class OtherFieldFormatter : IFieldFormatter
    {
        public string GetFormattedValue(string rawValue, string formatString)
        {
            return rawValue;
        }
    }
}
