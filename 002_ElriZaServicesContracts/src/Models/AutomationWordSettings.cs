/*
 * Groups options under behaviour, ribbon and field shading headings; members with no initializer
 * start false, and the integer limit starts at zero.
 */
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Services.Contracts.Models
{
    public class AutomationWordSettings
    {
        /* Behaviour */
        public bool LockEmbeddedFields { get; set; }
        public bool SaveTemplatesOnClose { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public bool ShowPrintDialog { get; set; }
        public bool ShowConditionalFields { get; set; }
        public bool PromptForReasonOnDocumentSave { get; set; }

        /* Ribbon */
        public bool LEAPTabAsDefault { get; set; } = true;
        public bool ShowMailingsTab { get; set; } = true;

        /* Field shading */
        public bool ShadeContentControlFields { get; set; }
        public bool ApplyFieldShadingPrompt { get; set; }
        /// <summary>
        /// There is no initializer, so this limit is zero unless a caller or the deserializer sets
        /// it.
        /// </summary>
        public int FieldHighlightContentControlLimit { get; set; }
        public bool UpdateFieldsAtPrint { get; set; } = true;
        public bool ApplyFieldShadingOnDocumentOpen { get; set; } = true;

        /// <summary>
        /// This enum property has no initializer, so a new instance holds the enum's zero value.
        /// </summary>
        public SaveDocumentBehavior PromptDocumentBehaviorSelection { get; set; }
    }
}
