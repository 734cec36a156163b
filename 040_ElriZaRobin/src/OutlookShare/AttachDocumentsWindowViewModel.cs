/*
 * Drives a dialog where the user picks documents from a matter's correspondence tree and then
 * fills an output object that says how to attach or share them. LoadedCommand runs Initialize,
 * which sets the attachment mode, loads the ObvoLio file types, fetches and maps the
 * correspondence into originalCorrespondenceList, and then derives the shown DocumentNodes from it
 * by mode and search term. Assigning DocumentNodes recomputes each node's Level and ParentNode.
 * Every selection change goes through ChangeNodeHierarchySelection, which keeps node flags, the
 * flat SelectedDocuments list and folder states in step. Attach turns the selection into XML
 * elements and option flags on IAttachDocumentOutput and publishes CloseWindowEvent; Cancel
 * publishes it with false.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reactive;
using System.Xml.Linq;
using AutoMapper;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Model;
using ElriZa.Robin.OutlookShare.Models;
using ElriZa.Robin.Properties;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using ReactiveUI;
using DocumentNode = ElriZa.Services.Contracts.Models.DocumentNode;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Bindable properties use SetProperty, so a bound view is notified when a value changes.
    /// </summary>
    public class AttachDocumentsWindowViewModel : BindableBase
    {
        private string _searchTerm;
        private bool _hasRecipients;
        /// <summary>
        /// Holds the full mapped tree that every shown list is derived from. In non-ObvoLio mode
        /// with an empty search, DocumentNodes is this same instance, so selection flags set
        /// through the view land on these nodes.
        /// </summary>
        private ObservableCollection<DocumentNodeModel> originalCorrespondenceList;
        private DocumentNodeModel _selectedDocument;
        private OutlookShareMode _shareMode;
        public DelegateCommand<DocumentNodeModel> DocumentSelectedCommand { get; private set; }
        public DelegateCommand<DocumentNodeModel> DocumentUnselectedCommand { get; private set; }
        public DelegateCommand<DocumentNodeModel> DocumentNodeSelectCommand { get; private set; }
        public DelegateCommand<DocumentNodeModel> RemoveSelectedCommand { get; private set; }
        public DelegateCommand AttachCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        public DelegateCommand<string> AttachmentModeChangeCommand { get; private set; }
        public DelegateCommand LoadedCommand { get; private set; }

        /// <summary>
        /// Attach compares lowercased extensions against these entries when the share type is not
        /// Original, so entries are lowercase and have no leading dot.
        /// </summary>
        private readonly List<string> _validPdfingFileTypes = new List<string>
        {
            "ico", "tif", "tiff", "jpeg", "jpg", "jpe", "gif", "bmp", "png", "emf", "wmf", "doc", "docx", "docm", "rtf", "txt", "xhtml", "html", "htm", "mhtml", "mht", "xls", "xlsx", "msg", "oft", "pdf"
        };

        /// <summary>
        /// Stays null until LoadValidObvoLioFileTypes runs, and stays null if the service returns
        /// null. Otherwise it holds lowercased copies of the returned extensions.
        /// </summary>
        private List<string> _validObvoLioFileTypes { get; set; }
        public bool IsObvoLioSupported
        {
            get { return _obvoLioSupported; }
            set { SetProperty(ref _obvoLioSupported, value); }
        }

        IMatterCorrespondenceService _matterCorrespondenceService;
        IContext _context;
        IMapper _mapper;
        IEventAggregator _eventAggregator;
        readonly IAttachDocumentOutput _attachDocumentOutput;
        IPdfSecurityService _pdfSecurityService;
        ILeapRequestService _leapRequestService;
        IObvoLioIntegratorApiService _obvoLioIntegratorApiService;
        private readonly ILogger _logger;

        #region Constructor

        public AttachDocumentsWindowViewModel(IContext context, IMapper mapper, IEventAggregator eventAggregator, IAttachDocumentOutput attachDocumentOutput)
        {
            _matterCorrespondenceService = ServiceLocator.Resolve<IMatterCorrespondenceService>();
            _pdfSecurityService = ServiceLocator.Resolve<IPdfSecurityService>();
            _leapRequestService = ServiceLocator.Resolve<ILeapRequestService>();
            _obvoLioIntegratorApiService = ServiceLocator.Resolve<IObvoLioIntegratorApiService>();
            _logger = LoggerFactory.Create<AttachDocumentsWindowViewModel>();
            _context = context;
            _mapper = mapper;
            _eventAggregator = eventAggregator;
            _attachDocumentOutput = attachDocumentOutput;
            // Kept as a string because Attach writes it into the MatterId element of every
            // document's XML.
            _matterId = Convert.ToString(context.MatterId);
            _shareMode = context.OutlookShareMode;
            // The view raises LoadedCommand to start the asynchronous load. All other commands are
            // wired here, so they exist before any data does.
            LoadedCommand = new DelegateCommand(Initialize);
            DocumentSelectedCommand = new DelegateCommand<DocumentNodeModel>(ExecuteDocumentSelectedCommand);
            DocumentUnselectedCommand = new DelegateCommand<DocumentNodeModel>(ExecuteDocumentUnselectedCommand);
            DocumentNodeSelectCommand = new DelegateCommand<DocumentNodeModel>(ExecuteDocumentNodeSelectCommand);
            RemoveSelectedCommand = new DelegateCommand<DocumentNodeModel>(ExecuteRemoveSelectedCommand);
            AttachCommand = new DelegateCommand(Attach);
            CancelCommand = new DelegateCommand(Cancel);
            AttachmentModeChangeCommand = new DelegateCommand<string>(ExecuteAttachmentModeChangeCommand);
        }

        #endregion Constructor

        #region Public Properties

        public const string OPEN_UNAVAILABLE_MESSAGE = "Open action is not supported for this file type";

        public bool HasRecipients
        {
            get { return _hasRecipients; }
            set { SetProperty(ref _hasRecipients, value); }
        }

        DocumentAttachmentType _selectedInsertAsChoice;
        public DocumentAttachmentType SelectedInsertAsChoice
        {
            get { return _selectedInsertAsChoice; }
            set { SetProperty(ref _selectedInsertAsChoice, value); }
        }

        public DocumentNodeModel SelectedDocument
        {
            get { return _selectedDocument; }
            set
            {
                SetProperty(ref _selectedDocument, value);
            }
        }

        public string SearchTerm
        {
            get { return _searchTerm; }
            // The list is re-filtered on every assignment, even when SetProperty finds the value
            // unchanged.
            set
            {
                SetProperty(ref _searchTerm, value);
                Search(_searchTerm);
            }
        }

        ObservableCollection<ObvoLioDocumentViewType> _obvoLioDocumentViewTypes;
        public ObservableCollection<ObvoLioDocumentViewType> ObvoLioDocumentViewTypes
        {
            get { return _obvoLioDocumentViewTypes; }
            set { SetProperty(ref _obvoLioDocumentViewTypes, value); }
        }

        ObvoLioDocumentViewType _selectedObvoLioDocumentViewType;
        public ObvoLioDocumentViewType SelectedObvoLioDocumentViewType
        {
            get { return _selectedObvoLioDocumentViewType; }
            set { SetProperty(ref _selectedObvoLioDocumentViewType, value); }
        }

        ObservableCollection<DocumentNodeModel> _documentNodes;
        public ObservableCollection<DocumentNodeModel> DocumentNodes
        {
            get { return _documentNodes; }
            // After the swap, levels are recomputed from 0 and parent links are rebuilt for the
            // whole new tree. Nodes at the top of the collection get Level 0 and a null
            // ParentNode. For example, a file two folders deep that matches a search appears in
            // the flat result with Level 0 and no parent.
            set
            {
                SetProperty(ref _documentNodes, value);
                CalculateLevel(_documentNodes);
                foreach (var node in _documentNodes)
                {
                    SetParentReferences(node);
                }
            }
        }

        public ReactiveCommand<Unit, Unit> LoadCorrespondenceCommand { get; protected set; }

        ObservableCollection<DocumentNodeModel> _selectedDocuments;
        public ObservableCollection<DocumentNodeModel> SelectedDocuments
        {
            get { return _selectedDocuments; }
            set { SetProperty(ref _selectedDocuments, value); }
        }

        bool? _dialogResult;
        public bool? DialogResult
        {
            get { return _dialogResult; }
            set { SetProperty(ref _dialogResult, value); }
        }

        public ReactiveCommand<DocumentNodeModel, Unit> RemoveSelectedNodeCommand { get; protected set; }

        public IAttachDocumentOutput AttachDocumentOutputData
        {
            get { return _attachDocumentOutput; }
        }

        private string _token { get; set; }

        private string _matterId { get; set; }

        bool _obvoLioSupported = true;
        string _attachCommandText = "Insert";

        string _selectedShareType = "SecurePDF";

        bool _isLoading;
        public bool IsLoading
        {
            get { return _isLoading; }
            set { SetProperty(ref _isLoading, value); }
        }

        bool _isCorrespondenceLoading;
        public bool IsCorrespondenceLoading
        {
            get { return _isCorrespondenceLoading; }
            set { SetProperty(ref _isCorrespondenceLoading, value); }
        }

        public string AttachCommandText
        {
            get { return _attachCommandText; }
            set { SetProperty(ref _attachCommandText, value); }
        }

        /// <summary>
        /// A new dictionary is built on each read. Its keys are the values stored in
        /// SelectedShareType and compared as literal strings in Attach and GetCustomPassword. Its
        /// values are only display text.
        /// </summary>
        public Dictionary<string, string> ShareTypes
        {
            get
            {
                return new Dictionary<string, string>()
                {
                    { "SecurePDF", "PDF (Restrict Editing)" },
                    { "PDF", "PDF" },
                    { "Original", "Original Format" }
                };
            }
        }

        public string SelectedShareType
        {
            get { return _selectedShareType; }
            set { SetProperty(ref _selectedShareType, value); }
        }

        public Rectangle WindowPositionRectangle { get; set; }

        public string ObvoLioWebsiteURL
        {
            get { return _context.ObvoLioWebsiteURL; }
        }

        public bool AllowPDFConversion
        {
            get { return _context.AllowPDFConversion; }
        }

        public string HeaderTitle
        {
            get { return _context.HeaderTitle; }
        }

        double _obvoLioBackgroundOpacity;

        public double ObvoLioBackgroundOpacity
        {
            get { return _obvoLioBackgroundOpacity; }
            set { SetProperty(ref _obvoLioBackgroundOpacity, value); }
        }

        public bool AllChecked
        {
            // True only when every top-level node and all of its descendants count as selected. It
            // is false while no tree is loaded.
            get => _documentNodes != null && _documentNodes.All(NodeAndChildrenSelected);
            set
            {
                // Setting a value pushes it down the whole shown tree, which also adds or removes
                // each file in SelectedDocuments.
                if (_documentNodes != null)
                {
                    foreach (var node in _documentNodes)
                    {
                        ChangeNodeHierarchySelection(node, value);
                    }
                }

                RaisePropertyChanged(nameof(AllChecked));
            }
        }

        /// <summary>
        /// A folder counts as selected whatever its own flag is, so only files decide the result.
        /// For example, a folder holding a selected file A and an unselected file B gives false
        /// because of B. An empty folder gives true.
        /// </summary>
        private bool NodeAndChildrenSelected(DocumentNodeModel node)
        {
            bool nodeSelected = node.IsNodeSelected || node.IsFolder;
            if (node.DocumentNodes.Count() > 0)
            {
                bool nestedNodesSelected = node.DocumentNodes.All(NodeAndChildrenSelected);

                return nodeSelected && nestedNodesSelected;
            }

            return nodeSelected;
        }

        #endregion Public Properties

        #region PrivateMethods

        /// <summary>
        /// Keeps files whose lowercased extension is in the ObvoLio list, plus every folder, and
        /// filters their children the same way. Folders are copies whose child lists are replaced,
        /// so the folders in originalCorrespondenceList keep every file. The list must be loaded
        /// before this is called, or Contains throws.
        /// </summary>
        private List<DocumentNodeModel> GetSupportedObvoLioFiles(IEnumerable<DocumentNodeModel> nodes)
        {
            List<DocumentNodeModel> supportedfiles = new List<DocumentNodeModel>();
            supportedfiles = nodes.Where(o => _validObvoLioFileTypes.Contains(o.Ext?.ToLower()) || o.IsFolder)
                .Select(o => o.IsFolder ? new DocumentNodeModel { NodeId = o.NodeId, Name = o.Name, Ext = o.Ext, StaffInitials = o.StaffInitials, CreateDate = o.CreateDate, CreatedBy = o.CreatedBy,
                    LastModified = o.LastModified, ParentId = o.ParentId, LatestVersionId = o.LatestVersionId, DocumentNodes = o.DocumentNodes, IsObvoLio = o.IsObvoLio, IsNodeExpanded = o.IsNodeExpanded, IsNodeSelected = o.IsNodeSelected } : o).ToList();

            // Each copied folder gets a new, filtered child list. Files are passed through as the
            // same objects, so their selection flags are shared with originalCorrespondenceList.
            foreach (var item in supportedfiles)
            {
                if (item.DocumentNodes != null && item.DocumentNodes.Count > 0)
                {
                    item.DocumentNodes = GetSupportedObvoLioFiles(item.DocumentNodes);
                }
            }

            return supportedfiles;
        }

        /// <summary>
        /// Chooses among four cases: mode (ObvoLio or not) by search term (blank or not). A blank
        /// or whitespace term shows the tree, and any other term shows a flat list of matches. In
        /// ObvoLio mode the filtered folder copies are rebuilt on every call.
        /// </summary>
        private void SetCorrespondenceList(string searchTerm)
        {
            if (SelectedInsertAsChoice == DocumentAttachmentType.ObvoLio)
            {
                var supportedObvoLioFiles = GetSupportedObvoLioFiles(originalCorrespondenceList);
                if (string.IsNullOrWhiteSpace(searchTerm))
                {
                    DocumentNodes = new ObservableCollection<DocumentNodeModel>(supportedObvoLioFiles);
                }
                else
                {
                    FilterCorrespondence(supportedObvoLioFiles);
                }
            }
            else
            {
                if (string.IsNullOrWhiteSpace(searchTerm))
                {
                    DocumentNodes = originalCorrespondenceList;
                }
                else
                {
                    FilterCorrespondence(originalCorrespondenceList);
                }
            }
        }

        /// <summary>
        /// Reads the SearchTerm property rather than a parameter, so calls from Initialize and from
        /// a mode change use the current term. Folders can match too. Nodes with a null Name drop
        /// out, because a null index compared with 0 is false.
        /// </summary>
        private void FilterCorrespondence(IEnumerable<DocumentNodeModel> correspondenceList)
        {
            // For example, the term "inv" keeps both "Invoice" and "Final invoice" from any depth.
            var flattenedList = correspondenceList.Flatten(d => d.DocumentNodes);
            DocumentNodes = new ObservableCollection<DocumentNodeModel>(flattenedList.Where(d => d.Name?.IndexOf(SearchTerm, StringComparison.InvariantCultureIgnoreCase) >= 0));
        }

        private void Search(string searchTerm)
        {
            SetCorrespondenceList(searchTerm);
        }

        /// <summary>
        /// Depth-first: root items get 0 and each nesting step adds 1. A file inside a folder
        /// inside a root folder gets Level 2.
        /// </summary>
        private void CalculateLevel(IEnumerable<DocumentNodeModel> documentNodes, int level = 0)
        {
            if (documentNodes != null)
            {
                foreach (var node in documentNodes)
                {
                    node.Level = level;
                    if (node.DocumentNodes != null)
                    {
                        CalculateLevel(node.DocumentNodes, level + 1);
                    }
                }
            }
        }

        /// <summary>
        /// Each call replaces the collection with the same two options and preselects the first, so
        /// Attach finds a non-null SelectedObvoLioDocumentViewType.
        /// </summary>
        public void AddObvoLioViewTypes()
        {
            ObvoLioDocumentViewTypes = new ObservableCollection<ObvoLioDocumentViewType>();
            ObvoLioDocumentViewTypes.Add(new ObvoLioDocumentViewType
            {
                Display = "Sign in to view",
                ObvolioLinkViewType = ObvoLioDocumentAccessType.TrustedPartyAccess,
                Icon = "/ElriZa.Robin;component/Resources/user-lock-12.png"
            });
            ObvoLioDocumentViewTypes.Add(new ObvoLioDocumentViewType
            {
                Display = "Anyone with link can view",
                ObvolioLinkViewType = ObvoLioDocumentAccessType.AccessWithAccessCode,
                Icon = "/ElriZa.Robin;component/Resources/user-link-12.png"
            });
            SelectedObvoLioDocumentViewType = ObvoLioDocumentViewTypes[0];
        }

        /// <summary>
        /// When ObvoLio is unavailable, the stored default is forced to Attachment. When the
        /// stored value does not parse, it is reset to ObvoLio. These changes are not saved
        /// here.
        /// </summary>
        private void InitializeAttachmentType()
        {
            IsObvoLioSupported = _context.IsObvoLioAvailable;
            if (IsObvoLioSupported)
            {
                string attachmentDefault = Properties.Settings.Default["DefaultAttachmentMode"].ToString();
                // Enum.TryParse also accepts a numeric string, and it succeeds even when no member
                // has that number.
                if (!string.IsNullOrEmpty(attachmentDefault) && Enum.TryParse(attachmentDefault, out DocumentAttachmentType attachmentModeType))
                {
                    SelectedInsertAsChoice = attachmentModeType;
                }
                else
                {
                    SelectedInsertAsChoice = DocumentAttachmentType.ObvoLio;
                    Properties.Settings.Default["DefaultAttachmentMode"] = SelectedInsertAsChoice.ToString();
                }
            }
            else
            {
                SelectedInsertAsChoice = DocumentAttachmentType.Attachment;
                Properties.Settings.Default["DefaultAttachmentMode"] = SelectedInsertAsChoice.ToString();
            }

            // Only in Attach share mode does the button text follow the mode and the overlay
            // opacity get set. Otherwise the text stays "Insert" and the opacity keeps its default
            // of 0.
            if (_shareMode == OutlookShareMode.Attach)
            {
                AttachCommandText = SelectedInsertAsChoice == DocumentAttachmentType.Attachment ? "Attach" : "Insert";
                SetObvolioBackgroundOpacity();
            }
        }

        /// <summary>
        /// Lowercasing the returned list lets GetSupportedObvoLioFiles match extensions
        /// case-insensitively against o.Ext?.ToLower().
        /// </summary>
        private async System.Threading.Tasks.Task LoadValidObvoLioFileTypes()
        {
            _validObvoLioFileTypes = await _obvoLioIntegratorApiService.GetValidFileTypesAsync(_context.Token);

            IEnumerable<string> validFileExtensions = _validObvoLioFileTypes;

            if (_validObvoLioFileTypes != null)
            {
                _validObvoLioFileTypes = validFileExtensions.Select(f => f.ToLower()).ToList();
            }
        }

        /// <summary>
        /// Order matters. The attachment mode must be known before the list is filtered, and the
        /// ObvoLio file types must be loaded before SetCorrespondenceList filters by them. The
        /// view types must exist before Attach reads the selected type. Failures are logged and
        /// shown to the user, and IsCorrespondenceLoading is then cleared.
        /// </summary>
        public async void Initialize()
        {
            try
            {
                IsCorrespondenceLoading = true;
                InitializeAttachmentType();
                await LoadValidObvoLioFileTypes();
                AddObvoLioViewTypes();
                List<DocumentNode> correspondenceList = await _matterCorrespondenceService.GetMatterCorrespondenceListAsync(_context.MatterId.ToString(), _context.Token, false);
                // Files with no extension are dropped and folders are kept. Only top-level items
                // of the returned list are filtered here; nested children are mapped as returned.
                correspondenceList = correspondenceList.Where(c => c.IsFolder || !string.IsNullOrEmpty(c.Ext)).ToList();
                if (!string.IsNullOrEmpty(_context.CurrentDocumentId))
                {
                    // Only a top-level item whose NodeId equals the context's current document id
                    // can be removed.
                    correspondenceList = RemoveCurrentEmailFromCorrespondence(_context.CurrentDocumentId, correspondenceList);
                }
                originalCorrespondenceList = _mapper.Map<ObservableCollection<DocumentNodeModel>>(correspondenceList);
                // The list must be set before SetSelectedDocuments, because its non-ObvoLio branch
                // clears flags through AllChecked on the shown DocumentNodes.
                SetCorrespondenceList(SearchTerm);
                SetSelectedDocuments();
                IsCorrespondenceLoading = false;
                // Forcing Original skips the file-type check in Attach and makes IsConvertToPDF
                // and AddSecurity false.
                if (!AllowPDFConversion)
                {
                    SelectedShareType = "Original";
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                IsCorrespondenceLoading = false;
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Depth-first search for recordId. When a node with no children matches, it is selected
        /// through SelectDocument. A folder with children is never selected itself; it returns true
        /// as soon as a descendant matches, which stops the search. For example, record "B" inside
        /// folder F: F recurses, B matches and is selected, and both calls return true.
        /// </summary>
        private bool GetSelectedItem(DocumentNodeModel dnm, string recordId)
        {
            if (dnm.DocumentNodes.Count > 0)
            {
                foreach (var documentnodemodel in dnm.DocumentNodes)
                {
                    if (GetSelectedItem(documentnodemodel, recordId))
                        return true;
                }
            }
            else
            {
                if (dnm.NodeId == recordId)
                    SelectDocument(dnm);
            }
            return dnm.NodeId == recordId;
        }

        private void SetSelectedDocuments()
        {
            if (SelectedInsertAsChoice == DocumentAttachmentType.ObvoLio)
            {
                foreach (var recordId in _context.AttachmentRecordIds)
                {
                    // Any is used only for its side effect. It stops at the first top-level node
                    // whose subtree holds the id, so each record id selects at most one node. The
                    // search runs over the original tree, but shown files are the same objects, so
                    // they show as checked.
                    originalCorrespondenceList.Any(dnm => GetSelectedItem(dnm, recordId));
                }
            }
            else
            {
                // Outside ObvoLio mode the context's preselected records are not applied; every
                // node in the current tree is cleared instead.
                AllChecked = false;
            }
        }

        /// <summary>
        /// Removes only the first match, changes the given list itself and returns that same list.
        /// </summary>
        List<DocumentNode> RemoveCurrentEmailFromCorrespondence(string currentDocumentGuid, List<DocumentNode> documentNodeModels)
        {
            var currentDocument = documentNodeModels.Where(c => c.NodeId == currentDocumentGuid).FirstOrDefault();
            if (currentDocument != null)
            {
                documentNodeModels.Remove(currentDocument);
            }
            return documentNodeModels;
        }

        /// <summary>
        /// Folders may be passed in. ChangeNodeHierarchySelection then selects their files but does
        /// not add the folder itself.
        /// </summary>
        void SelectDocument(DocumentNodeModel documentNodeModel)
        {
            if (SelectedDocuments == null)
            {
                SelectedDocuments = new ObservableCollection<DocumentNodeModel>();
            }
            ChangeNodeHierarchySelection(documentNodeModel, true);
        }

        public void ExecuteAttachmentModeChangeCommand(string currentAttachmentMode)
        {
            // Any string other than the two member names leaves the mode and button text
            // unchanged, but the opacity, list and selection are still refreshed.
            switch (currentAttachmentMode)
            {
                case nameof(DocumentAttachmentType.Attachment):
                    SelectedInsertAsChoice = DocumentAttachmentType.Attachment;
                    AttachCommandText = "Attach";
                    break;
                case nameof(DocumentAttachmentType.ObvoLio):
                    SelectedInsertAsChoice = DocumentAttachmentType.ObvoLio;
                    AttachCommandText = "Insert";
                    break;
            }
            SetObvolioBackgroundOpacity();
            SetCorrespondenceList(SearchTerm);
            // Switching to Attachment clears every flag in the shown tree. Switching to ObvoLio
            // reapplies the context's record ids.
            SetSelectedDocuments();
        }

        private void SetObvolioBackgroundOpacity()
        {
            // The overlay is hidden (0) for plain attachments and shown at 0.8 for ObvoLio.
            ObvoLioBackgroundOpacity = SelectedInsertAsChoice == DocumentAttachmentType.Attachment ? 0 : 0.8;
        }

        /// <summary>
        /// Resetting an emptied list to null makes Attach take its no-selection branch.
        /// SelectDocument and ChangeNodeHierarchySelection recreate the list when needed.
        /// </summary>
        void UnselectDocument(DocumentNodeModel documentNodeModel)
        {
            ChangeNodeHierarchySelection(documentNodeModel, false);
            if (SelectedDocuments?.Count == 0)
            {
                SelectedDocuments = null;
            }
        }

        public async System.Threading.Tasks.Task ExecutePreviewCommand(DocumentNodeModel documentNodeModel)
        {
            // Runs on the thread pool so the UI thread is not blocked. The file name is built as
            // Name plus "." plus Ext, for example "Letter" and "docx" give "Letter.docx".
            await System.Threading.Tasks.Task.Run(() => _leapRequestService.PreviewDocument(Process.GetCurrentProcess().Id,
                Convert.ToString(_context.MatterId),
                documentNodeModel.NodeId,
                $"{documentNodeModel.Name}.{documentNodeModel.Ext}",
                new RenmeNiaWindow()
                {
                    Left = WindowPositionRectangle.Left,
                    Top = WindowPositionRectangle.Top,
                    Right = WindowPositionRectangle.Width,
                    Bottom = WindowPositionRectangle.Height
                }));
        }

        public async System.Threading.Tasks.Task ExecuteOpenCommand(DocumentNodeModel documentNodeModel)
        {
            // Runs on the thread pool and passes null for the last argument.
            await System.Threading.Tasks.Task.Run(() => _leapRequestService.OpenDocument(Process.GetCurrentProcess().Id, Convert.ToString(_context.MatterId), documentNodeModel.NodeId, null));
        }

        /// <summary>
        /// Unchecking does not clear the default; it resets the default to ObvoLio. Either way
        /// the value is saved at once.
        /// </summary>
        public void ExecuteSetAsDefaultCommand(bool checkedStatus)
        {
            if (checkedStatus)
            {
                // The saved value takes effect the next time InitializeAttachmentType runs.
                Properties.Settings.Default["DefaultAttachmentMode"] = SelectedInsertAsChoice.ToString();
            }
            else
            {
                Properties.Settings.Default["DefaultAttachmentMode"] = DocumentAttachmentType.ObvoLio.ToString();
            }

            Properties.Settings.Default.Save();
        }

        /// <summary>
        /// Does nothing while nothing is selected. The tree is searched by NodeId rather than by
        /// reference, so a folder copy shown in ObvoLio mode with the same id is also cleared,
        /// together with its descendants.
        /// </summary>
        public void ExecuteRemoveSelectedCommand(DocumentNodeModel documentNodeModel)
        {
            if (SelectedDocuments != null)
            {
                SelectedDocuments.Remove(documentNodeModel);
                RemoveSelectionInTree(DocumentNodes, documentNodeModel);
            }
        }

        public void ExecuteDocumentSelectedCommand(DocumentNodeModel documentNodeModel)
        {
            if (documentNodeModel != null)
            {
                SelectDocument(documentNodeModel);
            }
        }

        public void ExecuteDocumentUnselectedCommand(DocumentNodeModel documentNodeModel)
        {
            if (documentNodeModel != null)
            {
                UnselectDocument(documentNodeModel);
            }
        }

        public void ExecuteDocumentNodeSelectCommand(DocumentNodeModel documentNode)
        {
            if (documentNode != null)
            {
                // The flag is toggled here first so that the branch can be chosen.
                // ChangeNodeHierarchySelection then sets it again to the same value.
                documentNode.IsNodeSelected = !documentNode.IsNodeSelected;
                if (documentNode.IsNodeSelected)
                {
                    SelectDocument(documentNode);
                }
                else
                {
                    UnselectDocument(documentNode);
                }
            }
        }

        /// <summary>
        /// Visits every node at every depth, so every node sharing the id is cleared, not only the
        /// first.
        /// </summary>
        private void RemoveSelectionInTree(IList<DocumentNodeModel> documentNodeModels, DocumentNodeModel documentNodeToRemove)
        {
            foreach (var node in documentNodeModels)
            {
                if (node.NodeId == documentNodeToRemove.NodeId)
                {
                    ChangeNodeHierarchySelection(node, false);
                }
                if (node.DocumentNodes != null)
                {
                    RemoveSelectionInTree(node.DocumentNodes, documentNodeToRemove);
                }
            }
        }

        /// <summary>
        /// Keeps three things in step: the node's flag, the flat SelectedDocuments list (files
        /// only, with no duplicates) and all descendants. It then refreshes ancestor folder states
        /// and notifies AllChecked. The recursion repeats these last two steps for each node in the
        /// subtree. For example, selecting folder F with files a and b flags all three and adds
        /// only a and b.
        /// </summary>
        private void ChangeNodeHierarchySelection(DocumentNodeModel currentNode, bool selected)
        {
            currentNode.IsNodeSelected = selected;

            if (selected)
            {
                if (!currentNode.IsFolder)
                {
                    if (SelectedDocuments == null)
                        SelectedDocuments = new ObservableCollection<DocumentNodeModel>();

                    if (!SelectedDocuments.Contains(currentNode))
                        SelectedDocuments.Add(currentNode);
                }
            }
            else
            {
                // Removing a folder is harmless, because folders are never added.
                SelectedDocuments?.Remove(currentNode);
            }

            if (currentNode.DocumentNodes != null)
            {
                foreach (var child in currentNode.DocumentNodes)
                    ChangeNodeHierarchySelection(child, selected);
            }

            UpdateParentSelectionState(currentNode);
            RaisePropertyChanged(nameof(AllChecked));
        }

        /// <summary>
        /// Called for each root with no parent, so roots end with a null ParentNode and every child
        /// points to the node that holds it.
        /// </summary>
        private void SetParentReferences(DocumentNodeModel node, DocumentNodeModel parent = null)
        {
            node.ParentNode = parent;

            if (node.DocumentNodes != null)
            {
                foreach (var child in node.DocumentNodes)
                {
                    SetParentReferences(child, node);
                }
            }
        }

        /// <summary>
        /// A parent becomes checked when all of its children are checked and unchecked when none
        /// are. A mix leaves the parent's flag as it was. It then walks up to the root. For
        /// example, with two of three files selected the folder keeps its flag, and selecting the
        /// third sets it to true.
        /// </summary>
        private void UpdateParentSelectionState(DocumentNodeModel node)
        {
            var parent = node.GetParentFolder();
            if (parent == null || parent.DocumentNodes == null)
            {
                return;
            }

            bool allSelected = parent.DocumentNodes.All(child => child.IsNodeSelected);
            bool noneSelected = parent.DocumentNodes.All(child => !child.IsNodeSelected);

            if (allSelected)
            {
                parent.IsNodeSelected = true;
            }
            else if (noneSelected)
            {
                parent.IsNodeSelected = false;
            }
            UpdateParentSelectionState(parent);
        }

        /// <summary>
        /// A password is returned only for SecurePDF and only when the user's PDF security record
        /// exists and has IsSpecificPW set. Every other case yields an empty string.
        /// </summary>
        private string GetCustomPassword()
        {

            if (SelectedShareType == "SecurePDF")
            {
                PDFSecurityInfo userPdfSecurity = _pdfSecurityService.GetUserPdfSecurity(_context.UserId);
                if (userPdfSecurity != null && userPdfSecurity.IsSpecificPW)
                {
                    return userPdfSecurity.Password;
                }
            }
            return string.Empty;
        }

        private void Attach()
        {
            try
            {
                // With nothing selected, Attachments is set to null, but the flags below are still
                // written and the dialog still closes with true.
                if (SelectedDocuments != null && SelectedDocuments.Count() > 0)
                {
                    if (SelectedShareType != "Original")
                    {
                        // The check runs before any XML is built, so one unsupported file leaves
                        // the output untouched. The exception is caught below and shown, and the
                        // dialog stays open. For example, "docx", "zip" and "ZIP" produce a
                        // message listing only "zip".
                        var invalidFileTypes = SelectedDocuments.Select(d => d.Ext.ToLower()).ToList().Where(f => !_validPdfingFileTypes.Contains(f)).ToList();
                        if (invalidFileTypes != null && invalidFileTypes.Count > 0)
                        {
                            throw new ApplicationException("The following file types are not supported for PDF conversion : " + string.Join(",", invalidFileTypes.Distinct().ToArray()) + ". Please share these files in original format.");
                        }
                    }
                    foreach (var documentNodeModel in SelectedDocuments)
                    {
                        // Each selected file becomes one Document element. DeleteCode is fixed at
                        // "0", and ToFrom, TransferMode, ModifiedBy and DocumentTypeId are always
                        // empty.
                        XElement xml = new XElement("Document",
                        new XElement("RecordId", documentNodeModel.NodeId),
                        new XElement("MatterId", _matterId),
                        new XElement("DeleteCode", "0"),
                        new XElement("Name", documentNodeModel.Name),
                        new XElement("ToFrom", ""),
                        new XElement("Type", documentNodeModel.Ext.ToString()),
                        new XElement("TransferMode", ""),
                        new XElement("Created", documentNodeModel.CreateDate.ToString()),
                        new XElement("StaffInitials", documentNodeModel.StaffInitials),
                        new XElement("ModifiedBy", ""),
                        new XElement("BaseVersion", documentNodeModel.LatestVersionId),
                        new XElement("DocumentTypeId", ""));

                        // The list is created only when missing, so entries already on the output
                        // are kept and the new ones are appended.
                        if (AttachDocumentOutputData.Attachments == null)
                        {
                            _attachDocumentOutput.Attachments = new List<XElement>();
                        }

                        _attachDocumentOutput.Attachments.Add(xml);
                    }
                }
                else
                {
                    _attachDocumentOutput.Attachments = null;
                }
                _attachDocumentOutput.UsePlainAttachments = SelectedInsertAsChoice == DocumentAttachmentType.Attachment;
                // Throws if the view types were not set up, because
                // SelectedObvoLioDocumentViewType is then null.
                _attachDocumentOutput.SelectedObvoLioDocumentAccessType = SelectedObvoLioDocumentViewType.ObvolioLinkViewType;
                // SecurePDF gives convert true and security true, PDF gives convert true and
                // security false, and Original gives both false. ConvertOption carries the raw
                // key.
                _attachDocumentOutput.IsConvertToPDF = SelectedShareType == "SecurePDF" || SelectedShareType == "PDF";
                _attachDocumentOutput.CustomPassword = GetCustomPassword();
                _attachDocumentOutput.AddSecurity = SelectedShareType == "SecurePDF";
                _attachDocumentOutput.ConvertOption = SelectedShareType;
                DialogResult = true;
                // DialogResult is true here, so the close event carries true.
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(Convert.ToBoolean(DialogResult));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Throws when SelectedDocuments is null or empty, and states the reason in the message.
        /// </summary>
        private void Validate()
        {
            if (SelectedDocuments == null || SelectedDocuments.Count == 0)
            {
                throw new ApplicationException("Please select document(s) from the correspondence");
            }
        }

        /// <summary>
        /// The output object is left as it is; only a false result is published to close the
        /// window.
        /// </summary>
        private void Cancel()
        {
            DialogResult = false;
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(Convert.ToBoolean(DialogResult));
        }

        #endregion PrivateMethods
    }
}
