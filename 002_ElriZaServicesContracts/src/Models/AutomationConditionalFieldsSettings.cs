/*
 * Holds one option, ShowInstructionsPane, which is on unless set otherwise.
 */
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Services.Contracts.Models
{
    public class AutomationConditionalFieldsSettings
    {
        public bool ShowInstructionsPane { get; set; } = true;
    }
}
