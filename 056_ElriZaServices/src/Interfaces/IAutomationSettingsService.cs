/*
 * Contract for automation settings split into seven sections, general, insert field, Excel,
 * Outlook, suggested search, Word and conditional fields, each with its own getter and updater.
 */
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Models;

namespace ElriZa.Services.Interfaces
{
    public interface IAutomationSettingsService
    {
        /// <summary>
        /// Only readable through this contract.
        /// </summary>
        bool ContentDevelopmentEnabled { get; }

        AutomationGeneralSettings GetGeneralSettings();
        AutomationInsertFieldSettings GetInsertFieldSettings();
        AutomationExcelSettings GetExcelSettings();
        AutomationOutlookSettings GetOutlookSettings();
        AutomationSuggestedSearchSettings GetSuggestedSearchSettings();
        AutomationWordSettings GetWordSettings();
        AutomationConditionalFieldsSettings GetConditionalFieldsSettings();

        void UpdateGeneralSettings(AutomationGeneralSettings settings);
        void UpdateInsertFieldSettings(AutomationInsertFieldSettings settings);
        void UpdateOutlookSettings(AutomationOutlookSettings settings);
        void UpdateExcelSettings(AutomationExcelSettings settings);
        void UpdateSuggestedSearchSettings(AutomationSuggestedSearchSettings settings);
        void UpdateWordSettings(AutomationWordSettings settings);
        void UpdateConditionalFieldsSettings(AutomationConditionalFieldsSettings settings);

        /// <summary>
        /// A separate call from the Update methods, which take whole section objects; it takes no
        /// arguments.
        /// </summary>
        void SaveAutomationSettings();
    }
}
