/*
 * Backs the field-format picker with a list of field types, the formats for the chosen type and a
 * summary of how many fields are selected. The constructor takes the context and event aggregator
 * and gets three services from the service locator. It then runs Init, which picks an initial type
 * and format from the context's current format string. Setting SelectedFieldType reloads
 * FieldFormats from the service. Setting SelectedFormat publishes SelectedFormatChanged so other
 * parts can react to the choice.
 */
using ElriZa.Content.SelriTixter;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services;
using ElriZa.Services.DI;
using Prism.Events;
using Prism.Mvvm;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Robin.FormatFields.FieldFormat
{
    public class FieldsFormatViewModel : BindableBase
    {
        #region Members
        private readonly IContext _context;
        private readonly ISelriTixService _selriTixService;
        private readonly ISelriTixter _selriTixter;
        private readonly IFieldFormatService _fieldFormatService;
        private readonly IEventAggregator _eventAggregator;
        private IList<string> _fieldTypes;
        private IList<Content.SelriTixter.FieldFormat> _fieldFormats;
        private string _selectedFieldType;
        private Content.SelriTixter.FieldFormat _selectedFormat;
        private string _selectedFieldsCountText;
        private bool _mergeFieldsSelected;
        private string _fieldTypeResource;
        private string _formatResource;

        #endregion
        #region Publicaly Accesible Properties
        public IList<string> FieldTypes
        {
            get { return _fieldTypes; }
            set { SetProperty(ref _fieldTypes, value); }
        }

        public IList<Content.SelriTixter.FieldFormat> FieldFormats
        {
            get { return _fieldFormats; }
            set { SetProperty(ref _fieldFormats, value); }
        }

        public string SelectedFieldType
        {
            get { return _selectedFieldType; }
            set
            {
                // The reload runs even when SetProperty finds the value unchanged. FieldFormats is
                // therefore always fetched for the current type.
                SetProperty(ref _selectedFieldType, value);
                FieldFormats = LoadFormats(_selectedFieldType);
            }
        }

        public Content.SelriTixter.FieldFormat SelectedFormat
        {
            get { return _selectedFormat; }
            set
            {
                // The publish happens on every set, including the first one made during Init.
                SetProperty(ref _selectedFormat, value);
                _eventAggregator.GetEvent<SelectedFormatChanged>().Publish(_selectedFormat);
            }
        }

        public string SelectedFieldsCountText
        {
            get { return _selectedFieldsCountText; }
            set { SetProperty(ref _selectedFieldsCountText, value); }
        }

        public bool MergeFieldsSelected
        {
            get { return _mergeFieldsSelected; }
            set { SetProperty(ref _mergeFieldsSelected, value); }
        }

        public string FieldTypeResource
        {
            get { return _fieldTypeResource; }
            set { SetProperty(ref _fieldTypeResource, value); }
        }

        public string FormatResource
        {
            get { return _formatResource; }
            set { SetProperty(ref _formatResource, value); }
        }
        #endregion
        #region Constructor
        public FieldsFormatViewModel(IContext context, IEventAggregator eventAggregator)
        {
            _context = context;
            _selriTixService = ServiceLocator.Resolve<ISelriTixService>();
            _selriTixter = ServiceLocator.Resolve<ISelriTixter>();
            _fieldFormatService = ServiceLocator.Resolve<IFieldFormatService>();
            _eventAggregator = eventAggregator;
            Init();
        }
        #endregion
        #region Private Methods
        /// <summary>
        /// Boolean fields offer only "Boolean" as a type. All other fields offer "Text", "Date" and
        /// "Number".
        /// </summary>
        private void Init()
        {
            if(_context.IsFieldTypeBoolean)
            {
                FieldTypes = new List<string> { "Boolean" };
            }
            else
            {
                FieldTypes = new List<string> { "Text", "Date", "Number" };
            }

            SelectedFieldsCountText = CalculateFieldsCountText();
            // Merge fields count as selected as soon as the context reports at least one.
            MergeFieldsSelected = _context.MergeFieldsCount > 0;
            var fieldFormat = GetFieldFormat(_context.FormatString);
            if (fieldFormat == null)
            {
                // The type must be set before the format, because its setter fills FieldFormats.
                // That is the list FieldFormats[0] is read from, and it throws if the service
                // returns an empty list.
                SelectedFieldType = FieldTypes[0];
                SelectedFormat = FieldFormats[0];
            }
            else
            {
                // The type comparison ignores case, so a formatType of "date" selects "Date". With
                // no match the type becomes null, and formats are then loaded for null.
                SelectedFieldType = FieldTypes.Where(fieldType => string.Compare(fieldType, fieldFormat.formatType, true) == 0).FirstOrDefault();
                SelectedFormat = fieldFormat;
            }
            SetLocalisationResources();
        }
        private void SetLocalisationResources()
        {
            FieldTypeResource = LocalisationUtils.GetResource("fieldsFormatView_FieldType_Label");
            FormatResource = LocalisationUtils.GetResource("fieldsFormatView_Format_Label");
        }
        private IList<Content.SelriTixter.FieldFormat> LoadFormats(string type)
        {
            return _selriTixService.GetFieldFormatsByType(type);
        }
        private Content.SelriTixter.FieldFormat GetFieldFormat(string formatstring)
        {
            // Null, empty or whitespace-only format strings count as "no format" and send Init to
            // the defaults.
            if (string.IsNullOrWhiteSpace(formatstring))
            {
                return null;
            }
            // The string is trimmed before lookup, so " dd/MM/yyyy " is looked up as "dd/MM/yyyy".
            return _selriTixService.GetFieldFormatsByFormatString(formatstring.Trim());
        }
        private string CalculateFieldsCountText()
        {
            // The count adds merge fields and content controls. For example 2 + 1 gives "3 fields
            // selected", 0 + 1 gives "1 field selected", and 0 gives an empty string.
            var fieldsCount = _context.MergeFieldsCount + _context.ContentControlsCount;
            if (fieldsCount > 0)
            {
                return $"{fieldsCount} {(fieldsCount == 1 ? "field" : "fields")} selected";
            }
            else
            {
                return string.Empty;
            }
        }
        #endregion
    }
}
