/*
 * Backs a Word pane for browsing a precedent library and inserting clauses from it into the open
 * document. InitializeDocument must run first: it stores the document info and blocks while
 * Initialize loads the usage list, the saved clause folder, the starting folder and its items.
 * Folder navigation comes from item activation and breadcrumb events, and each path ends in
 * LoadClauses, LoadFolder or LoadPrecedents. Those methods share _currentFolderId,
 * _documentContextService.CurrentFolder and Items. Insertion checks the subscription gate, fills
 * in a missing document version, may show a usage dialog, inserts through the clause library
 * service and records the first use. Pane resizes are held back by a timer and then published as
 * one event.
 */
using System;
using System.IO;
using System.Linq;
using System.Diagnostics;
using System.Timers;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Drawing;
using System.Windows.Interop;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using ElriZa.Services;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Communication;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Robin.Facade;
using ServicesErrorHanlderUtils = ElriZa.Services.Utils.ErrorHandlerUtils;
using ElriZa.LeapEventsService;
using ServicesUtils = ElriZa.Services.Utils;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Window = Microsoft.Office.Interop.Word.Window;

namespace ElriZa.Robin.ClauseLibrary
{
  public partial class InsertClauseViewModel : BindableBase
  {
    #region Private fields
    /// <summary>
    /// Fires 800 ms after ParentSizeChanged starts it, and ResizeFinished stops it, so each publish
    /// carries the width and ratio stored last. Elapsed runs on a thread-pool thread, not the UI
    /// thread.
    /// </summary>
    private readonly System.Timers.Timer _ResizeTimer;
    private readonly IPrecedentInfoService _precedentInfoService;
    private readonly IClauseLibraryService _clauseLibraryService;
    private readonly IClauseFolderService _clauseFolderService;
    private readonly IPrecedentUsageService _precedentUsageService;
    private readonly IDocumentContextService _documentContextService;
    private readonly IEventAggregator _eventAggregator;
    private readonly IDnsConfigService _dnsConfigService;
    private readonly IFirmService _firmService;
    private readonly IUIApplicationFacadeService _uiApplicationFacadeService;
    private readonly IContentGatewayApiService _contentGatewayApiService;
    private readonly IPrecedentFileService _precedentFileService;
    private readonly ILogger _logger;
    /// <summary>
    /// Folder marked as the clause folder for this document; GetCurrentFolderId treats empty or "0"
    /// as not set.
    /// </summary>
    private string _clauseFolderId;
    /// <summary>
    /// Folder whose contents are listed; "-1" means the top-level matter-type list is shown.
    /// </summary>
    private string _currentFolderId;
    /// <summary>
    /// Keyed by the selected item's id; Initialize replaces it and the usage dialog and
    /// CreateNewPrecedentUsage update entries.
    /// </summary>
    private Dictionary<string, PrecedentUsage> _precedentUsageDict = new Dictionary<string, PrecedentUsage>();
    /// <summary>
    /// Width in device pixels, 720 until the first ParentSizeChanged call.
    /// </summary>
    private int _width = 720;
    private double _pixelsPerDip = 1.0;
    private bool _isByLawyersFirm;
    /// <summary>
    /// Static, so database-change reloads from every instance run one at a time; only
    /// OnLEAPDatabaseChanged takes it, and other load paths do not wait on it.
    /// </summary>
    private static readonly SemaphoreSlim _clauseSemaphore = new SemaphoreSlim(1, 1);
    /// <summary>
    /// Created only when content development is enabled in Initialize.
    /// </summary>
    private FileSystemWatcher _LEAPdbWatcher;
    #endregion Private fields

    #region Binding properties
    public DelegateCommand ItemActionCommand { get; protected set; }

    public DelegateCommand ItemPreviewCommand { get; protected set; }

    public DelegateCommand<string> InsertClauseCommand { get; protected set; }

    public DelegateCommand SetClauseFolderCommand { get; protected set; }

    public DelegateCommand ToggleShowClausesOnlyCommand { get; protected set; }

    /// <summary>
    /// Localised label texts, each set once by SetLocalisationResources; SetProperty raises change
    /// notification for the bound view.
    /// </summary>
    private string _defaultFolderResource;
    public string DefaultFolderResource
    {
      get
      {
        return _defaultFolderResource;
      }
      set
      {
        SetProperty(ref _defaultFolderResource, value);
      }
    }

