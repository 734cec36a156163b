/*
 * Hosts a tabbed pane whose tab contents are built lazily, each from the pane input mapped by
 * AutoMapper into that control's own input type. The constructor loads the module, resolves the
 * event aggregator and mapper from the container, and copies the pane input onto the resolved
 * context and template-data input. Selecting a tab fills it only while it is empty.
 * RefreshCurrentDocument swaps the document on the shared input, then rebuilds on the UI thread
 * only the tabs that already have content. Controls that raise MoreSearchResult feed their results
 * into one shared search control, and the auto time activity tab is built only from input stored
 * beforehand through SetAutoTimerOptions.
 */
using AutoMapper;
using ElriZa.Robin.Calculations;
using ElriZa.Robin.ContentControlSearch;
using ElriZa.Robin.Fields;
using ElriZa.Robin.PrismCommon;
using ElriZa.Robin.Questions;
using ElriZa.Services;
using Prism.Modularity;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.InsertFieldsPane
{
    /// <summary>
    /// Interaction logic for InsertFieldsPaneUserControl.xaml
    /// </summary>
    public partial class InsertFieldsPaneUserControl : PrismBootstrappedUserControl
    {
        /// <summary>
        /// Shared input object; RefreshCurrentDocument mutates its document, and every later
        /// mapping reads from it.
        /// </summary>
        private readonly InsertFieldsPaneInput _inputFieldsPaneInput;
        private readonly IMapper _autoMapper;
        /// <summary>
        /// Shared search control; MoreSearchResult results are loaded into whichever instance this
        /// field holds.
        /// </summary>
        private ContentControlSearchUserControl _contentControlSearchUserControl;

        /// <summary>
        /// Key looked up in the options dictionaries passed to SelectTab and SetAutoTimerOptions.
        /// </summary>
        private const string AutoTimeActivityInput = "AutoTimeActivityInput";
        #region Options
        /// <summary>
        /// Empty until SetAutoTimerOptions stores a value; while empty, SetAutoTimeActivityControl
        /// builds nothing.
        /// </summary>
        Dictionary<string, object> autoTimeActivityInputOptions = new Dictionary<string, object>();
        #endregion Options

        /// <summary>
        /// Null until SetFieldsControl runs; SelectTab calls SetSelectTable on it when given a
        /// table class name.
        /// </summary>
        private FieldsUserControl _fieldsUserControl;

        public InsertFieldsPaneUserControl(InsertFieldsPaneInput InsertFieldsPaneInput) : base(typeof(InsertFieldsPaneModule))
        {
            _inputFieldsPaneInput = InsertFieldsPaneInput;
            // The aggregator is stored on the input and, after the module loads, handed to
            // EventAggregatorService.
            _inputFieldsPaneInput.EventAggregator = bootstrapper.Container.Resolve(typeof(Prism.Events.IEventAggregator)) as Prism.Events.IEventAggregator;
            moduleManager.LoadModule<InsertFieldsPaneModule>(); //Bootstrapper must load all module required on start-up.
            EventAggregatorService.Initialize(_inputFieldsPaneInput.EventAggregator);
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var templateDataInput = bootstrapper.Container.Resolve(typeof(TemplateData.ITemplateDataInput)) as TemplateData.ITemplateDataInput;

            // Assigned before InitializeComponent and the initial tab selection so that child
            // controls built from the input can already be mapped.
            _autoMapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            // Mapping onto the existing instances updates the resolved context and template-data
            // input in place rather than creating new objects.
            _autoMapper.Map(_inputFieldsPaneInput, context);
            _autoMapper.Map(_inputFieldsPaneInput, templateDataInput);
            // The named elements used below, such as fields and tabPanes, exist only after this
            // call.
            InitializeComponent();
            // The search control is built here and reused by the search tab; RefreshCurrentDocument
            // replaces it with one mapped from the current document.
            var autoMapper = _autoMapper.Map<InsertFieldsPaneInput, ContentControlSearchUserControlInput>(_inputFieldsPaneInput);
            _contentControlSearchUserControl = new ContentControlSearchUserControl(autoMapper);
            // Starts on the fields tab; other tabs get content only when selected or refreshed.
            fields.IsSelected = true;
        }

        /// <summary>
        /// Selects the first tab whose Name equals name; an unmatched name selects nothing, yet the
        /// option checks below still run. Options is read only when name is autoTimeActivity or
        /// fields, because the &amp;&amp; stops before ContainsKey otherwise.
        /// </summary>
        public void SelectTab(string name, Dictionary<string, object> options)
        {
            foreach (TabItem tp in tabPanes.Items)
            {
                if (tp.Name == name)
                {
                    tp.IsSelected = true;
                    break;
                }
            }
            // This builds the control straight from the passed options and replaces any content,
            // but it does not store them, so a later refresh rebuilds only from
            // autoTimeActivityInputOptions.
            if (name == "autoTimeActivity" && options.ContainsKey(AutoTimeActivityInput))
            {
                var autoTimeActivityUserControl = new AutoTimeActivityProperties.AutoTimeActivityUserControl(options[AutoTimeActivityInput] as AutoTimeActivityProperties.AutoTimeActivityUserControlInput);
                autoTimeActivityControl.Content = autoTimeActivityUserControl;
            }

            if (name == "fields" && options.ContainsKey("TableClassName"))
            {
                // The value is turned into text with ToString and passed to the fields control
                // referenced by _fieldsUserControl.
                _fieldsUserControl.SetSelectTable(options["TableClassName"].ToString());

            }
        }

        /// <summary>
        /// Only records the input for later builds; an already shown auto time activity tab is not
        /// rebuilt, and a missing key keeps any earlier value.
        /// </summary>
        public void SetAutoTimerOptions(Dictionary<string, object> options)
        {
            if (options.ContainsKey(AutoTimeActivityInput))
            {
                autoTimeActivityInputOptions[AutoTimeActivityInput] = options[AutoTimeActivityInput];
            }
        }

        /// <summary>
        /// The document is set on the input before the rebuild so the new controls map it.
        /// Dispatcher.Invoke runs the rebuild synchronously on the UI thread, so callers on other
        /// threads wait for it. Tabs never opened stay empty and pick up the new document when
        /// first selected.
        /// </summary>
        public void RefreshCurrentDocument(Services.TalveRexumentInfo talveRexumentInfo)
        {
            _inputFieldsPaneInput.CurrentDocument = talveRexumentInfo;
            Dispatcher.Invoke(() =>
            {
                //Fields
                if (fieldsControl?.Content != null)
                {
                    SetFieldsControl();
                }

                //Questions
                if (questionsControl?.Content != null)
                {
                    SetQuestionsControl();
                }

                //Calculations
                if (calculationsControl?.Content != null)
                {
                    SetCalculationsControl();
                }

                //Conditional Fields
                if (conditionalFieldsControl?.Content != null)
                {
                    SetConditionalFieldsControl();
                }
                //Repeating Section
                if (repeatingSectionsControl?.Content != null)
                {
                    // This control takes no input, so the refresh only recreates it.
                    repeatingSectionsControl.Content = new RepeatingSection.RepeatingSectionUserControl();
                }

                //Template Data
                if (templateDataControl?.Content != null)
                {
                    SetTemplateDataControl();
                }

                //Search Fields
                if (contentControlSearch?.Content != null)
                {
                    // The search tab is rebuilt from the current input so it acts on the current
                    // document.
                    _contentControlSearchUserControl = new ContentControlSearchUserControl(_autoMapper.Map<InsertFieldsPaneInput, ContentControlSearchUserControlInput>(_inputFieldsPaneInput));
                    // The field is replaced too, so later MoreSearchResult results go to the
                    // control now shown.
                    contentControlSearch.Content = _contentControlSearchUserControl;
                }

                //Bookmark Fields
                if (bookmarkFieldsControl?.Content != null)
                {
                    SetBookmarkFieldsControl();
                }

                //AutoTimeActivity
                if (autoTimeActivityControl?.Content != null)
                {
                    // If no input was stored, nothing is built and the existing content stays as
                    // it was.
                    SetAutoTimeActivityControl();
                }
            });
        }

        /// <summary>
        /// Shared by the fields, calculations and template-data controls. It selects the search tab
        /// first, then loads the result into the current shared search control.
        /// </summary>
        private void UserControl_MoreSearchResult(object sender, MoreSearchResultEventArgs e)
        {
            search.IsSelected = true;
            _contentControlSearchUserControl.LoadSearchResultManually(e.SearchResult, e.FieldName, e.MappingType);
        }

        private void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only the first newly selected item counts. SelectionChanged from nested selectors
            // also bubbles here, and for those items the as cast gives null, so no case matches.
            if (e.AddedItems.Count > 0)
            {
                var tpItem = (e.AddedItems[0] as TabItem)?.Name;
                // Cases match TabItem names; each builds content only while empty, so returning to
                // a tab keeps its existing control and state.
                switch (tpItem)
                {
                    case "fields":
                        if (fieldsControl.Content == null)
                            SetFieldsControl();

                        break;

                    case "questions":
                        if (questionsControl.Content == null)
                            SetQuestionsControl();

                        break;

                    case "calculations":
                        if (calculationsControl.Content == null)
                            SetCalculationsControl();

                        break;

                    case "conditionals":
                        if (conditionalFieldsControl.Content == null)
                            SetConditionalFieldsControl();

                        break;

                    case "repeatingSections":
                        if (repeatingSectionsControl.Content == null)
                            repeatingSectionsControl.Content = new RepeatingSection.RepeatingSectionUserControl();

                        break;

                    case "templatedata":
                        if (templateDataControl.Content == null)
                            SetTemplateDataControl();

                        break;

                    case "search":
                        // Reuses the shared instance instead of building a new one, so results
                        // already loaded into it stay.
                        if (contentControlSearch.Content == null)
                            contentControlSearch.Content = _contentControlSearchUserControl;

                        break;

                    case "bookmarkFields":
                        if (bookmarkFieldsControl.Content == null)
                            SetBookmarkFieldsControl();

                        break;
                    case "autoTimeActivity":
                        // May stay empty when SetAutoTimerOptions has not stored an input.
                        if (autoTimeActivityControl.Content == null)
                            SetAutoTimeActivityControl();
                        break;
                }
            }
        }

        /// <summary>
        /// Each call builds a fresh control from the current input and subscribes the shared search
        /// handler on it.
        /// </summary>
        private void SetFieldsControl()
        {
            _fieldsUserControl = new FieldsUserControl(_autoMapper.Map<InsertFieldsPaneInput, FieldsUserControlInput>(_inputFieldsPaneInput));
            fieldsControl.Content = _fieldsUserControl;
            _fieldsUserControl.MoreSearchResult += new MoreSearchResultEventHandler(UserControl_MoreSearchResult);
        }

        private void SetQuestionsControl()
        {
            var questionsUserControl = new QuestionsUserControl(_autoMapper.Map<InsertFieldsPaneInput, QuestionsUserControlInput>(_inputFieldsPaneInput));
            questionsControl.Content = questionsUserControl;
        }

        private void SetCalculationsControl()
        {
            var calculationsUserControl = new CalculationsUserControl(_autoMapper.Map<InsertFieldsPaneInput, CalculationsUserControlInput>(_inputFieldsPaneInput));
            // Called before the handler is attached and before the control is placed in the tab.
            calculationsUserControl.SetFindMoreInDocumentEvent();
            calculationsUserControl.MoreSearchResult += new MoreSearchResultEventHandler(UserControl_MoreSearchResult);
            calculationsControl.Content = calculationsUserControl;
        }

        private void SetConditionalFieldsControl()
        {
            var conditionalFieldsUserControl = new ConditionalFields.ConditionalFieldsUserControl(_autoMapper.Map<InsertFieldsPaneInput, ConditionalFields.ConditionalFieldsPaneInput>(_inputFieldsPaneInput));
            conditionalFieldsControl.Content = conditionalFieldsUserControl;
        }

        private void SetTemplateDataControl()
        {
            // Unlike the other tabs, this control is built without a mapped input.
            var templateDataUserControl = new TemplateData.TemplateDataUserControl();
            templateDataControl.Content = templateDataUserControl;
            templateDataUserControl.MoreSearchResult += new MoreSearchResultEventHandler(UserControl_MoreSearchResult);
        }

        private void SetBookmarkFieldsControl()
        {
            var bookmarkFieldsUserControl = new BookmarkFields.BookmarkFieldsUserControl(_autoMapper.Map<InsertFieldsPaneInput, BookmarkFields.BookmarkFieldsUserControlInput>(_inputFieldsPaneInput));
            bookmarkFieldsControl.Content = bookmarkFieldsUserControl;
        }

        private void SetAutoTimeActivityControl()
        {
            // Both the key and its type are checked; a stored value of another type leaves the tab
            // unchanged.
            if (autoTimeActivityInputOptions.ContainsKey(AutoTimeActivityInput))
            {
                var autoTimeActivityPropertiesUserControlInput = autoTimeActivityInputOptions[AutoTimeActivityInput] as AutoTimeActivityProperties.AutoTimeActivityUserControlInput;
                if (autoTimeActivityPropertiesUserControlInput != null)
                {
                    var autoTimeActivityUserControl = new AutoTimeActivityProperties.AutoTimeActivityUserControl(autoTimeActivityPropertiesUserControlInput);
                    autoTimeActivityControl.Content = autoTimeActivityUserControl;
                }
            }
        }
    }
}
