/*
 * Backs the questions panel. It reads the shared context (current document, events service, event
 * aggregator) and opens add and edit dialogs through the facade service. It reads and writes the
 * header and focus settings through an ask service bound to the current document. Construction
 * resolves services, subscribes to refresh events, then runs Init, which sets localised labels,
 * creates the child list view model and loads the stored header and focus values. After a
 * confirmed add or a header save, it raises a document update event through the context's events
 * service. HasQuestions follows the list's Asks collection through its CollectionChanged handler.
 */
using ElriZa.Content;
using ElriZa.Robin.Calculations;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.QuestionsList;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Questions.AddEdit;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Specialized;
using System.Linq;

namespace ElriZa.Robin.Questions
{
    public partial class QuestionsUserControlViewModel : BindableBase
    {
        /// <summary>
        /// Shared singleton context. Its CurrentDocument and EventAggregator must be set before
        /// this view model is built, since the constructor and InitEvents read them immediately.
        /// </summary>
        private readonly IContext _context;
        /// <summary>
        /// Tied to the document given at construction; all header and focus reads and writes go
        /// through it.
        /// </summary>
        private readonly ILeapAskService _leapAskService;
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private readonly IContentControlSearchService _contentControlSearchService;
        private IEventAggregator _eventAggregator;
        private readonly string _applicationName;
        private QuestionsListUserControlViewModel _questionsListUserControlDataContext;
        private string _groupHeader;
        private bool _focusInDocument;
        private bool _questionsTitleInEditMode;
        private bool _hasQuestions;
        /// <summary>
        /// Localised label texts, set once by SetLocalisationResources.
        /// </summary>
        private string _titleResource;
        private string _focusInDocumentResource;
        private string _noQuestionsResource;
        private string _noQuestionsGetStartedResource;
        private string _newQuestionResource;
        private string _searchQuestionsResource;
        private string _newGroupResource;
        private string _pasteResource;
        private string _previewResource;
        /// <summary>
        /// Compared with LeapAskModel.TypeName to tell a single question from a group in the
        /// current selection.
        /// </summary>
        private const string ASK_TYPE = "ask";
        private const string GROUP_TYPE = "group";

        #region DelegateCommands
        /// <summary>
        /// Created once in the constructor and never replaced.
        /// </summary>
        public DelegateCommand AddQuestionCommand { get; private set; }
        public DelegateCommand AddQuestionGroupCommand { get; private set; }
        public DelegateCommand SaveHeaderCommand { get; private set; }
        public DelegateCommand EditQuestionsTitleCommand { get; private set; }
        #endregion     

        #region Constructor
        public QuestionsUserControlViewModel(IContext context, IUIApplicationFacadeService iuiApplicationFacadeService)
        {
            _context = context;

            // Services not passed in are taken from the global ServiceLocator rather than the
            // Prism container.
            _contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();

            _iuiApplicationFacadeService = iuiApplicationFacadeService;

            _documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();

            // Needs context.CurrentDocument to be set; the service is bound to that document's
            // WordDocument.
            _leapAskService = _documentDataServicesFactory.GetILeapAskServiceInstance(context.CurrentDocument.WordDocument);

            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();

            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();

            _applicationName = appMetaOptions.ApplicationName;

            AddQuestionCommand = new DelegateCommand(ExecuteAddQuestionCommand);

            AddQuestionGroupCommand = new DelegateCommand(ExecuteAddQuestionGroupCommand);

            EditQuestionsTitleCommand = new DelegateCommand(ExecuteEditQuestionsTitleCommand);

            SaveHeaderCommand = new DelegateCommand(ExecuteSaveHeaderCommand);

            // InitEvents takes the aggregator from the context; Init then relies on
            // _leapAskService being set above.
            InitEvents();

            Init();
        }

        /// <summary>
        /// Handler for both refresh events; reloads the child list.
        /// </summary>
        private void RefreshQuestionsList()
        {
            QuestionsListUserControlDataContext.Reload();
        }
        #endregion

        #region public properties
        public QuestionsListUserControlViewModel QuestionsListUserControlDataContext
        {
            get => _questionsListUserControlDataContext;

            set => SetProperty(ref _questionsListUserControlDataContext, value);
        }

        public string GroupHeader
        {
            get => _groupHeader;
            set => SetProperty(ref _groupHeader, value);
        }

