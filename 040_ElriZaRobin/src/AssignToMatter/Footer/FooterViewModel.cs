/*
 * Drives the footer of the assign-to-matter window: the folder picker, the document name, the
 * billable flag, and the select and cancel buttons. It is seeded from the shared context and
 * republishes edits to the name and billable flag on the event aggregator. Matter and folder
 * selection events make it ask the folder service for the path shown as DefaultFolder. Select
 * Folder and OK both need a selected matter, and OK and Cancel publish CloseWindowEvent with true
 * or false. OK also stays disabled from a name change until DocumentNameChangeCompletedEvent
 * arrives.
 */
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts.Model;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using Prism.Services.Dialogs;
using System;
using System.Threading.Tasks;

namespace ElriZa.Robin.AssignToMatter.Footer
{
    public class FooterViewModel : BindableBase
    {
        private readonly IDialogService _dialogService;
        private readonly IEventAggregator _eventAggregator;
        private readonly FolderSelection.IFolderService _folderService;
        private readonly IContext _context;

        public DelegateCommand SelectFolderCommand { get; private set; }
        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }

        public FooterViewModel(IDialogService dialogService, IEventAggregator eventAggregator, 
            FolderSelection.IFolderService folderService, IContext context)
        {
            _folderService = folderService;
            _dialogService = dialogService;
            _eventAggregator = eventAggregator;
            SelectFolderCommand = new DelegateCommand(SelectFolder);
            // The commands must exist before DocumentName is assigned below, because that setter
            // calls OkCommand.RaiseCanExecuteChanged.
            OkCommand = new DelegateCommand(Ok, OKCanExecute);
            CancelCommand = new DelegateCommand(Cancel);
            Mode = context.Mode;
            // Clears the in-flight flag when the name change is reported complete, which
            // re-enables OK.
            _eventAggregator.GetEvent<DocumentNameChangeCompletedEvent>().Subscribe(()=>
            {
                DocumentNameIsUpdating = false;
            });
            // Goes through the setter, so the initial name is published too, and OK stays disabled
            // until completion is reported.
            DocumentName = context.DocumentName;
            // Editing is allowed only when exactly one email is selected; a null list gives false.
            DocumentNameEnabled = context.SelectedEmails?.Count == 1;
            IsAutotimeEnabled = context.IsAutotimeEnabled;
            // The setter also publishes BillableChangedEvent with this initial value.
            IsBillable = context.IsBillable;
            _context = context;
            // The handlers are async lambdas, so each event starts a lookup whose result reaches
            // DefaultFolder later.
            _eventAggregator.GetEvent<MatterSelectionChangedEvent>().Subscribe(async a =>  await MatterSelectionChanged(a));
            _eventAggregator.GetEvent<FolderSelectionChangedEvent>().Subscribe(async a => await FolderSelectionChanged(a));
            SetLocalisationResources();
        }

        SourceApp mode;
        public SourceApp Mode
        {
            get { return mode; }
            set { SetProperty(ref mode, value); }
        }

        bool _documentNameIsUpdating = false;
        /// <summary>
        /// Setting the flag raises no PropertyChanged; it only refreshes OK's enabled state.
        /// </summary>
        public bool DocumentNameIsUpdating { 
            get
            {
                return _documentNameIsUpdating;
            }
            set
            {
                _documentNameIsUpdating = value;
                OkCommand.RaiseCanExecuteChanged();
            }
        }
             

        string documentName;
        public string DocumentName
        {
            get { return documentName; }
            set 
            { 
                // The flag is raised before publishing, so a completion reported during the
                // publish is not overwritten afterwards.
                DocumentNameIsUpdating = true;
                SetProperty(ref documentName, value);
                // Publishes even when SetProperty found the value unchanged, so every assignment
                // waits for a completion signal.
                _eventAggregator.GetEvent<DocumentNameChangedEvent>().Publish(documentName);
            }
        }

        bool documentNameEnabled;
        public bool DocumentNameEnabled
        {
            get { return documentNameEnabled; }
            set { SetProperty(ref documentNameEnabled, value); }
        }

        bool isBillable;
        public bool IsBillable
        {
            get { return isBillable; }
            set 
            { 
                SetProperty(ref isBillable, value);
                // Also published on every assignment, whether or not the value changed.
                _eventAggregator.GetEvent<BillableChangedEvent>().Publish(isBillable);
            }
        }