    private string _showClausesOnlyResource;
    public string ShowClausesOnlyResource
    {
      get
      {
        return _showClausesOnlyResource;
      }
      set
      {
        SetProperty(ref _showClausesOnlyResource, value);
      }
    }

    private string _insertClauseOriginalFormattingResource;
    public string InsertClauseOriginalFormattingResource
    {
      get
      {
        return _insertClauseOriginalFormattingResource;
      }
      set
      {
        SetProperty(ref _insertClauseOriginalFormattingResource, value);
      }
    }

    private string _insertClauseSurroundedTextFormattingResource;
    public string InsertClauseSurroundedTextFormattingResource
    {
      get
      {
        return _insertClauseSurroundedTextFormattingResource;
      }
      set
      {
        SetProperty(ref _insertClauseSurroundedTextFormattingResource, value);
      }
    }

    private string _nameResource;
    public string NameResource
    {
      get
      {
        return _nameResource;
      }
      set
      {
        SetProperty(ref _nameResource, value);
      }
    }
    #endregion Binding properties

    public InsertClauseViewModel(IDocumentContextService documentContextService,
                                IEventAggregator eventAggregator,
                                IClauseFolderService clauseFolderService,
                                IClauseLibraryService clauseLibraryService,
                                IUIApplicationFacadeService uiApplicationFacadeService)
    {
      _clauseLibraryService = clauseLibraryService;
      _clauseFolderService = clauseFolderService;
      _documentContextService = documentContextService;
      _uiApplicationFacadeService = uiApplicationFacadeService;
      _eventAggregator = eventAggregator;
      // These services come from the locator rather than the constructor, so they must be
      // registered before this view model is built.
      _precedentInfoService = ServiceLocator.Resolve<IPrecedentInfoService>();
      _precedentUsageService = ServiceLocator.Resolve<IPrecedentUsageService>();
      _dnsConfigService = ServiceLocator.Resolve<IDnsConfigService>();
      _firmService = ServiceLocator.Resolve<IFirmService>();
      _contentGatewayApiService = ServiceLocator.Resolve<IContentGatewayApiService>();
      _precedentFileService = ServiceLocator.Resolve<IPrecedentFileService>();
      _logger = LoggerFactory.Create<InsertClauseViewModel>();
      // Breadcrumb navigation sends a folder id that is loaded through LoadClauses.
      _eventAggregator.GetEvent<BreadCrumbsRouteChangedEvent>().
        Subscribe(BreadCrumbsDataRouteChanged);

      _eventAggregator.GetEvent<ShowClausePreviewEvent>().
        Subscribe(() =>
        {
          PreviewVisibility = true;
        });

      _eventAggregator.GetEvent<HideClausePreviewEvent>().
        Subscribe(() =>
        {
          PreviewVisibility = false;
        });

      // Inserts the item last shown in the preview pane, via _PreviewItem.
      _eventAggregator.GetEvent<InsertClausePreviewEvent>().
        Subscribe(InsertPreviewClause);

      _ResizeTimer = new System.Timers.Timer
      {
        Interval = 800,
      };
      _ResizeTimer.Elapsed += (sender, e) => { ResizeFinished(); };
      // Set before any load so the first listing asks GetFolderChildren for clause precedents
      // only.
      ShowClausePrecedentOnly = true;

      SetLocalisationResources();
      InitCommands();
    }

    private void SetLocalisationResources()
    {
      DefaultFolderResource = LocalisationUtils.GetResource("insertClauseView_MoreContextMenu_DefaultFolder_Label");
      ShowClausesOnlyResource = LocalisationUtils.GetResource("insertClauseView_MoreContextMenu_ShowClausesOnly_Label");
      InsertClauseOriginalFormattingResource = LocalisationUtils.GetResource("insertClauseView_InsertContextMenu_InsertOriginalFormatting_Label");
      InsertClauseSurroundedTextFormattingResource = LocalisationUtils.GetResource("insertClauseView_InsertContextMenu_InsertSurroundedTextFormatting_Label");
      NameResource = LocalisationUtils.GetResource("insertClauseView_Name_Label");
    }

