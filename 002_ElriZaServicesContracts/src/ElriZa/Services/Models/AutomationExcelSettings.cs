/*
 * Excel automation switches; both start true unless something sets them false.
 */
namespace ElriZa.Services.Models
{
    public class AutomationExcelSettings
    {
        public bool ScreenUpdating { get; set; } = true;

        public bool PromptForReasonOnDocumentSave { get; set; } = true;
    }
}
