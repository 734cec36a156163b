/*
 * Backs the calculations panel by wrapping a child functions-list view model built on the same
 * IContext and reacting to its edit, find and collection-changed events. The new and edit commands
 * package an AddEditCalculationWindowInput and open the calculation dialog through the facade
 * service; after an add, the empty-state flag is recomputed. Find-in-document searches the current
 * document's content controls by name and selects the first hit or shows a message. Refresh events
 * published on the context's event aggregator reload the child list.
 */
using AutoMapper;
using ElriZa.Content;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Utility;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Robin.Common.CustomMessageBox;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Linq;
using System.Xaml;
using ElriZa.Robin.Common.FunctionsList;
using ElriZa.Robin.Calculations.AddEdit;
using ElriZa.Services.ContentControls;
using ElriZa.Content.Interop;
using ElriZa.Robin.Common.Localisation;

namespace ElriZa.Robin.Calculations
{
	public class CalculationsUserControlViewModel : BindableBase
	{
		#region Commands
		public DelegateCommand NewCalculationCommand { get; private set; }

		public DelegateCommand<LeapFunctionModel> EditCalculationCommand { get; private set; }
		#endregion

		#region Events

        public event EventHandler FindMoreInDocumentEvent;

        #endregion

        #region Public Members
        private readonly IContext _context;
        private static readonly decimal Unity = 1;
		private decimal _scale = 1;
		/// <summary>
		/// The setter does not clamp. MinimumScale, MaximumScale and ScaleStep (1 to 3 in steps of
		/// 0.1, 21 values) are exposed separately.
		/// </summary>
		public decimal Scale { get => _scale; set => SetProperty(ref _scale, value); }
		public decimal ScaleStep { get { return 0.1M; } }
		public decimal MinimumScale { get { return 1M; } }
		public decimal MaximumScale { get { return 3M; } }


		#endregion

		#region Private Members
		private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
		private readonly IContentControlSearchService _contentControlSearchService;
		private IEventAggregator _eventAggregator;
		private readonly string _applicationName;
		private bool _hasCalculations;
		private string _titleResource;
		private string _newCalculationResource;
		private string _searchCalculationsResource;
		private string _pasteResource;
		private string _noCalculationsResource;
		private string _noCalculationsGetStartedResource;
		private string _previewResource;
		#endregion


		#region ctor

		public CalculationsUserControlViewModel(IContext context, IUIApplicationFacadeService iuiApplicationFacadeService)
		{
			_context = context;
			// The app options and the search service come from the service locator, while the
			// facade service is injected through the constructor.
			IAppMetaOptions appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
			_applicationName = appMetaOptions.ApplicationName;
			_contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();
			_iuiApplicationFacadeService = iuiApplicationFacadeService;
			NewCalculationCommand = new DelegateCommand(ExecuteNewCalculationCommand);
			EditCalculationCommand = new DelegateCommand<LeapFunctionModel>(ExecuteEditCalculationCommand);

			// The child shares this context, so both work on the same document and event
			// aggregator.
			FunctionsListUserControlDataContext = new FunctionsListUserControlViewModel(_context);

			FunctionsListUserControlDataContext.CalculationsCollectionChanged += HandleCalculationsCollectionChange;
			FunctionsListUserControlDataContext.EditCalculationEvent += HandleEditCalculationEvent;
			FunctionsListUserControlDataContext.FindInDocumentEvent += HandleFindInDocumentEvent;
			SetLocalisationResources();
			// Must run after _context is set, since it reads the event aggregator from it.
			InitEvents();
		}

		#endregion

		#region Localisation Resources
		private void SetLocalisationResources()
		{
			// Resource strings are looked up once at construction, so they keep the localisation
			// that was active then.
			TitleResource = LocalisationUtils.GetResource("calculationsUserControl_Title");
			NewCalculationResource = LocalisationUtils.GetResource("calculationsUserControl_BtnNewCalculation_Label");
			SearchCalculationsResource = LocalisationUtils.GetResource("calculationsUserControl_SearchCalculationsPlaceholder_Label");

			PasteResource = LocalisationUtils.GetResource("calculationsUserControl_NoItemSelected_ContextMenu_Paste_Label");

			NoCalculationsResource = LocalisationUtils.GetResource("calculationsUserControl_TxtNoCalculations_Label");
			NoCalculationsGetStartedResource = LocalisationUtils.GetResource("calculationsUserControl_TxtNoCalculationsGetStarted_Label");

			PreviewResource = LocalisationUtils.GetResource("previewUserControl_CalculationsHeaderText_Label");
		}

		#endregion

		#region Init

		private void InitEvents()
		{
			_eventAggregator = _context.EventAggregator;

			_eventAggregator.GetEvent<RefreshCalculationsEvent>().Subscribe(RefreshCalculationsList);
			// Both the calculation and the question refresh events reload the calculations list,
			// so a change to questions also refreshes this panel.
			_eventAggregator.GetEvent<Questions.RefreshQuestionsEvent>().Subscribe(RefreshCalculationsList);
		}
		#endregion

		#region Refresh
		/// <summary>
		/// Delegates to the child view model, which owns the list.
		/// </summary>
		private void RefreshCalculationsList()
		{
			FunctionsListUserControlDataContext.RefreshCalculationsList();
		}
		#endregion

		#region Tree

		private FunctionsListUserControlViewModel _functionsListUserControlDataContext;
		public FunctionsListUserControlViewModel FunctionsListUserControlDataContext
		{
			get => _functionsListUserControlDataContext;
			set => SetProperty(ref _functionsListUserControlDataContext, value);
		}