    private void InitCommands()
    {
      ItemActionCommand = new DelegateCommand(ItemActionCommandExecute);
      ItemPreviewCommand = new DelegateCommand(ItemPreviewCommandExecute);
      InsertClauseCommand = new DelegateCommand<string>(InsertClause);
      SetClauseFolderCommand = new DelegateCommand(SetClauseFolderCommandExecute);
      ToggleShowClausesOnlyCommand = new DelegateCommand(ToggleShowClausesOnlyCommandExecute);
    }

    /// <summary>
    /// The order matters: _clauseFolderId must be read before GetCurrentFolderId, which prefers it.
    /// The first LoadClauses passes true so the document's matter type reaches GetFolder.
    /// UpdateBreadcrumbs runs after the load because it reads the CurrentFolder that LoadFolder
    /// sets.
    /// </summary>
    private async Task Initialize()
    {
      _isByLawyersFirm = _firmService.IsByLawyersFirm;
      _precedentUsageDict = await _precedentUsageService.
        GetPrecedentUsageList(_talveRexumentInfo.Token, _talveRexumentInfo.FirmId);

      _clauseFolderId = _clauseFolderService.GetClauseFolderId(_talveRexumentInfo);

      _currentFolderId = await GetCurrentFolderId();
      await LoadClauses(_currentFolderId, true);

      UpdateBreadcrumbs();

      PreviewVisibility = false;

      // The database watcher exists only in content development mode; otherwise the list reloads
      // only when the user navigates or toggles.
      if (ServiceLocator.Resolve<IAutomationSettingsService>().ContentDevelopmentEnabled)
      {
        InitializeDatabaseWatcher();
      }
    }

    // The current folder's folder id might not be initialized as the opening page is the folder containing the clause,
    // so we manually get this folder id to be used for highlighting clause folder if needed
    private async Task<string> GetCurrentFolderId()
    {
      string folderId;
      // Example: a stored clause folder of "12" is returned as is; "" or "0" falls through to the
      // document's precedent parent or its matter type.
      if (!string.IsNullOrEmpty(_clauseFolderId) && _clauseFolderId != "0")
      {
        folderId = _clauseFolderId;
      }
      else
      {
        // The precedent lookup runs only for precedent documents or ones with Origin "New" that
        // have a precedent id; otherwise precedentInfo stays null.
        var precedentInfo = (_talveRexumentInfo.IsPrecedent || _talveRexumentInfo.Origin == "New") && GetApplicablePrecedentId() != null ?
          await _precedentInfoService.GetPrecedentInfo(_talveRexumentInfo.Token, GetApplicablePrecedentId()) : null;

        // A parent of empty or "0" counts as no parent, so the matter type id becomes the starting
        // folder.
        if (precedentInfo != null && !string.IsNullOrEmpty(precedentInfo.ParentId) && precedentInfo.ParentId != "0")
        {
          folderId = precedentInfo.ParentId;
        }
        else
        {
          folderId = _talveRexumentInfo.MatterTypeId;
        }
      }
      return folderId;
    }

    /// <summary>
    /// Prefers OriginatingPrecedentId when it is not blank; otherwise it returns PrecedentId, which
    /// may be null.
    /// </summary>
    private string GetApplicablePrecedentId()
    {
      if (!string.IsNullOrWhiteSpace(_talveRexumentInfo.OriginatingPrecedentId))
      {
        return _talveRexumentInfo.OriginatingPrecedentId;
      }
      return _talveRexumentInfo.PrecedentId;
    }

    private void InitializeDatabaseWatcher()
    {
      var _leapPathService = ServiceLocator.Resolve<ILeapPathService>();
      // Watches only the single database file inside its directory; each Changed event triggers a
      // full reload of the current folder.
      _LEAPdbWatcher = new FileSystemWatcher(Path.GetDirectoryName(_leapPathService.LeapDatabasePath),
                                  Path.GetFileName(_leapPathService.LeapDatabasePath))
      {
        EnableRaisingEvents = true
      };
      _LEAPdbWatcher.Changed += OnLEAPDatabaseChanged;
    }