        /// <summary>
        /// Setting this saves the flag through the ask service and raises a document update, and
        /// that includes the assignment Init makes on load.
        /// </summary>
        public bool FocusInDocument
        {
            get => _focusInDocument;
            set
            {
                SetProperty(ref _focusInDocument, value);
                _leapAskService.SaveFocusInDocument(value);
                _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
            }
        }

        public bool QuestionsTitleInEditMode
        {
            get => _questionsTitleInEditMode;
            set => SetProperty(ref _questionsTitleInEditMode, value);
        }

        /// <summary>
        /// Recomputed from Asks on load and on every collection change.
        /// </summary>
        public bool HasQuestions
        {
            get => _hasQuestions;
            set => SetProperty(ref _hasQuestions, value);
        }

        public string TitleResource
        {
            get => _titleResource;
            set => SetProperty(ref _titleResource, value);
        }

        public string FocusInDocumentResource
        {
            get => _focusInDocumentResource;
            set => SetProperty(ref _focusInDocumentResource, value);
        }

        public string NoQuestionsResource
        {
            get => _noQuestionsResource;
            set => SetProperty(ref _noQuestionsResource, value);
        }

        public string NoQuestionsGetStartedResource
        {
            get => _noQuestionsGetStartedResource;
            set => SetProperty(ref _noQuestionsGetStartedResource, value);
        }

        public string NewQuestionResource
        {
            get => _newQuestionResource;
            set => SetProperty(ref _newQuestionResource, value);
        }

        public string SearchQuestionsResource
        {
            get => _searchQuestionsResource;
            set => SetProperty(ref _searchQuestionsResource, value);
        }

        public string NewGroupResource
        {
            get => _newGroupResource;
            set => SetProperty(ref _newGroupResource, value);
        }

        public string PasteResource
        {
            get => _pasteResource;
            set => SetProperty(ref _pasteResource, value);
        }

        public string PreviewResource
        {
            get => _previewResource;
            set => SetProperty(ref _previewResource, value);
        }
        #endregion

        #region Init methods

        private void Init()
        {
            // Runs first so GroupHeader holds the localised default before the stored header is
            // checked.
            SetLocalisationResources();

            // The list view model shares this context; the handler keeps HasQuestions in step with
            // later adds and removes.
            QuestionsListUserControlDataContext = new QuestionsListUserControlViewModel(_context);
            QuestionsListUserControlDataContext.Asks.CollectionChanged += QuestionsCollectionChanged;

            var headerText = _leapAskService.GetHeader();
            // A null, empty or whitespace-only stored header keeps the localised default. A stored
            // "Intake" replaces it.
            GroupHeader = !string.IsNullOrWhiteSpace(headerText) ? headerText : GroupHeader;
            FocusInDocument = _leapAskService.GetFocusInDocument();
            // A null Asks collection counts as no questions.
            HasQuestions = QuestionsListUserControlDataContext.Asks?.Any() ?? false;
        }

        public void InitEvents()
        {
            // Both events trigger the same reload, so a calculations refresh also reloads the
            // questions list.
            _eventAggregator = _context.EventAggregator;
            _eventAggregator.GetEvent<RefreshCalculationsEvent>().Subscribe(RefreshQuestionsList);
            _eventAggregator.GetEvent<RefreshQuestionsEvent>().Subscribe(RefreshQuestionsList);
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("questionsUserControl_Title");
            FocusInDocumentResource = LocalisationUtils.GetResource("questionsUserControl_FocusInDocument_Label");
            GroupHeader = LocalisationUtils.GetResource("questionsUserControl_GroupHeader_Label");
            NoQuestionsResource = LocalisationUtils.GetResource("questionsUserControl_TxtNoQuestions_Label");
            NoQuestionsGetStartedResource = LocalisationUtils.GetResource("questionsUserControl_TxtNoQuestionsGetStarted_Label");
            NewQuestionResource = LocalisationUtils.GetResource("questionsUserControl_BtnNewQuestion_Label");
            SearchQuestionsResource = LocalisationUtils.GetResource("questionsUserControl_SearchQuestionsPlaceholder_Label");
            NewGroupResource = LocalisationUtils.GetResource("questionsUserControl_BtnNewQuestion_ContextMenu_NewGroup_Label");
            PasteResource = LocalisationUtils.GetResource("questionsUserControl_NoItemSelected_ContextMenu_Paste_Label");
            PreviewResource = LocalisationUtils.GetResource("previewUserControl_QuestionsHeaderText_Label");
        }
        #endregion

        #region Execute