		#endregion

		#region Create new calculation
		private void ExecuteNewCalculationCommand()
		{
			// A new calculation starts as a string-returning expression with default code and one
			// default if-then statement.
			var functionModel = new LeapFunctionModel(new Content.Models.LeapFunction
			{
				Code = DefaultCodeUtil.CreateDefaultCode(Content.Contracts.Models.DataType.String),
				Mode = ElriZa.Content.Models.LeapFunctionModes.Expression,
				IfThenStatements = new System.Collections.Generic.List<Content.Models.IfThenStatement>() { Common.ConditionalBuilder.ConditionBuilderHelper.CreateDefaultIfThenStatement() },
				ReturnDataType = Content.Contracts.Models.DataType.String
			});

			// NextIndex places the new item after the selection: with the selected function at
			// index 2 it is 3, and with nothing selected it is -1. Tree is the child's live
			// collection, so the dialog works on the same list shown here.
			var addEditCalculationWindowInput = new AddEditCalculationWindowInput
			{
				Action = "add",
				Tree = _functionsListUserControlDataContext.Calculations,
				CurrentItem = functionModel,
				NextIndex = _functionsListUserControlDataContext.SelectedFunction == null ? -1 : _functionsListUserControlDataContext.Calculations.IndexOf(_functionsListUserControlDataContext.SelectedFunction) + 1,
				ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
				CurrentDocumentContext = _context
			};
			// Only a confirmed dialog selects the new function.
			if (_iuiApplicationFacadeService.ShowCalculationDialog(addEditCalculationWindowInput))
			{
				_functionsListUserControlDataContext.SelectedFunction = functionModel;
			}
			// Runs whatever the dialog returned and recomputes HasCalculations from the shared
			// collection; the null args are not read.
			HandleCalculationsCollectionChange(this, null);
		}
		#endregion

		#region Edit calculation
		private void ExecuteEditCalculationCommand(LeapFunctionModel leapFunctionModel)
		{
			// Edit passes neither Tree nor NextIndex, so they stay null and 0, and the dialog's
			// return value is ignored.
			var addEditCalculationWindowInput = new AddEditCalculationWindowInput
			{
				Action = "edit",
				CurrentItem = leapFunctionModel,
				ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
				CurrentDocumentContext = _context
			};
			_iuiApplicationFacadeService.ShowCalculationDialog(addEditCalculationWindowInput);
		}
		#endregion

		#region Find in document
		public FindInDocumentResult FindInDocument(string name)
		{
			FindInDocumentResult res = new FindInDocumentResult();
			res.SearchText = name;
			res.SearchResults = _contentControlSearchService.Search(_context.CurrentDocument, name, true);
			// On any hit, only the first result's content control is selected in the Word
			// document; on none, an information box is shown. The result is returned in both cases
			// with SearchText set.
			if (res.SearchResults.Count > 0)
			{
				ContentControlUtils.SelectContentControl(_context.CurrentDocument.WordDocument, res.SearchResults.First().Field);
			}
			else
			{
				// The discard drops the box's return value, since only OK is offered.
				_ = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
				{
					WindowTitle = _applicationName,
					Message = LocalisationUtils.GetResource("customMessageBox_NoFieldsFound_Message"),
					Button = CustomMessageBoxButton.OK,
					Icon = System.Windows.MessageBoxImage.Information
				});
			}
			return res;
		}
		#endregion

		#region Treeview Update
		private void HandleCalculationsCollectionChange(object sender, EventArgs args)
		{
			// A null Calculations collection counts as empty and gives false.
			HasCalculations = _functionsListUserControlDataContext.Calculations?.Any() ?? false;
		}
		#endregion

		#region Calculations Control States
		public bool HasCalculations { get => _hasCalculations; set => SetProperty(ref _hasCalculations, value); }

		public string TitleResource { get => _titleResource; set => SetProperty(ref _titleResource, value); }
		public string NewCalculationResource { get => _newCalculationResource; set => SetProperty(ref _newCalculationResource, value); }
		public string SearchCalculationsResource { get => _searchCalculationsResource; set => SetProperty(ref _searchCalculationsResource, value); }
		public string PasteResource { get => _pasteResource; set => SetProperty(ref _pasteResource, value); }
		public string NoCalculationsResource { get => _noCalculationsResource; set => SetProperty(ref _noCalculationsResource, value); }
		public string NoCalculationsGetStartedResource { get => _noCalculationsGetStartedResource; set => SetProperty(ref _noCalculationsGetStartedResource, value); }
		public string PreviewResource { get => _previewResource; set => SetProperty(ref _previewResource, value); }
		#endregion

		#region Event Handlers
		private void HandleEditCalculationEvent(object sender, EventArgs args)
		{
			// The sender is expected to be the function model; the as cast turns any other sender
			// into null.
			LeapFunctionModel leapFunctionModel = sender as LeapFunctionModel;
			ExecuteEditCalculationCommand(leapFunctionModel);
		}
		private void HandleFindInDocumentEvent(object sender, EventArgs args)
		{
			LeapFunctionModel leapFunctionModel = sender as LeapFunctionModel;
			// Forwards to this view model's listeners, passing null as the first argument and the
			// source function's name and id.
			this.FindMoreInDocumentEvent(this, new Robin.ContentControlSearch.FindInDocumentEventArgs(null, leapFunctionModel.SourceLeapFunction.Name, leapFunctionModel.SourceLeapFunction.Id));
		}
		#endregion
	}
}