    /// <summary>
    /// Runs on a watcher thread as an async void handler, so every exception is caught here.
    /// Failures are only logged, with no dialog shown.
    /// </summary>
    private async void OnLEAPDatabaseChanged(object sender, FileSystemEventArgs e)
    {
      _logger.Debug("Database changed");

      await _clauseSemaphore.WaitAsync();
      try
      {
        _logger.Debug("Reloading clauses");
        // Reloads whatever folder is current; "-1" reloads the top-level matter types.
        await LoadClauses(_currentFolderId);
      }
      catch (Exception ex)
      {
        _logger.Error(ex, null);
      }
      finally
      {
        _clauseSemaphore.Release();
      }
    }

    /// <summary>
    /// Example: null, "" or "-1" lists the top-level matter types; "42" loads folder 42 and then
    /// its children. useDocumentMatterType only affects the GetFolder call.
    /// </summary>
    private async Task LoadClauses(string folderId, bool useDocumentMatterType = false)
    {
      if (string.IsNullOrEmpty(folderId) || folderId.Equals("-1"))
      {
        await LoadTopLevelMatterTypes();
      }
      else
      {
        await LoadFolder(folderId, useDocumentMatterType);
        await LoadPrecedents();
      }
    }

    /// <summary>
    /// Fetches the folder and makes it current only when the returned Id matches the request.
    /// </summary>
    private async Task LoadFolder(string folderId, bool useDocumentMatterType = false)
    {
      Folder folder;
      if (useDocumentMatterType)
      {
        folder = await _precedentInfoService.GetFolder(
          _talveRexumentInfo.Token, folderId, true, _talveRexumentInfo.State, _talveRexumentInfo.MatterTypeId);
      }
      else
      {
        folder = await _precedentInfoService.GetFolder(
          _talveRexumentInfo.Token, folderId, true, _talveRexumentInfo.State, null);
      }
      // On a mismatch, _currentFolderId and CurrentFolder stay unchanged, so LoadPrecedents lists
      // the previous CurrentFolder, or the top level when it is null.
      if (folder.Id == folderId)
      {
        _currentFolderId = folderId;
        _documentContextService.CurrentFolder = folder;
      }
    }

    /// <summary>
    /// False when no clause folder is set, so an empty current id never matches.
    /// </summary>
    public bool IsClauseFolderValue()
    {
      return !string.IsNullOrEmpty(_clauseFolderId) && _clauseFolderId == _currentFolderId;
    }

    /// <summary>
    /// async void event handler: errors are logged and shown as an unexpected error instead of
    /// escaping.
    /// </summary>
    private async void BreadCrumbsDataRouteChanged(string folderId)
    {
      try
      {
        await LoadClauses(folderId);
        IsClauseFolder = IsClauseFolderValue();
      }
      catch (Exception ex)
      {
        _logger.Error(ex, null);
        ErrorHandlerUtils.ShowUnexpectedError(ex, LEAPConstants.AppName);
      }
    }

    /// <summary>
    /// Lists the current folder's children, filtered by ShowClausePrecedentOnly. Items is replaced
    /// with a new collection, not changed in place.
    /// </summary>
    private async Task LoadPrecedents()
    {
      if (_documentContextService.CurrentFolder != null)
      {
        PrecedentInfo[] precedentInfos = await _precedentInfoService.
        GetFolderChildren(_talveRexumentInfo.Token, _documentContextService.CurrentFolder, _talveRexumentInfo.State, ShowClausePrecedentOnly);
        Items = new ObservableCollection<PrecedentItem>(ToPrecedentItemList(precedentInfos));
      }
      else
      {
        await LoadTopLevelMatterTypes();
      }
    }

    /// <summary>
    /// Sets "-1" before fetching, so IsClauseFolderValue is false while the top level is shown.
    /// </summary>
    private async Task LoadTopLevelMatterTypes()
    {
      _currentFolderId = "-1";
      PrecedentInfo[] precedentInfos = await _precedentInfoService.
        GetTopLevelMatterTypes(_talveRexumentInfo.Token, _talveRexumentInfo.State);
      Items = new ObservableCollection<PrecedentItem>(ToPrecedentItemList(precedentInfos));
    }

