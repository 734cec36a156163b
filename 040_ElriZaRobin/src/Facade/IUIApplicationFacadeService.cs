/*
 * Most methods open one dialog: each takes that dialog's input object, and 22 of the 30 members
 * return that dialog's output object. Six members return nothing and two return only a bool, so
 * those callers get no output object back. Five methods also take an Action callback. Four of them
 * default it to null. PreLoadAddressBook and ShowLogViewer take no input at all.
 */
namespace ElriZa.Robin.Facade
{
    using System;

    using ElriZa.Robin.ActivityProperties;
    using ElriZa.Robin.AddressBook;
    using ElriZa.Robin.ApplyContainer;
    using ElriZa.Robin.AssignToMatter;
    using ElriZa.Robin.CarbonCopy;
    using ElriZa.Robin.ConditionalFields;
    using ElriZa.Robin.Calculations.AddEdit;
    using ElriZa.Robin.CheckFields;
    using ElriZa.Robin.Common.CustomMessageBox;
    using ElriZa.Robin.CriticalDateCalculator;
    using ElriZa.Robin.DeleteDocument;
    using ElriZa.Robin.MultiplePrint;
    using ElriZa.Robin.OutlookShare;
    using ElriZa.Robin.Questions.AddEdit;
    using ElriZa.Robin.FieldProperties;
    using ElriZa.Robin.FormatFields;
    using ElriZa.Robin.ImportTemplate;
    using ElriZa.Robin.InputParameter;
    using ElriZa.Robin.Mapping;
    using ElriZa.Robin.ModifyPrecedent;
    using ElriZa.Robin.OverwriteOrDuplicate;
    using ElriZa.Robin.RenameDocument;
    using ElriZa.Robin.ReplaceReferences;
    using ElriZa.Robin.Settings;
    using ElriZa.Robin.ShareDocument;
    using ElriZa.Robin.TableFieldProperties;

    public interface IUIApplicationFacadeService
    {
        /// <summary>
        /// Unlike the other callback-taking methods, this callback has no default value, so every
        /// call must supply an argument for it.
        /// </summary>
        AssignToMatterOutput ShowAssignToMatterDialog(
            AssignToMatterInput assignToMatterInputParams,
            Action callBackAction);

        /// <summary>
        /// Takes only the input object and no callback, the same shape as most of the dialog
        /// methods.
        /// </summary>
        ReplaceReferencesOutput ShowReplaceReferencesDialog(ReplaceReferencesInput replaceReferencesInput);

        ApplyContainerOutput ShowApplyContainerDialog(ApplyContainerInput applyContainerInput, Action callBackAction = null);

        MultiplePrintOutput ShowMultiplePrintDialog(MultiplePrintInput multiplePrintInput);

        FormatFieldsOutput FormatFieldsDialog(FormatFieldsInput formatFieldsInput);

        /// <summary>
        /// Returns the IAttachDocumentOutput interface rather than an output class, so callers read
        /// the chosen attachments, PDF and password options through that interface.
        /// </summary>
        IAttachDocumentOutput ShowOutlookShareDialog(AttachDocumentsInput attachDocumentsInput, Action callBackAction = null);

        RenameDocumentOutput ShowRenameDocumentDialog(RenameDocumentInput renameDocInput);

        CarbonCopyOutput ShowCarbonCopyDialog(CarbonCopyInput carbonCopyInput, Action callbackAction = null);

        /// <summary>
        /// Returns nothing, so a caller gets no result object from the share dialog.
        /// </summary>
        void ShowShareDocumentDialog(ShareDocumentInput shareDocInput);

        /// <summary>
        /// Returns nothing even though it accepts a callback; the optional callback defaults to
        /// null.
        /// </summary>
        void ShowInputParametersDialog(InputParameterInput inputParametersInput, Action callBackAction = null);

        ImportTemplateOutput ShowImportTemplateDialog(ImportTemplateInput importTemplateInput);

        MappingOutput ShowMappingDialog(MappingInput mappingInput);

        /// <summary>
        /// The question and group dialogs share one input type and one output type; only the method
        /// called decides which of the two opens.
        /// </summary>
        AddEditQuestionWindowOutput ShowAddEditQuestionDialog(AddEditQuestionWindowInput addEditQuestionWindowInput);

        AddEditQuestionWindowOutput ShowAddEditGroupDialog(AddEditQuestionWindowInput addEditQuestionWindowInput);

        /// <summary>
        /// Returns only a bool, so the caller receives no calculation data through this call.
        /// </summary>
        bool ShowCalculationDialog(AddEditCalculationWindowInput addEditCalculationWindowInput);

        AddressBookOutput ShowAddressBookDialog(AddressBookInput addressBookInput);

        /// <summary>
        /// Returns a bool instead of an output object.
        /// </summary>
        bool ShowCustomMessageBox(CustomMessageBoxInput customMessageBoxInput);

        /// <summary>
        /// Has no input or result, unlike ShowAddressBookDialog, which takes an AddressBookInput
        /// and returns an AddressBookOutput.
        /// </summary>
        void PreLoadAddressBook();

        SettingsOutput ShowSettingsDialog(SettingsInput settingsInput);

        ActivityPropertiesOutput ShowActivityPropertiesDialog(ActivityPropertiesInput activityPropertiesInput);

        /// <summary>
        /// Named without Dialog but follows the same shape, taking the table field properties input
        /// and returning an output object.
        /// </summary>
        TablePropertiesOutput ShowTableProperties(TableFieldPropertiesInput tableFieldPropertiesInput);

        /// <summary>
        /// Returns nothing, unlike ShowTableProperties, which returns a TablePropertiesOutput.
        /// </summary>
        void ShowFieldPropertiesDialog(FieldPropertiesInput fieldPropertiesInput);

        CriticalDateCalculatorOutput ShowCriticalDateCalculatorDialog(CriticalDateCalculatorInput criticalDateCalculatorInput);

        DeleteDocumentOutput ShowDeleteDocumentDialog(DeleteDocumentInput deleteDocInput);

        void ShowUserConsentDialog(UserConsentInput userConsentInput);

        AddEditConditionalFieldOutput ShowAddEditConditionalFieldDialog(AddEditConditionalFieldInput addEditConditionalFieldInput);

        void ShowLogViewer();

        /// <summary>
        /// Named Perform rather than Show, yet it takes an input and returns an output object like
        /// the dialog methods.
        /// </summary>
        CheckFieldsOutput PerformCheckFields(CheckFieldsInput input);

        OverwriteOrDuplicateOutput ShowOverwriteOrDuplicateDialog(OverwriteOrDuplicateInput input);

        ModifyPrecedentOutput ShowModifyPrecedentDialog(ModifyPrecedentInput modifyPrecedentInput);
    }
}
