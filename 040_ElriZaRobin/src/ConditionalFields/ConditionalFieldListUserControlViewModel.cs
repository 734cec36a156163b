using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using ElriZa.Content;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Services;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Mvvm;

namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// The conditional fields of the current document as a tree of fields and their test values:
    /// new, edit, delete, reorder, reinsert and find in the document. Every change is written to
    /// the document's custom XML at once.
    /// </summary>
    public class ConditionalFieldListUserControlViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private readonly IContext _context;
        private readonly IConditionalFieldContentControlService _contentControlService;
        private readonly IUIApplicationFacadeService _uiApplicationFacadeService;
        private ILeapConditionalFieldService _conditionalFieldService;
        private object _selectedItem;
        private bool _editMode;
        private bool _showReinsertFieldMenu;
        private bool _showSetToEmptyMenu;

        public ConditionalFieldListUserControlViewModel(IContext context)
        {
            _logger = LoggerFactory.Create<ConditionalFieldListUserControlViewModel>();
            _context = context;
            _contentControlService = new ConditionalFieldContentControlService();
            _uiApplicationFacadeService = new UIApplicationFacadeService();
            ConditionalFields = new ObservableCollection<ConditionalFieldModel>();

            NewConditionalFieldCommand = new DelegateCommand(ExecuteNewConditionalFieldCommand);
            EditCommand = new DelegateCommand<ConditionalFieldModel>(ExecuteEditCommand);
            DeleteCommand = new DelegateCommand(DeleteSelectedItem);
            ReinsertFieldCommand = new DelegateCommand<ConditionalFieldModel>(ExecuteReinsertFieldCommand);
            FindInDocumentCommand = new DelegateCommand<ConditionalFieldModel>(ExecuteFindInDocumentCommand);
            SetToEmptyInlineCommand = new DelegateCommand<ConditionalValueModel>(value => SetToEmpty(value, false));
            SetToEmptyBlockCommand = new DelegateCommand<ConditionalValueModel>(value => SetToEmpty(value, true));

            if (_context.CurrentDocument != null)
            {
                LoadConditionalFields();
            }
        }

        /// <summary>
        /// One collection for the life of the view model, so handlers attached to it keep working
        /// after a reload.
        /// </summary>
        public ObservableCollection<ConditionalFieldModel> ConditionalFields { get; }

        /// <summary>
        /// A field or one of its test values.
        /// </summary>
        public object SelectedItem
        {
            get => _selectedItem;
            set
            {
                if (SetProperty(ref _selectedItem, value))
                {
                    RaisePropertyChanged(nameof(SelectedConditionalValue));
                }
            }
        }

        /// <summary>
        /// The selected test value, or null when a field (or nothing) is selected.
        /// </summary>
        public ConditionalValueModel SelectedConditionalValue => _selectedItem as ConditionalValueModel;

        /// <summary>
        /// True while a row is being edited in place; the list then ignores double clicks and Delete.
        /// </summary>
        public bool EditMode
        {
            get => _editMode;
            set => SetProperty(ref _editMode, value);
        }

        public bool ShowReinsertFieldMenu
        {
            get => _showReinsertFieldMenu;
            set => SetProperty(ref _showReinsertFieldMenu, value);
        }

        public bool ShowSetToEmptyMenu
        {
            get => _showSetToEmptyMenu;
            set => SetProperty(ref _showSetToEmptyMenu, value);
        }

        public DelegateCommand NewConditionalFieldCommand { get; }

        public DelegateCommand<ConditionalFieldModel> EditCommand { get; }

        public DelegateCommand DeleteCommand { get; }

        public DelegateCommand<ConditionalFieldModel> ReinsertFieldCommand { get; }

        public DelegateCommand<ConditionalFieldModel> FindInDocumentCommand { get; }

        public DelegateCommand<ConditionalValueModel> SetToEmptyInlineCommand { get; }

        public DelegateCommand<ConditionalValueModel> SetToEmptyBlockCommand { get; }

        private Microsoft.Office.Interop.Word.Document WordDocument => _context.CurrentDocument.WordDocument;

        public void LoadConditionalFields()
        {
            _conditionalFieldService = CustomXmlServiceFactory.CreateLeapConditionalFieldService(new WordDocumentDataStore(WordDocument));
            ConditionalFields.Clear();
            foreach (var conditionalField in _conditionalFieldService.getConditionalFields())
            {
                ConditionalFields.Add(new ConditionalFieldModel(conditionalField));
            }
        }

        /// <summary>
        /// Writes the field's edited rows back into its stored field and saves it in place.
        /// </summary>
        public void SaveConditionalField(ConditionalFieldModel conditionalField)
        {
            conditionalField.UpdateSourceConditionalField();
            _contentControlService.AddOrUpdateConditionalFieldCustomXml(WordDocument, conditionalField.Source, ConditionalFields.IndexOf(conditionalField));
        }

        /// <summary>
        /// Stores the fields in the order the list shows them.
        /// </summary>
        public void UpdateOrders()
        {
            _conditionalFieldService.Save(ConditionalFields.Select(field => field.Source).ToList());
        }

        /// <summary>
        /// A selected field is removed with its content control after the user confirms; a selected
        /// test value is removed from its field, except the default (else) row, which every field
        /// keeps.
        /// </summary>
        public void DeleteSelectedItem()
        {
            if (_selectedItem is ConditionalFieldModel conditionalField)
            {
                var input = new CustomMessageBoxInput
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_DeleteConditionalField_Title"),
                    Message = LocalisationUtils.GetResource("customMessageBox_DeleteConditionalFieldConfirmation_Message"),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Warning
                };
                if (CustomMessageBoxWindow.ShowCustomMessageBox(input).Result != CustomMessageBoxResult.Yes)
                {
                    return;
                }
                _contentControlService.RemoveConditionalFieldControl(WordDocument, conditionalField.Source.Id);
                _contentControlService.RemoveConditionalFieldCustomXml(WordDocument, conditionalField.Source.Id);
                ConditionalFields.Remove(conditionalField);
                SelectedItem = null;
            }
            else if (_selectedItem is ConditionalValueModel conditionalValue && conditionalValue.ConditionalValueType != ConditionalValueTypes.Else)
            {
                var parent = conditionalValue.Parent;
                parent.ConditionalValueModels.Remove(conditionalValue);
                parent.UpdateTagColors();
                SaveConditionalField(parent);
                SelectedItem = parent;
            }
        }

        /// <summary>
        /// "Reinsert" is offered only for a field whose content control is no longer in the document.
        /// </summary>
        public void SetReinsertFieldMenuVisibility(ConditionalFieldModel conditionalField)
        {
            ShowReinsertFieldMenu = _contentControlService.GetConditionalContentControl(WordDocument, conditionalField.Source.Id) == null;
        }

        /// <summary>
        /// "Set to empty" is offered only while the value still has content.
        /// </summary>
        public void SetEmptyStateContextMenuItems(ConditionalValueModel conditionalValue)
        {
            ShowSetToEmptyMenu = !string.IsNullOrEmpty(conditionalValue.Source.Value);
        }

        private void SetToEmpty(ConditionalValueModel conditionalValue, bool block)
        {
            conditionalValue.Source.Value = string.Empty;
            conditionalValue.IsEmptyInline = !block;
            conditionalValue.IsEmptyBlock = block;
            SaveConditionalField(conditionalValue.Parent);
        }

        /// <summary>
        /// Inserts a new field at the selection and opens it for editing; cancelling the dialog
        /// takes the new content control out again.
        /// </summary>
        private void ExecuteNewConditionalFieldCommand()
        {
            try
            {
                var names = ConditionalFields.Select(field => field.Name).ToList();
                var conditionalField = new LeapConditionalField
                {
                    Id = Guid.NewGuid().ToString(),
                    Name = ParameterNaming.GenerateUniqueName(LocalisationUtils.GetResource("conditionalFieldsUserControl_NewConditionalField_Name"), names)
                };
                _contentControlService.AddConditionalFieldControl(WordDocument, conditionalField, WordDocument.Application.Selection.Range);
                var model = new ConditionalFieldModel(conditionalField);
                var output = ShowAddEditDialog(model, "add");
                if (output.DialogResult)
                {
                    model.UpdateModel(output.CurrentItem);
                    ConditionalFields.Add(model);
                    SelectedItem = model;
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        private void ExecuteEditCommand(ConditionalFieldModel conditionalField)
        {
            var output = ShowAddEditDialog(conditionalField, "edit");
            if (output.DialogResult)
            {
                conditionalField.UpdateModel(output.CurrentItem);
            }
        }

        private AddEditConditionalFieldOutput ShowAddEditDialog(ConditionalFieldModel conditionalField, string action)
        {
            EditMode = true;
            try
            {
                return _uiApplicationFacadeService.ShowAddEditConditionalFieldDialog(new AddEditConditionalFieldInput
                {
                    CurrentDocumentContext = _context,
                    CurrentItem = conditionalField,
                    OtherConditionalFieldsNames = ConditionalFields.Where(field => field != conditionalField).Select(field => field.Name).ToList(),
                    Action = action
                });
            }
            finally
            {
                EditMode = false;
            }
        }

        private void ExecuteReinsertFieldCommand(ConditionalFieldModel conditionalField)
        {
            _contentControlService.AddConditionalFieldControl(WordDocument, conditionalField.Source, WordDocument.Application.Selection.Range, ConditionalFields.IndexOf(conditionalField));
        }

        private void ExecuteFindInDocumentCommand(ConditionalFieldModel conditionalField)
        {
            _contentControlService.SelectContentControl(WordDocument, conditionalField.Source.Id);
        }
    }
}
