/*
 * Spells an integer in words by passing it to a new NumberText instance on each call.
 */
namespace ElriZa.Content.SelriTixter.formatters.NumberText
{
    public static class NumberTextExtensionMethod
    {
        public static string ToText(this int num)
        {
            var numberText = new NumberText();
            return numberText.ToText(num);
        }
    }
}
