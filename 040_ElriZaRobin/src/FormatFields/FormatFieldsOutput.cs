/*
 * Result of the format window: the format chosen when OK succeeded.
 */
using ElriZa.Content.SelriTixter;

namespace ElriZa.Robin.FormatFields
{
    public class FormatFieldsOutput
    {
        public ElriZa.Content.SelriTixter.FieldFormat SelectedFormat { get; set; }
    }
}