    /// <summary>
    /// The parent pane has size properties in device-independent pixels,
    /// but this window in device pixels.
    /// Converts the new width from DIP to device pixels, keeps the dpx/dip ratio
    /// and publishes both once resizing has settled.
    /// </summary>
    /// <param name="newWidth">The new width.</param>
    /// <param name="newPixelsPerDip">The new dpx/dip ratio of the parent pane.</param>
    public void ParentSizeChanged(int newWidth, double newPixelsPerDip)
    {
      // Example: 480 DIP at a ratio of 1.5 gives 720 device pixels. The cast truncates, so 481 ×
      // 1.25 = 601.25 becomes 601.
      _width = (int)(newWidth * newPixelsPerDip);
      _pixelsPerDip = newPixelsPerDip;
      _ResizeTimer.Start();
    }

    /// <summary>
    /// Stops the timer first so one burst of size changes gives one SizeChangedEvent.
    /// </summary>
    private void ResizeFinished()
    {
      _ResizeTimer.Stop();
      _eventAggregator.GetEvent<SizeChangedEvent>().Publish(new SizeChangeArgs()
      {
        NewWidth = _width,
        NewPixelPerDip = _pixelsPerDip
      });
    }

    /// <summary>
    /// Folder and MatterType items are opened; "docx" items are inserted with the default
    /// formatting. Any other type, or no selection, does nothing.
    /// </summary>
    private async void ItemActionCommandExecute()
    {
      try
      {
        if (SelectedItem != null)
        {
          var isFolder = SelectedItem.Type == "Folder" || SelectedItem.Type == "MatterType";
          if (isFolder)
          {
            // Set before LoadFolder, so the selected id stays current even if the returned folder
            // id does not match.
            _currentFolderId = SelectedItem.Id;
            await LoadFolder(SelectedItem.Id);
            await LoadPrecedents();
            UpdateBreadcrumbs();
          }
          else if (SelectedItem.Type == "docx")
          {
            InsertClause("");
          }
        }
      }
      catch (Exception ex)
      {
        _logger.Error(ex, null);
        ErrorHandlerUtils.ShowUnexpectedError(ex, LEAPConstants.AppName);
      }
    }

    /// <summary>
    /// Recomputes the clause-folder flag, then publishes the current folder as the new route and
    /// adds it to the breadcrumb history.
    /// </summary>
    private void UpdateBreadcrumbs()
    {
      IsClauseFolder = IsClauseFolderValue();
      _eventAggregator.GetEvent<ChangeRouteEvent>().
        Publish(new ChangeRouteArgs() { Folder = _documentContextService.CurrentFolder, AddCurrentToHistory = true });
    }

    private bool _PreviewVisibility = false;
    public bool PreviewVisibility
    {
      get { return _PreviewVisibility; }
      set { SetProperty(ref _PreviewVisibility, value); }
    }

    /// <summary>
    /// Only docx items that pass the subscription gate are previewed. An empty response shows a
    /// warning box; otherwise the content is published for the preview pane. Errors are only
    /// logged.
    /// </summary>
    private async void ItemPreviewCommandExecute()
    {
      if (!ShowByLawyersMessage() && SelectedItem != null && SelectedItem.Type == "docx")
      {
        try
        {
          // Kept so InsertPreviewClause can insert this item later, after the selection has moved.
          _PreviewItem = SelectedItem;
          var response = await _precedentFileService.GetPrecedentPreview(_talveRexumentInfo.Token,
            _PreviewItem.Id, _PreviewItem.IsCustomOrFirmPrecedent);
          if (String.IsNullOrEmpty(response))
          {
            CustomMessageBoxInput input = new CustomMessageBoxInput()
            {
              Message = string.Format(LocalisationUtils.GetResource("customMessageBox_PreviewNotAvailable_Message"), _PreviewItem.Name),
              WindowTitle = LocalisationUtils.GetResource("customMessageBox_Alert_Title"),
              Button = CustomMessageBoxButton.OK,
              Icon = MessageBoxImage.Warning
            };
            _uiApplicationFacadeService.ShowCustomMessageBox(input);
          }
          else
          {
            _eventAggregator.GetEvent<RequestClausePreviewEvent>().Publish(response);
          }
        }
        catch (Exception ex)
        {
          _logger.Error(ex, null);
        }
      }
    }
    /// <summary>
    /// Returns true, after showing a box, when this firm lacks the _isByLawyersFirm flag and the
    /// item's code starts with the "BLFL" prefix. Callers then stop. "Learn more" opens the
    /// configured landing page through Process.Start.
    /// </summary>
    private bool ShowByLawyersMessage()
    {
      if (!_isByLawyersFirm && SelectedItem != null && SelectedItem.Code != null && SelectedItem.Code.StartsWith("BLFL"))
      {
        var byLawyersLandingPage = _dnsConfigService.ByLawyersLandingPage;

        var input = new CustomMessageBoxInput
        {
          Message = string.Format(LocalisationUtils.GetResource("customMessageBox_InsertClauseSubscription_Message"), SelectedItem.Name),
          Button = CustomMessageBoxButton.LearnMoreClose,
          WindowTitle = LocalisationUtils.GetResource("customMessageBox_Alert_Title"),
          Icon = MessageBoxImage.Warning,
          OKMethod = () => { Process.Start(byLawyersLandingPage); }
        };

        _uiApplicationFacadeService.ShowCustomMessageBox(input);
        return true;
      }
      return false;
    }

