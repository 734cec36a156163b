/*
 * Backs the Prism dialog where the user picks a folder of the currently selected matter. On
 * construction it loads the matter's folder tree asynchronously and places it under a "Home" root
 * with id "0". It then pre-selects and expands the path to the folder stored for that matter in
 * the shared context. OK publishes the chosen folder as FolderSelectionChangedEvent and closes;
 * Cancel only closes. SelectedItem decides whether OK is enabled and, through the view, which tree
 * node gets focus.
 */
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts.Model;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using Prism.Regions;
using Prism.Services.Dialogs;
using System;
using System.Collections.Generic;
using System.Windows;

namespace ElriZa.Robin.AssignToMatter.FolderSelection
{
    public class FolderSelectionDialogViewModel : BindableBase, IDialogAware
    {
        private readonly IFolderService _folderService;
        private readonly IContext _context;
        private readonly IEventAggregator _eventAggregator;

        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        public DelegateCommand<MatterFolderInfo> FolderSelectionChangedCommand { get; private set; }

        public FolderSelectionDialogViewModel(IContext context, IFolderService folderService, IEventAggregator eventAggregator)
        {
            _folderService = folderService;
            _context = context;
            _eventAggregator = eventAggregator;
            WindowIcon = context.WindowIcon;
            InitCommands();
            SetLocalisationResources();
            // Init is started last, so the commands and the localised Title already exist when a
            // load error uses Title as the message box caption.
            Init();
        }

        private void InitCommands()
        {
            FolderSelectionChangedCommand = new DelegateCommand<MatterFolderInfo>(FolderSelectionChanged);
            OkCommand = new DelegateCommand(Ok, CanExecuteOk);
            CancelCommand = new DelegateCommand(Cancel);
        }

        public System.Drawing.Bitmap WindowIcon { get; set; }

        private void SetLocalisationResources()
        {
            Title = LocalisationUtils.GetResource("folderSelectionDialog_Title");
            OkResource = LocalisationUtils.GetResource("folderSelectionDialog_OKButton_Label");
            CancelResource = LocalisationUtils.GetResource("folderSelectionDialog_CancelButton_Label");
        }

        /// <summary>
        /// Runs without being awaited from the constructor. The loading indicator stays visible
        /// until the load finishes or fails, and any exception is shown in a message box instead of
        /// being passed on.
        /// </summary>
        private async void Init()
        {
            LoadingDataVisibility = Visibility.Visible;            
            try
            {
                var folders = await _folderService.GetMatterFolderList(_context.SelectedMatter.MatterId);
                // The root id "0" matches the fallback id that FolderService stores for a matter
                // with no chosen folder, so such a matter gets the Home root pre-selected.
                MatterFolders = new List<MatterFolderInfo>
                {
                    new MatterFolderInfo
                    {
                        FolderName =  "Home",
                        FolderId = "0",
                        Folders = folders
                    }
                };
                // Must run after MatterFolders is set, because it searches that tree.
                LoadPreviouslySelectedFolder(_context.SelectedMatter.MatterId);
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                LoadingDataVisibility = Visibility.Collapsed;
            }
        }

        IList<MatterFolderInfo> matterFolders;
        public IList<MatterFolderInfo> MatterFolders
        {
            get => matterFolders;
            set => SetProperty(ref matterFolders, value);
        }

        MatterFolderInfo selectedItem;
        public MatterFolderInfo SelectedItem
        {
            get => selectedItem;
            set
            {
                SetProperty(ref selectedItem, value);
                // Re-checks whether OK is enabled on every assignment, including the pre-selection
                // made during loading.
                OkCommand.RaiseCanExecuteChanged();
            }
        }

        Visibility loadingDataVisibility;
        public Visibility LoadingDataVisibility
        {
            get { return loadingDataVisibility; }
            set { SetProperty(ref loadingDataVisibility, value); }
        }

        string _title;
        public string Title
        {
            get { return _title; }
            set { SetProperty(ref _title, value); }
        }

        string _okResource;
        public string OkResource
        {
            get { return _okResource; }
            set { SetProperty(ref _okResource, value); }
        }

        string _cancelResource;
        public string CancelResource
        {
            get { return _cancelResource; }
            set { SetProperty(ref _cancelResource, value); }
        }

        public event Action<IDialogResult> RequestClose;

        public bool CanCloseDialog()
        {
            return true;
        }

        public void OnDialogClosed()
        {            
        }

        public void OnDialogOpened(IDialogParameters parameters)
        {
        }

        private void Ok()
        {
            if (SelectedItem != null)
            {
                // Publishing hands the folder to subscribers such as the footer, which stores it
                // as the matter's default.
                _eventAggregator.GetEvent<FolderSelectionChangedEvent>().Publish(SelectedItem);
            }
            // Closes with a null result, so callers learn of the choice only through the published
            // event, not through the dialog result.
            RequestClose.Invoke(null);
        }

        private bool CanExecuteOk()
        {
            return SelectedItem != null;
        }

        void Cancel()
        {
            RequestClose.Invoke(null);
        }

        public void FolderSelectionChanged(MatterFolderInfo matterFolderInfo)
        {
            // Null values are ignored, so the current choice, and with it OK's enabled state,
            // stays as it is.
            if(matterFolderInfo != null)
                SelectedItem = matterFolderInfo;
        }

        private void LoadPreviouslySelectedFolder(string matterId)
        {
            // A matter with no stored entry gets no pre-selection, and OK stays disabled until the
            // user picks a folder.
            if(_context.DefaultFolders.ContainsKey(matterId))
            {
                var defaultFolder = FindDefaultFolder(MatterFolders, _context.DefaultFolders[matterId]);
                if (defaultFolder != null)
                {
                    defaultFolder.IsSelected = true;
                    SelectedItem = defaultFolder;
                }
            }
        }

        /// <summary>
        /// Depth-first search by folder id that returns the first match. Each ancestor of the match
        /// is marked IsExpanded on the way back up, so the tree opens down to the node. Example:
        /// Home(0) &gt; Letters(5) &gt; Sent(9) searched for "9" returns Sent and expands Letters,
        /// then Home.
        /// </summary>
        private MatterFolderInfo FindDefaultFolder(IList<MatterFolderInfo> matterFolders, string defaultFolderId)
        {
            foreach (var matterFolder in matterFolders)
            {
                if(matterFolder.FolderId == defaultFolderId)
                    return matterFolder;
                if (matterFolder.Folders?.Count > 0)
                {
                    var subFolder = FindDefaultFolder(matterFolder.Folders, defaultFolderId);
                    if (subFolder != null)
                    {
                        matterFolder.IsExpanded = true;
                        return subFolder;
                    }
                }
            }
            return null;
        }
    }
}