        /// <summary>
        /// Works out where the dialog inserts the new question. With a top-level question at index
        /// 2 selected, group stays null and nextIndex becomes 3. With a question at index 0 inside
        /// a group selected, group is that parent and nextIndex becomes 1. With a group selected,
        /// it becomes the target and nextIndex stays -1. With nothing selected, group is null and
        /// nextIndex is -1.
        /// </summary>
        public void ExecuteAddQuestionCommand()
        {
            var group = default(LeapAskModel);

            var nextIndex = -1;

            if (this.QuestionsListUserControlDataContext.SelectedAsk?.TypeName == ASK_TYPE)
            {
                var selectedAsk = this.QuestionsListUserControlDataContext.SelectedAsk;
                group = selectedAsk.Parent;

                if (group == null)
                {
                    nextIndex = this.QuestionsListUserControlDataContext.Asks.IndexOf(selectedAsk) + 1;
                }
                else if (group.GroupedAsks != null)
                {
                    nextIndex = group.GroupedAsks.IndexOf(selectedAsk) + 1;
                }
            }
            else if (this.QuestionsListUserControlDataContext.SelectedAsk?.TypeName == GROUP_TYPE)
            {
                group = this.QuestionsListUserControlDataContext.SelectedAsk;
            } 

            // The dialog gets the full top-level tree and the context to place the item; the
            // output says whether OK was pressed and which item was made.
            var output = _iuiApplicationFacadeService.ShowAddEditQuestionDialog(new AddEditQuestionWindowInput
            {
                Action = "add",
                Mode = "question",
                Group = group,
                NextIndex = nextIndex,
                Tree = this.QuestionsListUserControlDataContext.Asks,
                CurrentDocumentContext = _context,
            });

            // On OK the new item is selected and its parent group expanded. Document data is then
            // ensured before the update event is sent.
            if (output.DialogResult) //OK
            {
                this.QuestionsListUserControlDataContext.SelectedAsk = output.EditedItem;

                if (output.EditedItem.Parent != null)
                {
                    output.EditedItem.Parent.IsExpanded = true;
                }

                EnsureAndAddTalveRexumentData();

                _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
            }
        }

        /// <summary>
        /// The new group goes into the top-level list with no parent. A selected top-level item at
        /// index 1 gives nextIndex 2. A selected child whose parent group is at index 4 gives 5.
        /// With nothing selected, nextIndex stays -1.
        /// </summary>
        public void ExecuteAddQuestionGroupCommand()
        {
            // Add new question group after the selected item
            int nextIndex = -1;

            if (this.QuestionsListUserControlDataContext.SelectedAsk != null)
            {
                if (this.QuestionsListUserControlDataContext.SelectedAsk.Parent == null)
                {
                    nextIndex = this.QuestionsListUserControlDataContext.Asks.IndexOf(this.QuestionsListUserControlDataContext.SelectedAsk) +1;
                }
                else
                {
                    nextIndex = this.QuestionsListUserControlDataContext.Asks.IndexOf(this.QuestionsListUserControlDataContext.SelectedAsk.Parent) + 1;
                }
            }

            var output = _iuiApplicationFacadeService.ShowAddEditGroupDialog(new AddEditQuestionWindowInput
            {
                Action = "add",
                Mode = GROUP_TYPE,
                Group = null,
                NextIndex = nextIndex,
                Tree = this.QuestionsListUserControlDataContext.Asks,
                CurrentDocumentContext = this._context
            });

            if (output.DialogResult) //OK
            {
                this.QuestionsListUserControlDataContext.SelectedAsk = output.EditedItem;

                this.EnsureAndAddTalveRexumentData();

                this._context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
            }
        }

        /// <summary>
        /// Saves the edited header, signals that the document changed, then leaves title edit mode.
        /// </summary>
        public void ExecuteSaveHeaderCommand()
        {
            _leapAskService.SaveHeader(GroupHeader);

            _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);

            QuestionsTitleInEditMode = false;
        }

        /// <summary>
        /// Called after each confirmed add, so the document carries its data before the update
        /// event is raised.
        /// </summary>
        public void EnsureAndAddTalveRexumentData()
        {
            _customXmlService.EnsureDocumentHasTalveRexumentData(_context.CurrentDocument);
        }

        public void ExecuteEditQuestionsTitleCommand()
        {
            QuestionsTitleInEditMode = true;
        }
        #endregion

        #region Events Handlers

        /// <summary>
        /// Ignores the change details and just re-checks whether Asks holds any item.
        /// </summary>
        private void QuestionsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            HasQuestions = QuestionsListUserControlDataContext.Asks?.Any() ?? false;
        }
        #endregion   
    }
}
