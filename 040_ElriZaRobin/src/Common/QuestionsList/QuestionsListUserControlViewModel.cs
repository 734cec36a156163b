/*
 * Backs a tree view of a Word document's questions (LeapAsk) and question groups (LeapAskGroup).
 * It loads both through the ask service and builds a two-level ObservableCollection of
 * LeapAskModel nodes. It also exposes Prism commands to copy, paste, duplicate, delete, edit,
 * find, and insert an ask into the document as a content control. Most commands that change data
 * write through _leapAskService or _leapFunctionService, then either patch the tree in place or
 * rebuild it with Reload, and then raise the update-document event on the context. Copy puts
 * JSON-serialised DependenciesClipboardData on the clipboard under a custom format, and paste
 * reads it back: groups first, then loose asks, then functions. The leapAsks and leapAskGroups
 * lists captured by Init are what the SelectedAsk setter searches, so they reflect the stored data
 * only as of the last Init or Reload.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using Newtonsoft.Json;
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Evaluator;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Facade;
using ElriZa.Robin.OverwriteOrDuplicate;
using ElriZa.Robin.Questions;
using ElriZa.Robin.Questions.AddEdit;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Office.Interop.Word;
using Prism.Commands;
using Prism.Mvvm;
using IContext = ElriZa.Robin.Questions.IContext;

namespace ElriZa.Robin.Common.QuestionsList
{
    public partial class QuestionsListUserControlViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private readonly ILeapAskService _leapAskService;
        private readonly ILeapFunctionService _leapFunctionService;
        private readonly IContext _context;
        private readonly IUIApplicationFacadeService _uiApplicationFacadeService;
        /// <summary>
        /// Clipboard format name, taken from the element name of
        /// XmlConverterFactory.LeapAsksConfig. Copy writes under this name, and paste and
        /// SetPasteMenuVisibility look for data stored under it.
        /// </summary>
        private readonly string _clipboardDataFormat;
        /// <summary>
        /// Built in the constructor over the same ask and function services as this view model.
        /// Copy uses it to gather the asks to place on the clipboard, and paste uses it to build
        /// the missing-dependencies warning.
        /// </summary>
        private readonly IDependenciesService _dependenciesService;
        private readonly IContentControlSearchService _contentControlSearchService;
        /// <summary>
        /// Read once from IAppMetaOptions and used as the window title of the "no fields found"
        /// message box.
        /// </summary>
        private readonly string _applicationName;

        /// <summary>
        /// The two TypeName values a node can carry. Every node built here gets one of them, and
        /// the commands branch on it to tell asks from groups.
        /// </summary>
        private const string ASK_TYPE = "ask";
        private const string GROUP_TYPE = "group";


        #region Commands

        /// <summary>
        /// Takes a plain IList because it receives the view's multi-selection. ExecuteCopyCommand
        /// acts only when that list is also an IList&lt;LeapAskModel&gt;.
        /// </summary>
        public DelegateCommand<IList> CopyCommand { get; private set; }
        public DelegateCommand PasteCommand { get; private set; }
        /// <summary>
        /// The remaining commands act on a single node passed as the command parameter.
        /// </summary>
        public DelegateCommand<LeapAskModel> DuplicateCommand { get; private set; }
        public DelegateCommand<LeapAskModel> DeleteCommand { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsFieldCommand { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsRichTextCommand { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsIsEmptyCommand { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsIsNotEmptyCommand { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsCheckboxCommand { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsD1Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsD2Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsM1Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsM2Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsY1Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsY2Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsY3Command { get; private set; }
        public DelegateCommand<LeapAskModel> InsertAsY4Command { get; private set; }
        public DelegateCommand<LeapAskModel> EditCommand { get; private set; }
        public DelegateCommand<LeapAskModel> FindInDocumentCommand { get; private set; }
        #endregion Commands

        #region Localisation

        /// <summary>
        /// Backing fields for the menu label properties. SetLocalisationResources fills all of them
        /// once, in the constructor.
        /// </summary>
        private string _insertAsFieldResource;
        private string _insertAsRichTextFieldResource;
        private string _insertAsTrueIfBlankResource;
        private string _insertAsTrueIfNotBlankResource;
        private string _insertAsCheckboxResource;
        private string _insertSeparateDateResource;
        private string _insertAsD1Resource;
        private string _insertAsD2Resource;
        private string _insertAsM1Resource;
        private string _insertAsM2Resource;
        private string _insertAsY1Resource;
        private string _insertAsY2Resource;
        private string _insertAsY3Resource;
        private string _insertAsY4Resource;
        private string _copyResource;
        private string _pasteResource;
        private string _duplicateResource;
        private string _editResource;
        private string _deleteResource;
        private string _findInDocumentResource;
        private string _treeListViewPasteResource;

        #endregion Localisation

        #region Tree
        /// <summary>
        /// Current filter text. Changing it installs the filter on the default view of Asks.
        /// </summary>
        private string _searchText;
        /// <summary>
        /// Top-level nodes only: ungrouped asks and groups. Asks that belong to a group are held in
        /// that group node's GroupedAsks collection, not here.
        /// </summary>
        private ObservableCollection<LeapAskModel> _asks = new ObservableCollection<LeapAskModel>();
        private LeapAskModel _selectedAsk;
        /// <summary>
        /// Multi-selection reported by the view. Starts as an empty list, so Count checks work
        /// before the view sets it.
        /// </summary>
        private IList<LeapAskModel> _selectedAsks = new List<LeapAskModel>();
        private bool _singleItemSelected;
        private string _previewText;
        private Visibility _pasteVisibility = Visibility.Collapsed;

        /// <summary>
        /// Lists read from the ask service by Init. FindLeapAsk and FindLeapAskGroup search these
        /// rather than the service.
        /// </summary>
        private IList<LeapAsk> leapAsks;
        private IList<LeapAskGroup> leapAskGroups;
        #endregion Tree

        /// <summary>
        /// Default collection view of Asks, captured whenever SearchText changes so the filter
        /// predicate can be attached to it.
        /// </summary>
        private ICollectionView _itemsView;

        /// <summary>
        /// The order of steps matters. The per-document services must exist before Init reads from
        /// them, and the commands and labels are set up before the first load.
        /// </summary>
        public QuestionsListUserControlViewModel(IContext context)
        {
            _logger = LoggerFactory.Create<QuestionsListUserControlViewModel>();
            _context = context;

            // The ask and function services are created for this context's Word document, so every
            // read and write here goes to that one document.
            _documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();
            _leapAskService = _documentDataServicesFactory.GetILeapAskServiceInstance(context.CurrentDocument.WordDocument);
            _leapFunctionService = _documentDataServicesFactory.GetILeapFunctionServiceInstance(context.CurrentDocument.WordDocument);

            _clipboardDataFormat = XmlConverterFactory.LeapAsksConfig.ElementName;
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            // The dependency service shares the same ask and function service instances, so it
            // sees the same document data.
            _dependenciesService = new DependenciesService(_leapAskService, _leapFunctionService);

            _uiApplicationFacadeService = new UIApplicationFacadeService();

            _contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();
            var options = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = options.ApplicationName;

            // Init runs last because it calls _leapAskService, which was only assigned above.
            InitCommands();
            SetLocalisationResources();
            Init();
        }

        /// <summary>
        /// Wires each command to its handler. The eight date-part commands share
        /// ExecuteInsertAsDateValueCommand and differ only in the option string each lambda passes.
        /// </summary>
        private void InitCommands()
        {
            CopyCommand = new DelegateCommand<IList>(ExecuteCopyCommand);
            PasteCommand = new DelegateCommand(ExecutePasteCommand);
            DuplicateCommand = new DelegateCommand<LeapAskModel>(ExecuteDuplicateCommand);
            DeleteCommand = new DelegateCommand<LeapAskModel>(ExecuteDeleteCommand);
            InsertAsFieldCommand = new DelegateCommand<LeapAskModel>(ExecuteInsertAsFieldCommand);
            InsertAsRichTextCommand = new DelegateCommand<LeapAskModel>(ExecuteInsertAsRichTextCommand);

            InsertAsIsEmptyCommand = new DelegateCommand<LeapAskModel>(ExecuteInsertAsIsEmptyCommand);
            InsertAsIsNotEmptyCommand = new DelegateCommand<LeapAskModel>(ExecuteInsertAsIsNotEmptyCommand);
            InsertAsCheckboxCommand = new DelegateCommand<LeapAskModel>(ExecuteInsertAsCheckboxCommand);
            // The fixed option string is later turned into a LeapValueOps by GetOperation.
            InsertAsD1Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "d1"));
            InsertAsD2Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "d2"));
            InsertAsM1Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "m1"));
            InsertAsM2Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "m2"));
            InsertAsY1Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "y1"));
            InsertAsY2Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "y2"));
            InsertAsY3Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "y3"));
            InsertAsY4Command = new DelegateCommand<LeapAskModel>((LeapAskModel ask) => ExecuteInsertAsDateValueCommand(ask, "y4"));
            EditCommand = new DelegateCommand<LeapAskModel>(ExecuteEditCommand);
            FindInDocumentCommand = new DelegateCommand<LeapAskModel>(ExecuteFindInDocumentCommand);
        }

        /// <summary>
        /// Looks up every menu label by resource key. Assigning through the properties, rather than
        /// the fields, raises change notifications so bound menu items refresh.
        /// </summary>
        private void SetLocalisationResources()
        {
            InsertAsFieldResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertAsField_Label");
            InsertAsRichTextFieldResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertAsRichTextField_Label");
            InsertAsTrueIfBlankResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertAsTrueIfBlank_Label");
            InsertAsTrueIfNotBlankResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertAsTrueIfNotBlank_Label");
            InsertAsCheckboxResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertAsCheckbox_Label");
            InsertSeparateDateResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertSeparateDateValues_Label");
            InsertAsD1Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertD1_Label");
            InsertAsD2Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertD2_Label");
            InsertAsM1Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertM1_Label");
            InsertAsM2Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertM2_Label");
            InsertAsY1Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertY1_Label");
            InsertAsY2Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertY2_Label");
            InsertAsY3Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertY3_Label");
            InsertAsY4Resource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_InsertY4_Label");
            CopyResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_Copy_Label");
            PasteResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_Paste_Label");
            DuplicateResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_Duplicate_Label");
            EditResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_Edit_Label");
            DeleteResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_Delete_Label");
            FindInDocumentResource = LocalisationUtils.GetResource("questionsListUserControl_TreeItemContextMenu_FindInDocument_Label");
            TreeListViewPasteResource = LocalisationUtils.GetResource("questionsListUserControl_TreeListViewContextMenu_Paste_Label");
        }

        public string InsertAsFieldResource
        {
            get { return _insertAsFieldResource; }
            set { SetProperty(ref _insertAsFieldResource, value); }
        }

        public string InsertAsRichTextFieldResource
        {
            get { return _insertAsRichTextFieldResource; }
            set { SetProperty(ref _insertAsRichTextFieldResource, value); }
        }

        public string InsertAsTrueIfBlankResource
        {
            get { return _insertAsTrueIfBlankResource; }
            set { SetProperty(ref _insertAsTrueIfBlankResource, value); }
        }

        public string InsertAsTrueIfNotBlankResource
        {
            get { return _insertAsTrueIfNotBlankResource; }
            set { SetProperty(ref _insertAsTrueIfNotBlankResource, value); }
        }

        public string InsertAsCheckboxResource
        {
            get { return _insertAsCheckboxResource; }
            set { SetProperty(ref _insertAsCheckboxResource, value); }
        }

        public string InsertSeparateDateResource
        {
            get { return _insertSeparateDateResource; }
            set { SetProperty(ref _insertSeparateDateResource, value); }
        }

        public string InsertAsD1Resource
        {
            get { return _insertAsD1Resource; }
            set { SetProperty(ref _insertAsD1Resource, value); }
        }

        public string InsertAsD2Resource
        {
            get { return _insertAsD2Resource; }
            set { SetProperty(ref _insertAsD2Resource, value); }
        }

        public string InsertAsM1Resource
        {
            get { return _insertAsM1Resource; }
            set { SetProperty(ref _insertAsM1Resource, value); }
        }

        public string InsertAsM2Resource
        {
            get { return _insertAsM2Resource; }
            set { SetProperty(ref _insertAsM2Resource, value); }
        }

        public string InsertAsY1Resource
        {
            get { return _insertAsY1Resource; }
            set { SetProperty(ref _insertAsY1Resource, value); }
        }

        public string InsertAsY2Resource
        {
            get { return _insertAsY2Resource; }
            set { SetProperty(ref _insertAsY2Resource, value); }
        }

        public string InsertAsY3Resource
        {
            get { return _insertAsY3Resource; }
            set { SetProperty(ref _insertAsY3Resource, value); }
        }

        public string InsertAsY4Resource
        {
            get { return _insertAsY4Resource; }
            set { SetProperty(ref _insertAsY4Resource, value); }
        }

        public string CopyResource
        {
            get { return _copyResource; }
            set { SetProperty(ref _copyResource, value); }
        }

        public string PasteResource
        {
            get { return _pasteResource; }
            set { SetProperty(ref _pasteResource, value); }
        }

        public string DuplicateResource
        {
            get { return _duplicateResource; }
            set { SetProperty(ref _duplicateResource, value); }
        }

        public string EditResource
        {
            get { return _editResource; }
            set { SetProperty(ref _editResource, value); }
        }

        public string DeleteResource
        {
            get { return _deleteResource; }
            set { SetProperty(ref _deleteResource, value); }
        }

        public string FindInDocumentResource
        {
            get { return _findInDocumentResource; }
            set { SetProperty(ref _findInDocumentResource, value); }
        }

        public string TreeListViewPasteResource
        {
            get { return _treeListViewPasteResource; }
            set { SetProperty(ref _treeListViewPasteResource, value); }
        }


        /// <summary>
        /// The filter is attached only when the value actually changes, because SetProperty returns
        /// false for an equal value.
        /// </summary>
        public string SearchText
        {
            get { return _searchText; }
            set
            {
                if (SetProperty(ref _searchText, value))
                {
                    // Assigning Filter makes the view re-evaluate FilterItem for each top-level
                    // node. Grouped asks are not filtered by the view; FilterItem shows or hides
                    // them through their Visible flag.
                    _itemsView = CollectionViewSource.GetDefaultView(Asks);
                    _itemsView.Filter = new Predicate<object>(a => FilterItem((LeapAskModel)a));
                }
            }
        }

        public ObservableCollection<LeapAskModel> Asks
        {
            get { return _asks; }
            set { SetProperty(ref _asks, value); }
        }

        /// <summary>
        /// Besides storing the node, this setter resolves the underlying data object by Id from the
        /// lists Init captured. It clears whichever of SelectedLeapAsk or SelectedLeapAskGroup does
        /// not apply, and it refreshes the preview on every assignment, including null.
        /// </summary>
        public LeapAskModel SelectedAsk
        {
            get { return _selectedAsk; }
            set
            {
                SetProperty(ref _selectedAsk, value);
                if (_selectedAsk != null)
                {
                    // Only group nodes carry GROUP_TYPE. Any other TypeName is treated as an ask.
                    if (_selectedAsk.TypeName == GROUP_TYPE)
                    {
                        SelectedLeapAsk = null;
                        SelectedLeapAskGroup = FindLeapAskGroup(_selectedAsk.Id);
                    }
                    else
                    {
                        SelectedLeapAskGroup = null;
                        SelectedLeapAsk = FindLeapAsk(_selectedAsk.Id);
                    }
                }
                else
                {
                    SelectedLeapAsk = null;
                    SelectedLeapAskGroup = null;
                }

                UpdatePreviewText();
            }
        }

        /// <summary>
        /// SingleItemSelected is true only when exactly one node is selected. A null list gives
        /// null == 1, which is false.
        /// </summary>
        public IList<LeapAskModel> SelectedAsks
        {
            get { return _selectedAsks; }
            set
            {
                SetProperty(ref _selectedAsks, value);
                SingleItemSelected = _selectedAsks?.Count == 1;
            }
        }

        public bool SingleItemSelected
        {
            get { return _singleItemSelected; }
            set { SetProperty(ref _singleItemSelected, value); }
        }

        public string PreviewText
        {
            get { return _previewText; }
            set { SetProperty(ref _previewText, value); }
        }

        public Visibility PasteVisibility
        {
            get { return _pasteVisibility; }
            set { SetProperty(ref _pasteVisibility, value); }
        }

        /// <summary>
        /// Reads the clipboard at the moment of the call. Nothing here watches the clipboard, so
        /// visibility reflects only the most recent call.
        /// </summary>
        public void SetPasteMenuVisibility()
        {
            PasteVisibility = Clipboard.ContainsData(_clipboardDataFormat) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Set by the SelectedAsk setter. It is null when the selected node is a group or when its
        /// Id is missing from the Init lists.
        /// </summary>
        public LeapAsk SelectedLeapAsk { get; set; }

        public LeapAskGroup SelectedLeapAskGroup { get; set; }

        /// <summary>
        /// Reads asks and groups from the service, keeps them in the fields used for lookups, and
        /// rebuilds the whole tree from them.
        /// </summary>
        public void Init()
        {
            leapAsks = _leapAskService.GetAsks();
            leapAskGroups = _leapAskService.GetLeapAskGroups();
            BuildTree(leapAskGroups, leapAsks);
        }

        /// <summary>
        /// BuildTree creates new node objects, so the expanded state would be lost. This method
        /// saves IsExpanded per group Id beforehand and puts it back afterwards.
        /// </summary>
        public void Reload()
        {
            // ToDictionary throws if two top-level group nodes share an Id.
            var initialGroupIsExpandedStates = Asks.Where(a => a.TypeName == GROUP_TYPE).ToList().ToDictionary(g => g.Id, g => g.IsExpanded);
            Init();
            // Only groups that existed before the reload get their state back. New groups keep the
            // default of their freshly built nodes.
            foreach (var grp in Asks.Where(a => a.TypeName == GROUP_TYPE).ToList().Where(g => initialGroupIsExpandedStates.ContainsKey(g.Id)))
            {
                grp.IsExpanded = initialGroupIsExpandedStates[grp.Id];
            }
        }

        /// <summary>
        /// Walks asks in stored order. A group node is created the first time one of its asks is
        /// seen, at that ask's position, and later asks of the same group are appended to it.
        /// Groups that no ask refers to are inserted afterwards at their own Index. Example: asks A
        /// (no group), B (g1), C (g1), plus an empty group g2 with Index 1. The walk gives [A,
        /// g1{B,C}], and inserting g2 at 1 gives [A, g2, g1{B,C}]. An Index larger than the current
        /// count makes Insert throw ArgumentOutOfRangeException.
        /// </summary>
        private void BuildTree(IList<LeapAskGroup> askGroups, IList<LeapAsk> asks)
        {
            var models = new ObservableCollection<LeapAskModel>();
            var leapAskGroupsToAdd = new List<LeapAskGroup>();
            // A working copy of the groups, from which each group is removed once an ask has
            // placed it. What remains is the list of groups with no asks.
            leapAskGroupsToAdd.AddRange(askGroups);

            foreach (var ask in asks)
            {
                if (!string.IsNullOrWhiteSpace(ask.GroupId))
                {
                    // Looks only among nodes already built, which is how the second and later asks
                    // of a group find their group node.
                    var group = models.Where(a => a.Id == ask.GroupId).FirstOrDefault();

                    if (group == null)
                    {
                        var leapAskGroup = askGroups.Where(g => g.Id == ask.GroupId).FirstOrDefault();
                        if (leapAskGroup != null)
                        {
                            var model = ConvertLeapAskGroupToModel(leapAskGroup);
                            if (model.GroupedAsks == null)
                            {
                                model.GroupedAsks = new ObservableCollection<LeapAskModel>();
                            }
                            model.GroupedAsks.Add(ConvertLeapAskToModel(ask, model));
                            models.Add(model);
                            leapAskGroupsToAdd.Remove(leapAskGroup);
                        }
                        else
                        {
                            // The ask's GroupId names a group that is not in askGroups, so it is
                            // shown at top level with no Parent.
                            models.Add(ConvertLeapAskToModel(ask));
                        }
                    }
                    else
                    {
                        if (group.GroupedAsks == null)
                        {
                            group.GroupedAsks = new ObservableCollection<LeapAskModel>();
                        }
                        group.GroupedAsks.Add(ConvertLeapAskToModel(ask, group));
                    }
                }
                else
                {
                    models.Add(ConvertLeapAskToModel(ask));
                }
            }

            foreach (var group in leapAskGroupsToAdd)
            {
                models.Insert(group.Index, ConvertLeapAskGroupToModel(group));
            }

            // Clearing and refilling the existing collection, instead of assigning a new one,
            // keeps the instance that the view and its default collection view are attached to.
            Asks.Clear();
            Asks.AddRange(models);
        }

        /// <summary>
        /// Predicate for the default view of Asks, called once per top-level node. Besides deciding
        /// visibility, it sets Visible and IsHighlighted on grouped children and IsExpanded on the
        /// node. Example with search text "date": for group "Dates" with children "Start" and "End
        /// date", the group matches, so both children are visible but only "End date" is
        /// highlighted, and the group is expanded. For group "Misc" with the child "Due date", the
        /// group stays unhighlighted, is expanded, and only "Due date" is visible.
        /// </summary>
        private bool FilterItem(LeapAskModel item)
        {
            // With an empty search, every highlight is cleared and every child is made visible
            // again. IsExpanded is left as it was.
            if (string.IsNullOrWhiteSpace(SearchText))
            {
                item.IsHighlighted = false;
                if (item.GroupedAsks != null)
                {
                    foreach (LeapAskModel gItem in item.GroupedAsks)
                    {
                        gItem.Visible = true;
                        gItem.IsHighlighted = false;
                    }
                }

                return true;
            }
            else
            {
                var itemVisible = item.Name.ContainsText(_searchText);
                var atLeastOneGroupVisible = false;
                if (item.GroupedAsks != null)
                {
                    foreach (LeapAskModel gItem in item.GroupedAsks)
                    {
                        var groupItemVisible = gItem.Name.ContainsText(_searchText);
                        // A child stays visible when its own name or its group's name matches, so
                        // a matching group shows all its children.
                        gItem.Visible = itemVisible || groupItemVisible;
                        gItem.IsHighlighted = groupItemVisible;
                        if (groupItemVisible)
                        {
                            atLeastOneGroupVisible = true;
                        }
                    }
                }

                if (atLeastOneGroupVisible || itemVisible)
                {
                    item.IsHighlighted = itemVisible;
                    // A node matched only by its own name is collapsed here. One with a matching
                    // child is expanded.
                    item.IsExpanded = atLeastOneGroupVisible;
                    return true;
                }
                else
                {
                    // The node is hidden. Its children's Visible flags were still updated in the
                    // loop above.
                    return false;
                }
            }
        }

        /// <summary>
        /// Passing a group node sets both GroupId and Parent. Parent being null is what
        /// RemoveFromTree, UpdateTree and the SelectAndExpandGroup methods use to tell top-level
        /// nodes from grouped ones.
        /// </summary>
        private LeapAskModel ConvertLeapAskToModel(LeapAsk ask, LeapAskModel group = null)
        {
            return new LeapAskModel()
            {
                Name = ask.Name,
                Id = ask.Id,
                TypeName = ASK_TYPE,
                GroupId = group == null ? null : group.Id,
                Parent = group,
                SourceLeapAsk = ask
            };
        }

        /// <summary>
        /// Group nodes have no Parent, and their GroupedAsks stays null until an ask is added to
        /// it.
        /// </summary>
        private LeapAskModel ConvertLeapAskGroupToModel(LeapAskGroup leapAskGroup)
        {
            return new LeapAskModel()
            {
                Name = leapAskGroup.Name,
                Id = leapAskGroup.Id,
                TypeName = GROUP_TYPE,
                SourceLeapAskGroup = leapAskGroup
            };
        }

        /// <summary>
        /// Searches the list captured by Init, not the service. It returns null before the first
        /// load or when no ask has this Id.
        /// </summary>
        private LeapAsk FindLeapAsk(string askId)
        {
            if (leapAsks == null)
            {
                return null;
            }
            return leapAsks.Where(a => a.Id == askId).FirstOrDefault();
        }

        private LeapAskGroup FindLeapAskGroup(string askGroupId)
        {
            if (leapAskGroups == null)
            {
                return null;
            }
            return leapAskGroups.Where(g => g.Id == askGroupId).FirstOrDefault();
        }

        /// <summary>
        /// Saves the current tree layout. Each top-level node takes the next position number, a
        /// group stores that number by Id, and the ask Ids are flattened in display order. Example:
        /// Asks = [A, g1{B,C}, D] gives groups {g1: 1} and askIds [A, B, C, D]. Two groups with the
        /// same Id make Dictionary.Add throw.
        /// </summary>
        internal void UpdateOrders()
        {
            var order = 0;
            var groups = new Dictionary<string, int>();
            var askIds = new List<string>();
            foreach (LeapAskModel m in Asks)
            {
                if (m.TypeName == GROUP_TYPE)
                {
                    groups.Add(m.Id, order);
                    if (m.GroupedAsks != null)
                    {
                        foreach (LeapAskModel gm in m.GroupedAsks)
                        {
                            askIds.Add(gm.Id);
                        }
                    }
                }
                else
                {
                    askIds.Add(m.Id);
                }
                order++;
            }

            _leapAskService.UpdateOrders(groups, askIds);
            // The update-document event is sent after the orders are saved, so listeners see the
            // new order.
            _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
        }

        /// <summary>
        /// Reads the ask fresh from the service and sets the new GroupId on both the stored ask and
        /// the node before saving. The Id must belong to an ask the service returns, because the
        /// result is dereferenced directly.
        /// </summary>
        internal void UpdateAsk(LeapAskModel leapAskModel, string newGroupId)
        {
            var ask = _leapAskService.GetAsks().Where(f => f.Id == leapAskModel.Id).FirstOrDefault();
            ask.GroupId = newGroupId;
            leapAskModel.GroupId = newGroupId;
            leapAskModel.SourceLeapAsk = ask;
            _leapAskService.AddOrUpdate(ask);
        }

        /// <summary>
        /// Each selected ask adds its stored LeapAsk. Each selected group adds its stored group
        /// plus every ask the service lists with that GroupId, whether or not those asks are
        /// visible in the filtered tree.
        /// </summary>
        private void ExecuteCopyCommand(IList selectedItems)
        {
            var selectedLeapAskModels = selectedItems as IList<LeapAskModel>;
            if (selectedLeapAskModels != null)
            {
                var asks = _leapAskService.GetAsks();
                var groups = _leapAskService.GetLeapAskGroups();
                List<LeapAsk> leapAsksToCopy = new List<LeapAsk>();
                List<LeapAskGroup> leapAskGroupsToCopy = new List<LeapAskGroup>();

                foreach (LeapAskModel leapAskModel in selectedLeapAskModels)
                {
                    switch (leapAskModel.TypeName)
                    {
                        case ASK_TYPE:
                            leapAsksToCopy.Add(asks.Where(a => a.Id == leapAskModel.Id).FirstOrDefault());
                            break;

                        case GROUP_TYPE:
                            leapAskGroupsToCopy.Add(groups.Where(a => a.Id == leapAskModel.Id).FirstOrDefault());
                            leapAsksToCopy.AddRange(asks.Where(a => a.GroupId == leapAskModel.Id).ToList());
                            break;
                    }
                }

                if (leapAsksToCopy != null)
                {
                    // RetrieveLeapAsksHierarchy builds the clipboard payload from the asks. The
                    // selected groups are then set on it so paste can recreate them.
                    DependenciesClipboardData dependenciesClipboardData = _dependenciesService.RetrieveLeapAsksHierarchy(leapAsksToCopy);
                    dependenciesClipboardData.Groups = leapAskGroupsToCopy;

                    // Stored as a JSON string. Paste calls ToString on the clipboard data and
                    // deserialises it.
                    Clipboard.SetData(_clipboardDataFormat, JsonConvert.SerializeObject(dependenciesClipboardData));
                }
            }
        }

        /// <summary>
        /// Pastes in a fixed order: groups with their asks, then the remaining loose asks, then
        /// functions. It collects the field tags of pasted items along the way, warns about missing
        /// dependencies, updates the document fields for the collected tags, and finally reloads
        /// the tree from stored data.
        /// </summary>
        private void ExecutePasteCommand()
        {
            if (Clipboard.ContainsData(_clipboardDataFormat))
            {
                DependenciesClipboardData dependenciesClipboardData = JsonConvert.DeserializeObject<DependenciesClipboardData>(Clipboard.GetData(_clipboardDataFormat).ToString());
                List<string> idsForCustomXml = new List<string>();

                // Paste groups
                if (dependenciesClipboardData?.Groups?.Count() > 0)
                {
                    // DuplicateOrPasteAskGroup moves the selection onto each pasted group. The
                    // user's selection is saved here and restored afterwards so the loose asks
                    // below are placed relative to it, since UpdateTree positions new nodes after
                    // SelectedAsk.
                    LeapAskModel selectedAsk = SelectedAsk;
                    foreach (LeapAskGroup leapAskGroupToCopy in dependenciesClipboardData.Groups)
                    {
                        var leapAsksInGroup = dependenciesClipboardData.Asks?.Where(a => a.GroupId == leapAskGroupToCopy.Id)?.ToList();
                        idsForCustomXml.AddRange(DuplicateOrPasteAskGroup(leapAskGroupToCopy, leapAsksInGroup, true));
                        // Asks pasted as part of a group are removed from the payload so the
                        // loose-ask step does not paste them a second time.
                        foreach (LeapAsk ask in leapAsksInGroup)
                        {
                            dependenciesClipboardData.Asks.Remove(ask);
                        }
                    }
                    SelectedAsk = selectedAsk;
                }

                // Paste remaining asks
                if (dependenciesClipboardData?.Asks?.Count() > 0)
                {
                    foreach (LeapAsk leapAsk in dependenciesClipboardData.Asks)
                    {
                        // The returned tag is empty when an existing ask was handled through the
                        // overwrite-or-duplicate dialog. Only the new-copy path returns a tag to
                        // collect.
                        var id = DuplicateOrPasteAsk(leapAsk, true);
                        if (!string.IsNullOrEmpty(id))
                        {
                            idsForCustomXml.Add(id);
                        }
                    }
                }

                // Paste functions
                if (dependenciesClipboardData?.Functions?.Count() > 0)
                {
                    IList<LeapFunction> leapFunctions = _leapFunctionService.getFunctions();

                    foreach (LeapFunction leapFunctionToCopy in dependenciesClipboardData.Functions)
                    {
                        // A function whose Id already exists in the document goes through the
                        // overwrite-or-duplicate dialog. Otherwise it is added as is and its tag
                        // is collected.
                        var function = leapFunctions.Where(f => f.Id == leapFunctionToCopy.Id).FirstOrDefault();

                        if (function != null)
                        {
                            var overwriteOrDuplicateInput = new OverwriteOrDuplicateInput()
                            {
                                CurrentDocument = _context.CurrentDocument,
                                Type = "Calculation",
                                Name = function.Name,
                                Id = function.Id,
                                FunctionToCopy = leapFunctionToCopy
                            };
                            _uiApplicationFacadeService.ShowOverwriteOrDuplicateDialog(overwriteOrDuplicateInput);
                        }
                        else
                        {
                            _leapFunctionService.AddOrUpdate(leapFunctionToCopy);
                            idsForCustomXml.Add("LEAPFunction/" + leapFunctionToCopy.Id);
                        }
                    }
                }

                // The warning is shown after everything has been pasted. It does not undo or stop
                // the paste.
                var message = _dependenciesService.GetMissingDependenciesMessage(dependenciesClipboardData);
                if (!string.IsNullOrEmpty(message))
                {
                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                    {
                        WindowTitle = LocalisationUtils.GetResource("customMessageBox_MissingDependencies_Title"),
                        Message = message + Environment.NewLine,
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Warning
                    });
                }

                // A failure while updating the document fields is only logged at debug level, so
                // the reload below still runs.
                try
                {
                    _customXmlService.UpdateFields(_context.CurrentDocument, idsForCustomXml, false);
                }
                catch (Exception e)
                {
                    _logger.Debug(e);
                }

                // Rebuilds the tree from stored data, replacing the nodes that were inserted in
                // place during the paste.
                Reload();
            }
        }

        /// <summary>
        /// Only asks can be duplicated; group nodes are ignored. With promptConfirmation false the
        /// ask always takes the copy path, and since it already exists, Copy receives true.
        /// </summary>
        private void ExecuteDuplicateCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk askToCopy = _leapAskService.GetAsks().Where(a => a.Id == leapAskModel.Id).FirstOrDefault();
                DuplicateOrPasteAsk(askToCopy, false);
            }
        }

        /// <summary>
        /// Dispatches on TypeName. The node is taken out of SelectedAsks even when the user answers
        /// No or a dependency blocks the deletion.
        /// </summary>
        private void ExecuteDeleteCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                DeleteAsk(leapAskModel);
            }
            else
            {
                DeleteGroup(leapAskModel);
            }

            SelectedAsks.Remove(leapAskModel);
        }

        /// <summary>
        /// The insert handlers ignore group nodes. Each one maps to a combination of (isCheckbox,
        /// isRichText, LeapValueOps) for CreateAlbeRelFromAsk; this one is a plain-text field with
        /// no value operation.
        /// </summary>
        private void ExecuteInsertAsFieldCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk ask = GetAskById(leapAskModel.Id);
                CreateAlbeRelFromAsk(ask, false, false, LeapValueOps.None);
            }
        }

        private void ExecuteInsertAsRichTextCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk ask = GetAskById(leapAskModel.Id);
                CreateAlbeRelFromAsk(ask, false, true, LeapValueOps.None);
            }
        }

        private void ExecuteInsertAsIsEmptyCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk ask = GetAskById(leapAskModel.Id);
                CreateAlbeRelFromAsk(ask, false, false, LeapValueOps.IsBlank);
            }
        }

        private void ExecuteInsertAsIsNotEmptyCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk ask = GetAskById(leapAskModel.Id);
                CreateAlbeRelFromAsk(ask, false, false, LeapValueOps.IsNotBlank);
            }
        }

        /// <summary>
        /// Checkbox insertion: isCheckbox true, which CreateAlbeRelFromAsk checks before
        /// isRichText.
        /// </summary>
        private void ExecuteInsertAsCheckboxCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk ask = GetAskById(leapAskModel.Id);
                CreateAlbeRelFromAsk(ask, true, false, LeapValueOps.None);
            }
        }

        /// <summary>
        /// The option string supplied by the command lambda is converted to a LeapValueOps by
        /// GetOperation, and the field is inserted as plain text.
        /// </summary>
        private void ExecuteInsertAsDateValueCommand(LeapAskModel leapAskModel, string option)
        {
            if (leapAskModel.TypeName == ASK_TYPE)
            {
                LeapAsk ask = GetAskById(leapAskModel.Id);
                CreateAlbeRelFromAsk(ask, false, false, option.GetOperation());
            }
        }

        /// <summary>
        /// Chooses the question dialog or the group dialog according to which source object the
        /// node carries, and passes the whole tree in. The preview is refreshed, the update event
        /// sent, and the tree reloaded only when the dialog returns a true DialogResult.
        /// </summary>
        private void ExecuteEditCommand(LeapAskModel leapAskModel)
        {
            if (leapAskModel != null)
            {
                if (leapAskModel.SourceLeapAsk != null)
                {
                    var addEditQuestionWindowInput = new AddEditQuestionWindowInput() { Action = "edit", Mode = "question", CurrentItem = leapAskModel, Tree = Asks, CurrentDocumentContext = _context };
                    var addEditQuestionWindowOutput = _uiApplicationFacadeService.ShowAddEditQuestionDialog(addEditQuestionWindowInput);
                    if (addEditQuestionWindowOutput.DialogResult)
                    {
                        UpdatePreviewText();
                        _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                        Reload();
                    }
                }

                if (leapAskModel.SourceLeapAskGroup != null)
                {
                    var addEditGroupWindowInput = new AddEditQuestionWindowInput() { Action = "edit", Mode = GROUP_TYPE, CurrentItem = leapAskModel, Tree = Asks, CurrentDocumentContext = _context };
                    var addEditGroupWindowOutput = _uiApplicationFacadeService.ShowAddEditGroupDialog(addEditGroupWindowInput);
                    if (addEditGroupWindowOutput.DialogResult)
                    {
                        UpdatePreviewText();
                        _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                        Reload();
                    }
                }
            }
        }

        /// <summary>
        /// The search result is used only for its side effect, which is selecting the first match.
        /// </summary>
        private void ExecuteFindInDocumentCommand(LeapAskModel leapAskModel)
        {
            FindInDocumentResult(leapAskModel.Name);
        }

        /// <summary>
        /// Searches the document's content controls for the node name. It selects the first match
        /// in Word or, when nothing matches, shows an information box titled with the application
        /// name.
        /// </summary>
        private FindInDocumentResult FindInDocumentResult(string name)
        {
            var findInDocumentResult = new FindInDocumentResult() { SearchText = name };
            findInDocumentResult.SearchResults = _contentControlSearchService.Search(_context.CurrentDocument, name, true);
            var findDocResult = findInDocumentResult;
            if (findDocResult.SearchResults.Count > 0)
            {
                ContentControlUtils.SelectContentControl(_context.CurrentDocument.WordDocument, findDocResult.SearchResults.First().Field);
            }
            else
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = _applicationName,
                    Message = LocalisationUtils.GetResource("customMessageBox_NoFieldsFound_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Information
                });
            }

            return findDocResult;
        }

        /// <summary>
        /// Reads the ask fresh from the service. It returns null for a blank Id, a null list, or an
        /// Id that is not found.
        /// </summary>
        private LeapAsk GetAskById(string askId)
        {
            if (string.IsNullOrWhiteSpace(askId))
            {
                return null;
            }
            var asks = _leapAskService.GetAsks();
            if (asks != null)
            {
                return asks.Where(a => a.Id == askId).FirstOrDefault();
            }

            return null;
        }

        /// <summary>
        /// Three cases. The ask exists and confirmation is requested: the overwrite-or-duplicate
        /// dialog handles it, and an empty tag is returned. The ask exists without confirmation
        /// (the Duplicate command): it is copied with Copy(true). The ask does not exist (a normal
        /// paste): it is copied with Copy(false). In both copy cases the name is made unique
        /// against all current ask names, a node is placed next to the selection, the ask is saved
        /// at the node's question index, and a tag built from askToCopy.Id is returned.
        /// </summary>
        private string DuplicateOrPasteAsk(LeapAsk askToCopy, bool promptConfirmation)
        {
            var asks = _leapAskService.GetAsks();
            var leapAsk = asks.Where(a => a.Id == askToCopy.Id).FirstOrDefault();
            var isDuplicate = leapAsk != null;

            if (isDuplicate && promptConfirmation)
            {
                // The incoming ask takes the group of the existing ask with the same Id before the
                // dialog receives it.
                askToCopy.GroupId = leapAsk.GroupId;
                var overwriteOrDuplicateInput = new OverwriteOrDuplicateInput()
                {
                    CurrentDocument = _context.CurrentDocument,
                    Type = "Question",
                    Name = leapAsk.Name,
                    Id = leapAsk.Id,
                    AskToCopy = askToCopy
                };
                var overwriteOrDuplicateOutput = _uiApplicationFacadeService.ShowOverwriteOrDuplicateDialog(overwriteOrDuplicateInput);
                if (overwriteOrDuplicateOutput.Action != OverwriteOrDuplicateAction.Cancel)
                {
                    // The dialog has already written its change, so the tree is rebuilt and the
                    // resulting item selected. On Cancel nothing changes.
                    Reload();
                    SelectAndExpandGroup(overwriteOrDuplicateOutput.Id);
                }

                return string.Empty;
            }
            else
            {
                LeapAsk newCopy = askToCopy.Copy(isDuplicate);
                var existingNames = asks.Select(a => a.Name).ToList();
                newCopy.Name = ParameterNaming.MakeNameUnique(newCopy.Name, existingNames);
                // UpdateTree also sets newCopy.GroupId when the selection lies inside a group, so
                // the save below records that group.
                var newModel = UpdateTree(newCopy);
                SelectAndExpandGroup(newModel);
                // The position is computed after the node is in the tree, so it reflects the
                // node's final place.
                var index = newModel.GetQuestionIndex(Asks);

                _leapAskService.AddOrUpdate(newCopy, index);
                _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                return "LEAPAsk/" + askToCopy.Id;
            }
        }

        /// <summary>
        /// Returns the field tags of everything it added. When a group with this Id exists and
        /// confirmation is requested, the dialog decides. On Duplicate, each ask is copied and
        /// moved into the group Id the dialog returns; on Overwrite, the asks are pasted as they
        /// are. Otherwise the group is copied under a unique name, inserted into the tree and the
        /// saved group list, and its asks are pasted one by one.
        /// </summary>
        private List<string> DuplicateOrPasteAskGroup(LeapAskGroup askGroupToCopy, List<LeapAsk> asksInGroup, bool promptConfirmation)
        {
            List<string> idsForCustomXml = new List<string>();
            List<LeapAskGroup> groups = _leapAskService.GetLeapAskGroups();
            var group = groups.Where(a => a.Id == askGroupToCopy.Id).FirstOrDefault();
            var isDuplicate = group != null;

            if (isDuplicate && promptConfirmation)
            {
                var overwriteOrDuplicateInput = new OverwriteOrDuplicateInput()
                {
                    CurrentDocument = _context.CurrentDocument,
                    Type = "Group",
                    Name = group.Name,
                    Id = group.Id,
                    GroupToCopy = askGroupToCopy
                };
                var overwriteOrDuplicateOutput = _uiApplicationFacadeService.ShowOverwriteOrDuplicateDialog(overwriteOrDuplicateInput);
                if (overwriteOrDuplicateOutput.Action != OverwriteOrDuplicateAction.Cancel)
                {
                    foreach (var a in asksInGroup)
                    {
                        LeapAsk ask = a;
                        if (overwriteOrDuplicateOutput.Action == OverwriteOrDuplicateAction.Duplicate)
                        {
                            ask = a.Copy(true);
                            ask.GroupId = overwriteOrDuplicateOutput.Id;
                        }

                        // Confirmation stays on, so an ask whose Id already exists raises its own
                        // overwrite-or-duplicate dialog.
                        DuplicateOrPasteAsk(ask, true);
                        idsForCustomXml.Add("LEAPAsk/" + ask.Id);
                    }

                    _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                    Reload();
                    SelectAndExpandGroup(overwriteOrDuplicateOutput.Id);
                }

                // On Cancel the list is empty.
                return idsForCustomXml;
            }
            else
            {
                LeapAskGroup newCopy = askGroupToCopy.Copy(false);

                var existingNames = groups.Select(a => a.Name).ToList();
                newCopy.Name = ParameterNaming.MakeNameUnique(newCopy.Name, existingNames);
                var selectedModel = UpdateTree(newCopy);
                SelectAndExpandGroup(selectedModel);
                var index = selectedModel.GetQuestionIndex(Asks);

                // An index of -1 appends the group; any other value inserts it at that position in
                // the saved group list.
                if (index == -1)
                {
                    groups.Add(newCopy);
                }
                else
                {
                    groups.Insert(index, newCopy);
                }

                _leapAskService.SaveGroups(groups);
                _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);

                idsForCustomXml.Add("LEAPAskGroup/" + newCopy.Id);
                // The tags use the clipboard asks' own Ids. DuplicateOrPasteAsk decides separately
                // for each whether it is copied or goes through a dialog.
                foreach (var a in asksInGroup)
                {
                    DuplicateOrPasteAsk(a, true);
                    idsForCustomXml.Add("LEAPAsk/" + a.Id);
                }

                return idsForCustomXml;
            }
        }

        /// <summary>
        /// Places a new ask node relative to the selection. A selected top-level ask puts it
        /// directly after that ask at top level. A selected group appends it to the end of that
        /// group. A selected grouped ask puts it directly after that ask inside the same group.
        /// With no selection it goes to the end of the top level. Example: if the selection is the
        /// child at index 1 of a group, the new node goes to index 2 of that group's GroupedAsks.
        /// </summary>
        private LeapAskModel UpdateTree(LeapAsk ask)
        {
            var index = -1;
            LeapAskModel parentGroup = null;
            if (SelectedAsk != null)
            {
                if (SelectedAsk.Parent == null)
                {
                    if (SelectedAsk.TypeName == ASK_TYPE)
                    {
                        index = Asks.IndexOf(SelectedAsk) + 1;
                    }
                    else
                    {
                        parentGroup = SelectedAsk;
                    }
                }
                else
                {
                    parentGroup = SelectedAsk.Parent;
                    index = SelectedAsk.Parent.GroupedAsks.IndexOf(SelectedAsk) + 1;
                }
            }

            var model = new LeapAskModel()
            {
                Name = ask.Name,
                Id = ask.Id,
                TypeName = ASK_TYPE,
                GroupId = parentGroup == null ? null : parentGroup.Id,
                Parent = parentGroup,
                SourceLeapAsk = ask
            };

            if (parentGroup == null)
            {
                if (index == -1)
                {
                    Asks.Add(model);
                }
                else
                {
                    Asks.Insert(index, model);
                }
            }
            else
            {
                // Puts the ask itself in the parent group so the data saved by the caller matches
                // where the node was placed.
                ask.GroupId = parentGroup.Id;
                if (parentGroup.GroupedAsks == null)
                {
                    parentGroup.GroupedAsks = new ObservableCollection<LeapAskModel>();
                }
                if (index == -1)
                {
                    parentGroup.GroupedAsks.Add(model);
                }
                else
                {
                    parentGroup.GroupedAsks.Insert(index, model);
                }
            }
            return model;
        }

        /// <summary>
        /// Group nodes are always added to the top-level list. They go after the selection when it
        /// is a top-level node, and at the end when nothing is selected.
        /// </summary>
        private LeapAskModel UpdateTree(LeapAskGroup group)
        {
            var index = -1;
            if (SelectedAsk != null)
            {
                if (SelectedAsk.Parent == null)
                {
                    index = Asks.IndexOf(SelectedAsk) + 1;
                }
                else
                {
                    index = SelectedAsk.Parent.GroupedAsks.IndexOf(SelectedAsk) + 1;
                }
            }

            var model = new LeapAskModel()
            {
                Name = group.Name,
                Id = group.Id,
                TypeName = GROUP_TYPE,
                SourceLeapAskGroup = group
            };

            if (index == -1)
            {
                Asks.Add(model);
            }
            else
            {
                Asks.Insert(index, model);
            }

            return model;
        }

        /// <summary>
        /// Asks for confirmation, refuses to delete if any other question or function depends on
        /// the ask (naming the first dependent found), and otherwise removes the ask from the
        /// service and the tree.
        /// </summary>
        private void DeleteAsk(LeapAskModel askNode)
        {
            LeapAsk ask = _leapAskService.GetAsks().Where(a => a.Id == askNode.Id).FirstOrDefault();
            if (ask != null)
            {
                var dialogResult = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_DeleteQuestion_Title"),
                    Message = LocalisationUtils.GetResource("customMessageBox_DeleteQuestionConfirmation_Message"),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Warning
                });

                if (dialogResult.Result == CustomMessageBoxResult.Yes)
                {
                    var allDependents = (CheckDependents(ask));

                    if (allDependents.Count > 0)
                    {
                        var selectedDependent = allDependents.First();
                        CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                        {
                            WindowTitle = LocalisationUtils.GetResource("customMessageBox_Invalid_Title"),
                            Message = string.Format(LocalisationUtils.GetResource("customMessageBox_CannotDeleteQuestion_Message"), string.Empty, selectedDependent.TypeName, selectedDependent.Name),
                            Button = CustomMessageBoxButton.OK,
                            Icon = MessageBoxImage.Hand
                        });
                        return;
                    }

                    _leapAskService.Remove(ask.Id);
                    RemoveFromTree(askNode);
                    // Removing a grouped ask leaves the top-level positions unchanged, so the
                    // orders are saved again only for a top-level ask.
                    if (askNode.Parent == null)
                    {
                        UpdateOrders();
                    }
                    _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                }
            }
        }

        /// <summary>
        /// Parent tells where the node lives: null means the top-level list, otherwise the parent's
        /// GroupedAsks.
        /// </summary>
        private void RemoveFromTree(LeapAskModel askNode)
        {
            if (askNode.Parent == null)
            {
                Asks.Remove(askNode);
            }
            else
            {
                askNode.Parent.GroupedAsks.Remove(askNode);
            }
        }

        /// <summary>
        /// Gathers all functions and asks as value sources and asks ChangeFieldsService which of
        /// them are affected by this ask's field tag. The ask itself is filtered out of the result,
        /// so an empty list means nothing else refers to it.
        /// </summary>
        private List<IValueSource> CheckDependents(LeapAsk ask)
        {
            var changeFields = new ChangeFieldsService();
            var fieldIds = new List<string> { "LEAPAsk/" + ask.Id };
            var functions = GetFunctionList();
            var asks = _leapAskService.GetAsks();
            var sources = new List<IValueSource>();
            sources.AddRange(functions);
            sources.AddRange(asks);

            var AllDependents = changeFields.GetAffectedValueSourcesOnly(sources, fieldIds);

            var validDependents = AllDependents.Where(a => a.Id != ask.Id).ToList(); //removes self from dependents list

            return validDependents;
        }

        /// <summary>
        /// Builds a separate function service over the current Word document's data store each
        /// time, instead of using _leapFunctionService.
        /// </summary>
        private IList<LeapFunction> GetFunctionList()
        {
            var functionService = new LeapFunctionService(new EntityRepository<LeapFunction, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapFunction>(), new WordDocumentDataStore(_context.CurrentDocument.WordDocument)));
            return functionService.getFunctions();
        }

        /// <summary>
        /// Asks for confirmation and then checks each ask in the group for dependents. Questions
        /// that depend on an ask are allowed only if they are in the same group. Any dependent
        /// function blocks the deletion. The first blocker is shown and the method stops before
        /// anything is removed. If no ask is blocked, every ask of the group is removed from the
        /// service, the group node is removed from the tree, and UpdateOrders saves the remaining
        /// layout.
        /// </summary>
        private void DeleteGroup(LeapAskModel leapAskModel)
        {
            List<LeapAskGroup> groups = _leapAskService.GetLeapAskGroups();
            IList<LeapAsk> asks = _leapAskService.GetAsks();
            var group = groups.Where(g => g.Id == leapAskModel.Id).FirstOrDefault();

            if (group != null)
            {
                var dialogResult = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_DeleteGroup_Title"),
                    Message = LocalisationUtils.GetResource("customMessageBox_DeleteQuestionGroupConfirmation_Message"),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Warning
                });

                if (dialogResult.Result == CustomMessageBoxResult.Yes)
                {
                    var groupedAsks = asks.Where(a => a.GroupId == group.Id).ToList();

                    // Check if a grouped ask has dependents
                    foreach (var ask in groupedAsks)
                    {
                        var allDependents = CheckDependents(ask);
                        if (allDependents.Count > 0)
                        {
                            // Dependents with TypeName "Question" are cast straight to LeapAsk, so
                            // such a source has to be a LeapAsk.
                            List<LeapAsk> dependentAsks = allDependents.Where(a => a.TypeName == "Question").Select(b => (LeapAsk)b).ToList();
                            List<IValueSource> dependentFunctions = allDependents.Where(a => a.TypeName == "Function").ToList();

                            // Ask to dependent ask(s)
                            if (dependentAsks.Count > 0)
                            {
                                // Except removes the dependents that are themselves in this group,
                                // since they are deleted together with it.
                                List<LeapAsk> invalidDependents = dependentAsks.Except(groupedAsks).ToList();
                                if (invalidDependents.Count > 0)
                                {
                                    var selectedDependent = invalidDependents.First();
                                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                                    {
                                        WindowTitle = LocalisationUtils.GetResource("customMessageBox_Error_Title"),
                                        Message = string.Format(LocalisationUtils.GetResource("customMessageBox_CannotDeleteQuestion_Message"), ask.Name, selectedDependent.TypeName, selectedDependent.Name),
                                        Button = CustomMessageBoxButton.OK,
                                        Icon = MessageBoxImage.Error
                                    });
                                    return;
                                }
                            }

                            // Ask to function
                            if (dependentFunctions.Count > 0)
                            {
                                var selectedDependent = dependentFunctions.First();
                                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                                {
                                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_Error_Title"),
                                    Message = string.Format(LocalisationUtils.GetResource("customMessageBox_CannotDeleteQuestion_Message"), ask.Name, selectedDependent.TypeName, selectedDependent.Name),
                                    Button = CustomMessageBoxButton.OK,
                                    Icon = MessageBoxImage.Error
                                });
                                return;
                            }
                        }
                    }

                    foreach (var groupedAsk in groupedAsks)
                    {
                        _leapAskService.Remove(groupedAsk.Id);
                    }

                    Asks.Remove(leapAskModel);
                    RemoveFromTree(leapAskModel);
                    UpdateOrders();
                    _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                }
            }
        }

        /// <summary>
        /// Inserts a content control for the ask at the current position in the Word document. If
        /// the surrounding content controls are not compatible, it returns without inserting
        /// anything. Checkbox takes precedence over rich text. Example: (isCheckbox false,
        /// isRichText true) gives RichText, and (true, true) gives CheckBox. After inserting, it
        /// makes sure the document data part exists, updates the if-field list, and refreshes every
        /// field tagged with the ask. Any exception is logged and shown as an unexpected error.
        /// </summary>
        private void CreateAlbeRelFromAsk(LeapAsk ask, bool isCheckbox, bool isRichText, LeapValueOps op)
        {
            try
            {
                // Do not insert a Field if there are incompatible contentcontrols around the selected range position
                if (!ContentControlUtility.CheckContentControlsCompatibility(_context.CurrentDocument))
                {
                    return;
                }

                IAlbeRelContentControlService service = ServiceLocator.Resolve<IAlbeRelContentControlService>();
                var type = isCheckbox ? ContentControlType.CheckBox : isRichText ? ContentControlType.RichText : ContentControlType.PlainText;
                var cc = service.InsertField(_context.CurrentDocument, ask, op, type);

                _customXmlService.EnsureDocumentHasTalveRexumentData(_context.CurrentDocument);
                UpdateIfFieldUpdateList(cc);

                // Update the fields linked to this ask
                var tags = new List<string>() { "LEAPAsk/" + ask.Id };
                _customXmlService.UpdateFields(_context.CurrentDocument, tags, false);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "");
            }
        }

        /// <summary>
        /// Resolves the if-field update service on each call and passes it the document and the new
        /// control.
        /// </summary>
        public void UpdateIfFieldUpdateList(ContentControl cc)
        {
            ServiceLocator
                .Resolve<IIfFieldUpdateService>()
                .UpdateList(_context.CurrentDocument, cc);
        }

        /// <summary>
        /// Gives the top-level position just after the selection, or the end of the list when
        /// nothing is selected. A selected grouped ask is not in Asks, so IndexOf returns -1 and
        /// the result is 0.
        /// </summary>
        public int GetNextItemIndex()
        {
            var index = 0;
            if (Asks != null)
            {
                if (SelectedAsk != null)
                {
                    index = Asks.IndexOf(SelectedAsk) + 1;
                }
                else
                {
                    index = Asks.Count;
                }
            }

            return index;
        }

        /// <summary>
        /// For an ask, the first line is its UIType. A condition line and the ConditionUnmetDisplay
        /// text follow only when the condition is mapped. For a group, only the condition part is
        /// shown. The phrase depends on ConditionTestValue. Example with display name "Client": a
        /// value of "Smith" gives "Client Is not equal to  Smith", "[NOTEMPTY]" gives "Client Is
        /// empty " with the value left out, and "" gives "Client Is not empty ".
        /// </summary>
        internal void UpdatePreviewText()
        {
            if (SelectedAsk == null)
            {
                PreviewText = string.Empty;
                return;
            }

            if (SelectedAsk.SourceLeapAsk != null)
            {
                PreviewText = SelectedAsk.SourceLeapAsk.UIType.ToString() + Environment.NewLine;
                if (SelectedAsk.SourceLeapAsk?.Condition != null && SelectedAsk.SourceLeapAsk.Condition.MappingType != MappingType.Unmapped)
                {
                    PreviewText += SelectedAsk.SourceLeapAsk.Condition.DisplayName + " " + (SelectedAsk.SourceLeapAsk.ConditionTestValue != "" && SelectedAsk.SourceLeapAsk.ConditionTestValue != "[NOTEMPTY]" ? "Is not equal to " : (SelectedAsk.SourceLeapAsk.ConditionTestValue == "[NOTEMPTY]" ? "Is empty" : "Is not empty")) + " " + (SelectedAsk.SourceLeapAsk.ConditionTestValue == "[NOTEMPTY]" ? "" : SelectedAsk.SourceLeapAsk.ConditionTestValue) + Environment.NewLine;
                    PreviewText += string.Format("{0}", SelectedAsk.SourceLeapAsk.ConditionUnmetDisplay);
                }
            }
            else if (SelectedAsk.SourceLeapAskGroup?.Condition != null && SelectedAsk.SourceLeapAskGroup.Condition.MappingType != MappingType.Unmapped)
            {
                PreviewText = SelectedAsk.SourceLeapAskGroup.Condition.DisplayName + " " + (SelectedAsk.SourceLeapAskGroup.ConditionTestValue != "" && SelectedAsk.SourceLeapAskGroup.ConditionTestValue != "[NOTEMPTY]" ? "Is not equal to " : (SelectedAsk.SourceLeapAskGroup.ConditionTestValue == "[NOTEMPTY]" ? "Is empty" : "Is not empty")) + " " + (SelectedAsk.SourceLeapAskGroup.ConditionTestValue == "[NOTEMPTY]" ? "" : SelectedAsk.SourceLeapAskGroup.ConditionTestValue) + Environment.NewLine;
                PreviewText += string.Format("{0}", SelectedAsk.SourceLeapAskGroup.ConditionUnmetDisplay);
            }
            else
            {
                PreviewText = string.Empty;
            }
        }

        /// <summary>
        /// A top-level node matches either by its own Id or because one of its grouped children has
        /// this Id. In the second case the group itself is selected and expanded, not the child.
        /// </summary>
        private void SelectAndExpandGroup(string askId)
        {
            SelectedAsk = Asks.Where(a => a.Id == askId || (a.GroupedAsks != null && a.GroupedAsks.Any(ga => ga.Id == askId))).FirstOrDefault();
            if (SelectedAsk != null)
            {
                if (SelectedAsk.Parent != null)
                {
                    SelectedAsk.Parent.IsExpanded = true;
                }
                else
                {
                    SelectedAsk.IsExpanded = true;
                }
            }
        }

        /// <summary>
        /// Selects the given node and expands its parent group, or the node itself when it is top
        /// level. Because the SelectedAsk setter searches the lists captured by Init, a node just
        /// added by UpdateTree leaves SelectedLeapAsk or SelectedLeapAskGroup null until the next
        /// Reload.
        /// </summary>
        private void SelectAndExpandGroup(LeapAskModel model)
        {
            SelectedAsk = model;
            if (SelectedAsk.Parent != null)
            {
                SelectedAsk.Parent.IsExpanded = true;
            }
            else
            {
                SelectedAsk.IsExpanded = true;
            }
        }
    }
}