    /// <summary>
    /// If _PreviewItem is null, the SelectedItem setter ignores it, so the current selection is
    /// inserted instead.
    /// </summary>
    private void InsertPreviewClause()
    {
      SelectedItem = _PreviewItem;
      InsertClause("");
    }

    /// <summary>
    /// Steps: subscription gate, fill in the document version, look up usage, take the clause from
    /// the dialog or from the item, insert, then record the first use. Only
    /// "matchsurroundingtextformat" selects surrounding-text formatting; any other option,
    /// including "", keeps the original formatting.
    /// </summary>
    private async void InsertClause(string option = "")
    {
      try
      {
        if (ShowByLawyersMessage()) return;

        // The fetched version is written back to the item, so later inserts of it skip this call.
        if (string.IsNullOrEmpty(SelectedItem.LatestDocVersion))
        {
          var precedentInfo = await _contentGatewayApiService.GetPrecedentInfo(_talveRexumentInfo.Token, SelectedItem.Id);
          SelectedItem.LatestDocVersion = precedentInfo.LatestDocVersion;
        }

        PrecedentUsage precedentUsage = null;
        // Custom precedents never look up usage, never show the dialog and never create a usage
        // record.
        if (SelectedItem.PrecedentType != "Custom")
        {
          precedentUsage = await _precedentUsageService.
              GetPrecedentUsage(_talveRexumentInfo.Token, _talveRexumentInfo.FirmId, SelectedItem.Id);
        }

        // The dialog is shown only when a usage record exists and the service decides from the
        // latest version that it should appear.
        var isShowPrecedentUsageWindow = precedentUsage != null && _precedentUsageService.
          IsShowPrecedentUsageWindow(SelectedItem.LatestDocVersion, precedentUsage);

        ClauseInfo clauseInfo;
        if (isShowPrecedentUsageWindow)
        {
          // Returns null when the dialog is cancelled or gives no choice, and then nothing is
          // inserted.
          clauseInfo = await GetClauseInfoFromPrecedentUsage();
        }
        else
        {
          clauseInfo = new ClauseInfo()
          {
            Id = SelectedItem.Id,
            Name = SelectedItem.Name,
            IsCustomOrFirmPrecedent = SelectedItem.IsCustomOrFirmPrecedent,
            DocVersionId = SelectedItem.LatestDocVersion,
            IsLatestDocVersion = true,
            Type = SelectedItem.Type
          };
        }

        if (clauseInfo != null)
        {
          clauseInfo.MatchSurroundingTextFormat = option == "matchsurroundingtextformat";

          await _clauseLibraryService.InsertClause(
              _talveRexumentInfo, clauseInfo, _documentContextService.LeapEventService);

          // Records the first use with the inserted version; an existing usage record is not
          // created again.
          if (SelectedItem.PrecedentType != "Custom" && precedentUsage == null)
          {
            await CreateNewPrecedentUsage(SelectedItem.Id, clauseInfo.DocVersionId);
          }
        }
      }
      catch (Exception ex)
      {
        _logger.Error(ex, null);
        ErrorHandlerUtils.ShowUnexpectedError(ex, LEAPConstants.AppName);
      }
    }

