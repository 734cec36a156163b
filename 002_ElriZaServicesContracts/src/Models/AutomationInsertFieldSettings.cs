/*
 * Holds one option, ShowHiddenFields, which starts off false.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class AutomationInsertFieldSettings
    {
        public bool ShowHiddenFields { get; set; } = false;
    }
}
