/*
 * A view model for a settings window that edits automation settings for one host application. The
 * host is picked by the context's SourceApplication string, which must be "Word", "Outlook" or
 * "Excel". The constructor resolves the settings and maintenance services, wires the commands and
 * sets the label text. Init then copies the host's stored settings into bindable properties. OK
 * writes them back through the matching update calls, saves, builds a SettingsOutput snapshot and
 * publishes CloseWindowEvent with true. Cancel publishes false and writes nothing. Any other host
 * string makes both Init and OK throw.
 */
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace ElriZa.Robin.Settings
{
    /// <summary>
    /// Bindable view model built on Prism's BindableBase. Every property setter goes through
    /// SetProperty, which stores the value and raises PropertyChanged only when it differs from the
    /// current value. Most state is a flat set of per-host properties, and only the set matching
    /// SourceApplication is loaded and saved in a given window.
    /// </summary>
    public class SettingsWindowViewModel : Prism.Mvvm.BindableBase
    {
        #region Fields
        /// <summary>
        /// Host context. Its SourceApplication string drives every branch below, and it also
        /// supplies the session objects and the ShowWordBookmark and
        /// ShowEnableAutotimeForAttachmentOption flags.
        /// </summary>
        private readonly IContext _context;
        private readonly IAutomationSettingsService _automationSettingsService;
        private readonly Prism.Events.IEventAggregator _eventAggregator;
        /// <summary>
        /// Set only in the Outlook branch of Init. The Outlook branch of ExecuteOkCommand changes
        /// DocListSource on this same instance and sends it back. Any other general settings it
        /// carries are therefore written back as they were loaded. This relies on Init having run
        /// first for Outlook.
        /// </summary>
        private AutomationGeneralSettings _automationGeneralSettings;
        /// <summary>
        /// Resolved through the service locator in the constructor, like the settings service. Used
        /// only by the two maintenance commands.
        /// </summary>
        private IAutomationMaintenanceService _automationMaintenanceService;
        #endregion

        #region General

        #region Fields
        private string _titleResource;
        private string _aboutButtonResource;
        private string _okButtonResource;
        private string _cancelButtonResource;
        #endregion

        #region Commands
        /// <summary>
        /// Runs the synchronous contacts-folder cleanup and reports the outcome in a message box.
        /// </summary>
        public Prism.Commands.DelegateCommand CleanContactsFolderCommand { get; private set; }

        /// <summary>
        /// Runs the asynchronous matter-based cache cleanup and reports the outcome in a message
        /// box.
        /// </summary>
        public Prism.Commands.DelegateCommand ClearSuggestedContactsCommand { get; private set; }

        public Prism.Commands.DelegateCommand OkCommand { get; private set; }

        public Prism.Commands.DelegateCommand CancelCommand { get; private set; }

        #endregion

        /// <summary>
        /// Order matters here. The label resources must be set before Init, because Init appends
        /// the host name to whatever TitleResource already holds. Both services come from
        /// ServiceLocator rather than the constructor, so they must be registered before this view
        /// model is created. An unsupported SourceApplication makes Init throw, so construction
        /// itself fails.
        /// </summary>
        public SettingsWindowViewModel(IContext context, Prism.Events.IEventAggregator eventAggregator)
        {
            this._context = context;
            this._automationSettingsService = ServiceLocator.Resolve<IAutomationSettingsService>();
            this._automationMaintenanceService = ServiceLocator.Resolve<IAutomationMaintenanceService>();
            this._eventAggregator = eventAggregator;

            this.InitCommands();

            // Only a Word host gets localised text, including the Word-specific labels. Outlook
            // and Excel get the fixed English strings from SetDefaultResources, and the Word label
            // properties stay null for them.
            if (this._context.SourceApplication == "Word")
            {
                this.SetLocalisationResources();
            }
            else
            {
                this.SetDefaultResources();
            }
            
            this.Init();
        }

        /// <summary>
        /// The commands are created without a CanExecute predicate, so they are always enabled
        /// regardless of host. The maintenance commands still read Outlook-related session objects
        /// from the context.
        /// </summary>
        private void InitCommands()
        {
            this.OkCommand = new Prism.Commands.DelegateCommand(this.ExecuteOkCommand);
            this.CancelCommand = new Prism.Commands.DelegateCommand(this.ExecuteCancelCommand);
            this.CleanContactsFolderCommand = new Prism.Commands.DelegateCommand(this.ExecuteCleanContactsFolderCommand);
            this.ClearSuggestedContactsCommand = new Prism.Commands.DelegateCommand(this.ExecuteClearSuggestedContactsCommand);
        }

        /// <summary>
        /// Looks up each label by its resource key. This covers the four window-level labels plus
        /// the Word header, bookmarks and general-options labels shown for a Word host.
        /// </summary>
        private void SetLocalisationResources()
        {
            this.TitleResource = LocalisationUtils.GetResource("settingsWindow_Title");
            this.AboutButtonResource = LocalisationUtils.GetResource("settingsWindow_AboutButton_Label");
            this.OkButtonResource = LocalisationUtils.GetResource("settingsWindow_OKButton_Label");
            this.CancelButtonResource = LocalisationUtils.GetResource("settingsWindow_CancelButton_Label");

            this.HeaderResource = LocalisationUtils.GetResource("wordSettingsUserControl_Header_Label");
            this.ShowBookmarksResource = LocalisationUtils.GetResource("wordSettingsUserControl_ShowBookmarks_Label");

            this.GeneralHeaderResource = LocalisationUtils.GetResource("wordGeneralOptionsUserControl_Header_Label");
            this.ScreenUpdatingWordResource = LocalisationUtils.GetResource("wordGeneralOptionsUserControl_ScreenUpdating_Label");
            this.PromptForReasonOnDocumentSaveWordResource = LocalisationUtils.GetResource("wordGeneralOptionsUserControl_Reason_Label");
            this.ApplyFieldShadingOnDocumentOpenResource = LocalisationUtils.GetResource("wordGeneralOptionsUserControl_ApplyFieldShading_Label");
            this.ApplyFieldShadingPromptResource = LocalisationUtils.GetResource("wordGeneralOptionsUserControl_PromptFieldShadingLimit_Label");
            this.DocumentFieldCountLimitResource = LocalisationUtils.GetResource("wordGeneralOptionsUserControl_DocumentFieldCountLimit_Label");
        }
        

        /// <summary>
        /// General properties/resources..
        /// </summary>
        private void SetDefaultResources()
        {
            // This is the base title only. Init later appends a space and the host name, so for an
            // Outlook host the title ends in "Microsoft Outlook".
            this.TitleResource = "Orbit Automation Options for Microsoft";
            this.AboutButtonResource = "About";
            this.OkButtonResource = "OK";
            this.CancelButtonResource = "Cancel";
        }

        public string SourceApplication
        {
            get { return this._context.SourceApplication; }
        }

        /// <summary>
        /// Null until OK succeeds. SetOutput assigns it just before the close event is published,
        /// so a subscriber handling that event can read it. Cancel never assigns it.
        /// </summary>
        public SettingsOutput Output { get; set; }
        
        /// <summary>
        /// Window title. Its final value is the resource or default text plus " " plus
        /// SourceApplication, built in Init.
        /// </summary>
        public string TitleResource
        {
            get { return this._titleResource; }
            set { this.SetProperty(ref this._titleResource, value); }
        }

        public string AboutButtonResource
        {
            get { return this._aboutButtonResource; }
            set { this.SetProperty(ref this._aboutButtonResource, value); }
        }

        public string OkButtonResource
        {
            get { return this._okButtonResource; }
            set { this.SetProperty(ref this._okButtonResource, value); }
        }

        public string CancelButtonResource
        {
            get { return this._cancelButtonResource; }
            set { this.SetProperty(ref this._cancelButtonResource, value); }
        }
        #endregion

        #region Word

        #region Fields
        private string _headerResource;
        private string _showBookmarksResource;
        private string _generalHeaderResource;
        private string _screenUpdatingWordResource;
        private string _promptForReasonOnDocumentSaveWordResource;
        private string _applyFieldShadingOnDocumentOpenResource;
        private string _applyFieldShadingPromptResource;
        private string _documentFieldCountLimitResource;

        #endregion
        #endregion

        #region Word

        #region Fields
        //General properties/resources
        private bool _screenUpdatingWord;
        private bool _leapTabAsDefault;
        private bool _promptForReasonOnDocumentSaveWord;
        private bool _showMailingsTab;
        private bool _showBookmarks;

        private bool _applyFieldShadingOnDocumentOpen;
        private bool _applyFieldShadingPrompt;
        /// <summary>
        /// Loaded from and saved to the Word settings unchanged. This class does no range check, so
        /// zero or negative values pass straight through.
        /// </summary>
        private int _fieldHighlightContentControlLimit;

        /// <summary>
        /// Display names of every SaveDocumentBehavior value, ordered by underlying value as
        /// Enum.GetValues returns them. Filled only for a Word host.
        /// </summary>
        private List<string> _promptDocumentBehaviorOptions;
        /// <summary>
        /// The selection is held as a display string, not as the enum. GetEnumFromDisplayName turns
        /// it back into a SaveDocumentBehavior on OK, so it must match one of the names in the
        /// options list.
        /// </summary>
        private string _selectedPromptDocumentBehaviorOption;
        #endregion

        #region Properties
        //General properties/resources
        public bool ScreenUpdatingWord
        {
            get { return this._screenUpdatingWord; }
            set { this.SetProperty(ref this._screenUpdatingWord, value); }
        }

        public bool LeapTabAsDefault
        {
            get { return this._leapTabAsDefault; }
            set { this.SetProperty(ref this._leapTabAsDefault, value); }
        }

        public bool PromptForReasonOnDocumentSaveWord
        {
            get { return this._promptForReasonOnDocumentSaveWord; }
            set { this.SetProperty(ref this._promptForReasonOnDocumentSaveWord, value); }
        }

        public bool ShowMailingsTab
        {
            get { return this._showMailingsTab; }
            set => SetProperty(ref _showMailingsTab, value);
        }

        public bool ShowBookmarks
        {
            get { return this._showBookmarks; }
            set { this.SetProperty(ref this._showBookmarks, value); }
        }

        public bool ApplyFieldShadingOnDocumentOpen
        {
            get { return this._applyFieldShadingOnDocumentOpen; }
            set { this.SetProperty(ref this._applyFieldShadingOnDocumentOpen, value); }
        }

        public bool ApplyFieldShadingPrompt
        {
            get { return this._applyFieldShadingPrompt; }
            set { this.SetProperty(ref this._applyFieldShadingPrompt, value); }
        }

        public int FieldHighlightContentControlLimit
        {
            get { return this._fieldHighlightContentControlLimit; }
            set { this.SetProperty(ref this._fieldHighlightContentControlLimit, value); }
        }

        public string HeaderResource
        {
            get { return this._headerResource; }
            set { this.SetProperty(ref this._headerResource, value); }
        }

        public string ShowBookmarksResource
        {
            get { return this._showBookmarksResource; }
            set { this.SetProperty(ref this._showBookmarksResource, value); }
        }

        public string GeneralHeaderResource
        {
            get { return this._generalHeaderResource; }
            set { this.SetProperty(ref this._generalHeaderResource, value); }
        }

        public string ScreenUpdatingWordResource
        {
            get { return this._screenUpdatingWordResource; }
            set { this.SetProperty(ref this._screenUpdatingWordResource, value); }
        }

        public string PromptForReasonOnDocumentSaveWordResource
        {
            get { return this._promptForReasonOnDocumentSaveWordResource; }
            set { this.SetProperty(ref this._promptForReasonOnDocumentSaveWordResource, value); }
        }

        public string ApplyFieldShadingOnDocumentOpenResource
        {
            get { return this._applyFieldShadingOnDocumentOpenResource; }
            set { this.SetProperty(ref this._applyFieldShadingOnDocumentOpenResource, value); }
        }

        public string ApplyFieldShadingPromptResource
        {
            get { return this._applyFieldShadingPromptResource; }
            set { this.SetProperty(ref this._applyFieldShadingPromptResource, value); }
        }

        public string DocumentFieldCountLimitResource
        {
            get { return this._documentFieldCountLimitResource; }
            set { this.SetProperty(ref this._documentFieldCountLimitResource, value); }
        }

        public List<string> PromptDocumentBehaviorOptions
        {
            get { return _promptDocumentBehaviorOptions; }
            set => SetProperty(ref _promptDocumentBehaviorOptions, value);
        }

        /// <summary>
        /// Bound selection for the save-behavior list. It is also copied as a string into
        /// SettingsOutput.PromptDocumentBehaviorSelectionWord.
        /// </summary>
        public string SelectedPromptDocumentBehaviorOptionWord
        {
            get { return this._selectedPromptDocumentBehaviorOption; }
            set { this.SetProperty(ref this._selectedPromptDocumentBehaviorOption, value); }
        }
        #endregion

        #endregion

        #region Outlook

        #region Fields
        //General properties
        private bool _cleanContactsAtStartup;
        private bool _cleanMatterBasedCache;
        private bool _useOutlookAddressBook;
        private bool _includeClientNameInSubject;
        private bool _autoRouting;
        private bool _moveAssignedEmail;
        private bool _closeAssignedEmail;
        private bool _createDocumentCompletesTask;
        private bool _moveAssignedTask;
        private bool _suggestMatters;
        private bool _includeSubject;

        /// <summary>
        /// Fixed choices for the attachment source. Init and OK translate them to and from the
        /// doc-list source by exact string comparison, so renaming either entry changes how the
        /// selection is saved.
        /// </summary>
        private List<string> _attachmentSourceList = new List<string> { "Local", "Online" };
        /// <summary>
        /// Holds "Local" or "Online" after Init for Outlook. OK maps "Online" to Server and any
        /// other value, null included, to FileSystem.
        /// </summary>
        private string _selectedAttachmentSource;

        private bool _setCurrentDateToEmails;
        private bool _assignLeapCategoryToEmails;
        private bool _enableAutotimeForAttachments;
        /// <summary>
        /// Comes from the context rather than the stored Outlook settings, and is never written
        /// back on OK.
        /// </summary>
        private bool _showEnableAutotimeForAttachmentOption;
        /// <summary>
        /// Copied to and from the Outlook settings without any bounds check in this class.
        /// </summary>
        private int _maxActivityPropertyTime;
        private int _previewMailAutotimeEntryMinSeconds;
        #endregion

        #region Properties
        //General properties
        public bool CleanContactsAtStartup
        {
            get { return this._cleanContactsAtStartup; }
            set { this.SetProperty(ref this._cleanContactsAtStartup, value); }
        }

        public bool CleanMatterBasedCache
        {
            get { return this._cleanMatterBasedCache; }
            set { this.SetProperty(ref this._cleanMatterBasedCache, value); }
        }

        public bool UseOutlookAddressBook
        {
            get { return this._useOutlookAddressBook; }
            set { this.SetProperty(ref this._useOutlookAddressBook, value); }
        }

        public bool IncludeClientNameInSubject
        {
            get { return this._includeClientNameInSubject; }
            set { this.SetProperty(ref this._includeClientNameInSubject, value); }
        }

        public bool AutoRouting
        {
            get { return this._autoRouting; }
            set { this.SetProperty(ref this._autoRouting, value); }
        }

        public bool MoveAssignedEmail
        {
            get { return this._moveAssignedEmail; }
            set { this.SetProperty(ref this._moveAssignedEmail, value); }
        }

        public bool CloseAssignedEmail
        {
            get { return this._closeAssignedEmail; }
            set { this.SetProperty(ref this._closeAssignedEmail, value); }
        }

        public bool CreateDocumentCompletesTask
        {
            get { return this._createDocumentCompletesTask; }
            set { this.SetProperty(ref this._createDocumentCompletesTask, value); }
        }

        public bool MoveAssignedTask
        {
            get { return this._moveAssignedTask; }
            set { this.SetProperty(ref this._moveAssignedTask, value); }
        }

        public bool SuggestMatters
        {
            get { return this._suggestMatters; }
            set { this.SetProperty(ref this._suggestMatters, value); }
        }

        public bool IncludeSubject
        {
            get { return this._includeSubject; }
            set { this.SetProperty(ref this._includeSubject, value); }
        }
        
        public List<string> AttachmentSourceList
        {
            get { return this._attachmentSourceList; }
            set { this.SetProperty(ref this._attachmentSourceList, value); }
        }

        public string SelectedAttachmentSource
        {
            get { return this._selectedAttachmentSource; }
            set { this.SetProperty(ref this._selectedAttachmentSource, value); }
        }
        
        public bool SetCurrentDateToEmails
        {
            get { return this._setCurrentDateToEmails; }
            set { this.SetProperty(ref this._setCurrentDateToEmails, value); }
        }

        public bool AssignLeapCategoryToEmails
        {
            get { return _assignLeapCategoryToEmails; }
            set => SetProperty(ref _assignLeapCategoryToEmails, value);
        }

        public bool EnableAutotimeForAttachments
        {
            get { return _enableAutotimeForAttachments; }
            set => SetProperty(ref _enableAutotimeForAttachments, value);
        }
        
        /// <summary>
        /// Read-only in effect: Init sets it from the context, and nothing in this class saves it.
        /// </summary>
        public bool ShowEnableAutotimeForAttachmentOption
        {
            get { return _showEnableAutotimeForAttachmentOption; }
            set { this.SetProperty(ref this._showEnableAutotimeForAttachmentOption, value); }
        }

        public int MaxActivityPropertyTime
        {
            get { return _maxActivityPropertyTime; }
            set { this.SetProperty(ref this._maxActivityPropertyTime, value); }
        }

        /// <summary>
        /// Copied to and from the Outlook settings as given. No minimum is enforced in this class.
        /// </summary>
        public int PreviewMailAutotimeEntryMinSeconds
        {
            get { return _previewMailAutotimeEntryMinSeconds; }
            set => SetProperty(ref _previewMailAutotimeEntryMinSeconds, value);
        }
        #endregion
        #endregion

        #region Excel

        #region Fields
        //General properties
        private bool _screenUpdatingExcel;
        private bool _promptForReasonOnDocumentSaveExcel;
        #endregion

        #region Properties
        //General properties
        public bool ScreenUpdatingExcel
        {
            get { return this._screenUpdatingExcel; }
            set { this.SetProperty(ref this._screenUpdatingExcel, value); }
        }

        public bool PromptForReasonOnDocumentSaveExcel
        {
            get { return this._promptForReasonOnDocumentSaveExcel; }
            set { this.SetProperty(ref this._promptForReasonOnDocumentSaveExcel, value); }
        }
        #endregion

        #endregion

        #region Methods
        /// <summary>
        /// Loads the current values for the host named by SourceApplication. Only that host's
        /// properties are filled, and the rest keep their defaults of false, 0 or null. For
        /// example, with an Excel host every Word and Outlook flag stays false.
        /// </summary>
        private void Init()
        {
            //set window title
            this.TitleResource = this.TitleResource + " " + this._context.SourceApplication;

            if (this._context.SourceApplication == "Word")
            {
                //get global word settings
                AutomationWordSettings wordSettingsModel = this._automationSettingsService.GetWordSettings();

                //general
                this.ScreenUpdatingWord = wordSettingsModel.ScreenUpdating;
                this.LeapTabAsDefault = wordSettingsModel.LEAPTabAsDefault;
                this.PromptForReasonOnDocumentSaveWord = wordSettingsModel.PromptForReasonOnDocumentSave;
                this.ShowMailingsTab = wordSettingsModel.ShowMailingsTab;
                // Bookmark visibility comes from the context, not from the Word settings model. OK
                // does not write it into the Word settings, but SetOutput does copy it to Output.
                this.ShowBookmarks = this._context.ShowWordBookmark;

                this.ApplyFieldShadingOnDocumentOpen = wordSettingsModel.ApplyFieldShadingOnDocumentOpen;
                this.ApplyFieldShadingPrompt = wordSettingsModel.ApplyFieldShadingPrompt;
                this.FieldHighlightContentControlLimit = wordSettingsModel.FieldHighlightContentControlLimit;

                // Turns each enum value into its display name so the list shows readable text. A
                // value without a DisplayAttribute shows its member name.
                this.PromptDocumentBehaviorOptions = Enum.GetValues(typeof(SaveDocumentBehavior))
                                                         .Cast<SaveDocumentBehavior>()
                                                         .Select(GetEnumDisplayName)
                                                         .ToList();
                // The stored enum selection is converted to the same display form as the list
                // entries, so the bound selection matches one of them.
                this.SelectedPromptDocumentBehaviorOptionWord = GetEnumDisplayName(wordSettingsModel.PromptDocumentBehaviorSelection) ??
                                                                GetEnumDisplayName(SaveDocumentBehavior.alwaysSave);
            }
            else if (this._context.SourceApplication == "Outlook")
            {
                //get outlook settings
                AutomationOutlookSettings automationOutlookSettings = this._automationSettingsService.GetOutlookSettings();

                //general properties / resources
                this.CleanContactsAtStartup = automationOutlookSettings.CleanContactsAtStartup;
                this.CleanMatterBasedCache = automationOutlookSettings.CleanMatterBasedCache;
                this.UseOutlookAddressBook = automationOutlookSettings.UseOutlookAddressBook;
                this.IncludeClientNameInSubject = automationOutlookSettings.IncludeClientNameInSubject;
                this.AutoRouting = automationOutlookSettings.AutoRouting;
                this.MoveAssignedEmail = automationOutlookSettings.MoveAssignedEmail;
                this.CloseAssignedEmail = automationOutlookSettings.CloseAssignedEmail;
                this.CreateDocumentCompletesTask = automationOutlookSettings.CreateDocumentCompletesTask;
                this.MoveAssignedTask = automationOutlookSettings.MoveAssignedTask;
                this.AssignLeapCategoryToEmails = automationOutlookSettings.AssignLeapCategoryToEmails;
                this.SetCurrentDateToEmails = automationOutlookSettings.SetCurrentDateToEmails;
                this.EnableAutotimeForAttachments = automationOutlookSettings.EnableAutoTimeForAttachments;
                this.ShowEnableAutotimeForAttachmentOption = this._context.ShowEnableAutotimeForAttachmentOption;
                this.MaxActivityPropertyTime = automationOutlookSettings.MaxActivityPropertyTime;
                this.PreviewMailAutotimeEntryMinSeconds = automationOutlookSettings.PreviewMailAutotimeEntryMinSeconds;

                // Suggested-search options live in their own settings object. They are loaded and
                // later saved separately from the main Outlook settings.
                AutomationSuggestedSearchSettings automationSearchSettings = this._automationSettingsService.GetSuggestedSearchSettings();
                this.SuggestMatters = automationSearchSettings.Enabled;
                this.IncludeSubject = automationSearchSettings.IncludeSubject;

                // The whole general settings object is kept in a field, because OK changes only
                // DocListSource and sends this same instance back.
                this._automationGeneralSettings = this._automationSettingsService.GetGeneralSettings();
                // FileSystem maps to "Local", and every other DocListSource value maps to
                // "Online".
                this.SelectedAttachmentSource = this._automationGeneralSettings.DocListSource == ElvoBexDocListSource.FileSystem ? "Local" : "Online";
            }
            else if (this._context.SourceApplication == "Excel")
            {
                //get excel settings
                AutomationExcelSettings automationExcelSettings = this._automationSettingsService.GetExcelSettings();

                //general options
                this.ScreenUpdatingExcel = automationExcelSettings.ScreenUpdating;
                this.PromptForReasonOnDocumentSaveExcel = automationExcelSettings.PromptForReasonOnDocumentSave;
            }
            else
            {
                // Reached for any SourceApplication other than the three handled hosts. The
                // exception text is a localised resource.
                throw new Exception(LocalisationUtils.GetResource("messageBox_InvalidAplicationInput_Error"));
            }
        }
        
        /// <summary>
        /// For the current host, builds fresh settings objects from the bound properties and passes
        /// each to its update call. It then calls SaveAutomationSettings once to save all settings,
        /// builds Output, and publishes CloseWindowEvent with true. Output is set before the event,
        /// so whoever closes the window can read it. An unsupported host throws before anything is
        /// saved or published.
        /// </summary>
        private void ExecuteOkCommand()
        {
            if (this._context.SourceApplication == "Word")
            {
                // The Word settings object is built only from this view model's properties.
                // ShowBookmarks is not part of it.
                this._automationSettingsService.UpdateWordSettings(new AutomationWordSettings()
                {
                    ScreenUpdating = this.ScreenUpdatingWord,
                    LEAPTabAsDefault = this.LeapTabAsDefault,
                    PromptForReasonOnDocumentSave = this.PromptForReasonOnDocumentSaveWord,
                    ShowMailingsTab = this.ShowMailingsTab,

                    ApplyFieldShadingOnDocumentOpen = this.ApplyFieldShadingOnDocumentOpen,
                    ApplyFieldShadingPrompt = this.ApplyFieldShadingPrompt,
                    FieldHighlightContentControlLimit = this.FieldHighlightContentControlLimit,

                    PromptDocumentBehaviorSelection = GetEnumFromDisplayName(this.SelectedPromptDocumentBehaviorOptionWord)
                });
            }
            else if (this._context.SourceApplication == "Outlook")
            {
                //update the outlook settings
                this._automationSettingsService.UpdateOutlookSettings(new AutomationOutlookSettings()
                {
                    AutoRouting = this.AutoRouting,
                    CleanContactsAtStartup = this.CleanContactsAtStartup,
                    CleanMatterBasedCache = this.CleanMatterBasedCache,
                    CloseAssignedEmail = this.CloseAssignedEmail,
                    CreateDocumentCompletesTask = this.CreateDocumentCompletesTask,
                    IncludeClientNameInSubject = this.IncludeClientNameInSubject,
                    MoveAssignedEmail = this.MoveAssignedEmail,
                    MoveAssignedTask = this.MoveAssignedTask,
                    UseOutlookAddressBook = this.UseOutlookAddressBook,
                    AssignLeapCategoryToEmails = this.AssignLeapCategoryToEmails,
                    SetCurrentDateToEmails = this.SetCurrentDateToEmails,
                    EnableAutoTimeForAttachments = this.EnableAutotimeForAttachments,
                    MaxActivityPropertyTime = this.MaxActivityPropertyTime,
                    PreviewMailAutotimeEntryMinSeconds = this.PreviewMailAutotimeEntryMinSeconds
                });

                // Saved through its own update call, matching the separate load in Init.
                this._automationSettingsService.UpdateSuggestedSearchSettings(new AutomationSuggestedSearchSettings()
                {
                    Enabled = this.SuggestMatters,
                    IncludeSubject = this.IncludeSubject
                });

                // "Online" becomes Server, and anything else becomes FileSystem. This mirrors the
                // mapping in Init, so a value that was loaded as "Local" is saved back as
                // FileSystem.
                this._automationGeneralSettings.DocListSource = this.SelectedAttachmentSource == "Online" ? ElvoBexDocListSource.Server : ElvoBexDocListSource.FileSystem;
                // Sends back the instance loaded in Init, now carrying the new DocListSource.
                this._automationSettingsService.UpdateGeneralSettings(this._automationGeneralSettings);
            }
            else if (this._context.SourceApplication == "Excel")
            {
                // The Excel settings carry only the two general options, both taken from the bound
                // properties.
                AutomationExcelSettings automationExcelSettings = new AutomationExcelSettings()
                {
                    PromptForReasonOnDocumentSave = this.PromptForReasonOnDocumentSaveExcel,
                    ScreenUpdating = this.ScreenUpdatingExcel
                };

                this._automationSettingsService.UpdateExcelSettings(automationExcelSettings);
            }
            else
            {
                // Same guard as in Init. It throws before SaveAutomationSettings, so nothing is
                // saved and the window is not closed.
                throw new Exception(LocalisationUtils.GetResource("messageBox_InvalidAplicationInput_Error"));
            }

            //save all settings
            this._automationSettingsService.SaveAutomationSettings();

            //set output
            this.SetOutput();

            // close the settings window 
            this._eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        /// <summary>
        /// Copies the current value of every bound property into a new SettingsOutput, whatever the
        /// host. Properties of other hosts carry whatever Init left them, usually false, 0 or null.
        /// For an Excel host, for example, AutoRouting is false and SelectedAttachmentSource is
        /// null. The Word save behavior is passed on as its display string, not as the enum.
        /// </summary>
        private void SetOutput()
        {
            this.Output = new SettingsOutput()
            {
                AutoRouting = this.AutoRouting,
                CleanContactsAtStartup = this.CleanContactsAtStartup,
                CleanMatterBasedCache = this.CleanMatterBasedCache,
                CloseAssignedEmail = this.CloseAssignedEmail,
                CreateDocumentCompletesTask = this.CreateDocumentCompletesTask,
                IncludeClientNameInSubject = this.IncludeClientNameInSubject,
                IncludeSubject = this.IncludeSubject,
                MoveAssignedEmail = this.MoveAssignedEmail,
                MoveAssignedTask = this.MoveAssignedTask,
                PromptForReasonOnDocumentSaveExcel = this.PromptForReasonOnDocumentSaveExcel,
                PromptForReasonOnDocumentSaveWord = this.PromptForReasonOnDocumentSaveWord,
                PromptDocumentBehaviorSelectionWord = this.SelectedPromptDocumentBehaviorOptionWord,
                ScreenUpdatingExcel = this.ScreenUpdatingExcel,
                ScreenUpdatingWord = this.ScreenUpdatingWord,
                SelectedAttachmentSource = this.SelectedAttachmentSource,
                ShowBookmarks = this.ShowBookmarks,
                SuggestMatters = this.SuggestMatters,
                UseOutlookAddressBook = this.UseOutlookAddressBook,
                AssignLeapCategoryToEmails = this.AssignLeapCategoryToEmails,
                EnableAutotimeForAttachments = this.EnableAutotimeForAttachments,
                MaxActivityPropertyTime = this.MaxActivityPropertyTime,
                PreviewMailAutotimeEntryMinSeconds = this.PreviewMailAutotimeEntryMinSeconds,
                SetCurrentDateToEmails = this.SetCurrentDateToEmails
            };
        }

        /// <summary>
        /// Publishes false on the close event, so the receiver can tell a cancel from an OK. No
        /// update or save call is made, and Output is left untouched.
        /// </summary>
        private void ExecuteCancelCommand()
        {
            //cancel without saving
            //close the settings window 
            this._eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        /// <summary>
        /// The cache cleanup is awaited, so the command returns to its caller at the await and the
        /// message box appears once the task completes. The true or false result becomes a
        /// localised success or failure word. That word is inserted into the cleared-cache message
        /// template through string.Format.
        /// </summary>
        private async void ExecuteClearSuggestedContactsCommand()
        {
            string message = await this._automationMaintenanceService.CleanMatterBasedCache(this._context.CurrentRDOSession) 
                ? LocalisationUtils.GetResource("customMessageBox_Success_Message") 
                : LocalisationUtils.GetResource("customMessageBox_Failed_Message");

            CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
            {
                WindowTitle = "Orbit",
                Message = string.Format(LocalisationUtils.GetResource("customMessageBox_ClearedCache_Message"), message),
                Button = CustomMessageBoxButton.OK,
                Icon = MessageBoxImage.Information
            });
        }

        /// <summary>
        /// Runs synchronously on the caller's thread with the context's Outlook session, then
        /// reports the result. It uses the same success or failure word substitution as the cache
        /// command, but with the cleaned-folder template.
        /// </summary>
        private void ExecuteCleanContactsFolderCommand()
        {
            string message = this._automationMaintenanceService.CleanContactsFolder(this._context.CurrentOutlookSession) 
                ? LocalisationUtils.GetResource("customMessageBox_Success_Message") 
                : LocalisationUtils.GetResource("customMessageBox_Failed_Message");

            CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
            {
                WindowTitle = "Orbit",
                Message = string.Format(LocalisationUtils.GetResource("customMessageBox_CleanedFolder_Message"), message),
                Button = CustomMessageBoxButton.OK,
                Icon = MessageBoxImage.Information
            });
        }

        /// <summary>
        /// Uses reflection to find the enum field named after the value and returns its
        /// DisplayAttribute Name when one is set. Otherwise it returns the member name. For a value
        /// not defined in the enum, ToString gives the number, GetField returns null, and the
        /// numeric string is returned. For example, a member named alwaysSave without a
        /// DisplayAttribute yields "alwaysSave".
        /// </summary>
        private string GetEnumDisplayName(SaveDocumentBehavior behavior)
        {
            FieldInfo field = behavior.GetType().GetField(behavior.ToString());
            return field?.GetCustomAttribute<DisplayAttribute>()?.Name ?? behavior.ToString();
        }

        /// <summary>
        /// Searches the enum values in Enum.GetValues order for the first whose display name equals
        /// the given string. If two members share a display name, the first one wins. If nothing
        /// matches, including when the input is null, FirstOrDefault returns
        /// default(SaveDocumentBehavior), the value with underlying number 0.
        /// </summary>
        private SaveDocumentBehavior GetEnumFromDisplayName(string displayName)
        {
            return Enum.GetValues(typeof(SaveDocumentBehavior))
                       .Cast<SaveDocumentBehavior>()
                       .FirstOrDefault(e => GetEnumDisplayName(e) == displayName);
        }
        #endregion
    }
}