    /// <summary>
    /// Gets the dialog content, shows PrecedentUsageView as a modal dialog over the area of Word's
    /// active window, and on OK parses its XmlResponse. The choice supplies the precedent id and
    /// version, and a type other than "Standard" marks it custom or firm. Refreshed usage for the
    /// chosen id is stored under the selected item's id.
    /// </summary>
    private async Task<ClauseInfo> GetClauseInfoFromPrecedentUsage()
    {
      ClauseInfo clauseInfo = null;

      string response = _precedentUsageService.
        ShowPrecedentUsageWindow(_talveRexumentInfo.InternalGuid, SelectedItem.Id, SelectedItem.PrecedentType).Result;

      Window wordWindow = _talveRexumentInfo.WordDocument.ActiveWindow;
      Rectangle wordWindowArea = new Rectangle(wordWindow.Left, wordWindow.Top, wordWindow.Width, wordWindow.Height);

      PrecedentUsageView precedentUsageView = new PrecedentUsageView(response, wordWindowArea);

      var windowInteropHelper = new System.Windows.Interop.WindowInteropHelper(precedentUsageView);
      // Sets the process main window as the dialog's owner so the WPF window stays attached to it.
      windowInteropHelper.Owner = Process.GetCurrentProcess().MainWindowHandle;

      var result = precedentUsageView.ShowDialog();
      // ShowDialog returns true only on OK; false or null means no clause.
      if (result.HasValue && result.Value == true)
      {
        var precedentUsageResponse = _precedentUsageService.
          ReadPrecedentUsageResponse(precedentUsageView.XmlResponse);

        if (precedentUsageResponse != null && precedentUsageResponse.Choice != null)
        {
          clauseInfo = new ClauseInfo()
          {
            Id = precedentUsageResponse.Choice.PrecedentId,
            IsCustomOrFirmPrecedent = precedentUsageResponse.Choice.PrecedentType != "Standard",
            DocVersionId = precedentUsageResponse.Choice.DocumentVersionId,
            IsLatestDocVersion = precedentUsageResponse.Choice.IsLatestVersion,
            Type = SelectedItem.Type
          };

          var newPrecedentUsage = await _precedentUsageService.
            GetPrecedentUsage(_talveRexumentInfo.Token, _talveRexumentInfo.FirmId, clauseInfo.Id);
          if (newPrecedentUsage != null)
          {
            UpdatePrecedentUsageDict(SelectedItem.Id, newPrecedentUsage);
          }
        }
      }

      return clauseInfo;
    }

    /// <summary>
    /// Adds the entry or replaces it, so repeat inserts of the same id never throw on a duplicate
    /// key.
    /// </summary>
    private void UpdatePrecedentUsageDict(string precedentId, PrecedentUsage newPrecedentUsage)
    {
      if (_precedentUsageDict.ContainsKey(precedentId))
        _precedentUsageDict[precedentId] = newPrecedentUsage;
      else
        _precedentUsageDict.Add(precedentId, newPrecedentUsage);
    }

    private async Task CreateNewPrecedentUsage(string precedentId, string docVersionId)
    {
      PrecedentUsage newPrecedentUsage = await _precedentUsageService.
           CreatePrecedentUsage(_talveRexumentInfo.Token, _talveRexumentInfo.FirmId, _talveRexumentInfo.UserId,
           precedentId, docVersionId);

      if (newPrecedentUsage != null)
      {
        // The only caller passes SelectedItem.Id, so this key equals precedentId there.
        UpdatePrecedentUsageDict(SelectedItem.Id, newPrecedentUsage);
      }
    }

    private void SetClauseFolderCommandExecute()
    {
      try
      {
        // Toggle: if the current folder is already the clause folder it is cleared to empty;
        // otherwise the current folder becomes the clause folder. Example: current "7", clause "7"
        // gives ""; current "8" gives "8".
        _clauseFolderId = _currentFolderId == _clauseFolderId ? string.Empty : _currentFolderId;

        IsClauseFolder = IsClauseFolderValue();
        // The flag is updated before the id is stored through the folder service for this
        // document.
        _clauseFolderService.SetClauseFolderId(_talveRexumentInfo, _clauseFolderId);
      }
      catch (Exception ex)
      {
        _logger.Error(ex, null);
        ErrorHandlerUtils.ShowUnexpectedError(ex, LEAPConstants.AppName);
      }
    }

