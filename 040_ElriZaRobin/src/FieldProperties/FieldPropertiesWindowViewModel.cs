/*
 * Shows the properties of the selected Word content controls and lets the user change the table
 * row they point at. Init reads each control's JSON Tag into a FieldPropertiesInfo, skipping
 * controls without an Id, then builds combined display strings from that list. On OK, when a field
 * has an index, the entered row is written into each indexed field's mapping, its stored AlbeRel
 * record and its Tag. CloseWindowEvent with true is published only after that succeeds, and Cancel
 * publishes false. Any exception during OK is logged and shown, and the window stays open.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Robin.FieldProperties
{
    public partial class FieldPropertiesWindowViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;
        /// <summary>
        /// Built once in Init from the context's content controls; every display string and the OK
        /// update read it.
        /// </summary>
        private List<FieldPropertiesInfo> _fieldPropertiesList;
        private IJObjectReader _jObjectReader;
        private string _fieldType;
        private string _bindingSourceType;
        private string _bindingSource;
        private bool _rowNumberTextVisible;
        private string _rowNumber;
        private string _selectedFieldsCountText;
        private string _fieldPropertiesHeader;
        private string _fieldTypeLabel;
        private string _bindingSourceLabel;
        private string _bindingSourceTypeLabel;
        private string _tableRowsLabel;
        private string _cancelButtonLabel;
        private string _okButtonLabel;

        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }

        public FieldPropertiesWindowViewModel(IEventAggregator eventAggregator,IContext context)
        {
            _logger = LoggerFactory.Create<FieldPropertiesWindowViewModel>();
            _eventAggregator = eventAggregator;
            _context = context;
            _jObjectReader = ServiceLocator.Resolve<IJObjectReader>();
            _documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();
            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            // Init runs in the constructor, so the context's CurrentDocument and ContentControls
            // must already be set when the view model is created.
            Init();
        }

        public string FieldType { get { return _fieldType; } set { SetProperty(ref _fieldType, value); } }
        public string BindingSourceType { get { return _bindingSourceType; } set { SetProperty(ref _bindingSourceType, value); } }
        public string BindingSource { get { return _bindingSource; } set { SetProperty(ref _bindingSource, value); } }
        public bool RowNumberTextVisible { get { return _rowNumberTextVisible; } set { SetProperty(ref _rowNumberTextVisible, value); } }
        public string RowNumber { get { return _rowNumber; } set { SetProperty(ref _rowNumber, value); } }

        public string SelectedFieldsCountText { get { return _selectedFieldsCountText; } set { SetProperty(ref _selectedFieldsCountText, value); } }
        public string FieldPropertiesHeader { get { return _fieldPropertiesHeader; } set { SetProperty(ref _fieldPropertiesHeader, value); } }
        public string FieldTypeLabel { get { return _fieldTypeLabel; } set { SetProperty(ref _fieldTypeLabel, value); } }
        public string BindingSourceLabel { get { return _bindingSourceLabel; } set { SetProperty(ref _bindingSourceLabel, value); } }
        public string BindingSourceTypeLabel { get { return _bindingSourceTypeLabel; } set { SetProperty(ref _bindingSourceTypeLabel, value); } }
        public string TableRowsLabel { get { return _tableRowsLabel; } set { SetProperty(ref _tableRowsLabel, value); } }
        public string CancelButtonLabel { get { return _cancelButtonLabel; } set { SetProperty(ref _cancelButtonLabel, value); } }
        public string OKButtonLabel { get { return _okButtonLabel; } set { SetProperty(ref _okButtonLabel, value); } }

        private void Init()
        {
            // The list must exist before the three text getters and SetLocalisationResources,
            // because all of them read it.
            _fieldPropertiesList = GetFieldPropertiesInfoList();
            FieldType = GetFieldTypesText();
            BindingSourceType = GetBindingSourceTypesText();
            BindingSource = GetMappingsText();
            SetLocalisationResources();
            // The row box shows only if at least one field has a non-empty index, and the first
            // such field's index gives its starting value even when the fields hold different
            // indexes.
            var fieldPropertyWithIndex = _fieldPropertiesList.FirstOrDefault(a => !string.IsNullOrEmpty(a.Index));
            _rowNumberTextVisible = fieldPropertyWithIndex != null;
            if (RowNumberTextVisible)
            {
                _rowNumberTextVisible = true;
                int rowNumber = 1;
                int.TryParse(fieldPropertyWithIndex.Index, out rowNumber);
                RowNumber = rowNumber.ToString();
            }
        }

        /// <summary>
        /// Each control's Tag must be a JSON object, since JObject.Parse throws otherwise. Controls
        /// with a blank Id are left out, so the list can be shorter than the selection or even
        /// empty.
        /// </summary>
        private List<FieldPropertiesInfo> GetFieldPropertiesInfoList()
        {
            var fieldPropertiesList = new List<FieldPropertiesInfo>();
            foreach (ContentControl cc in _context.ContentControls)
            {
                FieldPropertiesInfo fieldPropertiesInfo = new FieldPropertiesInfo();
                var tag = JObject.Parse(cc.Tag);
                fieldPropertiesInfo.Id = _jObjectReader.ReadProperty(tag, "Id");
                fieldPropertiesInfo.ContentControl = cc;
                if (!string.IsNullOrWhiteSpace(fieldPropertiesInfo.Id))
                {
                    fieldPropertiesInfo.FieldType = _jObjectReader.ReadProperty(tag, "type");
                    fieldPropertiesInfo.Mapping = _jObjectReader.ReadProperty(tag, "mapping");
                    fieldPropertiesInfo.Index = _jObjectReader.ReadProperty(tag, "index");
                    var mappingType = _jObjectReader.ReadProperty(tag, "mappingType");
                    // The type code falls back in order: mappingType, then jsPath, then a guess
                    // from the mapping text. A non-blank jsPath value is passed on as the type
                    // code itself.
                    if (string.IsNullOrWhiteSpace(mappingType))
                    {
                        mappingType = _jObjectReader.ReadProperty(tag, "jsPath");
                        if (string.IsNullOrWhiteSpace(mappingType))
                        {
                            // Example: a mapping containing LeapTemplateData gets the code
                            // LEAPTemplateData and is shown as Word App Template.
                            if (fieldPropertiesInfo.Mapping.Contains("LeapTemplateData"))
                            {
                                mappingType = "LEAPTemplateData";
                            }
                            else
                            {
                                // This spelling matches "LEAPJsPath" below, so a guessed value
                                // comes out as "Field".
                                mappingType = "LEAPJsPath";
                            }
                        }
                    }
                    // Only the display name is kept, and it is what the later checks for Question,
                    // Calculation, Field and Word App Template compare against.
                    fieldPropertiesInfo.MappingType = GetMappingTypeName(mappingType);
                    fieldPropertiesList.Add(fieldPropertiesInfo);
                }
            }
            return fieldPropertiesList;
        }

        private void SetLocalisationResources()
        {
            // The count line appears only for two or more fields; with 3 fields the resource text
            // is formatted with 3 in its placeholder.
            SelectedFieldsCountText = _fieldPropertiesList.Count > 1 ? string.Format(LocalisationUtils.GetResource("fieldPropertiesWindow_FieldsCount_Label"), _fieldPropertiesList.Count) : string.Empty;
            FieldPropertiesHeader = LocalisationUtils.GetResource("fieldPropertiesWindow_WindowHeader_Label");
            FieldTypeLabel = LocalisationUtils.GetResource("fieldPropertiesWindow_FieldType_Label");
            BindingSourceLabel = LocalisationUtils.GetResource("fieldPropertiesWindow_BindingSource_Label");
            BindingSourceTypeLabel = LocalisationUtils.GetResource("fieldPropertiesWindow_BindingType_Label");
            TableRowsLabel = LocalisationUtils.GetResource("fieldPropertiesWindow_TableRow_Label");
            CancelButtonLabel = LocalisationUtils.GetResource("fieldPropertiesWindow_CancelButton_Label");
            OKButtonLabel = LocalisationUtils.GetResource("fieldPropertiesWindow_OKButton_Label");
        }

        /// <summary>
        /// Turns a stored type code into the display name the rest of the class compares against.
        /// Any other code, null included, becomes Unknown, so renaming a result here must be
        /// matched in GetMappingsText and SetMappingRowNumber.
        /// </summary>
        private string GetMappingTypeName(string mappingType)
        {
            switch (mappingType)
            {
                case "LEAPJsPath":
                    return "Field";
                case "LEAPAsk":
                    return "Question";
                case "LEAPFunction":
                    return "Calculation";
                case "LEAPTemplateData":
                    return "Word App Template";
                default:
                    return "Unknown";
            }
        }

        private string GetFieldTypesText()
        {
            // Duplicates collapse in first-seen order, so types text, text and date give "text,
            // date".
            var fieldTypes = _fieldPropertiesList.Select(a => a.FieldType).Distinct().ToArray();
            var fieldTypeString = string.Join(", ", fieldTypes);
            return fieldTypeString;
        }

        private string GetBindingSourceTypesText()
        {
            // Joins the distinct mapping type display names the same way as GetFieldTypesText.
            var fieldTypes = _fieldPropertiesList.Select(a => a.MappingType).Distinct().ToArray();
            var fieldTypeString = string.Join(", ", fieldTypes);
            return fieldTypeString;
        }

        private string GetMappingsText()
        {
            // With several fields no source is listed, even when all the sources are equal.
            if (_fieldPropertiesList.Count > 1)
            {
                return "(Multiple)";
            }

            // When no field had an Id there is no source to show.
            var firstField = _fieldPropertiesList.FirstOrDefault();
            if (firstField == null)
            {
                return string.Empty;
            }

            // A question or calculation mapping holds an id, so the matching item's name is shown;
            // if no item has that id, the raw mapping is shown instead.
            if (firstField.MappingType == "Question")
            {
                var ask = FindQuestion(firstField.Mapping);
                if (ask != null)
                {
                    return ask.Name; 
                }
            }
            else if (firstField.MappingType == "Calculation")
            {
                var calculation = FindCalculation(firstField.Mapping);
                if (calculation != null)
                {
                    return calculation.Name;
                }
            }            
            return firstField.Mapping;
        }

        private LeapAsk FindQuestion(string questionId)
        {
            // Reads all questions from the current Word document on each call and matches by exact
            // id, giving null when none match.
            var asks = _documentDataServicesFactory.GetILeapAskServiceInstance(_context.CurrentDocument.WordDocument).GetAsks();
            return asks.FirstOrDefault(a => a.Id == questionId);
        }

        private LeapFunction FindCalculation(string functionId)
        {
            // Reads all calculations from the current document on each call and matches by exact
            // id, giving null when none match.
            var functions = _documentDataServicesFactory.GetILeapFunctionServiceInstance(_context.CurrentDocument.WordDocument).getFunctions();
            return functions.FirstOrDefault(a => a.Id == functionId);
        }

        private void ExecuteOkCommand()
        {
            try
            {
                // Row numbers are written only when the row box is shown, which means some field
                // had an index.
                if (RowNumberTextVisible)
                {
                    UpdateRowNumbers();
                }
                // Published only after the update succeeds; the window then sets its dialog result
                // to true and closes.
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
            catch (Exception ex)
            {
                // On failure no close event is published, so the user can correct the row number
                // and try again.
                _logger.Error(ex, null);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quillmark");
            }
        }

        private void UpdateRowNumbers()
        {
            // Non-numeric text and zero are rejected with localised messages before anything is
            // changed.
            var rowNumber = 1;
            if (!int.TryParse(RowNumber, out rowNumber))
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_InvalidRowNo_Error"));
            }

            if (rowNumber == 0)
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_TableInvalidRowNo_Error"));
            }

            // One data store and one repository over the Word document serve every field in the
            // loop.
            var dataStore = new WordDocumentDataStore(_context.CurrentDocument.WordDocument);
            var repository = new EntityRepository<AlbeRel, IDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), dataStore);
            foreach (var field in _fieldPropertiesList)
            {
                // Fields without an index are left as they are. For each indexed field the stored
                // record is updated before the Tag. The loop stops at the first exception, so Tags
                // of fields handled before it are already rewritten.
                if (!string.IsNullOrEmpty(field.Index))
                {
                    var mapping = SetMappingRowNumber(field.Mapping, rowNumber, field.MappingType);
                    UpdateAlbeRelMapping(field.Id, mapping, repository);
                    UpdateTag(field.ContentControl, mapping, rowNumber);
                }
            }
        }

        /// <summary>
        /// Rewrites the number in the last bracket pair of a Field or Word App Template mapping and
        /// returns other mapping types unchanged. Field mappings take a zero-based index, so row 2
        /// on a.b[3].c gives a.b[1].c, while a Word App Template keeps 2 and gives a.b[2].c.
        /// </summary>
        private string SetMappingRowNumber(string mapping, int rowNumber, string mappingType)
        {
            if (mappingType == "Word App Template" || mappingType == "Field")
            {
                // A mapping with no [ cannot carry a row, so it is rejected.
                var indexOfFirstBracketStart = mapping.LastIndexOf("[");
                if (indexOfFirstBracketStart == -1)
                {
                    throw new ApplicationException(LocalisationUtils.GetResource("messageBox_InvalidMapping_Error"));
                }
                var indexOfFirstBracketEnd = mapping.IndexOf("]", indexOfFirstBracketStart);
                var updatedRowNumber = mappingType == "Field" ? rowNumber - 1 : rowNumber;
                // Keeps the text up to and including [, inserts the new number, then appends the
                // text from ] onward.
                var updatedMapping = mapping.Substring(0, indexOfFirstBracketStart + 1) + updatedRowNumber.ToString() + mapping.Substring(indexOfFirstBracketEnd);
                return updatedMapping;
            }
            return mapping;
        }

        /// <summary>
        /// The Tag's index keeps the one-based row the user typed, while its mapping holds the form
        /// that may be zero-based; other Tag properties survive the parse and reserialise.
        /// </summary>
        private void UpdateTag(ContentControl cc, string mapping, int rowNumber)
        {
            var tag = JObject.Parse(cc.Tag);
            _jObjectReader.WriteProperty(tag, "index", rowNumber.ToString());
            _jObjectReader.WriteProperty(tag, "mapping", mapping);
            cc.Tag = JsonConvert.SerializeObject(tag);
        }

        /// <summary>
        /// A field Id with no stored record throws, which ends the OK update and keeps the window
        /// open.
        /// </summary>
        private void UpdateAlbeRelMapping(string id, string newMapping, EntityRepository<AlbeRel, IDataStore> repository)
        {
            var albeRel = repository.Get(id);
            if (albeRel != null)
            {
                albeRel.Mapping = newMapping;
                repository.AddOrUpdate(albeRel, id);
            }
            else
            {
                throw new ApplicationException(string.Format(LocalisationUtils.GetResource("messageBox_FieldMissing_Error"), id));
            }

        }

        private void ExecuteCancelCommand()
        {
            // Closes the window with a false dialog result and writes nothing.
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }
    }
}
