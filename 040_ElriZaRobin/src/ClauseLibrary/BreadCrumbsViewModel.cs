/*
 * Maintains the breadcrumb bar for the clause library. It turns the current folder's ancestor
 * chain into a flat list of nodes. It then splits that list into a start node, inline middle
 * nodes, a single "..." dropdown for the middle nodes that do not fit, and an end node for the
 * current folder. Navigation comes from its own commands or from ChangeRouteEvent; it trims or
 * rebuilds the node list, and each path ends in ReorganizeNodes, which re-measures the text and
 * recomputes the split for the current width. A stack of visited folder ids backs the Back
 * command, and BreadCrumbsRouteChangedEvent is published after user navigation.
 */
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ElriZa.Robin.ClauseLibrary
{
    public partial class BreadCrumbsViewModel : BindableBase
    {
        /// <summary>
        /// Routing event handler
        /// </summary>
        public delegate System.Threading.Tasks.Task RouteChangedEventHandler(object sender, string folderId);

        //Service members
        readonly ILogger _logger;
        private string _ApplicationName;

        //Custom size components
        private const double MAX_NODE_WIDTH = 200;
        private const double SEPARATOR_WIDTH = 16;
        private const double FOLDER_ICON_WIDTH = 20;
        private const double MORE_MENU_WIDTH = 40;
        private const double BACK_BUTTON_WIDTH = 50;
        private const double UP_BUTTON_WIDTH = 50;

        //Commands
        public DelegateCommand<string> RouteChangedCommand { get; protected set; }
        public DelegateCommand GoBackCommand { get; protected set; }
        public DelegateCommand GoUpCommand { get; protected set; }

        //Services
        private readonly IPrecedentInfoService _precedentInfoService;
        private readonly IDocumentContextService _documentContextService;
        private readonly IEventAggregator _eventAggregator;
        private readonly IAppMetaOptions _appOptions;

        /// <summary>
        /// Localised ToolTips
        /// </summary>
        private string _goBackTooltipResource;
        public string GoBackTooltipResource
        {
            get { return _goBackTooltipResource; }
            set { SetProperty(ref _goBackTooltipResource, value); }
        }

        private string _goUpTooltipResource;
        public string GoUpTooltipResource
        {
            get { return _goUpTooltipResource; }
            set { SetProperty(ref _goUpTooltipResource, value); }
        }

        /// <summary>
        /// Width and text settings used to measure node names; _width and _pixelsPerDip are updated
        /// by UpdateSize.
        /// </summary>
        private double _width;
        private Typeface _typeface;
        private double _fontSize;
        private double _pixelsPerDip;
        /// <summary>
        /// Ordered path from the first (start) node to the last (current folder) node; all the
        /// bound layout properties are derived from it.
        /// </summary>
        private List<IBreadCrumbNode> _allNodes;

        /// <summary>
        /// This stack contains all folders the user has visited using the breadcrumbs. The items are the folderIds.
        /// </summary>
        private Stack<string> _History;

        /// <summary>
        /// Back is enabled while _History holds ids; the entry "-1" in the stack stands for the
        /// default clause folder, which has no node.
        /// </summary>
        private bool _GoBackCommandEnabled;
        public bool GoBackCommandEnabled
        {
            get { return _GoBackCommandEnabled; }
            set { SetProperty(ref _GoBackCommandEnabled, value); }
        }


        private bool _GoUpCommandEnabled;
        public bool GoUpCommandEnabled
        {
            get { return _GoUpCommandEnabled; }
            set { SetProperty(ref _GoUpCommandEnabled, value); }
        }

        /// <summary>
        /// Bound outputs of ReorganizeNodes. StartNode and EndNode are the first and last path
        /// nodes, and InlineNodes are the middle nodes that fit. DropdownNodes is either null or a
        /// one-element list holding the "..." node, whose children are the nodes that overflowed.
        /// </summary>
        private IBreadCrumbNode _startNode;
        public IBreadCrumbNode StartNode
        {
            get { return _startNode; }
            set { SetProperty(ref _startNode, value); }
        }

        private List<DropdownBreadCrumbNode> _dropdownNodes;
        public List<DropdownBreadCrumbNode> DropdownNodes
        {
            get { return _dropdownNodes; }
            set { SetProperty(ref _dropdownNodes, value); }
        }

        private List<IBreadCrumbNode> _inlineNodes;
        public List<IBreadCrumbNode> InlineNodes
        {
            get { return _inlineNodes; }
            set { SetProperty(ref _inlineNodes, value); }
        }

        private IBreadCrumbNode _EndNode;
        public IBreadCrumbNode EndNode
        {
            get { return _EndNode; }
            set { SetProperty(ref _EndNode, value); }
        }

        private bool _IsClauseFolder;
        public bool IsClauseFolder
        {
            get { return _IsClauseFolder; }
            set { SetProperty(ref _IsClauseFolder, value); }
        }

        public BreadCrumbsViewModel(
                IDocumentContextService documentContextService, IEventAggregator eventAggregator)
        {
            _logger = LoggerFactory.Create<BreadCrumbsViewModel>();
            _width = 720;
            _typeface = new Typeface("Segoe UI");
            _fontSize = 12.0;
            _pixelsPerDip = 1;
            _documentContextService = documentContextService;
            _eventAggregator = eventAggregator;
            _width = _documentContextService.Width;
            _allNodes = new List<IBreadCrumbNode>();
            _History = new Stack<string>();
            _appOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _ApplicationName = _appOptions.ApplicationName;

            _precedentInfoService = ServiceLocator.Resolve<IPrecedentInfoService>();

            // The token and state from the current document info are reused for the folder lookup
            // in GoBackCommandExecute.
            _talveRexumentInfo = _documentContextService.CurrentTalveRexumentInfo;

            // These subscriptions let other parts resize the bar, move it to a fetched folder, or
            // toggle IsClauseFolder.
            _eventAggregator.GetEvent<SizeChangedEvent>().Subscribe(UpdateSize);
            _eventAggregator.GetEvent<ChangeRouteEvent>().Subscribe(ChangeRoute);
            _eventAggregator.GetEvent<UpdateIsClauseFolderEvent>().Subscribe(UpdateIsClauseFolder);

            SetLocalisationResources();
            InitCommands();
            // Services and localised strings are set up first. The initial path is then built from
            // the document context's current folder and laid out; if that folder is null the node
            // list stays empty.
            ConvertFoldersToNodes(_documentContextService.CurrentFolder);
            ReorganizeNodes();
            UpdateIsClauseFolder(_documentContextService.IsClauseFolder);
        }

        private void SetLocalisationResources()
        {
            GoBackTooltipResource = LocalisationUtils.GetResource("breadCrumbsView_GoBack_Tooltip");
            GoUpTooltipResource = LocalisationUtils.GetResource("breadCrumbsView_GoUp_Tooltip");
        }

        private void InitCommands()
        {
            RouteChangedCommand = new DelegateCommand<string>(RouteChangedCommandExecute);
            GoBackCommand = new DelegateCommand(GoBackCommandExecute);
            GoUpCommand = new DelegateCommand(GoUpCommandExecute);
        }

        /// <summary>
        /// Handles a click on a node: it saves the current folder for Back, trims the path to the
        /// clicked node, then announces the chosen id. Any exception is logged and shown rather
        /// than rethrown.
        /// </summary>
        private void RouteChangedCommandExecute(string folderId)
        {
            try
            {
                ChangeRoute(folderId, true);
                _eventAggregator.GetEvent<BreadCrumbsRouteChangedEvent>().Publish(folderId);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Lexora", "");
            }
        }

        /// <summary>
        /// Command handlers cannot be awaited, so this try/catch is the only place that handles
        /// exceptions from the awaited folder fetch.
        /// </summary>
        private async void GoBackCommandExecute()
        {
            try
            {
                var lastFolderId = "";

                if (_History.Count > 0)
                {
                    // After the pop, Back stays enabled only if more history remains. With A then
                    // B pushed, the first Back goes to B and leaves Back enabled; the second goes
                    // to A and disables it.
                    lastFolderId = _History.Pop();
                    if (_History.Count > 0)
                    {
                        GoBackCommandEnabled = true;
                    }
                    else
                    {
                        GoBackCommandEnabled = false;
                    }

                    //last folder was default clause folder, myclause folder or Precedents(all)
                    if (lastFolderId == "-1")
                    {
                        // The "-1" entry restores the default folder view: nodes are cleared and
                        // an empty id is published instead of "-1".
                        ClearBreadCrumbNodes();
                        _eventAggregator.GetEvent<BreadCrumbsRouteChangedEvent>().Publish("");
                        return;
                    }
                    else if (_allNodes.Any(a => a.Id == lastFolderId))
                    {
                        // If the folder is still on the current path, trimming is enough. History
                        // is not pushed, so repeated Back keeps moving further back instead of
                        // returning to the folder just left.
                        ChangeRoute(lastFolderId, false);
                    }
                    else
                    {
                        // Otherwise the folder is fetched with its ancestors and the path is
                        // rebuilt from it, again without pushing history.
                        var folder = await _precedentInfoService.GetFolder(_talveRexumentInfo.Token, lastFolderId, true, _talveRexumentInfo.State);

                        ChangeRoute(new ChangeRouteArgs { Folder = folder, AddCurrentToHistory = false });
                    }

                    _eventAggregator.GetEvent<BreadCrumbsRouteChangedEvent>().Publish(lastFolderId);
                }

            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Lexora", "");
            }
        }

        /// <summary>
        /// Records the folder being left, or "-1" when there is no end node. It runs before the
        /// path changes, so EndNode still refers to the old folder.
        /// </summary>
        private void AddCurrentFolderToHistory()
        {
            if (this.EndNode != null)
            {
                _History.Push(EndNode.Id);
            }
            else
            {
                //Clause default folder
                _History.Push("-1");
            }

            GoBackCommandEnabled = true;
        }

        private void GoUpCommandExecute()
        {
            try
            {
                // Up uses the ParentFolderId set in ConvertFoldersToNodes. When that id is empty,
                // the view returns to the default folder and publishes that empty or null value as
                // the id.
                string ParentFolderId = EndNode.ParentFolderId;

                if (!string.IsNullOrEmpty(ParentFolderId))
                {
                    ChangeRoute(ParentFolderId, true);
                }
                else
                {
                    // Clause default folder
                    AddCurrentFolderToHistory();
                    ClearBreadCrumbNodes();
                }

                _eventAggregator.GetEvent<BreadCrumbsRouteChangedEvent>().Publish(ParentFolderId);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Lexora", "");
            }
        }

        /// <summary>
        /// This method is used when the user navigates to the default clause folder (like the root folder or MyClauseFolder)
        /// </summary>
        private void ClearBreadCrumbNodes()
        {
            // Resets to the default-folder state. _History is kept, so Back can return to the
            // folder just left.
            _allNodes = new List<IBreadCrumbNode>();
            this.StartNode = null;
            this.EndNode = null;
            this.InlineNodes = null;
            this.DropdownNodes = null;
            GoUpCommandEnabled = false;
        }

        /// <summary>
        /// Keeps the nodes up to and including the first node whose Id matches; for example, path
        /// A/B/C/D moved to B gives A/B. If no node matches, the whole path is kept. When history
        /// is requested it is pushed before trimming, so it records the old current folder.
        /// </summary>
        public void ChangeRoute(string destinationFolderId, bool addCurrentToHistory)
        {
            if (addCurrentToHistory)
            {
                AddCurrentFolderToHistory();
            }

            List<IBreadCrumbNode> newNodes = new List<IBreadCrumbNode>();
            for (int i = 0; i < _allNodes.Count; i++)
            {
                IBreadCrumbNode node = _allNodes[i];
                newNodes.Add(node);
                if (node.Id == destinationFolderId)
                {
                    break;
                }
            }

            _allNodes = newNodes;
            ReorganizeNodes();
        }

        /// <summary>
        /// Replaces the whole path with the given folder's ancestor chain; a null Folder leaves the
        /// path as it was. Up is enabled here, but ReorganizeNodes recomputes it from the node
        /// count whenever the width is non-zero.
        /// </summary>
        public void ChangeRoute(ChangeRouteArgs changeRouteArgs)
        {
            if (changeRouteArgs.AddCurrentToHistory)
            {
                AddCurrentFolderToHistory();
            }
            GoUpCommandEnabled = true;

            ConvertFoldersToNodes(changeRouteArgs.Folder);
            ReorganizeNodes();
        }

        /// <summary>
        /// The layout is redone only when the width or pixels-per-dip actually changed;
        /// pixels-per-dip feeds text measurement.
        /// </summary>
        public void UpdateSize(SizeChangeArgs sizeChangeArgs)
        {
            if (sizeChangeArgs.NewWidth != _width || sizeChangeArgs.NewPixelPerDip != _pixelsPerDip)
            {
                _pixelsPerDip = sizeChangeArgs.NewPixelPerDip;
                _width = sizeChangeArgs.NewWidth;
                ReorganizeNodes();
            }
        }

        private void ConvertFoldersToNodes(Folder folder)
        {
            if (folder != null)
            {
                // Creates one node per entry of ParentFolders, in the given order, so the first
                // entry becomes the start and the last becomes the current folder. A "Folder" with
                // no ParentId gets its MatterTypeId as its parent, and Go Up then navigates to
                // that id.
                _allNodes = folder.ParentFolders.Select(a => new BreadCrumbNode { Id = a.Id, Name = a.Name, Type = a.Type, ParentFolderId = a.Type == "Folder" && string.IsNullOrEmpty(a.ParentId) ? a.MatterTypeId : a.ParentId }).ToList<IBreadCrumbNode>();
            }
        }

        public float GetDpi()
        {
            // Reads the horizontal DPI through a Graphics created for the null window handle.
            using (Graphics graphics = Graphics.FromHwnd(IntPtr.Zero))
            {
                return graphics.DpiX;
            }
        }

        private void ReorganizeNodes()
        {
            // With zero width nothing is laid out, and the previously bound nodes stay as they
            // were.
            if (_width != 0)
            {
                this.InlineNodes = null;
                this.DropdownNodes = null;

                //how many folders are there?
                GoUpCommandEnabled = _allNodes.Count > 0 ? true : false;

                //We have more than the root folder
                if (_allNodes.Count > 1)
                {
                    // The space for nodes is the width minus the icon, more-menu, back and up
                    // widths; for example, 720 gives 720 - 20 - 40 - 50 - 50 = 560. The start and
                    // end widths count against this space, but those two nodes are never moved to
                    // the dropdown.
                    double maxWidthOfBreadCrumbs = _width - FOLDER_ICON_WIDTH - MORE_MENU_WIDTH - BACK_BUTTON_WIDTH - UP_BUTTON_WIDTH;

                    MeasureNodes();

                    List<IBreadCrumbNode> bodyNodes = GetBodyNodes();

                    List<IBreadCrumbNode> overflowNodes = new List<IBreadCrumbNode>();

                    double nodesMaxWidthSum = _allNodes.Sum(a => a.Width);

                    double delta = 0;
                    if (nodesMaxWidthSum > maxWidthOfBreadCrumbs)//we have an overflow
                    {
                        // Middle nodes move to the dropdown starting from the one nearest the
                        // start, until the rest fit; once anything has overflowed, delta reserves
                        // the more-menu width. Example with five nodes of 150 each and 560
                        // available: 750 is over; dropping one gives 600 + 40 = 640, still over;
                        // dropping another gives 450 + 40 = 490, so two go to the dropdown and one
                        // stays inline. With two nodes there are no middle nodes to move.
                        while (nodesMaxWidthSum + delta > maxWidthOfBreadCrumbs && bodyNodes.Count > 0)
                        {
                            IBreadCrumbNode node = bodyNodes[0];
                            bodyNodes.Remove(node);
                            overflowNodes.Add(node);
                            nodesMaxWidthSum -= node.Width;

                            delta = overflowNodes.Count > 0 ? MORE_MENU_WIDTH : 0;
                        }
                    }

                    //Start node is the root folder
                    StartNode = _allNodes.First();

                    //End node is the current folder
                    EndNode = _allNodes.Last();

                    //These nodes will be rendered inline
                    this.InlineNodes = bodyNodes;

                    //these nodes will be in the combo node
                    this.DropdownNodes = CreateDropDownNodes(overflowNodes);
                }
                else //Default clause folder
                {
                    // With zero or one node there is no start node, and the single node, if any,
                    // is the current folder. The inline and dropdown lists stay null.
                    StartNode = null;
                    EndNode = _allNodes.LastOrDefault();
                }
            }
        }

        /// <summary>
        /// Each width is the text width plus the separator, capped at 200. A name measuring 190
        /// becomes 206 and is cut to 200; one measuring 50 becomes 66.
        /// </summary>
        private void MeasureNodes()
        {
            foreach (IBreadCrumbNode node in _allNodes)
            {
                var size = MeasureString(node.Name);
                var width = size.Width + SEPARATOR_WIDTH;
                node.Width = width > MAX_NODE_WIDTH ? MAX_NODE_WIDTH : width;
            }
        }

        private System.Windows.Size MeasureString(string candidate)
        {
            // Measures with the fixed typeface and font size, the current UI culture and the
            // current pixels-per-dip, so a DPI change through UpdateSize changes the results.
            var formattedText = new FormattedText(candidate, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, _typeface, _fontSize, System.Windows.Media.Brushes.Black, _pixelsPerDip);

            return new System.Windows.Size(formattedText.Width, formattedText.Height);
        }

        /// <summary>
        /// Returns null when nothing overflowed. Otherwise it returns one "..." parent whose
        /// children are the overflow nodes in path order, each given a back-reference through
        /// Parent.
        /// </summary>
        private List<DropdownBreadCrumbNode> CreateDropDownNodes(List<IBreadCrumbNode> nodes)
        {
            List<DropdownBreadCrumbNode> result = null;
            if (nodes.Count > 0)
            {
                result = new List<DropdownBreadCrumbNode>();

                var dropDownParentNode = new DropdownBreadCrumbNode
                {
                    Name = "...",
                    Children = new List<IBreadCrumbNode>()
                };
                result.Add(dropDownParentNode);

                foreach (var node in nodes)
                {
                    node.Parent = dropDownParentNode;
                    dropDownParentNode.Children.Add(node);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns only the middle nodes, leaving out the first and last by reference; with two or
        /// fewer nodes the list is empty.
        /// </summary>
        private List<IBreadCrumbNode> GetBodyNodes()
        {
            var result = new List<IBreadCrumbNode>();
            if (_allNodes.Count > 2)
            {
                result = new List<IBreadCrumbNode>();
                var firstNode = _allNodes.First();
                var lastNode = _allNodes.Last();

                foreach (var node in _allNodes)
                {
                    if (node != firstNode && node != lastNode)
                    {
                        result.Add(node);
                    }
                }
            }

            return result;
        }

        private void UpdateIsClauseFolder(bool newIsClauseFolderValue)
        {
            IsClauseFolder = newIsClauseFolderValue;
        }
    }
}
