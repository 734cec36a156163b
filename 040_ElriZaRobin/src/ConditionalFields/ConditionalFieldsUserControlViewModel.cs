/*
 * Backs the conditional fields pane: it creates the list view model from the shared context,
 * tracks whether that list holds any fields, and loads the pane's localised labels once at
 * construction. A collection-changed handler keeps HasConditionalFields in step as fields are
 * added or removed.
 */
using System.Collections.Specialized;

using ElriZa.Robin.Common.Localisation;

using Prism.Mvvm;

namespace ElriZa.Robin.ConditionalFields
{
    public class ConditionalFieldsUserControlViewModel : BindableBase
    {
        private readonly IContext _context;
        private ConditionalFieldListUserControlViewModel _conditionalFieldListDataContext;
        private bool _hasConditionalFields;
        private string _titleResource;
        private string _newConditionalFieldResource;
        private string _searchConditionalFieldsResource;
        private string _noConditionalFieldsResource;
        private string _noConditionalFieldsGetStartedResource;
        private string _previewResource;

        public ConditionalFieldListUserControlViewModel ConditionalFieldListDataContext
        {
            get => _conditionalFieldListDataContext;
            set => SetProperty(ref _conditionalFieldListDataContext, value);
        }

        /// <summary>
        /// The getter reads the live count rather than the backing field; the setter stores the
        /// flag and raises PropertyChanged only when it flips, which is what makes bindings re-read
        /// the getter.
        /// </summary>
        public bool HasConditionalFields
        {
            get => _conditionalFieldListDataContext.ConditionalFields.Count > 0;
            set
            {
                SetProperty(ref _hasConditionalFields, value);

            }
        }

        public string TitleResource
        {
            get => _titleResource;
            set => SetProperty(ref _titleResource, value);
        }

        public string NewConditionalFieldResource
        {
            get => _newConditionalFieldResource;
            set => SetProperty(ref _newConditionalFieldResource, value);
        }

        public string SearchConditionalFieldsResource
        {
            get => _searchConditionalFieldsResource;
            set => SetProperty(ref _searchConditionalFieldsResource, value);
        }

        public string NoConditionalFieldsResource
        {
            get => _noConditionalFieldsResource;
            set => SetProperty(ref _noConditionalFieldsResource, value);
        }

        public string NoConditionalFieldsGetStartedResource
        {
            get => _noConditionalFieldsGetStartedResource;
            set => SetProperty(ref _noConditionalFieldsGetStartedResource, value);
        }

        public string PreviewResource
        {
            get => _previewResource;
            set => SetProperty(ref _previewResource, value);
        }

        public ConditionalFieldsUserControlViewModel(IContext context)
        {
            _context = context;
            // The list view model gets the same context, so both work on one current document.
            ConditionalFieldListDataContext = new ConditionalFieldListUserControlViewModel(_context);
            // The handler is attached to the collection instance present now; a collection later
            // assigned to ConditionalFields would not be watched.
            ConditionalFieldListDataContext.ConditionalFields.CollectionChanged += ConditionalFieldsCollectionChanged;
            // Sets the initial flag, because no CollectionChanged event fires for fields that are
            // already loaded.
            HasConditionalFields = ConditionalFieldListDataContext.ConditionalFields?.Count > 0;

            SetLocalisationResources();
        }

        /// <summary>
        /// The resource keys select the localised strings for the title, the new-field button, the
        /// search placeholder, the two empty-state messages and the preview header; each text is
        /// read once, at construction.
        /// </summary>
        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("conditionalFieldsUserControl_Title");
            NewConditionalFieldResource = LocalisationUtils.GetResource("conditionalFieldsUserControl_BtnNewConditionalField_Label");
            SearchConditionalFieldsResource = LocalisationUtils.GetResource("conditionalFieldsUserControl_SearchConditionalFieldsPlaceholder_Label");
            NoConditionalFieldsResource = LocalisationUtils.GetResource("conditionalFieldsUserControl_TxtNoConditionalFields_Label");
            NoConditionalFieldsGetStartedResource = LocalisationUtils.GetResource("conditionalFieldsUserControl_TxtNoConditionalFieldsGetStarted_Label");
            PreviewResource = LocalisationUtils.GetResource("previewUserControl_ConditionalFieldsHeaderText_Label");
        }

        /// <summary>
        /// Runs for every add, remove, replace, move or reset, and recomputes the flag from the
        /// count each time.
        /// </summary>
        private void ConditionalFieldsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            HasConditionalFields = ConditionalFieldListDataContext.ConditionalFields?.Count > 0;
        }
    }
}