    private async void ToggleShowClausesOnlyCommandExecute()
    {
      try
      {
        // Flips the filter, then reloads the current folder; at "-1" the top-level list is
        // reloaded, and that fetch does not take the filter.
        ShowClausePrecedentOnly = !ShowClausePrecedentOnly;
        await LoadClauses(_currentFolderId);
      }
      catch (Exception ex)
      {
        _logger.Error(ex, null);
        ErrorHandlerUtils.ShowUnexpectedError(ex, LEAPConstants.AppName);
      }
    }

    private PrecedentItem _SelectedItem = null;
    public PrecedentItem SelectedItem
    {
      get
      {
        return _SelectedItem;
      }
      set
      {
        // Null and equal values are ignored, so the selection cannot be cleared from the view and
        // the previous item stays selected.
        if (value != null && !value.Equals(_SelectedItem))
        {
          SetProperty(ref _SelectedItem, value);
        }
      }
    }
    private PrecedentItem _PreviewItem = null;

    private ObservableCollection<PrecedentItem> _Items = new ObservableCollection<PrecedentItem>();

    /// <summary>
    /// True means folder listings ask for clause precedents only.
    /// </summary>
    public bool ShowClausePrecedentOnly { get; private set; }
    /// <summary>
    /// Folders and matter types come first, then docx items, each group keeping its source order;
    /// other types are dropped. Example: [docx A, Folder B, pdf C] gives [B, A].
    /// </summary>
    private List<PrecedentItem> ToPrecedentItemList(PrecedentInfo[] precedentInfos)
    {
      return (
        from a in precedentInfos where a.Type == "Folder" || a.Type == "MatterType" || a.Type == "MatterType" select a).Concat(
          from b in precedentInfos where b.Type == "docx" select b).ToArray().
          ToList().ConvertAll(PrecedentInfoToPrecedentItem).ToList();
    }

    /// <summary>
    /// Name and Code are trimmed, and null stays null. IsCustomOrFirmPrecedent is true for every
    /// precedent type other than "Standard", including null.
    /// </summary>
    private PrecedentItem PrecedentInfoToPrecedentItem(PrecedentInfo info)
    {
      return new PrecedentItem()
      {
        Id = info.PrecedentId,
        Name = info.Name?.Trim(),
        Type = info.Type,
        Code = info.Code?.Trim(),
        MatterTypeId = info.MatterTypeId,
        IsCustomOrFirmPrecedent = info.PrecedentType != "Standard",
        LatestDocVersion = info.LatestDocVersion,
        IsShortcut = info.IsShortcut,
        Class = info.Class,
        PrecedentType = info.PrecedentType
      };
    }

    public void InitializeDocument(TalveRexumentInfo talveRexumentInfo, ILeapEventsService leapEventService)
    {
      // The info is stored here and in the shared context before Initialize reads it; exceptions
      // from Initialize come out of Wait wrapped in an AggregateException.
      _talveRexumentInfo = talveRexumentInfo;
      _documentContextService.CurrentTalveRexumentInfo = talveRexumentInfo;
      _documentContextService.LeapEventService = leapEventService;
      // Blocks the caller until the folder contents, usage list and breadcrumbs are loaded.
      // Initialize runs on a thread-pool thread, so its awaited steps do not resume on the
      // blocked caller.
      Task.Run(() => Initialize()).Wait();
    }

    public ObservableCollection<PrecedentItem> Items
    {
      get { return _Items; }
      set
      {
        // The same instance is not set again; a new collection raises change notification so the
        // list rebinds.
        if (value != _Items)
          SetProperty(ref _Items, value);
      }
    }

    private bool _isClauseFolder;
    public bool IsClauseFolder
    {
      get
      {
        return _isClauseFolder;
      }
      set
      {
        // Only an actual change is copied to the context service and published, so setting the
        // same value raises no UpdateIsClauseFolderEvent.
        if (SetProperty(ref _isClauseFolder, value))
        {
          _documentContextService.IsClauseFolder = _isClauseFolder;
          _eventAggregator.GetEvent<UpdateIsClauseFolderEvent>().Publish(_isClauseFolder);
        }
      }
    }
  }
}
