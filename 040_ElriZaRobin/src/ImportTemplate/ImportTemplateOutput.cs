/*
 * Carries a single selected LeapTemplate as the import-template result.
 */
using ElriZa.Templates.AppData;

namespace ElriZa.Robin.ImportTemplate
{
    public class ImportTemplateOutput
    {
        public LeapTemplate SelectedLeapTemplate { get; set; }
    }
}