        string _DefaultFolder;
        public string DefaultFolder
        {
            get => _DefaultFolder;
            set {
                SetProperty(ref _DefaultFolder, value);
            }
        }

        bool isAutotimeEnabled;

        public bool IsAutotimeEnabled
        {
            get { return isAutotimeEnabled; }
            set { SetProperty(ref isAutotimeEnabled, value); }
        }

        string _folderLabel;
        public string FolderLabel
        {
            get { return _folderLabel; }
            set { SetProperty(ref _folderLabel, value); }
        }

        string _billableCheckBoxLabel;
        public string BillableCheckBoxLabel
        {
            get { return _billableCheckBoxLabel; }
            set { SetProperty(ref _billableCheckBoxLabel, value); }
        }

        string _selectButtonLabel;
        public string SelectButtonLabel
        {
            get { return _selectButtonLabel; }
            set { SetProperty(ref _selectButtonLabel, value); }
        }

        string _cancelButtonLabel;
        public string CancelButtonLabel
        {
            get { return _cancelButtonLabel; }
            set { SetProperty(ref _cancelButtonLabel, value); }
        }

        string _selectFolderButtonLabel;
        public string SelectFolderButtonLabel
        {
            get { return _selectFolderButtonLabel; }
            set { SetProperty(ref _selectFolderButtonLabel, value); }
        }

        string _selectFolderToolTipLabel;
        public string SelectFolderToolTipLabel
        {
            get { return _selectFolderToolTipLabel; }
            set { SetProperty(ref _selectFolderToolTipLabel, value); }
        }


        void SelectFolder()
        {
            // The dialog's view model reads the selected matter's id while loading, so it opens
            // only when a matter is selected.
            if(Validate())
                _dialogService.ShowDialog("FolderSelectionDialog");
        }

        void Ok()
        {
            // OK publishes true, and Cancel publishes false, so the listener can tell the two
            // apart.
            if(Validate())
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        bool OKCanExecute()
        {
            return !DocumentNameIsUpdating;
        }

        void Cancel()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        /// <summary>
        /// Shared by Select Folder and OK. It shows a localised error box and returns false when no
        /// matter is selected.
        /// </summary>
        bool Validate()
        {
            if (_context.SelectedMatter == null)
            {
                var customMessageBoxInput = new CustomMessageBoxInput
                {
                    WindowTitle = _context.WindowTitle,
                    Message = LocalisationUtils.GetResource("customMessageBox_SelectMatter_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = System.Windows.MessageBoxImage.Error
                };
                CustomMessageBoxWindow.ShowCustomMessageBox(customMessageBoxInput);
                return false;
            }
            return true;
        }

        async Task MatterSelectionChanged(MatterInfo matterInfo)
        {
            // For a null matter the service returns "/Home".
            DefaultFolder = await _folderService.GetDefaultFolder(matterInfo);
        }

        async Task FolderSelectionChanged(MatterFolderInfo matterFolderInfo)
        {
            // Stores the picked folder as this matter's default, then rebuilds the path from the
            // stored id. For example, picking Sent(9) under Letters(5) shows "/Home/Letters/Sent".
            _folderService.UpdateDefaultFolders(_context.SelectedMatter.MatterId, matterFolderInfo.FolderId);
            DefaultFolder = await _folderService.GetDefaultFolder(_context.SelectedMatter);
        }

        private void SetLocalisationResources()
        {
            FolderLabel = LocalisationUtils.GetResource("assignToMatterWindow_FooterFolder_Label");
            BillableCheckBoxLabel = LocalisationUtils.GetResource("assignToMatterWindow_FooterBillableCheckbox_Label");
            SelectButtonLabel = LocalisationUtils.GetResource("assignToMatterWindow_FooterSelectButton_Label");
            CancelButtonLabel = LocalisationUtils.GetResource("assignToMatterWindow_FooterCancelButton_Label");
            SelectFolderButtonLabel = LocalisationUtils.GetResource("assignToMatterWindow_FooterSelectFolderButton_Label");
            SelectFolderToolTipLabel = LocalisationUtils.GetResource("assignToMatterWindow_FooterSelectFolder_ToolTip");
        }
    }
}
